''' <summary>Text, documents and formats, state registration.</summary>
Public Class TextoTests

    <Fact>
    Public Sub Extenso_escreve_reais_e_centavos()
        ' 125.5 is split into 125 reais and 50 centavos, joined with "e".
        Assert.Equal("Cento e Vinte e Cinco Reais e Cinquenta Centavos", classPrincipal.Extenso(125.5))
    End Sub

    <Theory>
    <InlineData(1, "Um Real")>
    <InlineData(0.01, "Um Centavo")>
    <InlineData(1.01, "Um Real e Um Centavo")>
    <InlineData(1.2375, "Um Real e Vinte e Quatro Centavos")>
    <InlineData(1001, "Um Mil e Um Reais")>
    <InlineData(21000, "Vinte e Um Mil Reais")>
    <InlineData(1000000, "Um Milhão de Reais")>
    <InlineData(2000000, "Dois Milhões de Reais")>
    <InlineData(1234567.89, "Um Milhão Duzentos e Trinta e Quatro Mil Quinhentos e Sessenta e Sete Reais e Oitenta e Nove Centavos")>
    <InlineData(0, "")>
    Public Sub Extenso_milhares_milhoes_e_centavos(ByVal valor As Double, ByVal esperado As String)
        Assert.Equal(esperado, classPrincipal.Extenso(valor))
    End Sub

    <Fact>
    Public Sub Centena_dezena_e_unidade()
        ' Centena takes a three-digit string: 100 alone is "Cem", but with units it becomes "Cento
        ' e", as in 105.
        Assert.Equal("Cem", classPrincipal.Centena("100"))
        Assert.Equal("Duzentos", classPrincipal.Centena("200"))
        Assert.Equal("Cento e Cinco", classPrincipal.Centena("105"))
        Assert.Equal("Quarenta", classPrincipal.Dezena("40"))
        Assert.Equal("Dezessete", classPrincipal.Dezena("17"))
        ' A leading zero leaves only the unit word.
        Assert.Equal("Cinco", classPrincipal.Dezena("05"))
        ' A zero unit gives an empty string, so zeros add no word to composed numbers.
        Assert.Equal("", classPrincipal.Unidade("0"))
    End Sub

    <Fact>
    Public Sub Crypt_desfaz_a_si_mesmo()
        ' Crypt is its own inverse: applying it twice gives back the input.
        Dim oculto As String = classPrincipal.Crypt("senha")
        Assert.NotEqual("senha", oculto)
        Assert.Equal("senha", classPrincipal.Crypt(oculto))
    End Sub

    <Fact>
    Public Sub FirstToUpper_palavras_curtas_e_siglas()
        ' Each word is lowercased and then capitalized, except short joining words such as "da".
        ' Single letters are still capitalized, and in "e.u.a." only the first letter is raised.
        Assert.Equal("José da Silva E.u.a. Santos A B", classPrincipal.FirstToUpper("JOSÉ DA SILVA e.u.a. SANTOS a b"))
    End Sub

    <Fact>
    Public Sub Acentos_e_caracteres_especiais()
        ' Accents and the ordinal sign are reduced to plain letters: ç becomes c, ã becomes a, ñ
        ' becomes n and º becomes o.
        Assert.Equal("Acao n o", classPrincipal.RemoveSpecialChar("Ação ñ º"))
        ' Retira_Acentuacao leaves the uppercase Ñ as it is while stripping the lowercase accents.
        Assert.Equal("Sao Ñ cao", classPrincipal.Retira_Acentuacao("São Ñ ção"))
        ' Spaces, "!" and brackets are dropped, while -, @, ., % and ç are kept. Nothing gives an
        ' empty string.
        Assert.Equal("ab-c@d.e%ç", classPrincipal.Clear_Charecter_Accented("a b-c@d.e%ç![]"))
        Assert.Equal("", classPrincipal.Clear_Charecter_Accented(Nothing))
    End Sub

    <Fact>
    Public Sub Cnpj_e_cpf()
        Assert.True(classPrincipal.validaCnpj("11.222.333/0001-81"))
        ' Changing only the last check digit must make the number invalid.
        Assert.False(classPrincipal.validaCnpj("11.222.333/0001-82"))
        Assert.True(classPrincipal.ValidarCPF_CNPJ("11.222.333/0001-81"))
        Assert.False(classPrincipal.ValidarCPF_CNPJ("11.222.333/0001-82"))
        Assert.True(classPrincipal.ValidarCPF_CNPJ("111.444.777-35"))
        Assert.False(classPrincipal.ValidarCPF_CNPJ("111.444.777-36"))
        ' The person type must agree with the length.
        Assert.True(classPrincipal.ValidarCPF_CNPJ("111.444.777-35", "F"))
        Assert.False(classPrincipal.ValidarCPF_CNPJ("111.444.777-35", "J"))
        Assert.False(classPrincipal.ValidarCPF_CNPJ("11.222.333/0001-81", "F"))
        ' Four digits fit neither an 11-digit CPF nor a 14-digit CNPJ.
        Assert.False(classPrincipal.ValidarCPF_CNPJ("1234"))
    End Sub

    <Fact>
    Public Sub Email_telefone_zona_e_cbo()
        Assert.True(classPrincipal.EmailAddressCheck("joao.silva@empresa.com.br"))
        ' A leading digit makes the address invalid, and so does a domain without a dot.
        Assert.False(classPrincipal.EmailAddressCheck("1joao@empresa.com"))
        Assert.False(classPrincipal.EmailAddressCheck("joao@empresa"))
        ' The leading 0 is dropped, and an 11-digit number splits its local part 5-4. With 8
        ' digits, the second argument supplies the area code.
        Assert.Equal("(48) 98888-7777", classPrincipal.FormatTelefone("048988887777"))
        Assert.Equal("(48) 3333-4444", classPrincipal.FormatTelefone("(48) 3333-4444"))
        Assert.Equal("(49) 8888-7777", classPrincipal.FormatTelefone("8888-7777", "49"))
        ' Too few digits are returned as given, and a text with no digits gives an empty string.
        Assert.Equal("123", classPrincipal.FormatTelefone("123"))
        Assert.Equal("", classPrincipal.FormatTelefone("sem número"))
        Assert.Equal("2.1.2.4-05", classPrincipal.FormatCBO("2124-05"))
        Assert.Equal("0.0.0.1-23", classPrincipal.FormatCBO("123"))
        ' Eleven digits split 3.2.6; any other length gives an empty string.
        Assert.Equal("123.45.678901", classPrincipal.FormatZonaLivroConta("12345678901"))
        Assert.Equal("", classPrincipal.FormatZonaLivroConta("1234"))
    End Sub

    <Fact>
    Public Sub Inscricao_estadual_mascara()
        ' The state code is case-insensitive. For AC, the mask depends on the length: 13 and 9
        ' digits get different masks.
        Assert.Equal("###,###,###", classValidaIE.GetIEMask("251.040.852", "sc"))
        Assert.Equal("##,###,###/###-##", classValidaIE.GetIEMask("0100482300112", "AC"))
        Assert.Equal("##,##,####-#", classValidaIE.GetIEMask("010048230", "AC"))
        ' A wrong length or an unknown state gives an empty mask.
        Assert.Equal("", classValidaIE.GetIEMask("12345", "SC"))
        Assert.Equal("", classValidaIE.GetIEMask("251040852", "XX"))
    End Sub

    <Fact>
    Public Sub Inscricao_estadual_valida()
        ' The stand-in's rule: the last digit is the mod-11 check digit of the others.
        Assert.Equal(classValidaIE.RetIE.IEValida, classValidaIE.IsIeValida("251.040.852", "sc"))
        Assert.Equal(classValidaIE.RetIE.IEInvalida, classValidaIE.IsIeValida("251.040.853", "SC"))
        ' An unknown state or an empty number is reported as ParamInvalido, not IEInvalida.
        Assert.Equal(classValidaIE.RetIE.ParamInvalido, classValidaIE.IsIeValida("251040852", "XX"))
        Assert.Equal(classValidaIE.RetIE.ParamInvalido, classValidaIE.IsIeValida("", "SC"))
    End Sub
End Class
