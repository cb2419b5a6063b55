Imports Modulos.classPrincipal
Imports ADODB

''' <summary>
''' Loads a table into a read-only grid. All state lives in shared fields, so two loads must not run
''' at the same time.
''' </summary>
Public Class ClassDataGridView

    Private Shared idtb_Tabela As DataTable                           'Tabela para armazenar dados
    Private Shared idts_Dados As DataSet                              'Dados armazenados da tabela
    Private Shared idtr_Registros As DataRow                          'linha da tabela
    Private Shared idwg_DataGridView As DataGridView                   'dataGridview que sera carregado com os dados

    Private Shared istr_Data_Base As String = ""                            'data Bases
    Private Shared istr_Nome_Tabela As String = ""                    'nome tabela request
    Private Shared istr_Nome_Amigavel_Colunas(,) As String = Nothing  'Nome das Colunas como devem ser chamadas no DataGridView
    Private Shared istr_Nome_Colunas_Tabela() As String = Nothing       'Nome das Colunas da tabela para request
    Private Shared istr_Criterio As String = ""                       'Criterio para Filtrar Dados 
    Private Shared istr_Ordenacao As String = ""                      'Ordernacao e Cada Coluna da Consulta

    ''' <summary>
    ''' Row f of pstr_Nome_Amigavel_Colunas matches pstr_Nome_Colunas_Tabela(f). It holds the header
    ''' text at (f, 0) and an alignment code at (f, 1), so it needs at least as many rows as there
    ''' are column names. pstr_DataBase must not be Nothing, since it is trimmed.
    ''' </summary>
    Public Shared Sub Carrega_DataGriView(ByRef pDataGridView As DataGridView, _
                                          pstrNome_Tabela As String, _
                                          pstrCriterio As String, _
                                          pstr_Nome_Amigavel_Colunas(,) As String, _
                                          pstr_Nome_Colunas_Tabela() As String, _
                                          Optional pstr_DataBase As String = "", _
                                          Optional pstrOrdenacao As String = "")
        idts_Dados = New DataSet
        idtb_Tabela = New DataTable
        idwg_DataGridView = pDataGridView
        ' A blank or whitespace-only database name falls back to mySqlDataBase.
        istr_Data_Base = IIf(pstr_DataBase.Trim <> "", pstr_DataBase, mySqlDataBase)

        istr_Nome_Amigavel_Colunas = pstr_Nome_Amigavel_Colunas
        istr_Nome_Colunas_Tabela = pstr_Nome_Colunas_Tabela
        istr_Nome_Tabela = pstrNome_Tabela
        istr_Criterio = pstrCriterio
        istr_Ordenacao = pstrOrdenacao

        idts_Dados.Tables.Clear()       'limpando as tabelas 
        Inicializa_DataGridView()
        idts_Dados.Dispose()
        idtb_Tabela.Dispose()
    End Sub

    Private Shared Sub Inicializa_DataGridView()
        Dim strNome_Coluna As String = ""
        Dim strNome_Colunas_Consulta As String = ""
        Dim strSQLView As String = ""
        Dim strTipoColuna As String = ""
        Dim mysqlRs_Dados As New ADODB.Recordset
        Dim f As Integer = 0

        With idwg_DataGridView
            ' Unbinding and clearing first keeps columns from an earlier load out of the new grid.
            ' Layout stays suspended until ResumeLayout at the end.
            .DataSource = Nothing
            .Columns.Clear()
            .SuspendLayout()
        End With

        With idts_Dados
            .Tables.Clear()                              'Tabela para Dados
            .Tables.Add(idtb_Tabela)
            With .Tables(0)                                'Pegando tabela Padrão (idtb_Tabela)
                If .Columns.Count > 0 Then
                    .Columns.Clear()
                End If
                With .Columns                              'Limpando as colunas para não haver duplicidade
                    For Each strNome_Coluna In istr_Nome_Colunas_Tabela   'percorrendo as colunas para inserir ao dataset
                        ' Backticks are stripped and each name is quoted, e.g. {"id", " nome"}
                        ' gives `id`,`nome`. The DataTable column keeps the name as passed, so
                        ' names must be given without spaces or backticks for the lookups by name
                        ' below to match.
                        strNome_Colunas_Consulta = strNome_Colunas_Consulta & IIf(strNome_Colunas_Consulta.Trim <> "", ",", "") & "`" & strNome_Coluna.Replace("`", "").Trim & "`"
                        ' The declared type comes from the schema's column catalogue. Quotes and
                        ' backslashes are escaped because these values go inside string literals.
                        strTipoColuna = GetValorCampoTabela("DATA_TYPE", mySqlDataBaseEsquema & "." & mySqlDataBaseColunas, "TABLE_SCHEMA = '" & istr_Data_Base.Replace("`", "").Replace("\", "\\").Replace("'", "\'") & "' AND TABLE_NAME = '" & istr_Nome_Tabela.Replace("\", "\\").Replace("'", "\'") & "' AND COLUMN_NAME = '" & strNome_Coluna.Replace("\", "\\").Replace("'", "\'") & "'", "varchar", True, "")
                        Select Case strTipoColuna.ToString.ToLower
                            Case "char", "varchar", "text", "longtext",
                                  "mediumtext", "enum", "set", "varbinary"

                                .Add(strNome_Coluna, GetType(String))

                            Case "bigint", "decimal", "double"
                                .Add(strNome_Coluna, GetType(Double))

                            Case "int", "tinyint", "smallint", "year"
                                .Add(strNome_Coluna, GetType(Integer))

                            Case "bit"
                                .Add(strNome_Coluna, GetType(Boolean))

                            Case "date", "datetime", "timestamp", "time"
                                .Add(strNome_Coluna, GetType(Date))

                            ' Types not listed here, and columns whose type is not found, are held
                            ' as String.
                            Case Else
                                .Add(strNome_Coluna, GetType(String))

                        End Select
                    Next
                End With
            End With

            'PREENCHE O GRID VIEW
            idwg_DataGridView.DataSource = .Tables(0)
        End With

        '  Inicializando as colunas do dataGridview
        With idwg_DataGridView
            ' The grid builds its columns from the bound table, so they can be found by the same
            ' names.
            For f = LBound(istr_Nome_Colunas_Tabela) To UBound(istr_Nome_Colunas_Tabela)
                With .Columns(istr_Nome_Colunas_Tabela(f))
                    .ReadOnly = True                                              ''travando o campo para usuário não poder alterar
                    .HeaderText = istr_Nome_Amigavel_Colunas(f, 0)                 'nomes visuais para o grid de demonstração 
                    ' E aligns left, C centre and D right. Any other code keeps the default
                    ' alignment.
                    Select Case istr_Nome_Amigavel_Colunas(f, 1)
                        Case "E"
                            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                        Case "C"
                            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        Case "D"
                            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    End Select
                End With
            Next     'inicializa todas as colunas e título no 1º Tab
        End With

        ' Criterion and ordering are appended as raw SQL text, so callers must pass a complete
        ' condition and ORDER BY list.
        strSQLView = "SELECT " & strNome_Colunas_Consulta & " " & _
                             "FROM `" & istr_Data_Base.Replace("`", "") & "`.`" & istr_Nome_Tabela.Replace("`", "") & "`" & _
                             IIf(istr_Criterio.Trim <> "", "WHERE " & istr_Criterio.Trim, "") & _
                             IIf(istr_Ordenacao.Trim <> "", " ORDER BY " & istr_Ordenacao.Trim, "")

        If Consultar(strSQLView, mysqlRs_Dados, True, True) Then
            With mysqlRs_Dados
                ' A recordset that is not open leaves the grid with headers but no rows.
                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                    If .RecordCount > 0 Then

                        idts_Dados.Tables(0).BeginLoadData()

                        ' Clears any rows already in the table before loading. Each record then
                        ' gets its own new row.
                        idtr_Registros = idts_Dados.Tables(0).NewRow
                        idtr_Registros.Table.Rows.Clear()

                        Do While Not .EOF
                            idtr_Registros = idts_Dados.Tables(0).NewRow
                            For f = 0 To .Fields.Count - 1
                                ' Fields are matched to columns by name. A null value is written
                                ' as an empty string in a text column and as DBNull (an empty
                                ' cell) in a date, number or bit column.
                                idtr_Registros(mysqlRs_Dados.Fields(f).Name) = IIf(IsDBNull(mysqlRs_Dados.Fields(f).Value) AndAlso idtr_Registros.Table.Columns(mysqlRs_Dados.Fields(f).Name).DataType Is GetType(String), "", mysqlRs_Dados.Fields(f).Value)
                            Next
                            idts_Dados.Tables(0).Rows.Add(idtr_Registros)
                            ' Marks the rows as unchanged, so the table carries no pending
                            ' additions.
                            idts_Dados.AcceptChanges()
                            .MoveNext()
                        Loop
                        idts_Dados.Tables(0).EndLoadData()

                    End If
                    .Close()
                End If
            End With
        End If
        idwg_DataGridView.ResumeLayout()

    End Sub

End Class
