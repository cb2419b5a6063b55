Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.DBNull

Partial Public Class classPrincipal
    ''' <summary>
    ''' SendMessage is the Win32 call that delivers a message to a window and waits for its result;
    ''' handles and parameters are passed as raw IntPtr values.
    ''' </summary>
    Public Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal wMsg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    ''' <summary>
    ''' SetWindowTheme applies or removes a visual style on one window handle; CharSet.Unicode makes
    ''' both string arguments go across as UTF-16.
    ''' </summary>
    <DllImport("uxtheme.dll", EntryPoint:="SetWindowTheme", CharSet:=CharSet.Unicode)>
    Public Shared Function SetWindowTheme(ByVal hWnd As System.IntPtr, ByVal textSubAppName As System.String, ByVal textSubIdList As System.String) As Integer
    End Function

    ''' <summary>
    ''' Starts as a one-element array with index 0 as its only slot.
    ''' </summary>
    Public Shared pstrMsgForm(0 To 0) As estrMsgForm
    ''' <summary>
    ''' The logging routines below (GravarNovoRastreamento, GravaRastreamento, GravaErro and
    ''' GravaErroGeral) all read usuario.id and usuario.login, so this must be filled in before any
    ''' of them runs.
    ''' </summary>
    Public Shared usuario As TipoUsuario
    Public Shared intIdSistema As Integer 'Código do sistema
    Public Shared strRegional As String 'Código (Letras) da Regional
    Public Shared intRegional As Integer 'Código (numeral) da Regional
    Public Shared intNegocio As Integer 'Negócio
    Public Shared DataAtiva As Date
    Public Shared senha_admin As String = "<ADMIN_PASSWORD>"

    ''' <summary>
    ''' Shared field initializers run once, when the class is first used, so this holds the
    ''' four-digit year of that moment between "nss" and "*", and it does not change while the
    ''' program keeps running.
    ''' </summary>
    Public Shared senha_nss As String = "nss" & Now.Year & "*"
    Public Shared pstrSistema As String = "Mensagem do Sistema"
    Public Shared strPrefixoTabelas As String = ""
    Public Shared strNomeSistema As String = ""
    Public Shared strTituloMensagem As String = "Mensagem do Sistema"

    ''' <summary>
    ''' intIdEmpresa and strRazaoSocial are copied into every error report that GravaErro sends to
    ''' the support database.
    ''' </summary>
    Public Shared intIdEmpresa As Integer = 0
    Public Shared strNomeEmpresa As String = ""
    Public Shared strRazaoSocial As String = ""
    Public Shared strTelefoneEmpresa As String = ""
    Public Shared strSiglaEmpresa As String = ""
    Public Shared strDDDPadrao As String = ""
    Public Shared strEmpresaCidade As String = ""
    Public Shared strEmpresaUf As String = ""

    Public Shared cooperativa As Boolean = False
    Public Shared cooperativa_localvotacao As Boolean = False
    Public Shared strBancoDados As String = ""
    Public Shared mySqlHostName As String = ""
    ''' <summary>
    ''' GetConfig and SetConfig fall back to mySqlDataBase as the schema whenever their Schema_Name
    ''' argument is blank.
    ''' </summary>
    Public Shared mySqlDataBase As String = ""
    Public Shared mySqlUserName As String = ""
    Public Shared mySqlPassWord As String = ""
    Public Shared mySqlPort As String = ""

    Public Shared gstrOracleDriver As String = ""
    Public Shared gstrOraclePath As String = ""
    Public Shared gstrOracleTns As String = ""
    Public Shared gstrOracleUser As String = ""
    Public Shared gstrOraclePass As String = ""

    Public Shared strBD_Almox As String = ""
    Public Shared strBD_Compras As String = ""
    Public Shared strBD_Orcamento As String = ""
    Public Shared strBD_ArquivamentoEletronico As String = ""
    Public Shared strBD_Contab As String = ""
    Public Shared strBD_Fiscal As String = ""
    Public Shared strBD_FatWin As String = ""
    Public Shared strBD_Imob As String = ""
    Public Shared strBD_LinkCenter As String = ""
    Public Shared strBD_Socios As String = ""
    Public Shared strBD_FatD As String = ""
    Public Shared strBD_Medicao As String = ""
    Public Shared strBD_Veiculos As String = ""
    Public Shared strBD_Vida As String = ""
    Public Shared strBD_Fornecedor As String = ""
    Public Shared strBD_PlanoContas As String = ""
    Public Shared strBD_Dda_Selteza As String = ""
    Public Shared strBD_Mcpse_Selteza As String = ""
    Public Shared strBD_Cep_Selteza As String = ""
    Public Shared strBD_Cbo_Selteza As String = ""
    Public Shared strBD_Cnae_Selteza As String = ""
    Public Shared strBD_Audit_Selteza As String = ""

    Public Shared strBD_Bdgd As String = ""
    Public Shared strBD_Faturamento As String = ""
    Public Shared strBD_FatTransmissao As String = ""
    Public Shared strBD_FatGeracao As String = ""
    Public Shared strBD_Falcon As String = ""
    Public Shared strBD_Folha As String = ""
    Public Shared strBD_Financeiro As String = ""

    Public Shared strTB_Material_Almox As String = ""
    Public Shared strTB_Veiculo As String = ""
    Public Shared strTB_Imob As String = ""
    Public Shared strTB_Imob_Col_TUC As String = ""
    Public Shared strTB_Imob_Col_Id As String = ""
    Public Shared strTB_Imob_Col_Descricao As String = ""
    Public Shared strTB_Imob_Criterio_Bem_Ativo As String = ""

    Public Shared cooperativa_matricula As Boolean = False
    Public Shared conexao_perdida As Boolean = False

    Public Shared istrOracleHome As String = ""
    Public Shared istrTNSNAMESORACaminho As String = ""

#Region "Configurações de Sistema"
    ''' <summary>
    ''' Reads one named setting and converts its stored text according to the row's tipo column.
    ''' Return_Default, or "" when it is omitted, comes back if no row exists, if the query fails,
    ''' or if anything throws, conversion errors included.
    ''' </summary>
    Public Shared Function GetConfig(ByVal Parameter As String, Optional Return_Default As Object = Nothing, Optional Schema_Name As String = "", Optional Table_Name_Config As String = "") As Object
        Dim value = IIf(Return_Default IsNot Nothing, Return_Default, "")
        Dim rstConfig As New ADODB.Recordset
        Try
            ' A blank schema becomes mySqlDataBase and a blank table becomes configuracoes, so
            ' callers normally pass only the setting name.
            If Schema_Name.Trim.Length = 0 Then
                Schema_Name = classPrincipal.mySqlDataBase
            End If

            If Table_Name_Config.Trim.Length = 0 Then
                Table_Name_Config = "configuracoes"
            End If

            Dim sql As String
            ' Backticks are stripped from the schema and table names because they delimit those
            ' identifiers. The setting name goes through EscaparSql before it is placed inside
            ' single quotes.
            sql = "SELECT `tipo`, `valor` FROM `" & Schema_Name.Replace("`", "") & "`.`" & Table_Name_Config.Replace("`", "") & "` " _
                & "WHERE `nome` = '" & EscaparSql(Parameter) & "' "

            If classMySQL.Consultar(sql, rstConfig, True, True) Then
                With rstConfig
                    If .State = ADODB.ObjectStateEnum.adStateOpen Then
                        ' With no matching row, value keeps the fallback set above, and the
                        ' recordset is still closed.
                        If .RecordCount > 0 Then
                            ' A null tipo is handled as "string". Lower-casing makes the match
                            ' ignore case, so "Número Inteiro" selects the first Case.
                            Dim tipo As String = IIf(IsDBNull(.Fields("tipo").Value), "string", .Fields("tipo").Value).ToString.ToLower
                            Select Case tipo
                                Case "número inteiro"
                                    ' A null valor becomes 0 and text such as "12" becomes 12.
                                    ' Text that is not an integer, "12.5" included, throws, and
                                    ' the Catch then returns the fallback.
                                    value = Convert.ToInt32(IIf(IsDBNull(.Fields("valor").Value), 0, .Fields("valor").Value))
                                Case "número real"
                                    value = Convert.ToDouble(IIf(IsDBNull(.Fields("valor").Value), 0, .Fields("valor").Value))
                                Case "boolean"
                                    ' A null valor counts as True. Otherwise only the exact text
                                    ' "True" gives True, so "true" or "1" give False.
                                    value = IIf(IIf(IsDBNull(.Fields("valor").Value), "True", .Fields("valor").Value).ToString = "True", True, False)
                                Case Else
                                    ' Any other tipo, unknown ones included, returns the raw text,
                                    ' and a null becomes "".
                                    value = IIf(IsDBNull(.Fields("valor").Value), "", .Fields("valor").Value).ToString
                            End Select
                        End If
                        .Close()
                    End If
                End With
            End If
            Return value
        Catch ex As Exception
            Return value
        Finally
            rstConfig = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts the setting when no row has this name, otherwise updates it. An update rewrites only
    ''' tipo, valor and descricao, so valor_padrao and acesso keep what was stored at insert time.
    ''' Failures are shown to the user and are neither logged nor rethrown.
    ''' </summary>
    Public Shared Sub SetConfig(ByVal Parameter As String, ByVal Data_Type As String, ByVal Value As Object, Optional Value_Default As Object = "", Optional Description_Parameter As String = "", Optional ByVal Access As Integer = 0, Optional Schema_Name As String = "", Optional Table_Name_Config As String = "")
        Dim qtd_config As Double = 0
        Dim sql As String = String.Empty
        Dim rstConfig As New ADODB.Recordset
        ' Unlike GetConfig, a Nothing schema is replaced here before Trim is called on it.
        If Schema_Name Is Nothing Then
            Schema_Name = classPrincipal.mySqlDataBase
        End If

        If Schema_Name.Trim.Length = 0 Then
            Schema_Name = classPrincipal.mySqlDataBase
        End If

        If Table_Name_Config.Trim.Length = 0 Then
            Table_Name_Config = "configuracoes"
        End If

        Try
            sql = "SELECT COUNT(*) `qtde` FROM `" & Schema_Name.Replace("`", "") & "`.`" & Table_Name_Config.Replace("`", "") & "` WHERE `nome` = '" & EscaparSql(Parameter) & "' "
            If classMySQL.Consultar(sql, rstConfig, True, True) Then
                With rstConfig
                    If .State = ADODB.ObjectStateEnum.adStateOpen Then
                        If .RecordCount > 0 Then
                            ' COUNT(*) always yields one row, so qtd_config is the number of rows
                            ' with this name. Any value above zero takes the UPDATE path, which
                            ' changes every row with that name.
                            qtd_config = CDbl(IIf(IsDBNull(.Fields("qtde").Value), 0, .Fields("qtde").Value))
                            If qtd_config = 0 Then ' se não existir o parametro cria
                                ' Names and type go through EscaparSql, while the values and the
                                ' description go through SetStringMySql with False. The values are
                                ' turned into text with CStr first.
                                sql = "INSERT INTO `" & Schema_Name.Replace("`", "") & "`.`" & Table_Name_Config.Replace("`", "") & "` SET  " _
                                    & " `nome` = '" & EscaparSql(Parameter) & "', " _
                                    & "`tipo` = '" & EscaparSql(Data_Type) & "', " _
                                    & "`valor` = '" & SetStringMySql(CStr(Value), False) & "', " _
                                    & "`valor_padrao` = '" & SetStringMySql(CStr(Value_Default), False) & "', " _
                                    & "`descricao` = '" & SetStringMySql(Description_Parameter, False) & "', " _
                                    & "`acesso` = " & Access & " "
                            Else 'atualiza o parametro
                                sql = "UPDATE `" & Schema_Name.Replace("`", "") & "`.`" & Table_Name_Config.Replace("`", "") & "` SET  " _
                                    & "`tipo` = '" & EscaparSql(Data_Type) & "', " _
                                    & "`valor` = '" & SetStringMySql(CStr(Value), False) & "', " _
                                    & "`descricao` = '" & SetStringMySql(Description_Parameter, False) & "' " _
                                    & "WHERE `nome` = '" & EscaparSql(Parameter) & "' "
                            End If
                            ' The statement runs directly on the shared connection, so any failure
                            ' falls into the Catch below and shows the message box.
                            Call classMySQL.dbConnection.Execute(sql)
                        End If
                        .Close()
                    End If
                End With
            End If
        Catch ex As Exception
            MessageBox.Show("Erro ao gravar o parâmetro!" & vbNewLine & ex.Message, strTituloMensagem, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            rstConfig = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Reads from the fixed nss.configuracao table, keyed by parametro. A missing row, a null value
    ''' and an error all return "", so an empty stored value can't be told apart from a missing one.
    ''' </summary>
    Public Shared Function GetConfigPrincipal(ByVal parametro As String) As String
        Dim valor As String = String.Empty
        Dim rstConfig As New ADODB.Recordset
        Dim sql As String

        Try
            sql = "SELECT `valor` FROM `nss`.`configuracao` " _
                & "WHERE `parametro` = '" & EscaparSql(parametro) & "' "

            If classMySQL.Consultar(sql, rstConfig, True, True) Then
                With rstConfig
                    If .State = ADODB.ObjectStateEnum.adStateOpen Then
                        If .RecordCount > 0 Then
                            valor = IIf(IsDBNull(.Fields("valor").Value), "", .Fields("valor").Value)
                        End If
                        .Close()
                    End If
                End With
            End If
            Return valor
        Catch ex As Exception
            Return String.Empty
        Finally
            rstConfig = Nothing
        End Try
    End Function

    Public Shared Sub SetConfigPrincipal(ByVal parametro As String, ByVal valor As String, Optional ByVal descricao As String = "")
        Dim sql As String
        Dim rstConfig As New ADODB.Recordset

        ' Backslashes and single quotes are both doubled, so a\b'c becomes a\\b''c and stays
        ' inside one MySQL string literal.
        valor = Replace(valor, "\", "\\")
        valor = Replace(valor, "'", "''")

        sql = "SELECT `valor` FROM `nss`.`configuracao` WHERE `parametro` = '" & EscaparSql(parametro) & "' "
        Call classMySQL.Consultar(sql, rstConfig, True, True)

        ' An existing row gets only its valor replaced. A description is written only when the row
        ' is created and only when it is not empty.
        If rstConfig.RecordCount > 0 Then
            sql = "UPDATE `nss`.`configuracao` SET "
            sql = sql & "`valor` = '" & valor & "'"
            ' No space is needed before WHERE because the closing quote already ends the literal.
            sql = sql & "WHERE `parametro` = '" & EscaparSql(parametro) & "' "
            Call classMySQL.Executar(sql, True, True, 0)
        Else
            sql = "INSERT INTO `nss`.`configuracao` SET "
            sql = sql & "`parametro` = '" & EscaparSql(parametro) & "', "
            sql = sql & "`valor` = '" & valor & "' "
            If descricao <> "" Then
                sql = sql & ", `descricao` = '" & EscaparSql(descricao) & "' "
            End If
            Call classMySQL.Executar(sql, True, True, 0)
        End If
    End Sub

#End Region

#Region "Criptografia"

    ''' <summary>
    ''' Flips the top bit of each character: codes below 128 gain 128 and codes above 128 lose 128.
    ''' "A" (65) becomes 193, and 193 goes back to 65, so calling Crypt twice restores the text. Asc
    ''' and Chr use the system ANSI code page, so results depend on it. The Mid statement replaces
    ''' characters in place, so the length never changes.
    ''' </summary>
    Public Shared Function Crypt(ByVal Texto As String) As String
        Dim ValAsc As String = ""
        Dim Tam As Integer
        Dim i As Integer

        Tam = Len(Texto)

        For i = 1 To Tam
            If Asc(Mid(Texto, i, 1)) < 128 Then
                ValAsc = Asc(Mid(Texto, i, 1)) + 128
            ElseIf Asc(Mid(Texto, i, 1)) > 128 Then
                ValAsc = Asc(Mid(Texto, i, 1)) - 128
            End If
            Mid(Texto, i, 1) = Chr(ValAsc)
        Next
        Return Texto
    End Function

#End Region

#Region "Rastreamento"
#Region "RASTREA PRO 1.0"
    'FUNÇÃO QUE GRAVA O RASTREAMENTO DA QUALQUER TABELA COM CHAVE PRIMÁRIA SIMPLES
    Public Shared Sub GravarNovoRastreamento(ByVal tabela As String, ByVal chave As String, ByVal tipo As String, ByVal banco As String)
        ' Writes one audit row to nss.rastreamento describing an insert, update or delete on
        ' tabela. The "before" image comes from the temporary copy tabela_temp made by
        ' IniciarRastreamento, so that must run before any change that is later recorded as U or
        ' D. chave is a raw WHERE condition. The Sub finishes by calling IniciarRastreamento
        ' again, so the copy matches the current rows for the next change.
        Dim sql As String = ""
        Dim rstTemp As New ADODB.Recordset
        Dim rstRastreamento As New ADODB.Recordset
        Dim insert As String = ""
        Dim alterado As Boolean = False

        ' Deleted rows no longer exist in the main table, so the description is built from the
        ' snapshot, with each field written as `name`=`value`|. For example, id 5 and nome Ana
        ' give "`id`=`5`|`nome`=`Ana`|". An empty snapshot still writes a row with an empty
        ' description.
        If tipo = "D" Then 'Verifica se é do tipo delete pra montar a string do INSERT com base não nova tabela temp
            'MONTAGEM DA QUERY COM BASE NA TABELA TEMP
            sql = "SELECT * FROM " & tabela & "_temp"
            Call classMySQL.Consultar(sql, rstTemp, True, True)
            If rstTemp.RecordCount > 0 Then
                For contador As Integer = 0 To rstTemp.Fields.Count - 1
                    insert &= "`" & rstTemp.Fields(contador).Name & "`=" & "`" & rstTemp.Fields(contador).Value.ToString & "`|"
                Next
            End If
        Else 'Se for diferente de DELETE monta a string com base na tble principal
            'MONTAGEM DA QUERY COM BASE NA TABELA PRINCIPAL
            sql = "SELECT * FROM " & tabela & " WHERE " & chave
            Call classMySQL.Consultar(sql, rstRastreamento, True, True)
            If rstRastreamento.RecordCount > 0 Then
                If tipo = "I" Then 'Caso seja INSERT monta a string
                    For contador As Integer = 0 To rstRastreamento.Fields.Count - 1
                        insert &= "`" & rstRastreamento.Fields(contador).Name & "`=" & "`" & rstRastreamento.Fields(contador).Value.ToString & "`|"
                    Next
                ElseIf tipo = "U" Then 'Caso sea UPDATE
                    sql = "SELECT * FROM " & tabela & "_temp"
                    Call classMySQL.Consultar(sql, rstTemp, True, True)
                    ' Fields are paired by position, which matches because CREATE TABLE LIKE
                    ' copies the column order, and only the first row of each recordset is
                    ' compared. A changed name appears as "`nome` de: `Ana` para: `Ana Maria`|".
                    ' DBNull.ToString gives "", so null and empty count as equal.
                    For contador As Integer = 0 To rstTemp.Fields.Count - 1 'Faz um loop pra pegar todos os campo da tabela e armazenar os valores antigos e novos comparando e armazenando na variável
                        If rstTemp.Fields(contador).Value.ToString <> rstRastreamento.Fields(contador).Value.ToString Then
                            alterado = True
                            insert &= "`" & rstRastreamento.Fields(contador).Name & "` de: `" & rstTemp.Fields(contador).Value.ToString & "` para: `" & rstRastreamento.Fields(contador).Value.ToString & "`|"
                        End If
                    Next
                    ' When nothing differs, no audit row is written and the existing snapshot is
                    ' kept.
                    If alterado = False Then
                        Exit Sub
                    End If
                End If
            Else 'Caso não tenha nenhum registro sai da sub
                Exit Sub
            End If
        End If


        ' For a qualified name the database is the text before the first dot, so "vendas.pedido"
        ' gives "vendas". An unqualified name uses the banco argument.
        Dim nomeBanco As String = ""
        If InStr(tabela, ".") <> 0 Then
            For contador2 As Integer = 1 To tabela.Length
                If Mid(tabela, contador2, 1) <> "." Then
                    nomeBanco &= Mid(tabela, contador2, 1)
                Else
                    Exit For
                End If
            Next
        Else
            nomeBanco = banco
        End If

        sql = "INSERT INTO `nss`.`rastreamento` SET "
        sql = sql & "`cod_usuario` = " & usuario.id & ", "
        sql = sql & "`login_usuario` = '" & EscaparSql(usuario.login) & "', "
        ' The description, computer name and MAC list are stored through MySQL ENCODE with one
        ' fixed key, so reading them back needs DECODE with that same key.
        sql = sql & "`descricao` = ENCODE('" & EscaparSql(insert) & "','<ENCODE_KEY>'), "
        sql &= "`data_hora` = CURRENT_TIMESTAMP(),"
        sql = sql & "`banco` = '" & nomeBanco & "',"
        sql = sql & "`tabela` = '" & tabela & "',"
        sql = sql & "`tipo` = '" & tipo & "',"
        sql = sql & "`nome_computador` = ENCODE('" & My.Computer.Name & "', '<ENCODE_KEY>'), "
        sql = sql & "`mac_address` = ENCODE('" & GetMacAddress() & "', '<ENCODE_KEY>'), "
        sql = sql & "`versao` = '" & Application.ProductVersion & "' "

        Call classMySQL.Executar(sql, True, True, 0)

        'DEFINE AS TEMPORARIAS PARA RASTREABILIDADE
        IniciarRastreamento(tabela, chave)
    End Sub
    ''' <summary>
    ''' Replaces the snapshot tabela_temp with a fresh copy of the rows that match pChave. Dropping
    ''' first lets this run again for the same table. MySQL temporary tables belong to one session,
    ''' so GravarNovoRastreamento sees the copy only on the same connection.
    ''' </summary>
    Public Shared Sub IniciarRastreamento(ByVal pTabela As String, ByVal pChave As String)

        Dim string_sql As String

        string_sql = "DROP TEMPORARY TABLE IF EXISTS " & pTabela & "_temp;"
        Call classMySQL.Executar(string_sql, True, True, 0)

        string_sql = "CREATE TEMPORARY TABLE " & pTabela & "_temp LIKE " & pTabela & ";"
        Call classMySQL.Executar(string_sql, True, True, 0)

        string_sql = "INSERT INTO " & pTabela & "_temp SELECT * FROM " & pTabela & " WHERE " & pChave & ";"
        Call classMySQL.Executar(string_sql, True, True, 0)

    End Sub
