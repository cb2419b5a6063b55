Imports System.Windows.Forms

Partial Public Class classPrincipal

#Region "Funções e procedures"

    ''' <summary>
    '''  Retorna se será possivel continuar a deverá configura-la no config
    '''  Essa função se refere ao arquivo de configuração.
    ''' </summary>
    ''' <returns> True = independente que tenha sido configurado ou a versão seja maior.
    ''' False = Versão da base de dados maior.
    ''' </returns>
    Public Overloads Shared Function validaVersaoExecutavel() As Boolean

        Dim versaoPadrao As String = GetConfig("sistema.versaoExecutavel", Nothing, "", "")

        'Caso não seja configurado apenas nesta máquina.
        If versaoPadrao.Length = 0 Then
            ' Grave a versão que está sendo utilizada.
            SetConfig("sistema.versaoExecutavel", "String", Application.ProductVersion, "0", "Versão do Executável", 0, "", "")
            Return True
        Else

            'A versão do cliente/base de dados é menor que a utilizada nessa máquina.
            If CInt(versaoPadrao.Replace(",", "")) > CInt(Application.ProductVersion.Replace(",", "")) Then
                'Mensagem de alerta.

                MsgBox("A versão mais recente utilizada na base de dados é " & versaoPadrao & ", a versão utilizada nesta máquina é " & Application.ProductVersion & "." & vbNewLine & vbNewLine & "Atualize o sistema antes de continuar.", MsgBoxStyle.Exclamation, "Versão incorreta")
                Return False

                'A versão do cliente é maior que a utilizada nessa máquina.
            ElseIf CInt(versaoPadrao.Replace(",", "")) < CInt(Application.ProductVersion.Replace(",", "")) Then
                'Grave como versão utilizada nesta máquina.
                SetConfig("sistema.versaoExecutavel", "String", Application.ProductVersion, "0", "Versão do Executável", 0, "", "")
                Return True
            End If

            Return True
        End If

    End Function

    ''' <summary>
    '''  Retorna se o cnpj informado é verdadeiro.
    ''' </summary>
    ''' <param name="cnpj">Valor passado para avaliação.</param>
    ''' <returns>Retorna um valor booleano.</returns>
    Public Overloads Shared Function validaCnpj(ByVal cnpj As String) As Boolean

        Dim valido As Boolean = False

        'Remove alguns caracteres especiais.
        cnpj = Replace(Replace(Replace(cnpj, ".", ""), "/", ""), "-", "")

        Dim c, t, dig_1, dig_2 As Integer

        'Verifica o CNPJ.
        If Len(cnpj) = 14 Then

            'Calcula os dígitos de verificação.
            t = 5
            Do
                Dim d As Integer
                Dim f As Long = 0
                d = t
                For c = 1 To t + 7
                    f = f + Val(Mid(cnpj, c, 1)) * d
                    d = IIf(d > 2, d - 1, 9)
                Next
                f = f Mod 11
                If t = 5 Then dig_1 = IIf(f > 1, 11 - f, 0)
                If t = 6 Then dig_2 = IIf(f > 1, 11 - f, 0)
                t = t + 1
            Loop While t <= 6

            If dig_1 = Val(Mid(cnpj, 13, 1)) And dig_2 = Val(Mid(cnpj, 14, 1)) Then valido = True
        End If

        Return valido
    End Function

    ''' <summary>
    '''  Retorna o último dia do mês da data informada
    ''' </summary>
    ''' <param name="mes">Mês para obtenção do dia</param>
    ''' <param name="ano">Ano para obtenção do dia</param>
    ''' <returns></returns>
    Public Shared Function GetUltimoDiaMes(ByVal mes As Integer, ByVal ano As Integer) As Integer

        'Soma 1 ao mês e pega o primeiro dia do próx. mês.
        Dim primeiroDiaProximoMes As Date = DateSerial(ano, mes + 1, 1)

        'Então monte um dia em um mês.
        Dim ultimoDia As Date = DateSerial(Year(primeiroDiaProximoMes), _
                                           Month(primeiroDiaProximoMes), _
                                           DateAndTime.Day(primeiroDiaProximoMes) - 1)

        'Retorn apenas o dia do último dia do mês
        Return DateAndTime.Day(ultimoDia)

    End Function

    ''' <summary>
    '''  Retorna o valor de uma determinada coluna de uma tabela no banco de dados.
    ''' </summary>
    ''' <param name="pCampo">Nome do campo a ser obtido</param>
    ''' <param name="pTabela">Tabela</param>
    ''' <param name="pCriterio">Critérios de obtenção</param>
    Public Shared Function GetValorCampoTabela(ByVal pCampo As String, ByVal pTabela As String, Optional ByVal pCriterio As String = "", Optional ByVal pValorPadrao As Object = "", Optional ByVal pExibirMsgErro As Boolean = True, Optional query As String = "") As Object

        Dim pSql As String = ""

        Dim rst As New ADODB.Recordset

        If query = "" Then
            pSql = "SELECT " & pCampo & " "
            pSql &= "FROM " & pTabela & " "
            If pCriterio.Length > 0 Then pSql &= " WHERE " & pCriterio & " "
        Else
            pSql = query
        End If

        If classMySQL.Consultar(pSql, rst, pExibirMsgErro, True) Then
            If rst.RecordCount > 0 Then
                If IsDBNull(rst.Fields(0).Value) Then
                    If Not pValorPadrao Is Nothing Then
                        Return pValorPadrao
                    Else
                        Return Nothing
                    End If
                Else
                    Return rst.Fields(0).Value
                End If
            Else
                If Not pValorPadrao Is Nothing Then
                    Return pValorPadrao
                Else
                    Return Nothing
                End If
            End If
        Else
            If Not pValorPadrao Is Nothing Then
                Return pValorPadrao
            Else
                Return Nothing
            End If
        End If

    End Function

    Public Shared Function GetCountTabela(ByVal pTabela As String, Optional ByVal pGroupBy As String = "", Optional ByVal pCampo As String = "", Optional ByVal pCriterio As String = "", Optional ByVal pExibirMsgErro As Boolean = True) As Object

        Dim pSql As String = ""
        Dim rst As New ADODB.Recordset

        pSql = "SELECT " & IIf(pCampo.Trim.Length > 0, pCampo & ",", "") & " COUNT(*) `qtde` "

        pSql &= "FROM " & pTabela & " "
        If pCriterio.Trim.Length > 0 Then pSql &= "WHERE " & pCriterio & " "
        If pGroupBy.Trim.Length > 0 Then pSql &= "GROUP BY " & pGroupBy & " "

        If classMySQL.Consultar(pSql, rst, pExibirMsgErro, True) Then
            If rst.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rst.RecordCount > 0 Then
                    Return IIf(IsDBNull(rst.Fields("qtde").Value), 0, rst.Fields("qtde").Value)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        Else
            Return 0
        End If

    End Function

    Public Shared Sub ReleaseObjetoCOM(obj As Object)
        Try

            Runtime.InteropServices.Marshal.ReleaseComObject(obj)

        Catch ex As Exception

        Finally
            obj = Nothing
        End Try
    End Sub

