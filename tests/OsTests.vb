''' <summary>Service records, service orders, meters and customers.</summary>
Public Class OsTests

    Public Sub New()
        Conecta()
        classMySQL.Inicializa_Dados_Integracao()
        ' User id 6 is the one the inserted records are expected to carry.
        classPrincipal.usuario.id = 6
        Sql("DELETE FROM uc WHERE id IN (9991, 9992)")
        Sql("DELETE FROM consumidor WHERE id IN (9991, 9992) OR cpf_cnpj = '111.444.777-35'")
        Sql("DELETE FROM reclamante WHERE id = 9993 OR cpf_cnpj = '529.982.247-25'")
        Sql("INSERT INTO consumidor (id, nome, cpf_cnpj, matricula, email, telefone) VALUES (9991, ?, '111.444.777-35', 700, 'ana@x.com.br', '4833334444')", "Ana")
        Sql("INSERT INTO reclamante (id, nome, cpf_cnpj, matricula, celular) VALUES (9993, ?, '529.982.247-25', 900, '48999990000')", "Rui")
        ' UC 9991 is group B, single-phase, and linked to meter 9991. UC 9992 is group A4,
        ' three-phase, with no meter. The zlc text 12345678901 ties UC 9991 to the billing row
        ' used below.
        Sql("INSERT INTO uc (id, nome, id_consumidor, id_medidor, grupo, tipo_fase, zlc) VALUES (9991, ?, 9991, 9991, 'B', 'M', '12345678901'), (9992, ?, 9991, NULL, 'A4', 'T', '12345000001')", "UC Ana", "UC Indústria")
        ' The numeric fields 2.5, 5, 1 and 30 to 60 feed the deadlines and fees expected later.
        Sql("REPLACE INTO classificacao_comercial VALUES ('30.01', ?, 'Comercial', 2.5, 5, 1, 30, 40, 50, 60)", "Ligação nova")
        Sql("REPLACE INTO medicao.medidor VALUES (9991, 'Landis', 'M1', 'N123', 5, '220V', '15A', NULL, 1234.5, 'L1', 'L2', 'L3')")
    End Sub

    <Fact>
    Public Sub Registros_de_atendimento_comercial()
        Sql("DELETE FROM atendimento_comercial WHERE protocolo IN ('880201', '880202')")
        Sql("DELETE FROM linkcenter.atendimento_comercial WHERE protocolo = '880201'")
        Dim sub1 As Integer
        ' The sub-protocol comes back through the ByRef argument as 1. The apostrophe is dropped
        ' from the observation, and a reclamante id of 0 is stored as NULL in the linkcenter copy.
        Assert.True(classPrincipal.Inserir_Registro_Atendimento_Comercial(880201, "30.01", "A", sub1, 9991, "Ana", 9991, "UC Ana", 0, "", "d'água", "Telefone"))
        Assert.Equal(1, sub1)
        Assert.Equal("1 dágua NULL", Valor("SELECT CONCAT_WS(' ', sub_protocolo, observacao, IFNULL(id_reclamante, 'NULL')) FROM linkcenter.atendimento_comercial WHERE protocolo = '880201'"))
        ' A closing event on the same protocol receives sub-protocol 2.
        Assert.True(classPrincipal.Inserir_Registro_Atendimento_Comercial(880201, "30.01", "F", sub1))
        Assert.Equal(2, sub1)

        Dim subs As New List(Of Integer)
        For Each evento In {"A", "A", "F"}
            Dim s As Integer
            classPrincipal.InserirRegistro("880202", "30.01", evento, s, 9991, "Ana", pstrObservacao:="obs")
            subs.Add(s)
        Next
        ' The closing event joins the newest open entry.
        Assert.Equal({1, 2, 2}, subs.ToArray())
        ' The three rows are stored in call order and carry user 6 from the constructor.
        Assert.Equal("1A,2A,2F", Valor("SELECT GROUP_CONCAT(CONCAT(sub_protocolo, evento) ORDER BY id) FROM atendimento_comercial WHERE protocolo = '880202' AND id_usuario = 6"))
    End Sub

    <Fact>
    Public Sub AbrirOS_prazo_por_zona_e_grupo_e_dados_do_medidor()
        Sql("DELETE FROM os WHERE id = '880203'")
        ' Each call returns the next sub number. Sub 1 (UC 9991, "R") gets a deadline of 5.00 and
        ' the UC name. Sub 2 with no UC gets 2.50 and keeps the name and reclamante 9991. Sub 3
        ' (UC 9992, "U") gets 1.00, and the explicit pPrazo of 3.5 on sub 4 is stored as given,
        ' along with kw 1.5.
        Assert.Equal(1, classPrincipal.AbrirOS("880203", 9991, "30.01", "Ana", "Pedido", 9991, "R"))
        Assert.Equal(2, classPrincipal.AbrirOS("880203", 9991, "30.01", "Ana", "Pedido"))
        Assert.Equal(3, classPrincipal.AbrirOS("880203", 9991, "30.01", "Ana", "Pedido", 9992, "U"))
        Assert.Equal(4, classPrincipal.AbrirOS("880203", 9991, "30.01", "Ana", "Pedido", 9992, "U", 1.5, "MONOFÁSICO", pPrazo:=3.5))
        Assert.Equal("R 5.00 UC Ana Ligação nova Comercial Incluída", Valor("SELECT CONCAT_WS(' ', ti, prazo, nome, descr_class_comercial, unidade, status) FROM os WHERE id = '880203' AND id_sub = 1"))
        Assert.Equal("U 2.50 Ana 9991", Valor("SELECT CONCAT_WS(' ', ti, prazo, nome, id_reclamante) FROM os WHERE id = '880203' AND id_sub = 2"))
        Assert.Equal("1.00", Valor("SELECT CONCAT(prazo) FROM os WHERE id = '880203' AND id_sub = 3"))
        Assert.Equal("3.50 1.5", Valor("SELECT CONCAT_WS(' ', prazo, kw) FROM os WHERE id = '880203' AND id_sub = 4"))
        ' The meter fields are copied from meter 9991. Its NULL constant is stored as 1.
        Assert.Equal("9991 Landis M1 N123 5 220V 15A 1 1234.5 L1 L2 L3", Valor("SELECT CONCAT_WS(' ', id_medidor, medidor_marca, medidor_modelo, medidor_numero, medidor_num_digitos, medidor_tensao, medidor_corrente, medidor_constante, medidor_leitura_kwh, medidor_lacre, medidor_lacre_caixa, medidor_outros_lacres) FROM os WHERE id = '880203' AND id_sub = 1"))

        ' Naming sub-protocol 1 concludes only that row and marks it approved. The next call, with
        ' no sub given, cancels all four rows and dates each conclusion.
        classPrincipal.ConcluirOS("880203", subProtocolo:=1)
        Assert.Equal("Concluída Aprovada,Incluída,Incluída,Incluída", Valor("SELECT GROUP_CONCAT(CONCAT_WS(' ', status, status_sub) ORDER BY id_sub) FROM os WHERE id = '880203'"))
        classPrincipal.ConcluirOS("880203", "Cancelada", "")
        Assert.Equal(4, CInt(Valor("SELECT COUNT(*) FROM os WHERE id = '880203' AND status = 'Cancelada' AND data_conclusao IS NOT NULL")))
    End Sub

    <Fact>
    Public Sub Historico_da_OS_chega_ao_faturamento()
        Sql("DELETE FROM os_historico WHERE id_atendimento = '880204'")
        ' zona 123, livro 45 and conta 678901 are UC 9991's zlc, 12345678901, split into 3, 2 and
        ' 6 digits.
        Sql("REPLACE INTO fatwin.uc_faturamento (zona, livro, conta, historico) VALUES ('123', '45', '678901', 'antigo')")
        classPrincipal.GravarHistoricoOs("Troca d'O \ medidor", 9991, 9991, 0, "880204", 1)
        ' Apostrophes and backslashes are removed, so "d'O \ " becomes "dO" followed by two
        ' spaces.
        Assert.Equal("Troca dO  medidor", Valor("SELECT historico FROM os_historico WHERE id_atendimento = '880204'"))
        Dim historico = CStr(Valor("SELECT historico FROM fatwin.uc_faturamento WHERE zona = '123'"))
        ' The billing history keeps its old text and gains a CRLF plus a "[dd/MM/yyyy HH:mm]: "
        ' stamp before the new entry.
        Assert.Matches("^antigo\r\n\[\d\d/\d\d/\d{4} \d\d:\d\d\]: Troca dO  medidor$", historico)
        ' A new connection's history stays out of billing.
        classPrincipal.GravarHistoricoOs("Ligação", 9991, 9991, 0, "880204", 2, "1")
        Assert.Equal(historico, Valor("SELECT historico FROM fatwin.uc_faturamento WHERE zona = '123'"))

        Sql("REPLACE INTO fatwin.configuracoes (nome, valor) VALUES ('teste.fw', ' 12 ')")
        ' The value comes back trimmed. A missing name gives "-1".
        Assert.Equal("12", classFatWin.FW_GetConfig("teste.fw"))
        Assert.Equal("-1", classFatWin.FW_GetConfig("teste.nao_ha"))
    End Sub

    <Fact>
    Public Sub Medidor_e_historico_do_ramal()
        Sql("DELETE FROM medicao.ramal_historico WHERE id_ramal = 77")
        classPrincipal.GravarHistoricoRamal(880205, 1, "OS", 77, "Troca d'ramal", 9991)
        ' Unlike the os history, the apostrophe is kept here. The row records user 6, and its two
        ' timestamps are equal.
        Assert.Equal("880205 OS Troca d'ramal 6 1", Valor("SELECT CONCAT_WS(' ', id_docto, tipo_docto, historico, id_usuario, data = data_hora_usuario) FROM medicao.ramal_historico WHERE id_ramal = 77"))
        classPrincipal.AtualizaMedidor(9991, "modelo", "M'2")
        ' The field named by the second argument receives the value, apostrophe included.
        Assert.Equal("M'2", Valor("SELECT modelo FROM medicao.medidor WHERE id = 9991"))
    End Sub

    <Fact>
    Public Sub Consumidores_contatos_matricula_banco_e_taxa()
        ' A CPF is found in either consumidor or reclamante. With "C", only consumidor is
        ' searched, so Rui's CPF is not found.
        Assert.True(classPrincipal.IsConsumidorCadastrado("111.444.777-35"))
        Assert.True(classPrincipal.IsConsumidorCadastrado("529.982.247-25"))
        Assert.False(classPrincipal.IsConsumidorCadastrado("529.982.247-25", "C"))
        Assert.False(classPrincipal.IsConsumidorCadastrado("000.000.000-00"))

        Dim email = "x", fone = "x", celular = "x", fax = "x"
        ' With reclamante 0 the consumer's contacts are used. With 9993 all four outputs are
        ' rewritten from the reclamante, blank where the reclamante has no value.
        classPrincipal.GetContatosConsumidorReclamante(9991, 0, 9991, email, fone, celular, fax)
        Assert.Equal({"ana@x.com.br", "4833334444", "", ""}, {email, fone, celular, fax})
        classPrincipal.GetContatosConsumidorReclamante(9991, 9993, 9991, email, fone, celular, fax)
        Assert.Equal({"", "", "48999990000", ""}, {email, fone, celular, fax})

        ' The next matricula is one more than the highest in either table.
        Assert.Equal(CInt(Valor("SELECT GREATEST(MAX(c.matricula), (SELECT MAX(matricula) FROM reclamante)) + 1 FROM consumidor c")), classPrincipal.GetMatricula())

        Sql("DELETE FROM banco WHERE id IN (9994, 9995)")
        Sql("INSERT INTO banco (id, descricao, grupo, conta_padrao) VALUES (9994, 'Caixa', 'G9', 0), (9995, ?, 'G9', 1)", "Banco Padrão")
        Dim idBanco As Integer = -1, descricao As String = "nenhum"
        ' The bank marked conta_padrao in group G9 is returned. For G0, which has no bank, the
        ' outputs keep their previous values.
        classPrincipal.GetInfoBancoPadrao(idBanco, descricao, "G9")
        Assert.Equal(9995, idBanco)
        Assert.Equal("Banco Padrão", descricao)
        classPrincipal.GetInfoBancoPadrao(idBanco, descricao, "G0")
        Assert.Equal(9995, idBanco)

        ' UC 9991 (single-phase) gets 30 and UC 9992 (three-phase) gets 60, the first and last of
        ' the four fee values in the classification row.
        Assert.Equal(30, classPrincipal.getValorTaxaPorFase(9991, "30.01"))
        Assert.Equal(60, classPrincipal.getValorTaxaPorFase(9992, "30.01"))
    End Sub
End Class
