' Fills WinForms combo boxes from MySQL queries run through classMySQL.Consultar over ADODB
' recordsets, and reads back the selection of combos whose items are ComboBoxWELDAVIK objects. It
' also gathers form validation failures in the shared pstrMsgForm array: ValidarCampoObrigatorio
' and ValidarCampoCPF_CNPJ append entries, and MostrarCamposNaoPreenchidos must be called
' afterwards to show them and reset the array. ValidarCPF_CNPJ checks CPF and CNPJ check digits,
' and ValidarCampo turns ADODB field values into usable values with defaults for nulls. Two
' routines add rows to atendimento_comercial, each reading the sub_protocolo to use from existing
' rows before the insert.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class classPrincipal

    ''' <summary>
    ''' aintCampo picks the property returned: 0 gives Id as Int32, 1 gives Text, and any other
    ''' value gives Modo. SelectedItem must be a ComboBoxWELDAVIK; with no selection CType yields
    ''' Nothing and the member access throws NullReferenceException.
    ''' </summary>
    Public Shared Function GetValorComboBoxWELDAVIK(ByRef ObjComboBox As ComboBox,
                                               aintCampo As Integer) As Object

        If aintCampo = 0 Then
            ' Id is converted through its string form, so an Id outside the Int32 range makes
            ' Convert.ToInt32 throw OverflowException.
            Return Convert.ToInt32(CType(ObjComboBox.SelectedItem, ComboBoxWELDAVIK).Id.ToString)
        ElseIf aintCampo = 1 Then
            Return CType(ObjComboBox.SelectedItem, ComboBoxWELDAVIK).Text
        Else
            Return CType(ObjComboBox.SelectedItem, ComboBoxWELDAVIK).Modo
        End If

    End Function

    ''' <summary>
    ''' Linear scan that returns the index of the first item whose Id equals alngCodigo. An empty
    ''' list or no match also returns 0, so a missing code looks like the first item. Example: Ids
    ''' 5, 8, 8 and code 8 give 1.
    ''' </summary>
    Public Shared Function GetSelectedIndexComboBoxWELDAVIK(ByRef ObjComboBox As ComboBox,
                                                   alngCodigo As Long) As Long


        Dim lintContador As Integer = 0
        Dim lintContadorLinha As Long = 0

        For lintContador = 0 To ObjComboBox.Items.Count - 1

            If CType(ObjComboBox.Items(lintContador), ComboBoxWELDAVIK).Id = alngCodigo Then
                lintContadorLinha = lintContador
                ' Pushing the counter to Count ends the For loop after the first match, so later
                ' duplicates are ignored.
                lintContador = ObjComboBox.Items.Count
            End If
        Next

        Return lintContadorLinha

    End Function

    ''' <summary>
    ''' Clears the combo, then builds SELECT id, text FROM [db.]table [WHERE ...] [ORDER BY ...] and
    ''' adds one ComboBoxWELDAVIK per row. With the defaults and table "cidade" the query is "SELECT
    ''' id, descricao  FROM cidade ". Sql_TipoOrdenacao is used only when Sql_Campo_Ordenacao is not
    ''' blank. If the query fails, the combo stays empty.
    ''' </summary>
    Public Shared Sub CarregaTabelaComboBox(ByRef ObjComboBox As ComboBox,
                                                    Sql_Tabela As String,
                                                    Optional Sql_Coluna_Id As String = "id",
                                                    Optional Sql_Coluna_Texto As String = "descricao",
                                                    Optional Sql_Condicao As String = "",
                                                    Optional Sql_Campo_Ordenacao As String = "",
                                                    Optional Sql_TipoOrdenacao As String = "ASC",
                                                    Optional Sql_Banco_Dados As String = Nothing,
                                                    Optional ablnSelectedFirstIndex As Boolean = True)
        Dim lstrSQL As String = ""
        Dim adoRs As New ADODB.Recordset

        ObjComboBox.Items.Clear()

        ' Column names go into the SQL exactly as given and may carry backticks. The field lookups
        ' below strip the backticks, because the recordset names its fields without them.
        lstrSQL = "SELECT " & Sql_Coluna_Id & ", " & Sql_Coluna_Texto
        lstrSQL &= "  FROM " & IIf(Sql_Banco_Dados Is Nothing, "", Sql_Banco_Dados & ".") & Sql_Tabela & " "
        If Sql_Condicao.Trim <> "" Then lstrSQL = lstrSQL & " WHERE " & Sql_Condicao & " "

        If Sql_Campo_Ordenacao.Trim <> "" Then lstrSQL = lstrSQL & " ORDER BY " & Sql_Campo_Ordenacao & " " & Sql_TipoOrdenacao & " "
        If classMySQL.Consultar(lstrSQL, adoRs, True, True) Then
            With adoRs
                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                    If .RecordCount > 0 Then
                        While Not .EOF
                            ' A DBNull id becomes 0 and a DBNull text becomes "", so every row
                            ' produces an item.
                            ObjComboBox.Items.Add(New ComboBoxWELDAVIK(
                                CType(IIf(IsDBNull(.Fields(Sql_Coluna_Id.Replace("`", "")).Value), 0, .Fields(Sql_Coluna_Id.Replace("`", "")).Value), Long),
                                IIf(IsDBNull(.Fields(Sql_Coluna_Texto.Replace("`", "")).Value), "", .Fields(Sql_Coluna_Texto.Replace("`", "")).Value).ToString()))
                            .MoveNext()
                        End While

                        ' Runs only when at least one row was added. With no rows the combo keeps
                        ' the unselected state it has after Clear.
                        If ablnSelectedFirstIndex Then
                            ObjComboBox.SelectedIndex = 0
                        Else
                            ObjComboBox.SelectedIndex = -1
                        End If
                    End If
                    ' The recordset is closed only when it is open; adoRs is then released in
                    ' either case.
                    .Close()
                End If
            End With
        End If
        adoRs = Nothing
    End Sub

    ''' <summary>
    ''' Returns items such as "0001 - descricao" for active classes ordered by id. The id is
    ''' left-padded to four characters and converted to utf8 text, so for ids of up to four digits
    ''' the text order matches the numeric order. MySQL LPAD cuts longer values to four characters.
    ''' A failed query returns Nothing, while no rows returns an empty list, so callers must check
    ''' for Nothing.
    ''' </summary>
    Public Shared Function ListarClasses(pIgnorarClassesNaoSelecionaveis As Boolean) As List(Of String)
        Dim lstrSQL As String = ""
        Dim adoRs As New ADODB.Recordset

        lstrSQL = "SELECT CONVERT(LPAD(`id`, 4, '0') USING utf8) AS `id`, `descricao` "
        lstrSQL += "FROM `classe` "
        If pIgnorarClassesNaoSelecionaveis Then
            ' The flag removes a fixed list of ids from the result as well as inactive rows.
            lstrSQL += "WHERE `id` NOT IN (9100, 9102, 9104, 9106, 4000) and ativo=1 "
        Else
            lstrSQL += "where ativo=1 "
        End If
        lstrSQL += "ORDER BY `id` "

        If classMySQL.Consultar(lstrSQL, adoRs, True, True) Then
            Dim lstClasses As New List(Of String)

            If adoRs.RecordCount > 0 Then
                While Not adoRs.EOF
                    lstClasses.Add(adoRs.Fields("id").Value.ToString + " - " + adoRs.Fields("descricao").Value.ToString)
                    adoRs.MoveNext()
                End While
            End If
            adoRs.Close()

            Return lstClasses
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs the same query as ListarClasses but adds the strings directly to the combo. The combo
    ''' is cleared first, so a failed query leaves it empty.
    ''' </summary>
    Public Shared Sub CarregaComboClasse(ByRef pComboBox As System.Windows.Forms.ComboBox,
                                         pIgnorarClassesNaoSelecionaveis As Boolean)
        Dim lstrSQL As String = ""
        Dim adoRs As New ADODB.Recordset
        pComboBox.Items.Clear()

        lstrSQL = "SELECT CONVERT(LPAD(`id`, 4, '0') USING utf8) AS `id`, `descricao` "
        lstrSQL += "FROM `classe` "
        If pIgnorarClassesNaoSelecionaveis Then
            lstrSQL += "WHERE `id` NOT IN (9100, 9102, 9104, 9106, 4000) and ativo=1 "
        Else
            lstrSQL += "where ativo=1 "
        End If
        lstrSQL += "ORDER BY `id` "

        If classMySQL.Consultar(lstrSQL, adoRs, True, True) Then
            If adoRs.RecordCount > 0 Then
                While Not adoRs.EOF
                    pComboBox.Items.Add(adoRs.Fields("id").Value.ToString + " - " + adoRs.Fields("descricao").Value.ToString)
                    adoRs.MoveNext()
                End While
            End If
            adoRs.Close()
        End If
    End Sub

    ''' <summary>
    ''' Lists every tarifa_classe row with no active filter. The id is padded to five characters, so
    ''' id 12 starts its item with "00012-". The first three parts are joined with "-" and the later
    ''' ones with " - ".
    ''' </summary>
    Public Shared Sub CarregaComboClasseTarifaria(ByRef pComboBox As System.Windows.Forms.ComboBox)
        Dim lstrSQL As String = ""
        Dim adoRs As New ADODB.Recordset
        pComboBox.Items.Clear()

        lstrSQL = "SELECT CONVERT(LPAD(`id`, 5, '0') USING utf8) AS `id`, `codigo_classe`, `descricao_classe`, `codigo_sub_classe`, `descricao_sub_classe` "
        lstrSQL += "FROM `tarifa_classe` "
        lstrSQL += "ORDER BY `id` "

        If classMySQL.Consultar(lstrSQL, adoRs, True, True) Then
            If adoRs.RecordCount > 0 Then
                While Not adoRs.EOF
                    pComboBox.Items.Add(adoRs.Fields("id").Value.ToString + "-" + _
                                        adoRs.Fields("codigo_classe").Value.ToString + "-" + _
                                        adoRs.Fields("descricao_classe").Value.ToString + " - " + _
                                        adoRs.Fields("codigo_sub_classe").Value.ToString + " - " + _
                                        adoRs.Fields("descricao_sub_classe").Value.ToString)
                    adoRs.MoveNext()
                End While
            End If
            adoRs.Close()
        End If
    End Sub

    ''' <summary>
    ''' With pSomenteAtivos, WHERE `ativo` keeps only rows where MySQL evaluates the column as true.
    ''' No RecordCount check is needed because the EOF loop adds nothing for an empty result.
    ''' </summary>
    Public Shared Sub CarregaComboNacionalidade(ByRef pComboBox As System.Windows.Forms.ComboBox,
                                                Optional pSomenteAtivos As Boolean = True)
        Dim lstrSQL As String = ""
        Dim adoRs As New ADODB.Recordset
        pComboBox.Items.Clear()

        lstrSQL = "SELECT CONVERT(LPAD(`id`, 5, '0') USING utf8) AS `id`, `descricao` "
        lstrSQL += "FROM `nacionalidade` "
        If pSomenteAtivos Then lstrSQL += "WHERE `ativo` "
        lstrSQL += "ORDER BY `id` "

        If classMySQL.Consultar(lstrSQL, adoRs, True, True) Then
            While Not adoRs.EOF
                pComboBox.Items.Add(adoRs.Fields("id").Value.ToString + " - " + adoRs.Fields("descricao").Value.ToString)
                adoRs.MoveNext()
            End While
            adoRs.Close()
        End If
    End Sub

    ''' <summary>
    ''' Lists due days as two-digit text, for example 5 becomes "05". By default only active days
    ''' are loaded; pListarInativos lifts that filter.
    ''' </summary>
    Public Shared Sub CarregaVencimento(ByRef pComboBox As System.Windows.Forms.ComboBox,
                                        Optional pListarInativos As Boolean = False)
        Dim lstrSQL As String = ""
        Dim adoRs As New ADODB.Recordset
        pComboBox.Items.Clear()

        lstrSQL = "SELECT `dia_vencimento` "
        lstrSQL += "FROM `dia_vencimento` "
        If Not pListarInativos Then lstrSQL += "WHERE `ativo` "
        lstrSQL += "ORDER BY `dia_vencimento` "

        If classMySQL.Consultar(lstrSQL, adoRs, True, True) Then
            While Not adoRs.EOF
                pComboBox.Items.Add(Format(adoRs.Fields("dia_vencimento").Value, "00"))
                adoRs.MoveNext()
            End While
            adoRs.Close()

            ' Selects the day automatically only when exactly one is available; otherwise the user
            ' must pick one.
            If pComboBox.Items.Count = 1 Then pComboBox.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Sets whether the form appears in the taskbar from the "sistema.forms.showInTaskbar" setting
    ''' read through GetConfig, then brings the form to the front.
    ''' </summary>
    Public Shared Sub SetShowInTaskbar(ByRef pForm As Form)
        pForm.ShowInTaskbar = GetConfig("sistema.forms.showInTaskbar", True, "", "")
        pForm.BringToFront()
    End Sub

    ''' <summary>
    ''' pstrMsgForm always keeps one spare empty slot at its end. A failure is written into that
    ''' slot and the array then grows by one, so after n failures Length is n+1. VB's And binds
    ''' tighter than Or: the field fails when its text, after RetirarCaracter with
    ''' astrDesconsiderar, is blank, or when astrDesconsiderar is "_/" and the trimmed raw text is
    ''' shorter than 10 characters.
    ''' </summary>
    Public Shared Sub ValidarCampoObrigatorio(ByVal atxtCampo As Object,
                                              ByVal astrDescricao As String,
                                              Optional ByVal astrDesconsiderar As String = "")

        If Len(Trim(RetirarCaracter(atxtCampo.Text, astrDesconsiderar))) = 0 _
           Or Len(Trim(atxtCampo.Text)) < 10 And astrDesconsiderar = "_/" Then

            ' The control itself is stored, not its text, so MostrarCamposNaoPreenchidos can move
            ' focus to it later.
            pstrMsgForm(pstrMsgForm.Length - 1).strCampo = atxtCampo
            pstrMsgForm(pstrMsgForm.Length - 1).strDescricao = astrDescricao
            ReDim Preserve pstrMsgForm(pstrMsgForm.Length)
        End If
    End Sub

    ''' <summary>
    ''' With no declared type the result is Object. Because of the spare slot, Length &gt; 1 means
    ''' at least one failure was recorded. In that case it lists the descriptions, focuses the first
    ''' failed control, resets the array and returns False; otherwise it returns True.
    ''' </summary>
    Public Shared Function MostrarCamposNaoPreenchidos()

        Dim lstrMensagem As String = ""
        If pstrMsgForm.Length > 1 Then
            lstrMensagem = " [Problemas ao preencher o formulário] " & vbCrLf & vbCrLf & vbCrLf
            ' Drops the empty spare slot before listing. Example: two failures give Length 3, the
            ' ReDim sets the upper bound to 1 and the loop shows both descriptions.
            If pstrMsgForm(pstrMsgForm.Length - 1).strDescricao = "" Then ReDim Preserve pstrMsgForm(pstrMsgForm.Length - 2)

            For iint As Int32 = 0 To pstrMsgForm.Length - 1
                lstrMensagem = lstrMensagem & "- " & pstrMsgForm(iint).strDescricao & vbCrLf
            Next
            MsgBox(lstrMensagem, MsgBoxStyle.Exclamation, pstrSistema)
            pstrMsgForm(0).strCampo.Focus()
            ' Leaves one fresh empty element, which restores the spare-slot state expected by the
            ' Validar routines in the next round.
            ReDim pstrMsgForm(0)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' An empty field (after punctuation is removed) is not reported here; that is left to
    ''' ValidarCampoObrigatorio. A non-empty value that fails ValidarCPF_CNPJ is recorded in
    ''' pstrMsgForm the same way, with the spare-slot growth.
    ''' </summary>
    Public Shared Sub ValidarCampoCPF_CNPJ(ByVal atxtCampo As Object,
                                           ByVal astrDescricao As String,
                                           Optional ByVal astrTipoPessoa As String = "")
        If Len(Trim(RetirarCaracter(atxtCampo.Text, ".-/,"))) > 0 Then
            If Not (ValidarCPF_CNPJ(Trim(RetirarCaracter(atxtCampo.Text, ".-/,")), astrTipoPessoa)) Then
                pstrMsgForm(pstrMsgForm.Length - 1).strCampo = atxtCampo
                pstrMsgForm(pstrMsgForm.Length - 1).strDescricao = astrDescricao
                ReDim Preserve pstrMsgForm(pstrMsgForm.Length)
            End If
        End If
    End Sub

    ''' <summary>
    ''' campo is used late-bound as an ADODB Field, and Type.ToString gives the enum name such as
    ''' "adVarChar". Non-null text values pass through SetStringMySql with False, while other
    ''' non-null values are returned unchanged. A null returns retorno when it is not empty,
    ''' otherwise "" for text and timestamp types and the string "0" for all others. Any exception
    ''' returns "".
    ''' </summary>
    Public Shared Function ValidarCampo(ByRef campo As Object,
                                        Optional ByVal retorno As String = "") As Object

        Try
            If Not IsDBNull(campo.value) Then
                If campo.Type.ToString = "adChar" _
                Or campo.Type.ToString = "adLongVarChar" _
                Or campo.Type.ToString = "adVarChar" Then

                    Return SetStringMySql(campo.value, False)
                Else
                    Return campo.value
                End If
            Else
                If Not retorno = "" Then
                    Return retorno
                Else
                    If campo.Type.ToString = "adChar" _
                    Or campo.Type.ToString = "adLongVarChar" _
                    Or campo.Type.ToString = "adVarChar" _
                    Or campo.Type.ToString = "adDBTimeStamp" Then
                        Return ""
                    Else
                        Return "0"
                    End If
                End If
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' An 11-digit value is checked as a CPF when astrTipoPessoa is "F" or blank, and a 14-digit
    ''' value as a CNPJ when it is "J" or blank. Any other length, or a mismatched type, returns
    ''' False.
    ''' </summary>
    Public Shared Function ValidarCPF_CNPJ(ByVal astrCPF_CNPJ As String,
                                           Optional ByVal astrTipoPessoa As String = "") As Boolean
        Dim argValor As String = Trim(RetirarCaracter(astrCPF_CNPJ, ".-/\,"))
        Dim lintSomatoria As Integer
        Dim lintResultado As Integer
        Dim lintDigito1 As Integer
        Dim lintDigito2 As Integer
        Dim lintIndice As Integer
        Dim lintContador As Integer
        Dim lintPeso As Integer
        Dim blnEncontrouDiferenca As Boolean

        ValidarCPF_CNPJ = False
        blnEncontrouDiferenca = False
        If Len(Trim(argValor)) = 11 Then
            If UCase(Trim(astrTipoPessoa)) = "F" Or Len(Trim(astrTipoPessoa)) = 0 Then
                lintIndice = 9

                ' Makes two passes, with lintIndice 9 and then 10. Digits from lintIndice down to
                ' 1 are weighted 2, 3, 4 and so on. A remainder below 2 gives check digit 0,
                ' otherwise 11 minus the remainder. Example: for 111444777 the sum is 162, 162 Mod
                ' 11 = 8, so the tenth digit must be 3.
                Do
                    lintPeso = 2
                    lintSomatoria = 0

                    For lintContador = lintIndice To 1 Step -1
                        lintSomatoria = lintSomatoria + Val(Mid(argValor, lintContador, 1)) * lintPeso
                        lintPeso = lintPeso + 1
                    Next

                    If lintSomatoria Mod 11 < 2 Then
                        lintResultado = 0
                    Else
                        lintResultado = 11 - (lintSomatoria Mod 11)
                    End If

                    If lintResultado <> Val(Mid(argValor, lintIndice + 1, 1)) Then
                        ' A mismatch on either pass is remembered, so both check digits must match
                        ' for True.
                        blnEncontrouDiferenca = True
                    End If

                    lintIndice = lintIndice + 1
                Loop Until lintIndice > 10

                If Not blnEncontrouDiferenca Then
                    ValidarCPF_CNPJ = True
                End If
            Else
                ValidarCPF_CNPJ = False
            End If
        ElseIf Len(Trim(argValor)) = 14 Then
            If UCase(Trim(astrTipoPessoa)) = "J" Or Len(Trim(astrTipoPessoa)) = 0 Then
                ' cnpj
                lintContador = 5
                ' Makes two passes: lintContador 5 sums the first 12 digits and 6 sums the first
                ' 13. Weights start at lintContador, go down to 2 and then wrap to 9. Example:
                ' 112223330001 with weights 5,4,3,2,9,8,7,6,5,4,3,2 sums to 102, 102 Mod 11 = 3,
                ' so digit 13 must be 8.
                Do
                    lintSomatoria = 0
                    lintPeso = lintContador

                    For i As Integer = 1 To lintContador + 7 Step 1
                        lintSomatoria = lintSomatoria + (Val(Mid$(argValor, i, 1)) * lintPeso)
                        lintPeso = IIf(lintPeso > 2, lintPeso - 1, 9)
                    Next i

                    lintSomatoria = lintSomatoria Mod 11

                    If lintContador = 5 Then _
                        lintDigito1 = _
                          IIf(lintSomatoria > 1, 11 - lintSomatoria, 0)

                    If lintContador = 6 Then _
                       lintDigito2 = _
                          IIf(lintSomatoria > 1, 11 - lintSomatoria, 0)

                    lintContador = lintContador + 1
                Loop While lintContador <= 6

                If lintDigito1 = Val(Mid$(argValor, 13, 1)) And
                    lintDigito2 = Val(Mid$(argValor, 14, 1)) Then
                    ValidarCPF_CNPJ = True
                End If
            Else
                ValidarCPF_CNPJ = False
            End If
        End If
    End Function

    ''' <summary>
    ''' The next sub_protocolo for Id_Protocolo is max + 1, or 1 when the protocolo has no rows yet.
    ''' Any exception is shown in a message box and the function returns False.
    ''' </summary>
    Public Shared Function Inserir_Registro_Atendimento_Comercial(ByVal Id_Protocolo As Double,
                                                                  ByVal Id_Class_Comercial As String,
                                                                  ByVal Evento As String,
                                                                  Optional ByRef Id_Sub_Protocolo As Integer = 0,
                                                                  Optional ByVal Id_Consumidor As Double = 0,
                                                                  Optional ByVal Nome_Consumidor As String = "",
                                                                  Optional ByVal Id_Uc As Double = 0,
                                                                  Optional ByVal Nome_Uc As String = "",
                                                                  Optional ByVal Id_Reclamante As Double = 0,
                                                                  Optional ByVal Nome_Reclamante As String = "",
                                                                  Optional ByVal Observacao As String = "",
                                                                  Optional ByVal Tipo_Atendimento As String = "",
                                                                  Optional ByVal Id_Posto_Atendimento As Integer = 1,
                                                                  Optional ByVal Ds_Posto_Atendimento As String = "Padrão") As Boolean
        Dim Sql As String = String.Empty
        Dim Id_sub As Integer = 0

        Try
            Id_sub = GetValorCampoTabela("IFNULL(MAX(`sub_protocolo`), 0) + 1", strBD_LinkCenter & ".`atendimento_comercial`", "`protocolo` = " & Id_Protocolo, 1, True, "")
            ' The ByRef value is set before the insert runs, so the caller receives the number
            ' even when the insert then fails.
            Id_Sub_Protocolo = Id_sub
            ' Ids that are zero or negative are stored as SQL NULL. data_hora comes from the
            ' server's CURRENT_TIMESTAMP, and the table is qualified with strBD_LinkCenter.
            Sql = " INSERT INTO " & strBD_LinkCenter & ".`atendimento_comercial` " &
            "SET " &
            "  `protocolo` = " & Id_Protocolo & ", " &
            "`sub_protocolo` = " & Id_sub & ", " &
            "`codigo_classificacao_comercial` = '" & SetStringMySql(Id_Class_Comercial, True) & "', " &
            "`data_hora` = CURRENT_TIMESTAMP(), " &
            "`evento` = '" & SetStringMySql(Evento, True) & "', " &
            "`tipo_atendimento` = '" & SetStringMySql(Tipo_Atendimento, True) & "', " &
            "`id_consumidor` = " & IIf(Id_Consumidor > 0, Id_Consumidor, "NULL") & ", " &
            "`nome_consumidor` = '" & SetStringMySql(Nome_Consumidor, True) & "'" &
            ", `id_uc` = " & IIf(Id_Uc > 0, Id_Uc, "NULL") &
            ", `nome_uc` = '" & SetStringMySql(Nome_Uc, True) & "'" &
            ", `id_reclamante` = " & IIf(Id_Reclamante > 0, Id_Reclamante, "NULL") &
            ", `nome_reclamante` = '" & SetStringMySql(Nome_Reclamante, True) & "'" &
            ", `observacao` = '" & SetStringMySql(Observacao, True) & "'" &
            ", `id_posto_atendimento` = " & Id_Posto_Atendimento &
            ", `ds_posto_atendimento` = '" & SetStringMySql(Ds_Posto_Atendimento, True) & "'"

            ' Runs directly on classMySQL.dbConnection, so a failure raises an exception that is
            ' handled by the Catch below.
            classMySQL.dbConnection.Execute(Sql)

            Inserir_Registro_Atendimento_Comercial = True
        Catch ex As Exception
            MessageBox.Show("Ocorreu um erro ao inserir registro de atendimento!" & vbNewLine & ex.Message,
                            strTituloMensagem, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Inserir_Registro_Atendimento_Comercial = False
        End Try

    End Function

    ''' <summary>
    ''' The protocolo is quoted as text. Unlike Inserir_Registro_Atendimento_Comercial, this routine
    ''' writes ids as given (0 included), takes data_hora from BuscaDataHoraAtual, records
    ''' usuario.id, and reports failure only through a MsgBox because it is a Sub.
    ''' </summary>
    Public Shared Sub InserirRegistro(ByVal pProtocolo As String,
                                      ByVal pCodigoClassificaoComercial As String,
                                      ByVal pEvento As String,
                                      Optional ByRef id_sub As Integer = 0,
                                      Optional ByVal pIdConsumidor As Integer = 0,
                                      Optional ByVal pNomeConsumidor As String = "",
                                      Optional ByVal pIdUc As Integer = 0,
                                      Optional ByVal pNomeUc As String = "",
                                      Optional ByVal pIdReclamante As Integer = 0,
                                      Optional ByVal pNomeReclamante As String = "",
                                      Optional ByVal pstrObservacao As String = "")

        Dim lintIdSub As Integer = 0
        Dim lstrProtocolo As String = "'" & SetStringMySql(pProtocolo, True) & "'"

        ' An "F" event reuses the highest sub_protocolo that has no "F" row yet, so it attaches to
        ' the newest open sub. Example: rows (1,A), (1,F) and (2,A) give 2. Any other event opens
        ' a new sub with max + 1.
        If pEvento = "F" Then
            lintIdSub = GetValorCampoTabela("MAX(`sub_protocolo`)", _
                                            "`atendimento_comercial`", _
                                            "`protocolo` = " & lstrProtocolo & _
                                            String.Format(" AND `sub_protocolo` NOT IN (SELECT `sub_protocolo` FROM `atendimento_comercial` WHERE `protocolo` = {0} AND EVENTO = 'F') ", lstrProtocolo), _
                                            1, True, "")
        Else
            lintIdSub = GetValorCampoTabela("MAX(`sub_protocolo`) + 1 ", _
                                            "`atendimento_comercial`", _
                                            "`protocolo` = " & lstrProtocolo, 1, True, "")
        End If
        id_sub = lintIdSub

        Dim iSql As String = ""
        iSql = "INSERT INTO `atendimento_comercial` SET "

        iSql = iSql & "`protocolo` = " & lstrProtocolo & ", "
        iSql = iSql & "`sub_protocolo` = " & lintIdSub & ", "
        iSql = iSql & "`codigo_classificacao_comercial` = '" & SetStringMySql(pCodigoClassificaoComercial, True) & "', "
        ' The date and time come from BuscaDataHoraAtual, formatted in the MySQL literal form
        ' yyyy-MM-dd HH:mm:ss.
        iSql = iSql & "`data_hora` = '" & Format(BuscaDataHoraAtual(), "yyyy-MM-dd HH:mm:ss") & "' , "
        iSql = iSql & "`evento` = '" & SetStringMySql(pEvento, True) & "', "
        iSql = iSql & "`id_consumidor` = " & pIdConsumidor & ", "
        iSql = iSql & "`nome_consumidor` = '" & SetStringMySql(pNomeConsumidor, True) & "', "
        iSql = iSql & "`id_uc` = " & pIdUc & ", "
        iSql = iSql & "`nome_uc` = '" & SetStringMySql(pNomeUc, True) & "', "
        iSql = iSql & "`id_reclamante` = " & pIdReclamante & ", "
        iSql = iSql & "`nome_reclamante` = '" & SetStringMySql(pNomeReclamante, True) & "', "
        iSql = iSql & "`id_usuario` = " & usuario.id & " "

        ' The observacao column is left out of the insert when the text is blank.
        If Not pstrObservacao.Trim = "" Then
            iSql = iSql & ", `observacao` = '" & SetStringMySql(pstrObservacao, True) & "' "
        End If

        ' On failure the message is shown and the Sub exits, but id_sub already holds the computed
        ' number.
        If Not classMySQL.Executar(iSql, True, True, 0) Then
            MsgBox("Ocorreu um erro ao inserir registro de atendimento!", MsgBoxStyle.Critical)
            Exit Sub
        End If
    End Sub

End Class
