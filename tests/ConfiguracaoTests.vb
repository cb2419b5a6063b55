''' <summary>Settings.</summary>
Public Class ConfiguracaoTests

    ''' <summary>
    ''' Writes each module's database-name setting under integracao.bd.&lt;name&gt; and expects
    ''' Inicializa_Dados_Integracao to copy it into classPrincipal. medicao and contab get no
    ''' setting written here and are expected under those names.
    ''' </summary>
    <Fact>
    Public Sub Inicializa_Dados_Integracao_le_os_bancos_dos_modulos()
        Conecta()
        Dim nomes As String() = {"dda_selteza", "mcpse_selteza", "cep_selteza", "cbo_selteza", "cnae_selteza", "auditoria"}
        For Each n In nomes
            classPrincipal.SetConfig("integracao.bd." & n, "string", "bd_" & n)
        Next
        classMySQL.Inicializa_Dados_Integracao()
        Assert.Equal("bd_dda_selteza", classPrincipal.strBD_Dda_Selteza)
        Assert.Equal("bd_mcpse_selteza", classPrincipal.strBD_Mcpse_Selteza)
        Assert.Equal("bd_cep_selteza", classPrincipal.strBD_Cep_Selteza)
        Assert.Equal("bd_cbo_selteza", classPrincipal.strBD_Cbo_Selteza)
        Assert.Equal("bd_cnae_selteza", classPrincipal.strBD_Cnae_Selteza)
        Assert.Equal("bd_auditoria", classPrincipal.strBD_Audit_Selteza)
        Assert.Equal("medicao", classPrincipal.strBD_Medicao)
        Assert.Equal("contab", classPrincipal.strBD_Contab)
    End Sub

    ''' <summary>
    ''' Both key forms are deleted first, then only the older form bd.integracao.almox is written,
    ''' so strBD_Almox must come from it. strBD_Fornecedor has neither key and is expected empty.
    ''' </summary>
    <Fact>
    Public Sub Inicializa_Dados_Integracao_usa_as_chaves_antigas()
        Conecta()
        Sql("DELETE FROM configuracoes WHERE nome IN ('integracao.bd.almox', 'bd.integracao.almox')")
        Sql("INSERT INTO configuracoes (nome, tipo, valor) VALUES ('bd.integracao.almox', 'string', ?)", "almox_antigo")
        classMySQL.Inicializa_Dados_Integracao()
        Assert.Equal("almox_antigo", classPrincipal.strBD_Almox)
        Assert.Equal("", classPrincipal.strBD_Fornecedor)
    End Sub

    <Fact>
    Public Sub SetConfig_e_GetConfig_com_tipo()
        Conecta()
        Sql("DELETE FROM configuracoes WHERE nome LIKE 'teste.tipo.%'")
        ' The type name is stored with each value. The fifth argument becomes the row's descricao,
        ' which the query below reads.
        classPrincipal.SetConfig("teste.tipo.inteiro", "Número Inteiro", 42, "0", "Inteiro")
        ' "2,5" uses the comma decimal mark of pt-BR, the culture Conecta sets, and reads back as
        ' 2.5.
        classPrincipal.SetConfig("teste.tipo.real", "Número Real", "2,5")
        classPrincipal.SetConfig("teste.tipo.logico", "Boolean", "False")
        ' The quote and the backslash check that the value is escaped for SQL when written and
        ' comes back unchanged.
        classPrincipal.SetConfig("teste.tipo.texto", "String", "D'Ávila \ 1")
        Assert.Equal(42, classPrincipal.GetConfig("teste.tipo.inteiro"))
        Assert.Equal(2.5, classPrincipal.GetConfig("teste.tipo.real"))
        ' The setting exists, so its False is returned and the default True is ignored.
        Assert.Equal(False, classPrincipal.GetConfig("teste.tipo.logico", True))
        Assert.Equal("D'Ávila \ 1", classPrincipal.GetConfig("teste.tipo.texto"))
        Assert.Equal("Inteiro", Valor("SELECT descricao FROM configuracoes WHERE nome = 'teste.tipo.inteiro'"))
        ' Updating keeps one row.
        classPrincipal.SetConfig("teste.tipo.inteiro", "Número Inteiro", 43)
        Assert.Equal(43, classPrincipal.GetConfig("teste.tipo.inteiro"))
        ' The second SetConfig must update the row in place, not add a second one.
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM configuracoes WHERE nome = 'teste.tipo.inteiro'")))
        ' A missing setting gives the default.
        Assert.Equal("padrão", classPrincipal.GetConfig("teste.tipo.nao_ha", "padrão"))
        Assert.Equal("", classPrincipal.GetConfig("teste.tipo.nao_ha"))
    End Sub

    <Fact>
    Public Sub SetShowInTaskbar_segue_a_configuracao()
        Conecta()
        ' With the setting deleted, ShowInTaskbar is expected to be True; writing False then turns
        ' it off.
        Sql("DELETE FROM configuracoes WHERE nome = 'sistema.forms.showInTaskbar'")
        Using f As New Form
            classPrincipal.SetShowInTaskbar(f)
            Assert.True(f.ShowInTaskbar)
            classPrincipal.SetConfig("sistema.forms.showInTaskbar", "Boolean", "False")
            classPrincipal.SetShowInTaskbar(f)
            Assert.False(f.ShowInTaskbar)
        End Using
    End Sub

    <Fact>
    Public Sub Configuracao_principal_grava_e_le()
        Conecta()
        ' The setting lives in the nss database's configuracao table, keyed by parametro; an
        ' absent one reads as empty text.
        Sql("DELETE FROM nss.configuracao WHERE parametro = 'teste.principal'")
        Assert.Equal("", classPrincipal.GetConfigPrincipal("teste.principal"))
        classPrincipal.SetConfigPrincipal("teste.principal", "C:\dados", "Pasta")
        Assert.Equal("C:\dados", classPrincipal.GetConfigPrincipal("teste.principal"))
        ' The quote checks escaping. No description is given here, and the query below shows that
        ' the earlier "Pasta" is kept.
        classPrincipal.SetConfigPrincipal("teste.principal", "O'Neil")
        Assert.Equal("O'Neil", classPrincipal.GetConfigPrincipal("teste.principal"))
        Assert.Equal("Pasta", Valor("SELECT descricao FROM nss.configuracao WHERE parametro = 'teste.principal'"))
    End Sub

    <Fact>
    Public Sub Versao_do_executavel()
        Conecta()
        ' The three cases run in order on one setting: absent, then newer, then older.
        Sql("DELETE FROM configuracoes WHERE nome = 'sistema.versaoExecutavel'")
        ' Without the setting, this machine's version is written.
        Assert.True(classPrincipal.validaVersaoExecutavel())
        ' With no setting, validaVersaoExecutavel returns True and stores this build's
        ' ProductVersion.
        Assert.Equal(Application.ProductVersion, classPrincipal.GetConfig("sistema.versaoExecutavel"))
        ' A newer version in the database stops the program.
        classPrincipal.SetConfig("sistema.versaoExecutavel", "String", "9.0.0")
        Dim ok As Boolean = True
        Dim textos = Mensagens(Sub() ok = classPrincipal.validaVersaoExecutavel())
        Assert.False(ok)
        ' The refusal is shown in a single box whose text includes the version from the database.
        Assert.Contains("9.0.0", Assert.Single(textos))
        ' An older one is replaced by this machine's.
        classPrincipal.SetConfig("sistema.versaoExecutavel", "String", "0.0.1")
        Assert.True(classPrincipal.validaVersaoExecutavel())
        ' An older stored version is overwritten with ProductVersion, and the check passes.
        Assert.Equal(Application.ProductVersion, classPrincipal.GetConfig("sistema.versaoExecutavel"))
    End Sub
End Class
