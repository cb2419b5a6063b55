' Provides shared helpers and two focus-taking strip controls. GetFormatoCampoDataType maps MySQL
' column type names to format labels. Verifica_Registro_Em_Uso lists foreign-key columns that
' reference a table and checks each one through VerificaRegistroTabela. populaComboGrid runs a
' query through classMySQL.Consultar and binds the Convert_Record_Set_To_DataTable result to a
' grid combo column. The accent helpers either drop or replace characters, and ToolStripEx and
' MenuStripEx take focus before normal message handling.
Imports System.Text.RegularExpressions
Imports ADODB

Partial Public Class classPrincipal
    Structure TipoUsuario
        Dim id As Integer
        Dim login As String
        Dim senha As String
        Dim nome As String
        Dim tipoAcesso As String
        Dim perfil_menus As Integer
        Dim id_posto_atendimento As String
        Dim ds_posto_atendimento As String
    End Structure

    ''' <summary>
    ''' The values are fixed at 0 and 1, so a stored number keeps its meaning even if the members
    ''' are reordered.
    ''' </summary>
    Public Enum TipoEndereco
        EnderecoUnidadeConsumidora = 0
        EnderecoEntregaFatura = 1
    End Enum

    Structure estrMsgForm
        ''' <summary>
        ''' Declared as Object, so it can hold a control or any other value paired with its
        ''' description.
        ''' </summary>
        Dim strCampo As Object
        Dim strDescricao As String
    End Structure
    ''' <summary>
    ''' Matches bare type names exactly, so "varchar(50)" or any unlisted name returns an empty
    ''' string. "bigint" gives "double", the same label as "double", and "bit" gives "inteiro".
    ''' </summary>
    Public Shared Function GetFormatoCampoDataType(tipo_campo As String) As String
        Dim tipoRetorno As String = ""

        Select Case tipo_campo
            Case "char", "varchar", "binary", "varbinary", "tinytext", "text", "mediumtext", "longtext", "tinyblob", "blob", "mediumblob", "longblob", "enum"
                tipoRetorno = "texto"
            Case "smallint", "mediumint", "tinyint", "int"
                tipoRetorno = "inteiro"
            Case "bigint"
                tipoRetorno = "double"
            Case "date"
                tipoRetorno = "data"
            Case "time"
                tipoRetorno = "hora"
            Case "datetime", "timestamp"
                tipoRetorno = "data_hora"
            Case "year"
                tipoRetorno = "ano"
            Case "double"
                tipoRetorno = "double"
            Case "decimal", "numeric", "float", "real"
                tipoRetorno = "decimal"
            Case "bit"
                tipoRetorno = "inteiro"
            Case "set"
                tipoRetorno = "texto"
            Case "geometry", "point", "linestring", "polygon", "multipoint", "multilinestring", "multipolygon", "geometrycollection"
                tipoRetorno = "objeto"
        End Select

        Return tipoRetorno

    End Function
    ''' <summary>
    ''' Returns True when any foreign-key column referencing pstr_Tabela in schema pstr_Base_Dados
    ''' holds pdbl_Id. Tables named in the optional list are not checked, and the search stops at
    ''' the first hit.
    ''' </summary>
    Public Shared Function Verifica_Registro_Em_Uso(ByVal pstr_Base_Dados As String, ByVal pstr_Tabela As String, ByVal pdbl_Id As Double, Optional ByVal pstr_Desconsiderar_Lista_Tabelas As String() = Nothing) As Boolean
        Dim vlog_Em_Uso As Boolean = False
        Dim vstr_Tabela As String = ""
        Dim vstr_Campo As String = ""
        Dim vstr_Lista_Tabelas As String = ""
        Dim vstr_Sentenca_SQL As String = ""
        Dim rst As New Recordset

        Try
            If pstr_Desconsiderar_Lista_Tabelas IsNot Nothing Then
                For Each tabela As String In pstr_Desconsiderar_Lista_Tabelas
                    ' Builds a quoted, comma-separated list with backslashes and single quotes
                    ' doubled for a MySQL string literal, so {"a","b'c"} becomes 'a','b''c'.
                    vstr_Lista_Tabelas = vstr_Lista_Tabelas & IIf(vstr_Lista_Tabelas.Trim <> "", ",", "") & "'" & Replace(Replace(tabela, "\", "\\"), "'", "''") & "'"
                Next
            End If
            ' Backticks are stripped from the table name, so "`cliente`" still matches the plain
            ' name cliente stored in REFERENCED_TABLE_NAME.
            vstr_Sentenca_SQL = "SELECT TABLE_NAME, COLUMN_NAME FROM " & classMySQL.mySqlDataBaseEsquema & ".KEY_COLUMN_USAGE WHERE TABLE_SCHEMA = '" & Replace(Replace(pstr_Base_Dados, "\", "\\"), "'", "''") & "' AND REFERENCED_TABLE_NAME = '" & Replace(Replace(pstr_Tabela.Replace("`", ""), "\", "\\"), "'", "''") & "'"
            If vstr_Lista_Tabelas.Trim <> "" Then
                vstr_Sentenca_SQL = vstr_Sentenca_SQL & " AND TABLE_NAME NOT IN(" & vstr_Lista_Tabelas.Replace("`", "") & ")"
            End If
            ' A failed query, like any error below, reports the record as in use, so that callers
            ' don't delete or alter a record that may be referenced.
            If Not classMySQL.Consultar(vstr_Sentenca_SQL, rst, True, True) Then
                vlog_Em_Uso = True
            Else
                With rst
                    If .State = ADODB.ObjectStateEnum.adStateOpen Then
                        If .RecordCount > 0 Then
                            Do While Not .EOF
                                ' A null name becomes an empty string instead of failing the
                                ' string assignment.
                                vstr_Tabela = IIf(IsDBNull(.Fields("TABLE_NAME").Value), "", .Fields("TABLE_NAME").Value)
                                vstr_Campo = IIf(IsDBNull(.Fields("COLUMN_NAME").Value), "", .Fields("COLUMN_NAME").Value)
                                ' The id is appended as a number, so pdbl_Id 42 on column
                                ' id_cliente gives the condition `id_cliente`=42. Names are quoted,
                                ' so a database such as empresa-2024 is read as well.
                                vlog_Em_Uso = VerificaRegistroTabela("`" & vstr_Campo & "`", "`" & pstr_Base_Dados & "`.`" & vstr_Tabela & "`", "`" & vstr_Campo & "`=" & pdbl_Id)
                                If vlog_Em_Uso Then
                                    ' MoveLast followed by the MoveNext below reaches EOF, which
                                    ' ends the loop at the first referencing table found.
                                    .MoveLast()
                                End If
                                .MoveNext()
                            Loop
                        End If
                        .Close()
                    End If
                End With
            End If
            Verifica_Registro_Em_Uso = vlog_Em_Uso
        Catch ex As Exception
            ' Any exception also reports the record as in use.
            Verifica_Registro_Em_Uso = True
        Finally
            rst = Nothing
        End Try
    End Function
    Public Shared Function Clear_Charecter_Accented(ByVal [Value] As String) As String
        Try
            ' Removes every character that is not a word character, dot, @, hyphen, backslash or
            ' percent. Since .NET \w matches Unicode letters, "João Silva!" becomes "JoãoSilva". A
            ' Nothing input throws inside Replace and yields String.Empty.
            Return Regex.Replace([Value], "[^\w\.@\-\\%]", "")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Shared Function Retira_Acentuacao(ByVal Value As String) As String
        ' chars and replaces line up position by position, so the index InStr finds in chars picks
        ' the replacement from replaces.
        Dim chars As String = "ÀÁÂÃÄÅÇÈÉÊËÌÍÎÏÒÓÔÕÖÙÚÛÜàáâãäåçèéêëìíîïòóôõöùúûü"
        Dim replaces As String = "AAAAAACEEEEIIIIOOOOOUUUUaaaaaaceeeeiiiiooooouuuu"
        Dim i As Integer
        Dim b As Integer
        ' For "Ação", positions 2 and 3 are found in chars and the result is "Acao". Unlisted
        ' characters such as ñ stay unchanged, and a Nothing value skips the loop and is returned
        ' as is.
        For i = 1 To Len(Value)
            b = InStr(1, chars, Mid(Value, i, 1))
            If b > 0 Then
                ' The Mid$ statement overwrites one character in place. Value is ByVal, so the
                ' caller's variable is untouched.
                Mid$(Value, i, 1) = Mid$(replaces, b, 1)
            End If
        Next
        Return Value
    End Function
    ''' <summary>
    ''' For ("cliente","id","nome","ativo=1") the query is SELECT id AS `Codigo`, UPPER(nome) AS
    ''' `Descricao` FROM cliente WHERE ativo=1 ORDER BY nome. Names and the condition are inserted
    ''' exactly as passed.
    ''' </summary>
    Public Shared Sub populaComboGrid(ByVal nomeCombo As DataGridViewComboBoxColumn, ByVal nomeTabela As String, ByVal nomeCampoCodigo As String, ByVal nomeCampoDescricao As String, Optional ByVal Condicao As String = "", Optional ByVal flagCodigoString As Boolean = False)
        Dim strSQL As String
        Dim rsTemp As New ADODB.Recordset

        'Consulto no banco de dados
        strSQL = "SELECT " & nomeCampoCodigo & " AS `Codigo`, UPPER(" & nomeCampoDescricao & ") AS `Descricao`"
        strSQL = strSQL & " FROM " & nomeTabela

        If Condicao.Trim <> "" Then
            strSQL = strSQL & " WHERE " & Condicao
        End If

        strSQL = strSQL & " ORDER BY " & nomeCampoDescricao

        With nomeCombo
            ' Clearing first leaves the column empty if the query fails. The member names are set
            ' in both cases so later bindings find them.
            .DataSource = Nothing
            If classMySQL.Consultar(strSQL, rsTemp, True, True) Then
                .DataSource = Convert_Record_Set_To_DataTable(rsTemp)
                ' Closed only after all rows have been copied into the DataTable.
                rsTemp.Close()
            Else
                .DataSource = Nothing
            End If
            .DisplayMember = "Descricao"
            .ValueMember = "Codigo"
        End With

    End Sub
    ''' <summary>
    ''' A Nothing recordset, or one with no fields, returns an empty table with no columns.
    ''' </summary>
    Public Shared Function Convert_Record_Set_To_DataTable(rst As Recordset) As DataTable
        'Cria uma variável do tipo DataTable 
        Dim dt As New DataTable
        Dim iLoop As Integer
        If rst IsNot Nothing Then
            ' An empty recordset yields a table with its columns and no rows. Rows are read from the
            ' current position to EOF, and the recordset is left open.
            If rst.Fields.Count > 0 Then
                'Laço para criar as colunas no Datatable 
                For iLoop = 0 To rst.Fields.Count - 1
                    ' Columns are typed Object, so each value keeps the type the provider
                    ' returned, and DBNull values are stored unchanged.
                    dt.Columns.Add(rst.Fields(iLoop).Name, GetType(Object))
                Next

                'Laço para adicionar as linhas da consulta 
                Do While Not rst.EOF
                    Dim myRow As DataRow
                    myRow = dt.NewRow
                    For iLoop = 0 To rst.Fields.Count - 1
                        myRow(iLoop) = rst.Fields(iLoop).Value
                    Next
                    dt.Rows.Add(myRow)
                    rst.MoveNext()
                Loop
            End If
        End If

        Return dt
    End Function

End Class

''' <summary>
''' The debugger steps over this class's members instead of entering them.
''' </summary>
<DebuggerStepThrough>
Public Class ToolStripEx
    Inherits ToolStrip

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ParamArray items As ToolStripItem())
        MyBase.New(items)
    End Sub

    ''' <summary>
    ''' On message 33, the strip takes focus first if it can and does not already have it. Base
    ''' handling always runs afterward.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)

        If m.Msg = 33 AndAlso CanFocus AndAlso Not Focused Then

            Focus()
        End If
        MyBase.WndProc(m)
    End Sub
End Class

<DebuggerStepThrough>
Public Class MenuStripEx
    Inherits MenuStrip

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Uses the same focus step as ToolStripEx before base handling.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)

        If m.Msg = 33 AndAlso CanFocus AndAlso Not Focused Then

            Focus()
        End If
        MyBase.WndProc(m)
    End Sub
End Class
