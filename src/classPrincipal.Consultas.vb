' Shared helpers for a Windows Forms program, grouped into a few jobs. Centena, Dezena and Unidade
' spell numbers in Portuguese words, and RemoveSpecialChar strips accents. Most lookups build SQL
' text and run it through classMySQL.Consultar into an ADODB.Recordset, then return a value, a
' recordset, or fill a combo box. Registry probes find database drivers, the Oracle home and the
' TNSNAMES.ORA path. GetOracleHome and GetTNSNAMESORACaminho store their results in istrOracleHome
' and istrTNSNAMESORACaminho, and LoadTNSNames reads the second, so it calls GetTNSNAMESORACaminho
' first when that field is empty.
Imports ADODB

Imports System.Security.Permissions
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Drawing
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms

Partial Public Class classPrincipal

    ''' <summary>
    ''' Spells a two-character number in capitalised Portuguese words. A leading '1' picks a fixed
    ''' teen word. Otherwise the tens word is followed by "e " and the unit word, or its trailing
    ''' space is cut when the unit is zero. Traced: "25" gives "Vinte ", then "Vinte e ", then
    ''' "Vinte e Cinco". "30" gives "Trinta". "07" has no tens word and no "e", so it is just
    ''' "Sete".
    ''' </summary>
    Public Shared Function Dezena(ByVal TxtDezena)
 
        Dim ValorUni As Integer

        Dim Ext As String = ""
       
        If Val(Left(TxtDezena, 1)) = 1 Then
            Select Case Val(TxtDezena)
                Case 10 : Ext = "Dez"
                Case 11 : Ext = "Onze"
                Case 12 : Ext = "Doze"
                Case 13 : Ext = "Treze"
                Case 14 : Ext = "Quatorze"
                Case 15 : Ext = "Quinze"
                Case 16 : Ext = "Dezesseis"
                Case 17 : Ext = "Dezessete"
                Case 18 : Ext = "Dezoito"
                Case 19 : Ext = "Dezenove"
                Case Else : Ext = ""
            End Select
            '-- Transformam o n£mero em Extenso
        Else
            Select Case Val(Left(TxtDezena, 1))
                Case 2 : Ext = "Vinte "
                Case 3 : Ext = "Trinta "
                Case 4 : Ext = "Quarenta "
                Case 5 : Ext = "Cinquenta "
                Case 6 : Ext = "Sessenta "
                Case 7 : Ext = "Setenta "
                Case 8 : Ext = "Oitenta "
                Case 9 : Ext = "Noventa "
                Case Else : Ext = ""
            End Select
            '-- Transformam o n£mero em Extenso
            ValorUni = Val(Right(TxtDezena, 1))
            ' A zero tens digit wrote nothing above, so no "e" is added and Left is never called
            ' on an empty Ext, which would ask for a negative length.
            If Val(Left(TxtDezena, 1)) <> 0 Then
                If ValorUni <> 0 Then
                    Ext = Ext & "e "
                Else
                    Ext = Left(Ext, Len(Ext) - 1)
                End If
            End If

            Ext = Ext & Unidade(Right(TxtDezena, 1))

        End If


        Return Ext

    End Function
    ''' <summary>
    ''' Spells a number of up to three characters by peeling off the hundreds and handing the rest
    ''' to Dezena or Unidade. Traced: "345" gives "Trezentos e " and leaves "45", then adds
    ''' Dezena("45") for "Trezentos e Quarenta e Cinco". "100" gives "Cem", and the remaining "00"
    ''' adds nothing. Zero or non-numeric text returns "".
    ''' </summary>
    Public Shared Function Centena(ByVal NumText)
        Dim I As Integer

        Dim Ext As String = ""
        If Val(NumText) > 0 Then
            ' The loop bound is fixed at the starting length while NumText shrinks. So a
            ' three-character value passes through Case 3, then Case 2, and any later pass sees
            ' length 0 and matches no case.
            For I = 1 To Len(NumText)
                Select Case Len(NumText)

                    Case 3
                        ' A leading zero such as "045" skips the hundreds word but still trims to
                        ' "45" below, giving "Quarenta e Cinco".
                        If Val(NumText) > 99 Then
                            Select Case Val(Left(NumText, 1))

                                ' 100 exactly is "Cem". Any other hundred-one value starts with
                                ' "Cento".
                                Case 1 : If Right(NumText, 2) = "00" Then Ext = "Cem " Else Ext = "Cento "
                                Case 2 : Ext = "Duzentos "
                                Case 3 : Ext = "Trezentos "
                                Case 4 : Ext = "Quatrocentos "
                                Case 5 : Ext = "Quinhentos "
                                Case 6 : Ext = "Seiscentos "
                                Case 7 : Ext = "Setecentos "
                                Case 8 : Ext = "Oitocentos "

                                Case Else : Ext = "Novecentos "

                            End Select
                            ' The last two characters are compared as text. Anything above "00"
                            ' keeps a connector ("Trezentos e "), and "00" trims the trailing
                            ' space instead.
                            Ext = IIf(Right(NumText, 2) > "00", Ext & "e ", Left(Ext, Len(Ext) - 1))
                            '-- Transformam a centena do n£mero em Extenso

                        End If
                        NumText = Right(NumText, 2)

                    Case 2
                        Ext = Ext & Dezena(NumText)

                        NumText = ""

                    Case 1
                        ' Reached only for one-character input, so assigning instead of appending
                        ' loses nothing.
                        Ext = Unidade(NumText)


                End Select
            Next
        End If
        Return Ext
    End Function

    ''' <summary>
    ''' Returns the unit word by assigning to the function name. Zero or any non-digit gives "",
    ''' which lets Dezena end cleanly on values like "30".
    ''' </summary>
    Public Shared Function Unidade(ByVal TxtUnidade)

        Select Case Val(TxtUnidade)

            Case 1 : Unidade = "Um"
            Case 2 : Unidade = "Dois"
            Case 3 : Unidade = "Três"
            Case 4 : Unidade = "Quatro"
            Case 5 : Unidade = "Cinco"
            Case 6 : Unidade = "Seis"
            Case 7 : Unidade = "Sete"
            Case 8 : Unidade = "Oito"
            Case 9 : Unidade = "Nove"
            Case Else : Unidade = ""
        End Select
        '-- Transformam o n£mero em Extenso
    End Function
    Public Shared Function RemoveSpecialChar(ByVal strString As String) As String
        ' =============================================================
        '       Rotina para remoção de caracteres especiais
        ' =============================================================
        '   PARAMETROS
        '       String para conversão
        '   RETORNO
        '       String convertida
        ' =============================================================
        Dim ComAcento As String = "àáâãäèéêëìíîïòóôõöùúûüÀÁÂÃÄÈÉÊËÌÍÎÒÓÔÕÖÙÚÛÜçÇñÑºª"
        ' Must stay aligned with ComAcento, 49 characters each. The character at each position
        ' replaces the one at the same position in ComAcento.
        Dim SemAcento As String = "aaaaaeeeeiiiiooooouuuuAAAAAEEEEIIIOOOOOUUUUcCnNoa"
        Dim Resultado As String = ""
        Dim CaracterAcentuado As String = ""
        Dim Posicao As Integer = 0

        ' Empty input is returned unchanged without entering the loop.
        If strString <> "" Then
            For i As Integer = 1 To Len(strString)
                CaracterAcentuado = Mid(strString, i, 1)
                ' InStr is 1-based and returns 0 when the character is not in the list, so
                ' unlisted characters pass through. Traced: "São" keeps 'S', maps 'ã' (position 4)
                ' to 'a', and gives "Sao".
                Posicao = InStr(ComAcento, CaracterAcentuado)

                If Posicao > 0 Then CaracterAcentuado = Mid(SemAcento, Posicao, 1)

                Resultado += CaracterAcentuado
            Next

            Return Resultado
        Else
            Return strString
        End If
    End Function
    ''' <summary>
    ''' Returns every row of empresa with three extra literal columns carrying the report title,
    ''' subtitle and screen name. It returns Nothing when the query fails or returns no row.
    ''' </summary>
    Public Shared Function GetCabecalhoRelatorio(ByVal strNomeRelatorio As String, ByVal strSubTitulo As String, Optional ByVal tela As String = "") As ADODB.Recordset

        Dim rstRelatorio As New ADODB.Recordset
        ' Backslashes and single quotes in each caller value are doubled so the text stays inside
        ' its MySQL string literal.
        Dim strSQL As String = "SELECT *, '" & Replace(Replace(strNomeRelatorio, "\", "\\"), "'", "''") & "' AS titulo_relatorio, '" & Replace(Replace(strSubTitulo, "\", "\\"), "'", "''") & "' AS subtitulo_relatorio, '" & Replace(Replace(tela, "\", "\\"), "'", "''") & "' as tela FROM empresa "
        If classMySQL.Consultar(strSQL, rstRelatorio, True, True) Then
            If rstRelatorio.RecordCount > 0 Then
                Return rstRelatorio
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Describes the tariff class linked to a class id as "id / code - description / sub-code -
    ''' sub-description". It returns "" unless the query succeeds with exactly one row.
    ''' </summary>
    Public Shared Function GetClasseTarifaria(pIdClasseTarifaria As Integer) As String

        Dim strSQL As String = ""
        Dim rstClasseTarifaria As New ADODB.Recordset

        strSQL = "SELECT t.id, t.codigo_classe, t.descricao_classe, t.codigo_sub_classe, t.descricao_sub_classe "
        strSQL += "FROM classe c LEFT JOIN tarifa_classe t ON (c.id_tarifa_classe = t.id) "
        strSQL += "WHERE c.id = " & pIdClasseTarifaria & " "

        If classMySQL.Consultar(strSQL, rstClasseTarifaria, True, True) Then
            If rstClasseTarifaria.RecordCount = 1 Then
                ' The id is zero-padded to five digits, so 42 appears as "00042".
                Return Format(rstClasseTarifaria.Fields("id").Value, "00000") & " / " & rstClasseTarifaria.Fields("codigo_classe").Value.ToString() & " - " & rstClasseTarifaria.Fields("descricao_classe").Value.ToString() & " / " & rstClasseTarifaria.Fields("codigo_sub_classe").Value.ToString() & " - " & rstClasseTarifaria.Fields("descricao_sub_classe").Value.ToString()
            Else
                Return ""
            End If
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Has no declared return type, so it returns Object: the recordset of the company's
    ''' identification and address columns for the given id, or Nothing when the query fails or
    ''' finds no row.
    ''' </summary>
    Public Shared Function GetRodapeRelatorioRetrato(ByVal pIdEmpresa As Integer)
        Dim rstInfoEmpresa As New ADODB.Recordset
        Dim strSQL As String = "SELECT sigla, razao_social, cnpj, inscricao_estadual, endereco, numero, complemento, cep, bairro, cidade, uf, fone, fax, endereco_web FROM empresa WHERE id_empresa = " & pIdEmpresa & " "
        If classMySQL.Consultar(strSQL, rstInfoEmpresa, True, True) Then
            If rstInfoEmpresa.RecordCount > 0 Then
                Return rstInfoEmpresa
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Sets each item individually. Like the three helpers below, every item whose state actually
    ''' changes can raise the control's check events once.
    ''' </summary>
    Public Shared Sub checkAllListViewItens(ByRef lvListView As ListView)
        For i As Integer = 0 To lvListView.Items.Count - 1
            lvListView.Items(i).Checked = True
        Next
    End Sub
    Public Shared Sub unCheckAllListViewItens(ByRef lvListView As ListView)
        For i As Integer = 0 To lvListView.Items.Count - 1
            lvListView.Items(i).Checked = False
        Next
    End Sub
    Public Shared Sub checkAllListBoxItens(ByRef clbListBox As CheckedListBox)
        For i As Integer = 0 To clbListBox.Items.Count - 1
            clbListBox.SetItemChecked(i, True)
        Next
    End Sub
    Public Shared Sub unCheckAllListBoxItens(ByRef clbListBox As CheckedListBox)
        For i As Integer = 0 To clbListBox.Items.Count - 1
            clbListBox.SetItemChecked(i, False)
        Next
    End Sub
    ''' <summary>
    ''' Loads the history template of a natureza record and fills in its placeholders. It returns ""
    ''' when the query fails or finds no row.
    ''' </summary>
    Public Shared Function GetHistorico(ByVal id_natureza As Double, Optional ByVal nrdocto As String = "", Optional ByVal valor As Double = 0, Optional ByVal data As String = "") As String

        Dim strHistorico As String = ""
        Dim strSQL As String = ""
        Dim rstNatureza As New ADODB.Recordset

        strSQL = "select historico from natureza where id=" & id_natureza
        If classMySQL.Consultar(strSQL, rstNatureza, True, True) Then
            If rstNatureza.RecordCount > 0 Then
                strHistorico = rstNatureza.Fields("historico").Value
                ' Each placeholder is replaced only when its argument differs from its default. A
                ' blank nrdocto or data, or a zero valor, leaves "[NRDOCTO]", "[DATA]" or
                ' "[VALOR]" in the text.
                If nrdocto <> "" Then strHistorico = Replace(strHistorico, "[NRDOCTO]", nrdocto)
                If Trim(data) <> "" Then strHistorico = Replace(strHistorico, "[DATA]", Format(CDate(data), "dd/MM/yyyy"))
                ' "Standard" formatting uses grouping and two decimals in the current culture. For
                ' example, 1234.5 becomes "1,234.50" under an English culture.
                If valor <> 0 Then strHistorico = Replace(strHistorico, "[VALOR]", Format(valor, "Standard"))
                Return strHistorico
            Else
                Return ""
            End If
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Reads the path through the WScript.Shell COM object. Any error, such as a missing key or
    ''' value or an unavailable COM object, jumps to RKXErr and returns False.
    ''' </summary>
    Public Shared Function RegKeyExists(ByVal i_RegKey As String) As Boolean

        On Error GoTo RKXErr
        Dim objShell
        objShell = CreateObject("WScript.Shell")
        ' Without a trailing backslash, the last part of the path is read as a value name. Here
        ' that is a driver name listed under the "ODBC Drivers" key.
        objShell.RegRead(i_RegKey)

        Return True

