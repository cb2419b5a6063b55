Imports ADODB
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data.OleDb
Imports System.IO


''' <summary>
''' Every member is Shared: one connection and one command per database serve all callers in the
''' process, and each Consultar call reuses the same command object.
''' </summary>
Public Class classMySQL
    Public Shared dbConnection As New ADODB.Connection
    Private Shared dbCommand As New ADODB.Command

    Public Shared dbConnectionUpdate As New ADODB.Connection

    ''' <summary>
    ''' Evaluated once when the class is first used; Conectar needs a non-empty driver to build its
    ''' connection string.
    ''' </summary>
    Public Shared connectionStringDriver As String = classPrincipal.GetMySqlDriver()

    'FatWin System
    Public Shared dbConnectionFatWin As New ADODB.Connection
    Private Shared dbCommandFatWin As New ADODB.Command

    'Oracle 
    Public Shared dbConnectionOracle As New ADODB.Connection
    Private Shared ReadOnly dbCommandOracle As New ADODB.Command

    'DBF 
    Public Shared icnxDbf As System.Data.OleDb.OleDbConnection
    Public Shared icmdDbf As System.Data.OleDb.OleDbCommand
    Public Shared mySqlDataBaseEsquema As String = "information_schema"
    Public Shared mySqlDataBaseColunas As String = "columns"
    Public Shared mySqlDataBaseTabelas As String = "tables"
    Public Shared mySqlEsquemaDatabase As String = "schemata"

    Public Shared mysqlUserDefault As String = "selteza_user"
    Public Shared mysqlPassWordDefault As String = classPrincipal.Crypt("ãïîäïòáó")
    Public Shared pint_Contador_Tentativa_Conexao As Integer = 0
    Public Shared gbln_update_bd As Boolean = False


    ''' <summary>
    ''' Método de conexão Mysql utilizando objeto ADODB.Connection com parâmetros.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Shared Function Conectar(ByVal dbHostname As String, ByVal dbPort As Integer, ByVal dbDatabase As String, ByVal dbUsername As String, ByVal dbPassword As String) As Boolean
        Try

            Conectar = False
            If connectionStringDriver = "" Then
                Conectar = ("Nenhum driver ODBC compatível está disponível!")
                GoTo Sair '(" Era para dar Exit Function mas estou usando Goto Sair 9) ")
            End If

            dbConnection.Mode = ADODB.ConnectModeEnum.adModeReadWrite

            'configura o cursor do lado do server
            dbConnection.CursorLocation = ADODB.CursorLocationEnum.adUseServer

            dbConnection.ConnectionString =
                connectionStringDriver &
                ";Server=" + dbHostname + ";Port=" & dbPort & ";Database=" + dbDatabase + ";User=" & dbUsername & "; Password=" & dbPassword & ";Option=2091;"

            dbConnection.Open()
            ' Resetting the shared counter here gives a caller's own connect a fresh set of
            ' reconnect attempts. Tenta_Reconectar puts its own count back after this call.
            pint_Contador_Tentativa_Conexao = 0
            Return True
        Catch ex As Exception
            Conectar = False
            Exit Function
        End Try