#End Region
    ''' <summary>
    ''' Writes a free-text audit entry to the rastreamento table of the connection's current schema,
    ''' not nss. This table's timestamp column is `data`, not `data_hora`.
    ''' </summary>
    Public Shared Sub GravaRastreamento(ByVal pDescricao As String)
        Dim sql As String = ""

        sql = "INSERT INTO `rastreamento` SET "
        sql &= "`data` = CURRENT_TIMESTAMP(), "
        sql = sql & "`descricao` = ENCODE('" & EscaparSql(pDescricao) & "', '<ENCODE_KEY>'), "
        sql = sql & "`cod_usuario` = " & usuario.id & ", "
        sql = sql & "`login_usuario` = '" & EscaparSql(usuario.login) & "', "
        sql = sql & "`nome_computador` = ENCODE('" & My.Computer.Name & "', '<ENCODE_KEY>'), "
        sql = sql & "`mac_address` = ENCODE('" & GetMacAddress() & "', '<ENCODE_KEY>'), "
        sql = sql & "`versao` = '" & Application.ProductVersion & "' "

        Call classMySQL.Executar(sql, True, True, 0)
    End Sub
    ''' <summary>
    ''' Joins every interface that is Up and has a non-empty hardware address, each in brackets
    ''' followed by a space, such as "[00:1A:2B:3C:4D:5E] ". Returns "" when none qualifies.
    ''' </summary>
    Public Shared Function GetMacAddress() As String
        Dim interfaces() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces
        Dim sMac As String = ""
        For Each placa As NetworkInterface In interfaces
            If placa.OperationalStatus = OperationalStatus.Up And placa.GetPhysicalAddress.ToString <> "" Then
                sMac &= "[" & FormatMacAddress(placa.GetPhysicalAddress.ToString) & "] "
            End If
        Next
        Return sMac
    End Function
    ''' <summary>
    ''' Expects the 12 hex digits from PhysicalAddress.ToString, turning "001A2B3C4D5E" into
    ''' "00:1A:2B:3C:4D:5E". Mid returns "" past the end, so 8 digits give "00:1A:2B:3C::".
    ''' </summary>
    Public Shared Function FormatMacAddress(ByVal pMacAddress As String) As String
        Return Mid(pMacAddress, 1, 2) & ":" & Mid(pMacAddress, 3, 2) & ":" & Mid(pMacAddress, 5, 2) & ":" & Mid(pMacAddress, 7, 2) & ":" & Mid(pMacAddress, 9, 2) & ":" & Mid(pMacAddress, 11, 2)
    End Function
    ''' <summary>
    ''' Does nothing while a debugger is attached. Otherwise it records the error in the local erro
    ''' table, then tries to send a second copy to a separate support database over its own
    ''' connection, and failures of that second copy are dropped.
    ''' </summary>
    Public Shared Sub GravaErro(ByVal pDescricao As String, Optional ByVal pSqlQuery As String = "")
        If Debugger.IsAttached Then Exit Sub
        Dim sql As String = ""

        sql = "INSERT INTO `erro` SET "
        sql = sql & "`cod_usuario` = " & usuario.id & ", "
        sql = sql & "`login_usuario` = '" & EscaparSql(usuario.login) & "', "
        sql = sql & "`descricao` = '" & SetStringMySql(pDescricao, False).Trim & "', "
        Try
            ' Both branches record the owner's name when the active form has one and the form's
            ' own name otherwise. Any failure while reading the forms records an empty form.
            If Form.ActiveForm IsNot Nothing Then
                If Form.ActiveForm.Name = "frmAguarde" Then
                    If Form.ActiveForm.Owner IsNot Nothing Then
                        sql = sql & "`form` = '" & Form.ActiveForm.Owner.Name & "', "
                    Else
                        sql = sql & "`form` = '" & Form.ActiveForm.Name & "', "
                    End If
                Else
                    sql = sql & "`form` = '" & If(Form.ActiveForm.Owner IsNot Nothing, Form.ActiveForm.Owner.Name, Form.ActiveForm.Name) & "', "
                End If
            Else
                sql = sql & "`form` = '', "
            End If
        Catch ex As Exception
            sql = sql & "`form` = '', "
        End Try
        sql = sql & "`sql`='" & SetStringMySql(pSqlQuery, False).Trim & "', "
        ' Uses the client clock, unlike the audit inserts, which use the server's
        ' CURRENT_TIMESTAMP.
        sql = sql & "`data` = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "', "
        sql = sql & "`nome_computador`='" & My.Computer.Name & "',"
        sql = sql & "`mac_address`='" & GetMacAddress() & "',"
        sql = sql & "`versao`='" & Application.ProductVersion & "'"
        ' A failure of this insert is shown but not logged, since logging it would call GravaErro
        ' again without end.
        Call classMySQL.Executar(sql, True, False, 0)


        ' The second statement is built as a bare SET list and is prefixed with INSERT INTO `erro`
        ' SET only when executed. It adds company, system name and driver version fields.
        Dim conexaoSuporte As ADODB.Connection


        conexaoSuporte = New ADODB.Connection
        sql = "`cod_usuario` = " & usuario.id & ", "
        sql = sql & "`login_usuario` = '" & EscaparSql(usuario.login) & "', "
        sql = sql & "`descricao` = '" & SetStringMySql(pDescricao, False).Trim & "', "
        sql = sql & "`codigo_empresa` = '" & intIdEmpresa & "', "
        sql = sql & "`nome_empresa` = '" & EscaparSql(strRazaoSocial) & "', "
        Try
            sql = sql & "`form` = '" & If(Form.ActiveForm IsNot Nothing, Form.ActiveForm.Name, "") & "', "
        Catch ex As Exception
            sql = sql & "`form` = '', "
        End Try
        sql = sql & "`sql` = '" & SetStringMySql(pSqlQuery, False).Trim & "', "
        sql = sql & "`data` = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "', "
        sql = sql & "`nome_computador` = '" & My.Computer.Name & "', "
        sql = sql & "`mac_address` = '" & GetMacAddress() & "', "
        sql = sql & "`sistema` = '" & strNomeSistema & "', "
        Try
            sql = sql & "`versao_odbc` = '" & FileVersionInfo.GetVersionInfo(CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\MySQL ODBC 3.51 Driver", "Driver", ""))).FileVersion.Replace(",", ".").Replace(" ", "") & "', "
        Catch ex As Exception
            sql = sql & "`versao_odbc` = '', "
        End Try
        sql = sql & "`versao` = '" & Application.ProductVersion & "' "
        ' The support server's user and password are the settings suporte.usuario and suporte.senha,
        ' read with no message or log, so that a failure here can't call GravaErro again.
        Dim rstSuporte As New ADODB.Recordset
        Call classMySQL.Consultar("SELECT (SELECT `valor` FROM `configuracoes` WHERE `nome` = 'suporte.usuario') AS `usuario`, (SELECT `valor` FROM `configuracoes` WHERE `nome` = 'suporte.senha') AS `senha`", rstSuporte, False, False)
        ' Each subquery yields NULL when its setting is missing, so the recordset still has
        ' exactly one row.
        Try
            With conexaoSuporte
                .Mode = ADODB.ConnectModeEnum.adModeReadWrite
                .CursorLocation = ADODB.CursorLocationEnum.adUseServer
                ' The recordset is closed only after its values are copied into the connection
                ' string. If the query left it unopened, reading Fields throws and nothing is
                ' sent.
                .ConnectionString = "Driver={MySQL ODBC 3.51 Driver};Server=errors.example;Port=3306;Database=suporte_timesheet;User=" & rstSuporte.Fields("usuario").Value & "; Password=" & rstSuporte.Fields("senha").Value & ";Option=3;"
                rstSuporte.Close()
                .Open()
                .Execute("INSERT INTO `erro` SET " & sql)
                .Close()
            End With
        Catch ex As Exception
            ' The connection is closed only if it opened, and the error is not reported anywhere.
            If conexaoSuporte.State = ADODB.ObjectStateEnum.adStateOpen Then conexaoSuporte.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Writes the same local erro row as GravaErro, but without the sql column and without the
    ''' support copy. A Nothing ActiveForm throws inside the Try and records an empty form. The
    ''' third argument to Executar is True here, where GravaErro passes False.
    ''' </summary>
    Public Shared Sub GravaErroGeral(ByVal pDescricao As String)
        If Debugger.IsAttached Then Exit Sub
        Dim sql As String = ""

        sql = "INSERT INTO `erro` SET "
        sql = sql & "`cod_usuario` = " & usuario.id & ", "
        sql = sql & "`login_usuario` = '" & EscaparSql(usuario.login) & "', "
        sql = sql & "`descricao` = '" & SetStringMySql(pDescricao, False).Trim & "', "
        Try
            If Form.ActiveForm.Name = "frmAguarde" Then
                If Form.ActiveForm.Owner IsNot Nothing Then
                    sql = sql & "`form` = '" & Form.ActiveForm.Owner.Name & "', "
                Else
                    sql = sql & "`form` = '" & Form.ActiveForm.Name & "', "
                End If
            Else
                sql = sql & "`form` = '" & If(Form.ActiveForm.Owner IsNot Nothing, Form.ActiveForm.Owner.Name, Form.ActiveForm.Name) & "', "
            End If
        Catch ex As Exception
            sql = sql & "`form` = '', "
        End Try
        sql = sql & "`data` = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "', "
        sql = sql & "`nome_computador`='" & My.Computer.Name & "',"
        sql = sql & "`mac_address`='" & GetMacAddress() & "', "
        sql = sql & "`versao`='" & Application.ProductVersion & "'"
        Call classMySQL.Executar(sql, True, True, 0)
    End Sub
#End Region

End Class
