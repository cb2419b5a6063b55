Partial Public Class classPrincipal

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal. Nothing becomes an empty string,
    ''' so callers never get a null in the concatenated query. Backslashes are doubled before quotes
    ''' are escaped; the reverse order would double the backslash added for each quote. Example:
    ''' O'Brien\x becomes O\'Brien\\x.
    ''' </summary>
    Private Shared Function EscaparTexto(ByVal valor As String) As String
        If valor Is Nothing Then
            Return ""
        End If
        ' Backslashes go first so that the backslash added in front of each quote is not doubled
        ' again by the second Replace.
        Return valor.Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' Verifica se existe a tabela
    ''' </summary>
    ''' <param name="astrTable">Tabela narrativo</param>
    ''' <param name="astrDataBase">(Opcional) Nome do banco de dados</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks>Boolean.</remarks>
    Public Shared Function VerificaSeExisteTabela(ByVal astrTable As String, Optional ByVal astrDataBase As String = "") As Boolean
        ' Stays False unless the query succeeds, the recordset is open and at least one row comes
        ' back. Every other path, including an exception, reports the table as absent.
        Dim blnExisteTable As Boolean = False
        ' The schema defaults to mySqlDataBase when astrDataBase is blank or whitespace, and
        ' backticks are stripped from both names so `vendas` and vendas match the same schema. IIf
        ' evaluates both branches, so mySqlDataBase.Replace runs even when astrDataBase is given.
        ' DISTINCT keeps the row count at one or zero.
        Dim strSqlTabela As String = "SELECT DISTINCT" + _
        " table_name" + _
        " FROM" + _
        " information_schema.tables" + _
        " WHERE" + _
        " table_schema = '" & EscaparTexto(CStr(IIf(astrDataBase.Trim() = "", mySqlDataBase.Replace("`", ""), astrDataBase.Replace("`", "")))) & "'" + _
        " AND table_name = '" & EscaparTexto(astrTable.Replace("`", "")) & "' "

        Dim rsTabela As New ADODB.Recordset
        Try
            ' The recordset is only read when Consultar reports success. A False return skips
            ' straight to returning the default False.
            If classMySQL.Consultar(strSqlTabela, rsTabela, True, True) Then
                With rsTabela
                    If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                        If .RecordCount > 0 Then
                            blnExisteTable = True
                        End If
                    End If
                    ' The recordset is closed whether or not a row was found, but only on the
                    ' success path. The Finally block only drops the reference.
                    .Close()
                End With
            End If
            Return blnExisteTable
        Catch ex As Exception
            ' Any failure, including a closed recordset on Close, is reported as "table does not
            ' exist" instead of propagating.
            Return False
        Finally
            rsTabela = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifica se existe a coluna
    ''' </summary>
    ''' <param name="pSchema_Name">Schema narrativo</param>
    ''' <param name="pTable_Name">Tabela narrativo</param>
    ''' <param name="pColumn_Name">Coluna narrativo</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks>Boolean.</remarks>
    Public Shared Function VerificaSeExisteColuna(ByVal pSchema_Name As String, ByVal pTable_Name As String, ByVal pColumn_Name As String) As Boolean
        ' Same existence pattern as VerificaSeExisteTabela, but against the columns metadata table
        ' named by classMySQL. The schema is always passed explicitly here, with no default.
        Dim blnExisteColuna As Boolean = False
        Dim strSQLColuna As String
        ' All three identifiers have backticks removed and are escaped as literals. The metadata
        ' schema and table names come from classMySQL fields and are concatenated as they are.
        strSQLColuna = "SELECT * FROM " + classMySQL.mySqlDataBaseEsquema + "." + classMySQL.mySqlDataBaseColunas + " WHERE " + _
                            "TABLE_SCHEMA = '" + EscaparTexto(pSchema_Name.Replace("`", "")) + "' AND TABLE_NAME ='" + EscaparTexto(pTable_Name.Replace("`", "")) + "' AND COLUMN_NAME = '" + EscaparTexto(pColumn_Name.Replace("`", "")) + "'"
        Dim rsTabela As New ADODB.Recordset
        Try
            ' Any row returned means the column exists. SELECT * is used only for its row count.
            If classMySQL.Consultar(strSQLColuna, rsTabela, True, True) Then
                With rsTabela
                    If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                        If .RecordCount > 0 Then
                            blnExisteColuna = True
                        End If
                    End If
                    .Close()
                End With
            End If
            Return blnExisteColuna
        Catch ex As Exception
            ' Errors collapse to False, so callers cannot tell "column absent" from "lookup
            ' failed".
            Return False
        Finally
            rsTabela = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifica se a coluna é obrigatória
    ''' </summary>
    ''' <param name="table_name">Tabela narrativa</param>
    ''' <param name="column_name">Coluna narrativa</param>
    ''' <returns>Boolean</returns>
    Public Shared Function VerificaColunaObrigatoria(ByVal table_name As String, ByVal column_name As String) As Boolean
        ' True only when the column's IS_NULLABLE metadata is exactly "NO". A missing row, a NULL
        ' value, a failed query or an exception all give False.
        Dim main_coluna_obrigatoria As Boolean = False
        ' The schema is always mySqlDataBase here, with no optional override, unlike
        ' GetTableComment and GetColumnComment.
        Dim strSqlVerificaColunaObrigatoria As String = "SELECT `IS_NULLABLE`" + _
        " FROM " + classMySQL.mySqlDataBaseEsquema + "." + classMySQL.mySqlDataBaseColunas + _
        " WHERE `TABLE_SCHEMA` = '" + EscaparTexto(mySqlDataBase) + "'" + _
        "    AND `TABLE_NAME` = '" + EscaparTexto(table_name.Replace("`", "")) + "'" + _
        "    AND `COLUMN_NAME` = '" + EscaparTexto(column_name.Replace("`", "")) + "' "

        Dim rsColuna As New ADODB.Recordset
        Try
            If classMySQL.Consultar(strSqlVerificaColunaObrigatoria, rsColuna, True, True) Then
                With rsColuna
                    If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                        If .RecordCount > 0 Then
                            ' A NULL IS_NULLABLE is treated as "YES", so it counts as not
                            ' mandatory. Example: "NO" gives True; "YES" or NULL gives False.
                            If IIf(IsDBNull(.Fields("IS_NULLABLE").Value), "YES", .Fields("IS_NULLABLE").Value) = "NO" Then
                                main_coluna_obrigatoria = True
                            Else
                                main_coluna_obrigatoria = False
                            End If
                        End If
                        ' Close runs inside the open-state check, so a recordset that was never
                        ' opened is not closed.
                        .Close()
                    End If
                End With
            End If
            Return main_coluna_obrigatoria
        Catch ex As Exception
            Return False
        Finally
            rsColuna = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retorna o comentário de uma tabela
    ''' </summary>
    ''' <param name="table_name">Tabela narrativa</param>
    ''' <param name="schema_name">Nome do banco de dados</param>
    ''' <returns>String</returns>
    Public Shared Function GetTableComment(ByVal table_name As String, Optional ByVal schema_name As String = "") As String
        ' Returns an empty string when the table name is blank or no metadata row exists. It
        ' returns the stored comment, which may itself be empty, when a row exists. It falls back
        ' to table_name when the comment is NULL or an exception occurs.
        Dim main_table_comment As String = ""
        ' The schema defaults to mySqlDataBase when schema_name is blank. Only an explicit
        ' schema_name has its backticks stripped.
        Dim strSQLTableComment As String = "SELECT `TABLE_COMMENT`" + _
        " FROM " + _
        classMySQL.mySqlDataBaseEsquema + "." + classMySQL.mySqlDataBaseTabelas + _
        " WHERE `TABLE_SCHEMA` = '" & EscaparTexto(CStr(IIf(schema_name.Trim() <> "", schema_name.Replace("`", ""), mySqlDataBase))) & "' " & _
        "   AND `TABLE_NAME` = '" & EscaparTexto(table_name.Replace("`", "")) & "' "
        Dim rsTable As New ADODB.Recordset
        Try
            ' A blank table name skips the query entirely and yields the empty default. The SQL
            ' string was still built above.
            If (table_name.Trim() <> "") Then
                If classMySQL.Consultar(strSQLTableComment, rsTable, True, True) Then
                    With rsTable
                        If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                            If (.RecordCount > 0) Then
                                ' A NULL comment is replaced by the table name itself, so callers
                                ' get a readable label.
                                main_table_comment = IIf(IsDBNull(.Fields("TABLE_COMMENT").Value), table_name, .Fields("TABLE_COMMENT").Value)
                            End If
                            .Close()
                        End If
                    End With
                End If
            End If
            Return main_table_comment
        Catch ex As Exception
            ' On error the table name is used as the label. Callers such as
            ' VerificaResgistroChaveEstrangeira therefore still get a non-empty string.
            Return table_name
        Finally
            rsTable = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retorna o comentário de uma coluna
    ''' </summary>
    ''' <param name="table_name">Tabela narrativa</param>
    ''' <param name="column_name">Coluna narrativa</param>
    ''' <param name="schema_name">Nome do banco de dados</param>
    ''' <returns>String</returns>
    Public Shared Function GetColumnComment(ByVal table_name As String, ByVal column_name As String, Optional ByVal schema_name As String = "") As String
        ' Column counterpart of GetTableComment. It returns "" when no row matches, the stored
        ' comment when present, and column_name when the comment is NULL or an error occurs. There
        ' is no blank-name guard, so the query always runs.
        Dim main_column_comment As String = ""
        Dim strSQLColumnComment As String = "SELECT `COLUMN_COMMENT`" + _
        " FROM " + _
        classMySQL.mySqlDataBaseEsquema + "." + classMySQL.mySqlDataBaseColunas + _
        " WHERE `TABLE_SCHEMA` = '" & EscaparTexto(CStr(IIf(schema_name.Trim() <> "", schema_name.Replace("`", ""), mySqlDataBase))) & "' " & _
        "   AND `TABLE_NAME` = '" & EscaparTexto(table_name.Replace("`", "")) & "' " & _
        "   AND `COLUMN_NAME` = '" & EscaparTexto(column_name.Replace("`", "")) & "' "
        Dim rsColumn As New ADODB.Recordset
        Try
            If classMySQL.Consultar(strSQLColumnComment, rsColumn, True, True) Then
                With rsColumn
                    If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                        If (.RecordCount > 0) Then
                            ' A NULL COLUMN_COMMENT falls back to the column name.
                            main_column_comment = IIf(IsDBNull(.Fields("COLUMN_COMMENT").Value), column_name, .Fields("COLUMN_COMMENT").Value)
                        End If
                        .Close()
                    End If
                End With
            End If
            Return main_column_comment
        Catch ex As Exception
            ' Errors yield the column name, matching the NULL-comment fallback.
            Return column_name
        Finally
            rsColumn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifica se um determinado valor do código da tabela principal existe em alguma tabela de referência (uma chave estrangeira).
    ''' </summary>
    ''' <param name="aintId">Id da tabela principal</param>
    ''' <param name="astrTabela">Tabela principal</param>
    Public Shared Function VerificaResgistroChaveEstrangeira(ByVal aintId As Integer, ByVal astrTabela As String) As String
        ' Finds the first table holding a foreign-key row that points at aintId in astrTabela. It
        ' returns that table's comment label, or "" when no referencing row exists. Two recordsets
        ' are used: rsDados walks the constraints and rsColumn is reused for each constraint's
        ' column lookup.
        Dim blnExisteRegistro As Boolean = False
        Dim strConstrainName As String = ""
        Dim strTableName As String = ""
        Dim strColumnName As String = ""
        Dim strTabelaLabel As String = ""
        Dim strSqlChaveEstrangeira As String = ""
        Dim rsDados As New ADODB.Recordset
        Dim rsColumn As New ADODB.Recordset
        Try
            ' Lists every foreign-key constraint in mySqlDataBase whose referenced table is
            ' astrTabela. TABLE_NAME here is the referencing (child) table.
            strSqlChaveEstrangeira = "SELECT `CONSTRAINT_NAME`, `TABLE_NAME`" + _
            " FROM " + classMySQL.mySqlDataBaseEsquema + ".`REFERENTIAL_CONSTRAINTS` " + _
            " WHERE `CONSTRAINT_SCHEMA` = '" + EscaparTexto(mySqlDataBase) + "'" + _
            "    AND `REFERENCED_TABLE_NAME` = '" + EscaparTexto(astrTabela.Replace("`", "")) + "'"
            If classMySQL.Consultar(strSqlChaveEstrangeira, rsDados, True, True) Then
                With rsDados
                    If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                        'Result do resultado
                        If .RecordCount > 0 Then
                            ' One pass per referencing constraint. The loop ends either at EOF or
                            ' early when a referencing row is found.
                            While Not .EOF()
                                strConstrainName = IIf(IsDBNull(.Fields("CONSTRAINT_NAME").Value), "", .Fields("CONSTRAINT_NAME").Value)
                                strTableName = IIf(IsDBNull(.Fields("TABLE_NAME").Value), "", .Fields("TABLE_NAME").Value)
                                ' Looks up the child column for this constraint. Only the first
                                ' row is read, so a multi-column constraint contributes just its
                                ' first column.
                                strSqlChaveEstrangeira = "SELECT COLUMN_NAME" + _
                                " FROM " + classMySQL.mySqlDataBaseEsquema + ".`KEY_COLUMN_USAGE` " + _
                                " WHERE `CONSTRAINT_SCHEMA` = '" + EscaparTexto(mySqlDataBase) + "'" + _
                                "    AND `TABLE_NAME` = '" + EscaparTexto(strTableName) + "'" + _
                                "    AND `CONSTRAINT_NAME` = '" + EscaparTexto(strConstrainName) + "'"
                                ' rsColumn is the same object on every iteration. It is closed
                                ' after each use so the next Consultar call can open it again.
                                If classMySQL.Consultar(strSqlChaveEstrangeira, rsColumn, True, True) Then
                                    With rsColumn
                                        If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                                            'Result do resultado
                                            If .RecordCount > 0 Then
                                                strColumnName = IIf(IsDBNull(.Fields("COLUMN_NAME").Value), "", .Fields("COLUMN_NAME").Value)
                                            End If
                                            .Close()
                                        End If
                                    End With
                                End If
                                ' Asks VerificaRegistroTabela whether the child table has a row
                                ' whose FK column equals the id. Example: column cliente_id with
                                ' aintId 42 builds the condition "cliente_id = 42".
                                blnExisteRegistro = VerificaRegistroTabela(strColumnName, strTableName, strColumnName + " = " & aintId)
                                If blnExisteRegistro Then
                                    ' The label comes from GetTableComment, which falls back to
                                    ' the table name when the comment is NULL.
                                    strTabelaLabel = GetTableComment(strTableName)
                                    'Se existir registro finaliza e já retorna o findTable
                                    .MoveLast()
                                End If
                                .MoveNext()
                            End While
                        End If
                        .Close()
                    End If
                End With
            End If
            ' An empty string means no referencing row was found, or no constraint references
            ' astrTabela.
            Return strTabelaLabel
        Catch ex As Exception
            ' On error, returns whatever label was found before the failure, which is "" if none
            ' was.
            Return strTabelaLabel
        Finally
            rsColumn = Nothing
            rsDados = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retorna um vetor com todas as colunas de chave primária de uma tabela
    ''' </summary>
    ''' <param name="table_name">Tabela do banco de dados.</param>
    ''' <returns>Vetor de Colunas</returns>
    Public Shared Function GetPrimaryKeysTable(ByVal table_name As String) As String()
        ' Stays Nothing unless rows are found, so an empty result is Nothing rather than a
        ' zero-length array. Callers must test for Nothing.
        Dim main_primary_keys_table() As String = Nothing
        ' Primary-key columns are the KEY_COLUMN_USAGE rows whose constraint is named PRIMARY. A
        ' composite key yields one row per column.
        Dim strSQLPrimaryKeys As String = "SELECT `COLUMN_NAME`" + _
        " FROM " + classMySQL.mySqlDataBaseEsquema + ".`KEY_COLUMN_USAGE`" + _
        " WHERE `TABLE_SCHEMA` = '" + EscaparTexto(mySqlDataBase) + "'" + _
        "    AND `TABLE_NAME` = '" + EscaparTexto(table_name.Replace("`", "")) + "'" + _
        "    AND `CONSTRAINT_NAME` = 'PRIMARY'"
        ' Write index into the result array. It advances once per record.
        Dim i As Int32 = 0
        Dim rsPrimaryKeys As New ADODB.Recordset
        Try
            If classMySQL.Consultar(strSQLPrimaryKeys, rsPrimaryKeys, True, True) Then
                With rsPrimaryKeys
                    If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                        'Verifica os resgistro existentes
                        If .RecordCount > 0 Then
                            'Definindo o tamanho do vetor de retorno
                            ReDim main_primary_keys_table(.RecordCount - 1)
                            ' The array was sized from RecordCount, so this loop fills indexes 0
                            ' to RecordCount-1. Example: a two-column key gives an array of length
                            ' 2, in the order the recordset yields the rows.
                            While Not .EOF
                                ' A NULL column name is stored as "" so the array never holds
                                ' DBNull.
                                main_primary_keys_table(i) = IIf(IsDBNull(.Fields("COLUMN_NAME").Value), "", .Fields("COLUMN_NAME").Value)
                                i += 1
                                .MoveNext()
                            End While
                        End If
                        .Close()
                    End If
                End With
            End If
            Return main_primary_keys_table
        Catch ex As Exception
            ' Errors return Nothing, the same as "no primary key".
            Return Nothing
        Finally
            rsPrimaryKeys = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retorna um vetor com todas as colunas que tem uma restrição de unicidade
    ''' </summary>
    ''' <param name="table_name">Tabela do banco de dados.</param>
    ''' <returns>Vetor de Colunas</returns>
    Public Shared Function GetUniqueKeysTable(ByVal table_name As String) As String()
        ' Same shape as GetPrimaryKeysTable, but selects columns whose COLUMN_KEY metadata is
        ' 'UNI'. It returns Nothing when there are none or on error.
        Dim main_unique_keys_table() As String = Nothing
        Dim strSQLUniqueKeys As String = "SELECT `COLUMN_NAME`" + _
        " FROM " + classMySQL.mySqlDataBaseEsquema + "." + classMySQL.mySqlDataBaseColunas + _
        " WHERE `TABLE_SCHEMA` = '" + EscaparTexto(mySqlDataBase) + "'" + _
        "    AND `TABLE_NAME` = '" + EscaparTexto(table_name.Replace("`", "")) + "'" + _
        "    AND `COLUMN_KEY` = 'UNI'"
        Dim i As Int32 = 0
        Dim rsUniqueKeys As New ADODB.Recordset
        Try
            If classMySQL.Consultar(strSQLUniqueKeys, rsUniqueKeys, True, True) Then
                With rsUniqueKeys
                    If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                        'Verifica os resgistro existentes
                        If .RecordCount > 0 Then
                            'Definindo o tamanho do vetor de retorno
                            ReDim main_unique_keys_table(.RecordCount - 1)
                            ' Fills indexes 0 to RecordCount-1 of the array sized just above.
                            While Not .EOF
                                main_unique_keys_table(i) = IIf(IsDBNull(.Fields("COLUMN_NAME").Value), "", .Fields("COLUMN_NAME").Value)
                                i += 1
                                .MoveNext()
                            End While
                        End If
                        .Close()
                    End If
                End With
            End If
            Return main_unique_keys_table
        Catch ex As Exception
            Return Nothing
        Finally
            rsUniqueKeys = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifica se um determinado valor da chave única existe em alguma tabela.
    ''' </summary>
    ''' <param name="table_name">Tabela principal</param>
    ''' <param name="column_name">Coluna da tabela</param>
    ''' <param name="column_value">Valor da coluna a ser verificado</param>
    ''' <param name="primary_keys_and_values">(Opcional) Chave primária QUE NÃO DEVE SER CONSIDERADA para validação e seu respectivo valor ex: and Pedido != '123456'</param>
    ''' <returns>Boolean</returns>
    Public Shared Function VerificaValorUniqueKey(ByVal table_name As String, ByVal column_name As String, ByVal column_value As String _
                                                  , Optional ByVal primary_keys_and_values As String = Nothing) As Boolean
        ' True only when at least one row in table_name has column_name equal to the formatted
        ' value. Any extra filter in primary_keys_and_values is applied too, so the row being
        ' edited can be excluded.
        Dim blnExisteRegistro As Boolean = False
        Dim strSqlValor As String = ""
        Dim strSqlDados As String = ""
        Dim rsDados As New ADODB.Recordset
        Try
            'Tratando os tipos de acordo com os tipos de dados
            Select Case GetFormatoCampoDataType(GetDataTypeColumnName(table_name, column_name))
                Case "texto"
                    ' Text is trimmed, then escaped the same way as EscaparTexto, and wrapped in
                    ' quotes.
                    strSqlValor = strSqlValor & "'" & _
                     Replace(Replace(column_value.Trim(), "\", "\\"), "'", "\'") & _
                     "'"
                Case "inteiro"
                    ' Non-numeric input becomes 0, so the lookup then searches for 0 instead of
                    ' failing.
                    strSqlValor = strSqlValor & CInt(IIf(IsNumeric(column_value), column_value, 0))
                Case "decimal"
                    ' Under a culture whose decimal separator is a comma, CStr gives "1234,5".
                    ' Removing dots and then turning the comma into a dot yields "1234.5" for SQL.
                    ' Non-numeric input becomes 0.
                    strSqlValor = strSqlValor & Replace(Replace(CStr(CDec(IIf(IsNumeric(column_value), column_value, 0))), ".", ""), ",", ".")
                Case "double"
                    ' Same conversion as the decimal case, applied to a Double.
                    strSqlValor = strSqlValor & Replace(Replace(CStr(CDbl(IIf(IsNumeric(column_value), column_value, 0))), ".", ""), ",", ".")
                Case "data"
                    ' Dates are rendered as yyyy-MM-dd. Input that is not a date is replaced by a
                    ' fixed fallback date rather than rejected.
                    strSqlValor = strSqlValor & "'" & _
                     Format(CDate(IIf(IsDate(column_value), column_value, "01/01/1951")), "yyyy-MM-dd") & _
                     "'"
                Case "hora"
                    ' Only the time part is kept, as HH:mm:ss. Non-date input uses the fallback's
                    ' midnight.
                    strSqlValor = strSqlValor & "'" & _
                     Format(CDate(IIf(IsDate(column_value), column_value, "01/01/1951 00:00:00")), "HH:mm:ss") & _
                     "'"
                Case "data_hora"
                    ' The full timestamp is rendered as yyyy-MM-dd HH:mm:ss, with the same
                    ' fallback for non-date input.
                    strSqlValor = strSqlValor & "'" & _
                     Format(CDate(IIf(IsDate(column_value), column_value, "01/01/1951 00:00:00")), "yyyy-MM-dd HH:mm:ss") & _
                     "'"
                Case "ano"
                    ' Only the four-digit year is compared, as a quoted literal.
                    strSqlValor = strSqlValor & "'" & _
                     Format(CDate(IIf(IsDate(column_value), column_value, "01/01/1951 00:00:00")), "yyyy") & _
                     "'"
                Case Else
                    strSqlValor = strSqlValor & "'" & _
                     Replace(Replace(column_value.Trim(), "\", "\\"), "'", "\'") & _
                     "'"
            End Select

            ' The table and column identifiers are backtick-quoted after their own backticks are
            ' removed. The database name is prefixed from mySqlDataBase.
            strSqlDados = "SELECT *" + _
            " FROM " + mySqlDataBase + ".`" + table_name.Replace("`", "") + "`" + _
            " WHERE `" + column_name.Replace("`", "") + "` = " + strSqlValor
            If primary_keys_and_values IsNot Nothing Then
                ' Appended verbatim after the WHERE clause, so it must begin with its own
                ' connector. Example: " and Pedido != '123456'".
                strSqlDados = strSqlDados & primary_keys_and_values.ToString()
            End If

            ' Only existence matters, so at most one row is fetched.
            strSqlDados = strSqlDados & " LIMIT 0, 1"
            If classMySQL.Consultar(strSqlDados, rsDados, True, True) Then
                With rsDados
                    If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                        If .RecordCount > 0 Then
                            blnExisteRegistro = True
                        End If
                        .Close()
                    End If
                End With
            End If
            Return blnExisteRegistro
        Catch ex As Exception
            ' Errors are reported as "value not present".
            Return False
        Finally
            rsDados = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifca o tipo de uma coluna do banco de dados
    ''' </summary>
    ''' <param name="table_name">Tabela do banco de dados</param>
    ''' <param name="column_name">Coluna do banco de dados</param>
    ''' <param name="data_base">(Opcional) Contém o nome da base de dados qualificada</param>
    ''' <returns>String</returns>
    Public Shared Function GetDataTypeColumnName(ByVal table_name As String, ByVal column_name As String, Optional ByVal data_base As String = "") As String
        ' Returns the raw DATA_TYPE string, such as varchar or int. It returns "" when the column
        ' is not found, the value is NULL or an error occurs. VerificaValorUniqueKey feeds this
        ' result into GetFormatoCampoDataType.
        Dim main_type_column As String = ""
        'Se não foi declarada o nome do banco assume o padrão
        If data_base.Trim() = "" Then
            ' A blank data_base falls back to mySqlDataBase. The parameter is reassigned because
            ' it is passed ByVal, so the caller's value is unchanged.
            data_base = mySqlDataBase
        End If
        Dim strSQLTypeColumn As String = "SELECT DATA_TYPE" + _
        " FROM " + classMySQL.mySqlDataBaseEsquema + "." + classMySQL.mySqlDataBaseColunas + _
        " WHERE `TABLE_SCHEMA` = '" + EscaparTexto(data_base) + "'" + _
        "    AND `TABLE_NAME` = '" + EscaparTexto(table_name.Replace("`", "")) + "'" + _
        "    AND `COLUMN_NAME` = '" + EscaparTexto(column_name.Replace("`", "")) + "' "
        Dim rsColumn As New ADODB.Recordset
        Try
            If classMySQL.Consultar(strSQLTypeColumn, rsColumn, True, True) Then
                With rsColumn
                    If (.State = ADODB.ObjectStateEnum.adStateOpen) Then
                        If .RecordCount > 0 Then
                            ' Only the first matching row is read. A NULL type becomes "".
                            main_type_column = IIf(IsDBNull(.Fields("DATA_TYPE").Value), "", .Fields("DATA_TYPE").Value)
                        End If
                        .Close()
                    End If
                End With
            End If
            Return main_type_column
        Catch ex As Exception
            ' Failures return "", the same as a missing column. In VerificaValorUniqueKey that
            ' sends the value through the Case Else text formatting.
            Return ""
        Finally
            rsColumn = Nothing
        End Try
    End Function

End Class