Sair:

    End Function

    Public Shared Function Desconectar() As Boolean
        Try
            dbConnection.Close()
            Return True
        Catch ex As Exception
            ' Closing a connection that is not open raises an error, so this returns False in that
            ' case.
            Desconectar = False
            Exit Function
        End Try
    End Function

    Public Shared Function Consultar(ByVal sql As String, ByRef rs As ADODB.Recordset, Optional pExibirMsgErro As Boolean = True, Optional pGravarErro As Boolean = True) As Boolean
        Try
            With dbCommand
                .ActiveConnection = dbConnection
                .CommandType = CommandTypeEnum.adCmdText
                .CommandText = sql
            End With

            With rs
                .LockType = ADODB.LockTypeEnum.adLockOptimistic
                .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .Open(dbCommand)
            End With

            pint_Contador_Tentativa_Conexao = 0
            Return True
        Catch ex As Exception
            ' Connection loss is recognised by the server's message text or by native error 2006.
            ' Only these errors take the reconnect path; every other error is reported below.
            If (ex.Message.ToLower.Contains("mysql server has gone away")) Or (dbConnection.Errors.Count > 0 AndAlso dbConnection.Errors(0).NativeError = 2006) Or (ex.Message.ToLower.Contains("lost connection")) Then
                If Tenta_Reconectar() Then
                    ' After a reconnect the same statement is resent with the same recordset and
                    ' flags. The number of reconnects is bounded by Tenta_Reconectar, whose
                    ' counter goes back to 0 only once a statement succeeds.
                    Return Consultar(sql, rs, pExibirMsgErro, pGravarErro)
                Else
                    MessageBox.Show("A conexão com o banco de dados MySQL foi perdida!" + vbCrLf +
                                    "Feche o aplicativo e abra novamente.", classPrincipal.strTituloMensagem, MessageBoxButtons.OK, MessageBoxIcon.Information)

                    ' Application.Exit only requests shutdown and returns, so the caller still
                    ' receives False and keeps running until the message loop ends.
                    Application.Exit()
                    Return False
                End If

            Else
                If pExibirMsgErro Then
                    MessageBox.Show("Erro ao consultar a expressão SQL, mensagem do banco de dados: " & ex.Message, classPrincipal.strTituloMensagem, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                ' As in Executar, the two flags are checked independently.
                If pGravarErro Then
                    classPrincipal.GravaErro("Erro na função Consultar(" & classPrincipal.strBancoDados & "): " & ex.Message, sql)
                End If
                Return False
            End If
        End Try

    End Function
    ''' <summary>
    ''' pRecordsAffected receives the row count ADO reports for the statement.
    ''' </summary>
    Public Shared Function Executar(sql As String, Optional pExibirMensagemErro As Boolean = True, Optional pGravarErro As Boolean = True, Optional ByRef pRecordsAffected As Integer = 0) As Boolean
        Try
            dbConnection.Execute(sql, pRecordsAffected)

            pint_Contador_Tentativa_Conexao = 0
            Return True
        Catch ex As Exception
            If (ex.Message.ToLower.Contains("mysql server has gone away")) Or (dbConnection.Errors.Count > 0 AndAlso dbConnection.Errors(0).NativeError = 2006) Or (ex.Message.ToLower.Contains("lost connection")) Then
                If Tenta_Reconectar() Then
                    Return Executar(sql, pExibirMensagemErro, pGravarErro, pRecordsAffected)
                Else
                    ' Only Executar sets conexao_perdida before shutting down; Consultar exits
                    ' without setting it.
                    classPrincipal.conexao_perdida = True
                    MessageBox.Show("A conexão com o banco de dados MySQL foi perdida!" + vbCrLf +
                                    "Feche o aplicativo e abra novamente.", classPrincipal.strTituloMensagem, MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Application.Exit()
                    Return False
                End If

            Else
                If pExibirMensagemErro Then
                    MessageBox.Show("Erro ao executar a expressão SQL, mensagem do banco de dados: " & ex.Message, classPrincipal.strTituloMensagem, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                If pGravarErro Then
                    classPrincipal.GravaErro("Erro na função Executar(" & classPrincipal.strBancoDados & "): " & ex.Message, sql)
                End If

                Return False
            End If
        End Try
    End Function
    ''' <summary>
    ''' Allows three Conectar attempts, failed or not, until a statement succeeds again, so a
    ''' statement that drops every new connection is resent at most three times. The counter goes
    ''' 0, 1, 2, and once it reaches 3 the next call returns False. It reconnects with the settings
    ''' stored in classPrincipal.
    ''' </summary>
    Public Shared Function Tenta_Reconectar() As Boolean
        If (pint_Contador_Tentativa_Conexao) < 3 Then
            Dim lint_Tentativas As Integer = pint_Contador_Tentativa_Conexao + 1
            If dbConnection.State = ADODB.ObjectStateEnum.adStateOpen Then
                dbConnection.Close()
            End If
            If Not Conectar(classPrincipal.mySqlHostName, classPrincipal.mySqlPort, classPrincipal.mySqlDataBase, classPrincipal.mySqlUserName, classPrincipal.mySqlPassWord) Then
                pint_Contador_Tentativa_Conexao = pint_Contador_Tentativa_Conexao + 1
                Return Tenta_Reconectar()
            Else
                pint_Contador_Tentativa_Conexao = lint_Tentativas
                Return True
            End If

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A separate connection with a fixed 3.51 driver and Option=3. It has no reconnect logic and
    ''' reports no error.
    ''' </summary>
    Public Shared Function ConectarBancoUpdate(ByVal dbHostname As String, ByVal dbPort As Integer, ByVal dbDatabase As String, ByVal dbUsername As String, ByVal dbPassword As String) As Boolean
        Try
            dbConnectionUpdate.Mode = ADODB.ConnectModeEnum.adModeReadWrite

            'configura o cursor do lado do server
            dbConnectionUpdate.CursorLocation = ADODB.CursorLocationEnum.adUseServer

            dbConnectionUpdate.ConnectionString = "Driver={MySQL ODBC 3.51 Driver};Server=" + dbHostname + ";Port=" & dbPort & ";Database=" + dbDatabase + ";User=" & dbUsername & "; Password=" & dbPassword & ";Option=3;"

            dbConnectionUpdate.Open()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    <DebuggerStepThrough()> _
Public Shared Function FormatErrorMessage(ByVal pMessage As String) As String
        Dim lstrResult As String

        lstrResult = ""

        For l = 1 To pMessage.Length
            If Mid(pMessage, l, 1) = "[" Then
                Do While l <= pMessage.Length AndAlso Mid(pMessage, l, 1) <> "]"
                    l += 1
                Loop
            Else
                lstrResult += Mid(pMessage, l, 1)
            End If
        Next

        Return lstrResult

    End Function

    ''' <summary>
    ''' Função utilizada para preencher uma DataGridView com base em uma consulta SQL
    ''' </summary>
    ''' <param name="strSql">Consulta SQL</param>
    ''' <param name="dgv">DataGridView que será preenchida</param>
    ''' <param name="ordemColunas">Objeto List(Of string) que contém a ordem das colunas sem os espaços</param>
    Public Shared Sub FillDataGrid_Os_Ordem(ByVal strSql As String, ByRef dgv As DataGridView, ByRef ordemColunas As List(Of String))
        Dim Recordset As New Recordset
        Dim ds As DataSet

        Try
            ds = New DataSet("Pesquisa")


            'preenche a coleção Recordset com os registros da consulta SQL
            If Consultar(strSql, Recordset) = True Then
                'limpa todas as colunas da datagridview
                If Recordset.RecordCount = 0 Then
                    ' An empty result clears the grid rather than binding a table with no rows.
                    dgv.Columns.Clear()
                    dgv.DataSource = Nothing
                Else
                    If ordemColunas.Count = 0 Then
                        'limpa todas as colunas da datagridview
                        dgv.Columns.Clear()

                        'preeche o objeto DataAdapter com o conteúdo do Recordset
                        ds.Tables.Add(classPrincipal.Convert_Record_Set_To_DataTable(Recordset))
                        ds.Tables(0).TableName = "Tabela"

                        'adiciona o dataadapter na datgridview
                        dgv.DataSource = ds
                        dgv.DataMember = "Tabela"
                    Else
                        Dim rsNew As New Recordset
                        'cria colunas no rsNew
                        If ordemColunas.Count <> Recordset.Fields.Count Then
                            Dim lstRsCol As New List(Of String)
                            For Each f As ADODB.Field In Recordset.Fields
                                lstRsCol.Add(f.Name)
                            Next
                            Dim colunasRestantes = lstRsCol.Except(ordemColunas)

                            ' AddRange changes the caller's list in place. Fields the query
                            ' returns but the list omits are appended after the listed ones, in
                            ' query order. Example: fields (id, nome, valor) with list (valor)
                            ' become (valor, id, nome), and the caller's list now holds all three.
                            ordemColunas.AddRange(colunasRestantes)
                        End If

                        For Each col As String In ordemColunas
                            ' Fields are appended before rsNew.Open because ADO accepts new fields
                            ' only on a closed recordset. Copying type, size and attributes keeps
                            ' each column matching its source.
                            rsNew.Fields.Append(col, Recordset.Fields(col).Type, Recordset.Fields(col).DefinedSize, CType(Recordset.Fields(col).Attributes, FieldAttributeEnum))
                        Next
                        If Not Recordset.EOF Then
                            'Preenche o recordset rsNew com os dados do recordset Recordset
                            Recordset.MoveFirst()
                            rsNew.Open()
                            Do While Not Recordset.EOF
                                rsNew.AddNew()
                                For Each col As String In ordemColunas
                                    rsNew.Fields(col).Value = Recordset.Fields(col).Value
                                Next
                                Recordset.MoveNext()
                            Loop

                        End If
                        ' Update saves the row started by the last AddNew.
                        rsNew.Update()

                        'limpa todas as colunas da datagridview
                        dgv.Columns.Clear()
                        'preeche o objeto DataAdapter com o conteúdo do rsnew
                        rsNew.MoveFirst()
                        ds.Tables.Add(classPrincipal.Convert_Record_Set_To_DataTable(rsNew))
                        ds.Tables(0).TableName = "Tabela"
                        'adiciona o dataadapter na datgridview
                        dgv.DataSource = ds
                        dgv.DataMember = "Tabela"

                    End If

                End If


            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Mensagem do sistema", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, MessageBoxOptions.RightAlign)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the byte array to image.
    ''' </summary>
    ''' <param name="byteArray">The byte array.</param>
    Private Shared Function ByteArrayToImage(byteArray As Byte()) As Image
        Using Stream As New MemoryStream(byteArray)
            Return Image.FromStream(Stream)
        End Using
    End Function

    ''' <summary>
    ''' Converts the Image to a byte array.
    ''' </summary>
    ''' <param name="image">The image.</param>
    Private Shared Function ImageToByteArray(image As Image) As Byte()
        Using stream As New MemoryStream()
            ' Saves in the image's own format, so the bytes keep the encoding the image was loaded
            ' from.
            image.Save(stream, image.RawFormat)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' When Consultar fails the grid keeps its current contents; Consultar has already shown the
    ''' error.
    ''' </summary>
    Public Shared Sub FillDataGrid(ByVal astrSql As String, ByRef adtgDados As DataGridView)
        Dim rs As New ADODB.Recordset
        Try
            Dim ds As New DataSet("Pesquisa")

            If Consultar(astrSql, rs) = True Then
                adtgDados.Columns.Clear()
                ds.Tables.Add(classPrincipal.Convert_Record_Set_To_DataTable(rs))
                ds.Tables(0).TableName = "Tabela"
                adtgDados.DataSource = ds
                adtgDados.DataMember = "Tabela"
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Mensagem do sistema", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, MessageBoxOptions.RightAlign)
        End Try
    End Sub
    ''' <summary>
    ''' The query must return a column named sit. It is replaced by a Bitmap column Situacao placed
    ''' first in the grid.
    ''' </summary>
    Public Shared Sub FillDataGridNovo(ByVal astrSql As String, ByRef adtgDados As DataGridView, ByRef imgList As ImageList)
        Dim rs As New ADODB.Recordset
        Try
            Dim ds As New DataSet("Pesquisa")

            If Consultar(astrSql, rs) = True Then
                adtgDados.Columns.Clear()
                ds.Tables.Add(classPrincipal.Convert_Record_Set_To_DataTable(rs))
                ds.Tables(0).TableName = "Tabela"
                ds.Tables("Tabela").Columns.Add("Situacao", GetType(Bitmap)).SetOrdinal(0)
                For Each dr As Data.DataRow In ds.Tables("Tabela").Rows
                    ' IIf evaluates both branches, so the ImageList needs at least two images even
                    ' when every row has sit = 0. A sit of 0 maps to the first image and any other
                    ' value to the second.
                    dr.Item("Situacao") = IIf(dr.Item("sit") = 0, imgList.Images(0), imgList.Images(1))
                Next
                ds.Tables("Tabela").Columns.Remove("sit")

                adtgDados.DataSource = ds
                adtgDados.DataMember = "Tabela"
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Mensagem do sistema", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, MessageBoxOptions.RightAlign)
        End Try
    End Sub

    ''' <summary>
    ''' 0 is adStateClosed and 1 is adStateOpen.
    ''' </summary>
    Public Shared Function GetEstadoConexao() As Integer
        Return dbConnection.State
    End Function

    ''' <summary>
    ''' Same pattern as ConectarBancoUpdate, on the Fatwin connection: a fixed driver, no reconnect
    ''' and no message.
    ''' </summary>
    Public Shared Function ConectarFatwin(ByVal dbHostname As String, ByVal dbPort As Integer, ByVal dbDatabase As String, ByVal dbUsername As String, ByVal dbPassword As String) As Boolean
        Try

            dbConnectionFatWin.Mode = ADODB.ConnectModeEnum.adModeReadWrite

            'configura o cursor do lado do server
            dbConnectionFatWin.CursorLocation = ADODB.CursorLocationEnum.adUseServer

            dbConnectionFatWin.ConnectionString = "Driver={MySQL ODBC 3.51 Driver};Server=" + dbHostname + ";Port=" & dbPort & ";Database=" + dbDatabase + ";User=" & dbUsername & "; Password=" & dbPassword & ";Option=3;"

            dbConnectionFatWin.Open()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function DesconectarFatwin() As Boolean
        Try
            dbConnectionFatWin.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fatwin queries never reconnect: a message containing "MySQL server has gone away"
    ''' (case-sensitive match) ends the application. Other errors are shown and logged only when
    ''' pExibirMsgErro is True.
    ''' </summary>
    Public Shared Function ConsultarFatwin(ByVal sql As String, ByRef rs As ADODB.Recordset, Optional pExibirMsgErro As Boolean = True) As Boolean
        Try
            With dbCommandFatWin
                .ActiveConnection = dbConnectionFatWin
                .CommandType = CommandTypeEnum.adCmdText
                .CommandText = sql
            End With

            With rs
                .LockType = ADODB.LockTypeEnum.adLockOptimistic
                .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .Open(dbCommandFatWin)
            End With

            Return True
        Catch ex As Exception
            If ex.Message.Contains("MySQL server has gone away") Then
                MsgBox("A conexão com o banco de dados MySQL do Fatwin foi perdida!", MsgBoxStyle.Critical)
                Application.Exit()
            Else
                If pExibirMsgErro Then
                    MsgBox("Erro ao consultar a expressão SQL, mensagem do banco de dados: " & ex.Message, MsgBoxStyle.Critical)
                    classPrincipal.GravaErro("Erro na função Consultar(" & classPrincipal.strBancoDados & "): " & ex.Message, sql)
                End If

            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ConsultarFatwin, every other error is always shown and logged here.
    ''' </summary>
    Public Shared Function ExecutarFatwin(ByVal sql) As Boolean
        Try
            dbConnectionFatWin.Execute(sql)
            Return True
        Catch ex As Exception
            If ex.Message.Contains("MySQL server has gone away") Then
                MsgBox("A conexão com o banco de dados MySQL do Fatwin foi perdida!", MsgBoxStyle.Critical)
                Application.Exit()
            Else
                MsgBox("Erro ao executar a expressão SQL, mensagem do banco de dados: " & ex.Message, MsgBoxStyle.Critical)
                classPrincipal.GravaErro("Erro na função Executar(" & classPrincipal.strBancoDados & "): " & ex.Message, sql)
            End If

            Return False
        End Try
    End Function

#Region "ORACLE"

    ''' <summary>
    ''' Método de conexão Oracle utilizando objeto ADODB.Connection com parâmetros.
    ''' </summary>
    ''' <param name="dbDriver">Driver de conexão</param>
    ''' <param name="dbService">Serviço do banco ORacle</param>
    ''' <param name="dbUsername">Nome do Usuário</param>
    ''' <param name="dbPassword">Password</param>
    Public Shared Function ConectarOracle(ByVal dbDriver As String, ByVal dbService As String, ByVal dbUsername As String, ByVal dbPassword As String) As Boolean
        ' Built for the ODBC driver case; the else branch below replaces it with an MSDAORA
        ' provider string.
        Dim lstrConnectString As String = "DRIVER={" & dbDriver & "};SERVER=" & dbService & ";UID=" & dbUsername & ";PWD=" & dbPassword & ";"

        Try
            With dbConnectionOracle
                ' The connection is closed first so it can be reopened with new settings.
                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                    .Close()
                End If


                ' An empty driver and "OraOLEDB.Oracle" both fall to the MSDAORA.1 provider below.
                ' Any other name is used as an ODBC driver with read-only mode and a client
                ' cursor.
                If dbDriver.Trim() <> "" And dbDriver.Trim() <> "OraOLEDB.Oracle" Then
                    .Mode = ADODB.ConnectModeEnum.adModeRead
                    'configura o cursor do lado do client
                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    'passa os parametros para conexão
                    .ConnectionString = lstrConnectString
                    .Errors.Clear()
                Else
                    'As outras opções de conexão no .net Mode, cursorlocation e etc, causam erro, a conexão é fechada.
                    lstrConnectString = "Provider=MSDAORA.1;Password=" & dbPassword & ";User ID=" & dbUsername & ";Data Source=" & dbService & ";PLSQLRSet=1;"
                    .ConnectionString = lstrConnectString
                End If
                .Open()
            End With

            Return True
        Catch ex As Exception
            MsgBox("Erro ao executar a expressão ooo SQL, mensagem do banco de dados: " & ex.Message, MsgBoxStyle.Critical)
            Return False

        End Try
    End Function

    Public Shared Function DesconectarOracle() As Boolean
        Try
            With dbConnectionOracle
                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                    .Close()
                End If
            End With
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function ConsultarOracle(ByVal sql As String, ByRef rs As ADODB.Recordset, Optional pExibirMsgErro As Boolean = True, Optional pRecordReadOnly As Boolean = False) As Boolean
        Try

            'Preciso testar o cursor dessa forma para evitar generate error de command text 
            'criado quando um comando return sem registro e um , ou ; no final. 
            If sql.Trim() <> "" Then
                With dbCommandOracle
                    .ActiveConnection = dbConnectionOracle
                    .CommandType = CommandTypeEnum.adCmdText
                    .CommandText = sql.Trim()
                End With

                With rs
                    ' Read-only gives a forward-only, read-only cursor. Otherwise the cursor is
                    ' static with optimistic locking, which allows moving back and updating.
                    If pRecordReadOnly Then
                        .LockType = ADODB.LockTypeEnum.adLockReadOnly
                        .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                    Else
                        .LockType = ADODB.LockTypeEnum.adLockOptimistic
                        .CursorType = ADODB.CursorTypeEnum.adOpenStatic
                    End If

                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    ' ADO keeps up to 1000 rows in local memory per fetch.
                    .CacheSize = 1000
                    .Open(dbCommandOracle)
                End With

                Return True
            End If
            ' A blank or whitespace-only statement returns False without touching rs or showing a
            ' message.
            Return False
        Catch ex As Exception
            If pExibirMsgErro Then
                MsgBox("Erro ao consultar a expressão SQL, mensagem do banco de dados: " & ex.Message, MsgBoxStyle.Critical)
            End If
            Return False
        End Try

    End Function

    Public Shared Function ExecutarOracle(ByVal sql) As Boolean
        Try
            ' No reconnect happens here: any failure is shown and the function returns False.
            dbConnectionOracle.Execute(sql)
            Return True
        Catch ex As Exception
            MsgBox("Erro ao executar a expressão SQL, mensagem do banco de dados: " & ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region
#Region "DBF"
    ''' <summary>
    ''' There is no Try here, so failures reach the caller. icnxDbf must already be open.
    ''' </summary>
    Public Shared Function ExecutarDBF(ByVal sql) As Boolean
        With icmdDbf
            .Connection = icnxDbf
            .CommandText = sql
            .ExecuteNonQuery()
        End With
        Return True
    End Function
#End Region

#Region "TRANSACTION"

    ''' <summary>
    ''' Transactions run on the shared dbConnection, so every Executar and Consultar call between
    ''' StartTransaction and Commit or Rollback belongs to them. A reconnect by Tenta_Reconectar
    ''' opens a new session, which does not carry the open transaction.
    ''' </summary>
    Public Shared Function StartTransaction() As Boolean
        Try
            ' Executar reports its own errors and returns False rather than throwing, so this
            ' Catch sees only what escapes it.
            If Not Executar("START TRANSACTION;") Then Return False

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Shared Function Commit() As Boolean
        Try
            If Not Executar("COMMIT;") Then Return False

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Shared Function Rollback()
        Try
            If Not Executar("ROLLBACK;") Then Return False

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

#End Region

#Region "EVENT_SCHEDULER"

    ''' <summary>
    ''' A failed query, an empty result or an exception all yield False.
    ''' </summary>
    Public Shared Function Get_Status_Event_Scheduler() As Boolean
        Dim _Result As Boolean = False
        Dim rs As New ADODB.Recordset

        Try

            If Consultar("SHOW VARIABLES LIKE 'EVENT_SCHEDULER'", rs) Then
                With rs
                    If .State = ADODB.ObjectStateEnum.adStateOpen Then
                        If (.RecordCount > 0) Then
                            ' SHOW VARIABLES returns a name column and a value column. Fields(1)
                            ' is the value, and NULL counts as OFF.
                            If IIf(IsDBNull(rs.Fields(1).Value), "OFF", rs.Fields(1).Value) = "ON" Then
                                _Result = True
                            Else
                                _Result = False
                            End If
                        End If
                        rs.Close()
                    End If
                End With
            End If

            Return _Result

        Catch ex As Exception
            Return False
        Finally
            rs = Nothing
        End Try

    End Function

    Public Shared Sub Set_Status_Event_Scheduler(ByVal Value As String)
        Try
            ' Single quotes are doubled so the value stays inside one literal; "ON" sends SET
            ' GLOBAL EVENT_SCHEDULER = 'ON'. The call goes straight to dbConnection, so there is
            ' no reconnect, message or log, and failures are swallowed.
            dbConnection.Execute("SET GLOBAL EVENT_SCHEDULER = '" & Replace(Value, "'", "''") & "'")
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Inicializa Dados Conexão"

    Public Shared Sub Inicializa_Dados_Conexao_Oracle()
        'Configurações ORACLE
        classPrincipal.gstrOracleDriver = classPrincipal.GetConfig("oracle.driver", "", classPrincipal.mySqlDataBase, "") 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.gstrOraclePath = classPrincipal.GetConfig("oracle.path", "", classPrincipal.mySqlDataBase, "") 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.gstrOracleTns = classPrincipal.GetConfig("oracle.tns", "", classPrincipal.mySqlDataBase, "") 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.gstrOracleUser = classPrincipal.GetConfig("oracle.user", "", classPrincipal.mySqlDataBase, "") 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.gstrOraclePass = classPrincipal.GetConfig("oracle.pass", "", classPrincipal.mySqlDataBase, "") 'relacionado aos dados do banco de dados a qual o master_config foi configurado
    End Sub

    Public Shared Sub Inicializa_Dados_Integracao(Optional pTabela_Config As String = "")

        'Integração de Bancos de Dados deve ser buscada conforme o banco que está sendo utilizado e os modulos instalados

        classPrincipal.strBD_Almox = classPrincipal.GetConfig("integracao.bd.almox", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Compras = classPrincipal.GetConfig("integracao.bd.compras", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Orcamento = classPrincipal.GetConfig("integracao.bd.orcamento", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        ' Reads the same key as strBD_Almox. The older-key fallback applied to strBD_Almox below
        ' does not reach this field.
        classPrincipal.strBD_Fornecedor = classPrincipal.GetConfig("integracao.bd.almox", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_ArquivamentoEletronico = classPrincipal.GetConfig("integracao.bd.arquivamento_eletronico", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Contab = classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_FatWin = classPrincipal.GetConfig("integracao.bd.fatwin", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Imob = classPrincipal.GetConfig("integracao.bd.imob", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_LinkCenter = classPrincipal.GetConfig("integracao.bd.linkcenter", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Socios = classPrincipal.GetConfig("integracao.bd.socios", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_FatD = classPrincipal.GetConfig("integracao.bd.fatd", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Medicao = classPrincipal.GetConfig("integracao.bd.medicao", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Veiculos = classPrincipal.GetConfig("integracao.bd.veiculos", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Vida = classPrincipal.GetConfig("integracao.bd.vida", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_PlanoContas = classPrincipal.GetConfig("integracao.bd.contabilidade.plano_contas", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        'DDA 
        classPrincipal.strBD_Dda_Selteza = classPrincipal.GetConfig("integracao.bd.dda_selteza", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Mcpse_Selteza = classPrincipal.GetConfig("integracao.bd.mcpse_selteza", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Cep_Selteza = classPrincipal.GetConfig("integracao.bd.cep_selteza", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Cbo_Selteza = classPrincipal.GetConfig("integracao.bd.cbo_selteza", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Cnae_Selteza = classPrincipal.GetConfig("integracao.bd.cnae_selteza", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Audit_Selteza = classPrincipal.GetConfig("integracao.bd.auditoria", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado

        classPrincipal.strBD_Bdgd = classPrincipal.GetConfig("integracao.bd.bdgd", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Faturamento = classPrincipal.GetConfig("integracao.bd.faturamento", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_FatTransmissao = classPrincipal.GetConfig("integracao.bd.fat_transmissao", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_FatGeracao = classPrincipal.GetConfig("integracao.bd.fat_geracao", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Falcon = classPrincipal.GetConfig("integracao.bd.falcon", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Fiscal = classPrincipal.GetConfig("integracao.bd.fiscal", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strBD_Folha = classPrincipal.GetConfig("integracao.bd.folha", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        'SELTEZA_BD_FINANCEIRO
        classPrincipal.strBD_Financeiro = classPrincipal.GetConfig("integracao.bd.financeiro", Nothing, "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        ' Each fallback runs only when the primary key came back blank after Trim. strBD_Contab
        ' tries "integracao.bd.contabilidade" first, then "integracao.bd.contabil".
        If classPrincipal.strBD_Almox.Trim = "" Then classPrincipal.strBD_Almox = classPrincipal.GetConfig("bd.integracao.almox", Nothing, "", pTabela_Config)
        If classPrincipal.strBD_Contab.Trim = "" Then classPrincipal.strBD_Contab = classPrincipal.GetConfig("integracao.bd.contabilidade", Nothing, "", pTabela_Config)
        If classPrincipal.strBD_Contab.Trim = "" Then classPrincipal.strBD_Contab = classPrincipal.GetConfig("integracao.bd.contabil", Nothing, "", pTabela_Config)
        If classPrincipal.strBD_FatWin.Trim = "" Then classPrincipal.strBD_FatWin = classPrincipal.GetConfig("bd.integracao.faturamento", Nothing, "", pTabela_Config)
        If classPrincipal.strBD_LinkCenter.Trim = "" Then classPrincipal.strBD_LinkCenter = classPrincipal.GetConfig("bd.integracao.linkcenter", Nothing, "", pTabela_Config)
        If classPrincipal.strBD_Vida.Trim = "" Then classPrincipal.strBD_Vida = classPrincipal.GetConfig("bd.integracao.vida", Nothing, "", pTabela_Config)
        If classPrincipal.strBD_PlanoContas.Trim = "" Then classPrincipal.strBD_PlanoContas = classPrincipal.GetConfig("integracao.bd.plano_contas", Nothing, "", pTabela_Config)
        If classPrincipal.strBD_Folha.Trim = "" Then classPrincipal.strBD_Folha = classPrincipal.GetConfig("bd.integracao.folha", Nothing, "", pTabela_Config)

        ' Table and column settings default to an empty string, while the database names above
        ' default to Nothing.
        classPrincipal.strTB_Material_Almox = classPrincipal.GetConfig("integracao.tb.material.almox", "", "", pTabela_Config)
        classPrincipal.strTB_Veiculo = classPrincipal.GetConfig("integracao.tb.veiculo", "", "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strTB_Imob = classPrincipal.GetConfig("integracao.tb.imob", "", "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado

        classPrincipal.strTB_Imob_Col_TUC = classPrincipal.GetConfig("integracao.tb.imob.campo.tuc", "", "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strTB_Imob_Col_Id = classPrincipal.GetConfig("integracao.tb.imob.campo.id", "", "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strTB_Imob_Col_Descricao = classPrincipal.GetConfig("integracao.tb.imob.campo.descricao", "", "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado
        classPrincipal.strTB_Imob_Criterio_Bem_Ativo = classPrincipal.GetConfig("integracao.tb.imob.criterio_bem_ativo", "", "", pTabela_Config) 'relacionado aos dados do banco de dados a qual o master_config foi configurado

    End Sub

#End Region

    ''' <summary>
    ''' Deixamos o ambiente de desenvolvimento usando DBASE para, 
    ''' no desenvolvimento, caso necessário usar outros ambientes, como SqlServer, Oracle e etc.
    ''' </summary>
    Public Shared Sub ConectarDbf()
        ' Like ExecutarDBF there is no Try: failures reach the caller.
        icnxDbf = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Application.StartupPath & ";Extended Properties=dBASE IV;")
        icmdDbf = New System.Data.OleDb.OleDbCommand
        icnxDbf.Open()
    End Sub








End Class