#End Region

#Region " Sub e Funções "

    Public Shared Function FirstToUpper(ByVal entrada As String) As String
        'Visão geral da função
        'Identifica quando a string estiver vazio (por meio da variável palavra). Quando estiver a string é "passada" para a variável saida direto deixando da maneira à esquerda
        'Como as repetições acontecem com os espaços em branco as letras são atribuídas a palavra onde variável é convertida ou apenas primeira letra em maiúscula no caso de nomes ou palavras
        'Ou todas letras maiúsculas no caso de acrônimos (siglas) Então
        'O laço for processa todas as letras da variável entrada. As letras são atribuídas a palavra até que seja encontrado um espaço em branco. O id cai
        'em um dos ifs que irão tratar palavra e adicionar o conteúdo convertido em maiúsculas ou minúsculas a variável saida. O processo continua até que todas 
        'letras da variável entrada sejam processadas
        Dim id As Integer
        Dim palavra As String = ""
        Dim saida As String = ""
        For id = 1 To entrada.Length
            'Identifica quando a string estiver vazio (por meio da variável palavra). Quando estiver a string é "passada" para a variável saida direto deixando da maneira à esquerda
            'Se palavra for vazia (sem letras) adiciona letras a palavra. No caso das letras chegarem até id = inteiro acaba laço
            While (Mid(entrada, id, 1) <> " ") And (id <= entrada.Length)
                palavra = palavra & Mid(entrada, id, 1)
                id = id + 1
            End While
            'Como as repetições acontecem com os espaços em branco as letras são atribuídas a palavra onde variável é convertida ou apenas 
            'primeira letra em maiúscula no caso de nomes ou palavras ou todas letras maiúsculas no caso de acrônimos
            If (palavra.Length > 0) Then
                'Verifica se palavra não é palavra curta no caso de nomes (preposições) para manter minúsculas
                If (palavra.Length > 2) Then
                    palavra = UCase(Mid(palavra, 1, 1)) & LCase(Mid(palavra, 2))
                ElseIf (palavra.Length = 2) Then
                    'Verifica se palavra é um acrônimo (sigla ou combinação de letras) para converter para maiúscula
                    If (Mid(palavra, 2, 1) = ".") Then
                        palavra = UCase(palavra)
                    Else
                        palavra = LCase(palavra)
                    End If
                Else
                    If (palavra.Length = 1) Then
                        palavra = UCase(palavra)
                    Else
                        palavra = LCase(palavra)
                    End If
                End If
                If (id < entrada.Length) Then
                    saida = saida & palavra & " "
                Else
                    saida = saida & palavra
                End If
                palavra = ""
            End If
        Next id
        Return saida
    End Function

    Public Shared Sub CenterFormByOwner(ByRef pForm As Windows.Forms.Form, ByRef pOwner As Windows.Forms.Form)

        ' Mover form para centralizar no form proprietário
        On Error Resume Next
        pForm.Left = pOwner.Width / 2 - pForm.Width / 2 + pOwner.Left
        pForm.Top = pOwner.Height / 2 - pForm.Height / 2 + pOwner.Top

    End Sub

    Public Shared Sub SomenteInteger(ByRef pKeyChar As Char, ByRef pTextBox As TextBox, ByVal pNegativo As Boolean)
        'Permitir apenas números, negativos se informado e backspace
        If pKeyChar < "0" Or pKeyChar > "9" Then
            If pKeyChar <> "-" And pKeyChar <> Chr(8) Then
                pKeyChar = Chr(0)
                Exit Sub
            ElseIf pKeyChar = "-" Then
                If pNegativo Then
                    If pTextBox.Text = "" Then
                        pKeyChar = "-"
                    Else
                        If pTextBox.Text.Length > 0 Then
                            pKeyChar = Chr(0)
                        End If
                    End If
                Else
                    pKeyChar = Chr(0)
                End If
            End If
        End If
    End Sub

    Public Shared Sub SomenteDouble(ByRef pKeyAscii As Char, ByRef pTextBox As TextBox, ByVal pNegativo As Boolean)
        'Permitir apenas números, negativos se informado e backspace
        If pKeyAscii < "0" Or pKeyAscii > "9" Then
            If pKeyAscii <> "." And pKeyAscii <> "," And pKeyAscii <> "-" And pKeyAscii <> Chr(8) Then
                pKeyAscii = Chr(0)
                Exit Sub
            End If

            If pKeyAscii = "." Then
                pKeyAscii = ","
            End If

            If pKeyAscii = "," Then
                If pTextBox.Text = "" Then
                    pTextBox.Text = "0,"
                    pTextBox.SelectionStart = pTextBox.Text.Length
                    pKeyAscii = Chr(0)
                Else
                    If pTextBox.Text.Contains(",") Then
                        pKeyAscii = Chr(0)
                    End If
                End If
            End If

            If pKeyAscii = "-" Then
                If pNegativo Then
                    If pTextBox.Text = "" Then
                        pKeyAscii = "-"
                    Else
                        If pTextBox.Text.Length > 0 Then
                            pKeyAscii = Chr(0)
                        End If
                    End If
                Else
                    pKeyAscii = Chr(0)
                End If
            End If
        End If
    End Sub

    Public Shared Sub TrataCampoCodIdModulo10(ByRef pKeyAscii As Char, ByRef pTextBox As TextBox)

        If Asc(pKeyAscii) >= 65 And Asc(pKeyAscii) <= 90 _
            Or Asc(pKeyAscii) >= 97 And Asc(pKeyAscii) <= 122 _
        Then
            Exit Sub
        End If

        If Asc(pKeyAscii) >= 48 And Asc(pKeyAscii) <= 57 Then
            Exit Sub
        End If

        Select Case pKeyAscii
            Case "!", "#", "$", "%", "&", "-", ";", ",", ".", "@", "/", "\", "|"
                Exit Sub
            Case Else
                If Asc(pKeyAscii) = 8 Then
                    Exit Sub
                Else
                    pKeyAscii = Chr(0)
                End If
        End Select

        Exit Sub
    End Sub

    Public Shared Function DownloadFile(ByVal pArquivoOrigem As String, _
                        ByVal pArquivoDestino As String, _
                        Optional ByRef pProgressBar As System.Windows.Forms.ProgressBar = Nothing, _
                        Optional ByRef pLabelArquivo As System.Windows.Forms.Label = Nothing, _
                        Optional ByRef pLabelProgresso As System.Windows.Forms.Label = Nothing, _
                        Optional ByVal pProxy As Boolean = False, _
                        Optional ByVal pProxyHost As String = "", _
                        Optional ByVal pProxyUser As String = "", _
                        Optional ByVal pProxyPass As String = "") As String
        Try
            'Necesario adicioanr esta linha para funcionar o download no servidor do
            'open source que liberou suporte a TLS 1.2
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12


            Dim MyRequest As System.Net.HttpWebRequest = _
                        System.Net.WebRequest.Create(pArquivoOrigem)
            If pProxy Then
                Dim proxy As New Net.WebProxy( _
                    pProxyHost, True, Nothing, _
                    New Net.NetworkCredential(pProxyUser, pProxyPass))
                MyRequest.Proxy = proxy
            End If
            Dim MyResponse As System.Net.HttpWebResponse = MyRequest.GetResponse
            Dim ArqRemoto As System.IO.Stream = MyResponse.GetResponseStream
            ArqRemoto.ReadTimeout = 10000
            Dim Tamanho As Long = MyResponse.ContentLength
            If Tamanho < 0 Then
                ' Without a Content-Length (-1) the whole response is read first, to know its size.
                Dim Copia As New System.IO.MemoryStream
                ArqRemoto.CopyTo(Copia)
                ArqRemoto.Close()
                Copia.Position = 0
                ArqRemoto = Copia
                Tamanho = Copia.Length
            End If
            Dim ByteBuffer(Tamanho) As Byte
            Dim Final As Integer = ByteBuffer.Length
            Dim Obtido As Integer = 0

            If Not pProgressBar Is Nothing Then
                pProgressBar.Minimum = Obtido
                pProgressBar.Maximum = Final - 1
            End If

            If Not pLabelArquivo Is Nothing Then
                pLabelArquivo.Text = "Baixando arquivo '" & pArquivoOrigem & "'..."
            End If

            If Not pLabelProgresso Is Nothing Then
                pLabelProgresso.Text = "Progresso: " & Format(Obtido, "###,###,###,###") & " de " & Format(Obtido + Final - 1, "###,###,###,###") & " bytes."
            End If

            While (Final > 0)
                Dim BytesLidos As Integer = ArqRemoto.Read(ByteBuffer, Obtido, Final)
                If BytesLidos = 0 Then Exit While
                Obtido += BytesLidos
                Final -= BytesLidos

                If Not pProgressBar Is Nothing Then pProgressBar.Value = Obtido

                If Not pLabelArquivo Is Nothing Then
                    pLabelArquivo.Text = "Baixando arquivo '" & pArquivoOrigem & "'..."
                End If

                If Not pLabelProgresso Is Nothing Then
                    pLabelProgresso.Text = "Progresso: " & Format(Obtido, "###,###,###,###") & " de " & Format(Obtido + Final - 1, "###,###,###,###") & " bytes."
                End If

                System.Windows.Forms.Application.DoEvents()

            End While

            Dim ArqLocal As New System.IO.FileStream(pArquivoDestino, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            ArqLocal.Write(ByteBuffer, 0, Obtido)
            ArqRemoto.Close()
            ArqLocal.Close()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Shared Function EmailAddressCheck(ByVal emailAddress As String) As Boolean

        Dim pattern As String = "^[a-zA-Z][\w\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\." _
              & "]*[a-zA-Z]$"

        Dim emailAddressMatch As System.Text.RegularExpressions.Match = _
            System.Text.RegularExpressions.Regex.Match(emailAddress, pattern)

        If emailAddressMatch.Success Then
            EmailAddressCheck = True
        Else
            EmailAddressCheck = False
        End If

    End Function

    'Retorna o valor por extenso
    Public Shared Function Extenso(ByVal NumValor As Double) As String
        'Visão geral da função
        'Esta função recebe o Valor que é passado para o extenso. Primeiro a variável aux_ recebe o valor trabalhado. A variável NumValor recebe o restante (fração) da
        'parte de aux_ e assim sucessivamente até que o laço (while) para quando NumValor for menor que 1000 e o processo termina passando valor até que os reais sejam
        'obtidos. Se Centavos existentes são processados para versão numérica extensa.
        'O tratamento de decimais (centavos) pela variável sTMP_ é mais longo pois foi, em tese, configurado para ler centavos mesmo com dois números depois do decimal. No caso
        'o sistema considera a possibilidade da última casa decimal ser zero. Isto fica evidente pois são bastantes Ifs para tratar mil centavos ou centavos digitados com 
        'até 2 casas decimais. Ao final sTMP_ pode ter 2 letras ou quatro (no caso de usarem mais dois números depois do ponto. Só para lembrar esta rotina é teórica e não
        'comercial. Apesar de existir a questão trabalhistas onde se trabalha com 4 casas decimais.
        'Para obter o extenso final do 'número real que é inteiro é possível trabalhar de duas maneiras, com o valor agregado junto a sRet_ ou separado de sRet_ e sTMP_
        'que é o caso da função. No caso são tratados 4 possibilidades:
        '1. Não existe casas depois do decimal, então o número de centavos existentes é zerado e deve-se afirmar que são 0 centavos
        '2. Band -Existe 1 casa depois do decimal, deve-se considerar que o número é milheiros de centavos (isto também diz que pode existir o zero da segunda letra)
        'Por exemplo: 1,10 corresponde ao valor obtido para 1,1. É preciso tomar cuidado para não perder o zero final. Figura mais como se fosse sem o zero porém é uma ilusão
        '3. Existe 2 casas depois do decimal. então está dito que é preciso verificar se a número é menor que 100 em centavos ou o último caractere é zero
        'Por exemplo: 5,51 é menor que 100 em centavos ou (5,50 tem de ter notação extensa de 50 Centavos) pois o último caractere é zero (qualquer que ele seja
        '4. Para que exista um símbolo de monetário deve-se marcar na sStrg_ com 1 letra decimal
        '5. SRTG_ trata se existe centavos ou não

        Dim aux_(9) As String
        Dim txt_(9) As String
        Dim txtNUM_(9) As String
        Dim txtVAL_(9) As String
        Dim sRET_ As String

        If (NumValor = 0) Or (IsDBNull(NumValor)) Then
            Return ""
        End If
        'Texto para milhar e superiores pois são os mesmos sem o "e"
        txt_(2) = " Mil "
        txt_(3) = " Milhão "
        txt_(4) = " Bilhão "
        txt_(5) = " Trilhão "
        'Texto para milhar e superiores pois são os mesmos exceto
        'para o milhar e assim os superiores que possuem "e"
        txtNUM_(2) = " Mil e "
        txtNUM_(3) = " Milhões "
        txtNUM_(4) = " Bilhões "
        txtNUM_(5) = " Trilhões "
        Dim Casas_Valor As Integer
        Dim sSTR As String = ""
        Dim sTMP_ As Object
        Dim sSTRg_ As String = ""
        Dim sVal As String
        Dim Pos_Decimal As Integer
        Dim Id_NumAux_ As Integer
        Dim Qtde_Multiplo As Integer

        sSTR = Trim(Str(NumValor))
        Pos_Decimal = InStr(Trim(sSTR), ".")
        'Tratamento para pegar a parte decimal, centavos existentes
        sVal = Trim(Strings.Left(sSTR, IIf(Pos_Decimal = 0, Len(sSTR), Pos_Decimal - 1)))
        Casas_Valor = Len(sVal)
        'Variável que guarda os centavos existentes
        sTMP_ = Trim(Strings.Right(sSTR, IIf(Pos_Decimal = 0, 0, Math.Abs(Pos_Decimal - Len(sSTR)))))

        If Len(sTMP_) = 4 Then
            If Val(Strings.Right(sTMP_, 2)) > 50 Then
                sTMP_ = Format(Val(sTMP_ / 100), "00")
            Else
                sTMP_ = Strings.Left(sTMP_, 2)
            End If
        End If

        'Mesmo acima de 50 ou menos de 50 tem de formatar e arredondar para cima
        If Len(sTMP_) = 3 Then
            If Val(Strings.Right(sTMP_, 1)) > 5 Then
                sTMP_ = Format((Val(sTMP_ / 10) + 0.1), "00")
            Else
                sTMP_ = Strings.Left(sTMP_, 2)
            End If
        End If
        If Len(sTMP_) = 1 Then
            sTMP_ = sTMP_ & "0"
        End If

        'Para trabalhar com os números corretamente
        If Casas_Valor Mod 3 = 0 Then
            Qtde_Multiplo = Casas_Valor \ 3
        Else
            Qtde_Multiplo = (Casas_Valor \ 3) + 1
        End If
        Id_NumAux_ = 1
        While Casas_Valor > 0
            aux_(Id_NumAux_) = IIf(Casas_Valor > 3, Strings.Right(sVal, 3), Trim(sVal))
            sVal = IIf(Casas_Valor > 3, Strings.Left(sVal, IIf(Casas_Valor < 3, 3, Casas_Valor) - 3), "")
            Casas_Valor = Len(sVal)
            Id_NumAux_ = Id_NumAux_ + 1
        End While

        ' Faz o extenso
        txtVAL_(1) = aux_(1)
        For Id_NumAux_ = 2 To Qtde_Multiplo
            txtVAL_(Id_NumAux_) = aux_(Id_NumAux_) & txtVAL_(Id_NumAux_ - 1)
        Next

        For Id_NumAux_ = Qtde_Multiplo To 1 Step -1
            If (Id_NumAux_ > 2) And (Val(aux_(Id_NumAux_)) > 1) Then
                txt_(Id_NumAux_) = txtNUM_(Id_NumAux_)
            End If

            If Id_NumAux_ = 2 Then
                If Val(aux_(1)) > 0 Then
                    If ((Strings.Right(aux_(1), 2) = "00") Or (Val(aux_(1)) < 100)) And (Val(sTMP_) = 0) Then
                        txt_(Id_NumAux_) = txtNUM_(Id_NumAux_)
                    End If
                    If Val(aux_(Id_NumAux_)) = 0 Then
                        txt_(Id_NumAux_) = "e"
                    End If
                End If
                If Val(aux_(1)) = 0 Then
                    txt_(Id_NumAux_) = RTrim(txt_(Id_NumAux_))
                End If
            End If

            If Id_NumAux_ > 2 Then
                If Val(txtVAL_(Id_NumAux_ - 1)) = 0 Then
                    txt_(Id_NumAux_) = txt_(Id_NumAux_) & "de"
                Else
                    If Val(sTMP_) = 0 Then
                        If Val(txtVAL_(2)) = 0 Then
                            If (Val(aux_(3)) > 0) And (Val(aux_(4)) > 0) Then
                                txt_(4) = txt_(4) & "e "
                            End If
                            If (Val(aux_(3)) > 0) And (Val(aux_(4)) = 0) Then
                                txt_(5) = txt_(5) & "e "
                            End If
                            If (Val(aux_(3)) = 0) And (Val(aux_(4)) > 0) Then
                                txt_(5) = txt_(5) & "e "
                            End If
                        End If

                        If (Val(aux_(2)) > 0) And (Val(aux_(1)) = 0) Then
                            If (Strings.Right(aux_(2), 2) = "00") Or (Val(aux_(2)) < 100) Then
                                If (Val(aux_(3)) > 0) Then
                                    txt_(3) = txt_(3) & "e "
                                End If
                                If (Val(aux_(3)) = 0) And (Val(aux_(4)) > 0) Then
                                    txt_(4) = txt_(4) & "e "
                                End If
                                If (Val(aux_(3)) = 0) And (Val(aux_(4)) = 0) Then
                                    txt_(5) = txt_(5) & "e "
                                End If
                            End If
                        End If

                        If (Val(aux_(2)) = 0) And (Val(aux_(1)) > 0) Then
                            If (Strings.Right(aux_(1), 2) = "00") Or (Val(aux_(1)) < 100) Then
                                If (Val(aux_(3)) > 0) Then
                                    txt_(3) = txt_(3) & "e "
                                End If
                                If (Val(aux_(3)) = 0) And (Val(aux_(4)) > 0) Then
                                    txt_(4) = txt_(4) & "e "
                                End If
                                If (Val(aux_(3)) = 0) And (Val(aux_(4)) = 0) Then
                                    txt_(5) = txt_(5) & "e "
                                End If
                            End If
                        End If
                    End If
                End If
            End If


            sRET_ = Centena(aux_(Id_NumAux_))
            sSTRg_ += sRET_
            If sRET_ <> "" Then sSTRg_ += txt_(Id_NumAux_)
        Next

        ' Parte dos centavos
        Dim sDEZ_ As String

        sDEZ_ = Dezena(sTMP_)

        If Int(NumValor) = 0 Then
            ' Inclui os centavos
            sSTRg_ = sSTRg_ & sDEZ_ & IIf(Val(sTMP_) > 1, " Centavos", " Centavo")
        End If


        If Int(NumValor) = 1 Then
            If Val(sTMP_) = 0 Then
                sSTRg_ = sSTRg_ & " Real"
            Else
                sSTRg_ = sSTRg_ & " Real e " & sDEZ_ & IIf(Val(sTMP_) > 1, " Centavos", " Centavo")
            End If
        End If

        If Int(NumValor) > 1 Then
            If Val(sTMP_) = 0 Then
                sSTRg_ = sSTRg_ & " Reais"
            Else
                sSTRg_ = sSTRg_ & " Reais e " & IIf(Val(sTMP_) > 1, sDEZ_ & " Centavos", sDEZ_ & " Centavo")
            End If
        End If

        Return sSTRg_
    End Function

#End Region


End Class