RKXErr:
        Return False


    End Function
    ''' <summary>
    ''' Returns the connection-string Driver fragment for the first MySQL ODBC driver found, checked
    ''' in the listed order, or "" if none is registered.
    ''' </summary>
    Public Shared Function GetMySqlDriver() As String

        If RegKeyExists("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers\MySQL ODBC 5.3 Unicode Driver") Then
            Return "Driver={MySQL ODBC 5.3 Unicode Driver}"

        ElseIf RegKeyExists("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers\MySQL ODBC 5.2 Unicode Driver") Then
            Return "Driver={MySQL ODBC 5.2 Unicode Driver}"

        ElseIf RegKeyExists("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers\MySQL ODBC 5.1 Driver") Then
            Return "Driver={MySQL ODBC 5.1 Driver}"

        ElseIf RegKeyExists("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers\MySQL ODBC 3.51 Driver") Then
            Return "Driver={MySQL ODBC 3.51 Driver}"

        End If


        Return ""
    End Function
    ''' <summary>
    ''' Returns an ODBC driver name or the Oracle OLE DB provider name. With ablnForcaOle False it
    ''' looks for "Microsoft ODBC for Oracle" among the installed ODBC driver names. When that is
    ''' not found, or when ablnForcaOle is True, it returns "OraOLEDB.Oracle".
    ''' </summary>
    Public Shared Function GetOracleDriver(Optional ByVal ablnForcaOle As Boolean = False) As String


        Dim OraKey As RegistryKey
        Dim strDriver As String = ""
        Dim sName() As String
        Dim s As String
        Dim i As Integer
        Dim Found As Boolean = False


        ' Pesquisar pela chave apropriada primeiro
        If ablnForcaOle = False Then
            OraKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers", Microsoft.Win32.RegistryKeyPermissionCheck.Default, System.Security.AccessControl.RegistryRights.ExecuteKey)
            sName = OraKey.GetValueNames.ToArray
            ' Found keeps the first exact match. Later names are still visited but cannot change
            ' strDriver.
            For i = LBound(sName) To UBound(sName)
                s = sName(i).ToString
                If Not Found Then
                    If s = "Microsoft ODBC for Oracle" Then
                        strDriver = sName(i).ToString
                        Found = True
                    End If
                End If
            Next
        End If

        ' Não tem nada, tenta com o OLEDB
        If Not Found Then
            OraKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\OraOLEDB.Oracle\CLSID", Microsoft.Win32.RegistryKeyPermissionCheck.Default, System.Security.AccessControl.RegistryRights.QueryValues)
            ' Registry.GetValue takes the full key name that ToString produces and reads its
            ' default value. The literal CLSID string is what it returns when that value is
            ' absent.
            strDriver = CStr(My.Computer.Registry.GetValue(OraKey.ToString, "", "{3F63C36E-51A3-11D2-BB7D-00C04FA30080}"))
            OraKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\CLSID\" & strDriver & "\InprocServer32", Microsoft.Win32.RegistryKeyPermissionCheck.Default, System.Security.AccessControl.RegistryRights.QueryValues)
            ' Whatever was read above, this branch always returns the provider name.
            strDriver = "OraOLEDB.Oracle"
        End If

        Return strDriver

    End Function
    ''' <summary>
    ''' Finds ORACLE_HOME under the first subkey of SOFTWARE\ORACLE, then under the Wow6432Node copy
    ''' used for 32-bit software on 64-bit Windows. It stores the result in istrOracleHome, which
    ''' GetTNSNAMESORACaminho reads right after calling this.
    ''' </summary>
    Public Shared Function GetOracleHome() As String

        Dim Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine
        Dim OraKey As Microsoft.Win32.RegistryKey = Key.OpenSubKey("SOFTWARE\ORACLE")
        Dim sNames() As String = OraKey.GetSubKeyNames()
        Dim OraKeySub As Microsoft.Win32.RegistryKey = Key.OpenSubKey("SOFTWARE\ORACLE\" & sNames(0))
        Dim Value As Object
      
        If Not OraKey.Equals("") Then
            Value = OraKeySub.GetValue("ORACLE_HOME")
            If Value Is Nothing Then
                OraKey = Key.OpenSubKey("SOFTWARE\Wow6432Node\ORACLE")
                sNames = OraKey.GetSubKeyNames()
                OraKeySub = Key.OpenSubKey("SOFTWARE\Wow6432Node\ORACLE\" & sNames(0))
                If Not OraKey.Equals("") Then
                    Value = OraKeySub.GetValue("ORACLE_HOME")
                    If Not Value Is Nothing Then
                        istrOracleHome = Value.ToString
                    End If
                End If

            End If

            If Not Value Is Nothing Then
                istrOracleHome = Value.ToString
            End If

            ' istrOracleHome is shared across calls. This fallback runs only when no call has set
            ' it yet, and a value from an earlier call is returned if this call finds nothing new.
            If istrOracleHome = "" Then

                OraKey = Key.OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager")
                sNames = OraKey.GetSubKeyNames()
                OraKeySub = Key.OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager\" & sNames(4))
                If Not OraKey.Equals("") Then
                    Value = OraKeySub.GetValue("ORACLE_HOME")
                    istrOracleHome = Value.ToString
                End If

            End If

            Return istrOracleHome

        End If

        Return ""


    End Function
    ''' <summary>
    ''' Builds the TNSNAMES.ORA path under the Oracle home and stores it in istrTNSNAMESORACaminho
    ''' for LoadTNSNames. The NETWORK\ADMIN location is tried first, and NET80\ADMIN is returned
    ''' whenever that file does not exist, without checking the second file.
    ''' </summary>
    Public Shared Function GetTNSNAMESORACaminho() As String

        If Not GetOracleHome().Equals("") Then
            istrTNSNAMESORACaminho = istrOracleHome & "\NETWORK\ADMIN\TNSNAMES.ORA"
            If Not File.Exists(istrTNSNAMESORACaminho) Then
                istrTNSNAMESORACaminho = istrOracleHome & "\NET80\ADMIN\TNSNAMES.ORA"
                Return istrTNSNAMESORACaminho
            Else
                Return istrTNSNAMESORACaminho
            End If
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Returns a 1-based Collection whose first item is "", followed by every alias matched in
    ''' TNSNAMES.ORA. Only the "" entry is returned when no path is found or the file is missing or
    ''' empty.
    ''' </summary>
    Public Function LoadTNSNames() As Microsoft.VisualBasic.Collection

        Dim colTNSNames As New Microsoft.VisualBasic.Collection

        ' A match needs a newline, optional whitespace, a first character that is not '(', name
        ' characters, '=' and '('. So "\nORCL = (" matches, while nested lines such as "\n
        ' (ADDRESS = (" do not.
        Dim pattern As String = "[\n][\s]*[^\(][a-zA-Z0-9_.]+[\s]*=[\s]*\("

        If istrTNSNAMESORACaminho = "" Then
            GetTNSNAMESORACaminho()
        End If

        colTNSNames.Add("")

        If Not istrTNSNAMESORACaminho.Equals("") Then

            Try

                Dim fi As New IO.FileInfo(istrTNSNAMESORACaminho)

                If fi.Exists Then

                    If fi.Length > 0 Then

                        Try
                            Dim i As Integer = 0
                            'COLOCAR NA COLEÇÃO APENAS O RESULTADO ESPERADO
                            For i = 0 To Regex.Matches(My.Computer.FileSystem.ReadAllText(fi.FullName), pattern).Count - 1
                                ' The alias is the match up to its equals sign, trimmed: "\n  ORCL
                                ' = (" and "\nORCL=(" both give "ORCL".
                                colTNSNames.Add(Regex.Matches(My.Computer.FileSystem.ReadAllText(fi.FullName), pattern)(i).Value.Split("="c)(0).Trim())
                            Next

                        Catch ex As Exception
                            ' Failures while reading or matching reach the caller as a plain
                            ' Exception carrying the original message.
                            Throw New Exception(ex.Message)
                        End Try

                    End If

                End If

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

        Return colTNSNames

    End Function

    ''' <summary>
    ''' Looks up a system's id in selteza.sistemas by its table prefix, taking the first row. It
    ''' returns 0 when the query fails or nothing matches.
    ''' </summary>
    Public Shared Function GetIdSistema(pPrefixoTabelas As String) As Integer

        Dim strSQL As String = ""
        Dim rstSistema As New ADODB.Recordset

        strSQL = "SELECT `id` "
        strSQL += "FROM `selteza`.`sistemas` "
        strSQL += "WHERE `prefixo_tabelas` = '" & Replace(Replace(pPrefixoTabelas, "\", "\\"), "'", "''") & "' "
        If classMySQL.Consultar(strSQL, rstSistema, True, True) Then
            If rstSistema.RecordCount > 0 Then
                Return rstSistema.Fields("id").Value
            Else
                Return 0
            End If
        Else

            Return 0

        End If

    End Function

    ''' <summary>
    ''' Decodes image bytes from a BLOB column into an Image. A null array or bytes that are not a
    ''' supported image format make the constructor or FromStream throw.
    ''' </summary>
    Public Shared Function GetImageFromBLOB(pBytBLOBData() As Byte) As System.Drawing.Image

        Dim sstrm As IO.MemoryStream

        ' The stream is left open because Image.FromStream needs it readable for the whole life of
        ' the returned Image.
        sstrm = New IO.MemoryStream(pBytBLOBData)
        Return System.Drawing.Image.FromStream(sstrm)

    End Function
    ''' <summary>
    ''' Shows the image stored in the current row's named field on the button, or clears the button
    ''' image when that field is DBNull.
    ''' </summary>
    Public Shared Sub Get_ToolStripButton_RecordSet(ByVal Adodb_RecordSet_Owner As ADODB.Recordset, ByRef ToolStripButton_Owner As ToolStripButton, ByVal Field_Image As String)

        With Adodb_RecordSet_Owner
            If IsDBNull(.Fields(Field_Image).Value) = False Then
                Dim Foto() As Byte = .Fields(Field_Image).Value
                ' As in GetImageFromBLOB, the stream stays open for the whole life of the Image.
                Dim MemoryStreamFoto As New IO.MemoryStream(Foto)
                ToolStripButton_Owner.Image = Image.FromStream(MemoryStreamFoto)
            Else
                ToolStripButton_Owner.Image = Nothing
            End If
        End With

    End Sub
    ''' <summary>
    ''' Same as the ToolStripButton helper, but targets a PictureBox.
    ''' </summary>
    Public Shared Sub Get_PictureBox_RecordSet(ByVal Adodb_RecordSet_Owner As ADODB.Recordset, ByRef PictureBox_Owner As System.Windows.Forms.PictureBox, ByVal Field_Image As String)

        With Adodb_RecordSet_Owner
            If IsDBNull(.Fields(Field_Image).Value) = False Then
                Dim Foto() As Byte = .Fields(Field_Image).Value
                ' As in GetImageFromBLOB, the stream stays open for the whole life of the Image.
                Dim MemoryStreamFoto As New IO.MemoryStream(Foto)
                PictureBox_Owner.Image = Image.FromStream(MemoryStreamFoto)
            Else
                PictureBox_Owner.Image = Nothing
            End If
        End With

    End Sub
    Public Shared Sub CarregaRegional(ByRef cmb As System.Windows.Forms.ComboBox, ByVal modo As Byte)

        Dim pstrComando As String = ""
        Dim rstAux As New ADODB.Recordset

        ' The combo is cleared before the query, so a failed query or an empty table leaves it
        ' empty.
        cmb.Items.Clear()

        pstrComando = "select * from regional"
        If classMySQL.Consultar(pstrComando, rstAux, True, True) Then
            If rstAux.RecordCount > 0 Then
                If modo = 3 Then
                    cmb.Items.Add("XX - Todos")
                End If

                While Not rstAux.EOF
                    If (modo = 1) Or (modo = 3) Then
                        ' The id is padded to two digits, so 5 appears as "05 - " plus the
                        ' description.
                        cmb.Items.Add(Format(rstAux.Fields("id").Value, "00") & " - " & rstAux.Fields("descricao").Value)
                    Else
                        cmb.Items.Add(rstAux.Fields("descricao").Value)
                    End If
                    rstAux.MoveNext()
                End While

                cmb.SelectedIndex = 0
            End If
            rstAux.Close()
        End If

    End Sub
    ''' <summary>
    ''' Refills the combo with almox rows, newest id first, optionally from another database.
    ''' estocado 2 keeps stocked rows, 3 keeps unstocked rows, and any other value keeps all rows.
    ''' Modes 1 and 3 show "id - descricao", 2 shows descricao, 4 shows id, and any other mode adds
    ''' no row items.
    ''' </summary>
    Public Shared Sub CarregaAlmox(ByRef cmb As System.Windows.Forms.ComboBox, ByVal modo As Byte, ByVal estocado As Byte, Optional banco_almox As String = "")

        Dim pstrComando As String = ""
        Dim rstAux As New ADODB.Recordset

        cmb.Items.Clear()

        pstrComando = "select * "
        pstrComando += "from "
        If banco_almox <> "" Then
            ' Backticks in the database name are doubled so it stays one quoted identifier.
            pstrComando += "`" & Replace(banco_almox, "`", "``") & "`.almox "
        Else
            pstrComando += "almox "
        End If

        Select Case estocado
            Case 2 : pstrComando += "where estocado=true "
            Case 3 : pstrComando += "where estocado=false "
        End Select

        pstrComando += "order by id desc"

        If classMySQL.Consultar(pstrComando, rstAux, True, True) Then
            If rstAux.RecordCount > 0 Then

                If modo = 3 Then
                    cmb.Items.Add("XX - Todos")
                End If

                While Not rstAux.EOF
                    If (modo = 1) Or modo = 3 Then
                        cmb.Items.Add(rstAux.Fields("id").Value & " - " & rstAux.Fields("descricao").Value)
                    ElseIf modo = 2 Then
                        cmb.Items.Add(rstAux.Fields("descricao").Value)
                    ElseIf modo = 4 Then
                        cmb.Items.Add(rstAux.Fields("id").Value)
                    End If
                    rstAux.MoveNext()
                End While

                ' Unlike CarregaRegional, nothing is selected after loading, even in mode 3.
                cmb.SelectedIndex = -1
            End If
            rstAux.Close()
        End If

    End Sub

    ''' <summary>
    ''' Same modes as CarregaAlmox, for every familia row in ascending id order, with no filter and
    ''' no selection after loading.
    ''' </summary>
    Public Shared Sub CarregaFamilia(ByRef cmb As System.Windows.Forms.ComboBox, ByVal modo As Byte)

        Dim pstrComando As String = ""
        Dim rstAux As New ADODB.Recordset

        cmb.Items.Clear()

        pstrComando = "select * from familia order by id"

        If classMySQL.Consultar(pstrComando, rstAux, True, True) Then
            If rstAux.RecordCount > 0 Then

                If modo = 3 Then
                    cmb.Items.Add("XX - Todos")
                End If

                While Not rstAux.EOF
                    If modo = 1 Or modo = 3 Then
                        cmb.Items.Add(rstAux.Fields("id").Value & " - " & rstAux.Fields("descricao").Value)
                    ElseIf modo = 2 Then
                        cmb.Items.Add(rstAux.Fields("descricao").Value)
                    ElseIf modo = 4 Then
                        cmb.Items.Add(rstAux.Fields("id").Value)
                    End If
                    rstAux.MoveNext()
                End While

                cmb.SelectedIndex = -1
            End If
            rstAux.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns "" at once when todas is True, without querying. Otherwise it returns "id.
    ''' descricao", such as "7. " plus the description, optionally reading from another database. It
    ''' returns "" when the query fails or finds nothing.
    ''' </summary>
    Public Shared Function GetRegional(ByVal id As Integer, ByVal todas As Boolean, Optional pDatabase As String = "") As String

        If todas = True Then
            Return ""

        Else
            Dim strSQL As String = ""
            Dim rstAux As New ADODB.Recordset

            strSQL = "SELECT `descricao` "
            If pDatabase = "" Then
                strSQL += "FROM `regional` "
            Else
                strSQL += "FROM `" & Replace(pDatabase, "`", "``") & "`.`regional` "
            End If
            strSQL += "WHERE `id` = " & id & " "
            If classMySQL.Consultar(strSQL, rstAux, True, True) Then
                If rstAux.RecordCount > 0 Then
                    Return id & ". " & rstAux.Fields("descricao").Value.ToString()
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        End If

    End Function
    ''' <summary>
    ''' Distinguishes the two failures: a missing id returns a "not registered" marker text, while a
    ''' failed query returns "".
    ''' </summary>
    Public Shared Function GetDescricaoMaterial(ByVal idMaterial As Long) As String

        Dim strSQL As String = "SELECT `descricao` FROM `material` WHERE `id` = " & idMaterial
        Dim rstAux As New ADODB.Recordset
        If classMySQL.Consultar(strSQL, rstAux, True, True) Then
            If rstAux.RecordCount > 0 Then
                Return rstAux.Fields("descricao").Value
            Else
                Return "<Material não cadastrado>"
            End If
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Same pattern as GetDescricaoMaterial, for familia.
    ''' </summary>
    Public Shared Function GetDescricaoFamilia(ByVal idFamilia As Integer) As String

        Dim strSQL As String = "SELECT `descricao` FROM `familia` WHERE `id` = " & idFamilia & " "
        Dim rstAux As New ADODB.Recordset
        If classMySQL.Consultar(strSQL, rstAux, True, True) Then
            If rstAux.RecordCount > 0 Then
                Return rstAux.Fields("descricao").Value
            Else
                Return "<Família não cadastrada>"
            End If
        Else
            Return ""
        End If

    End Function

End Class
