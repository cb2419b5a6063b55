''' <summary>Field values, single values, report data, schema questions, references.</summary>
Public Class ConsultaTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so this runs before every test. It resets regional
    ''' rows 9971 to 9973, and row 9973 gets a NULL descricao that several checks rely on.
    ''' </summary>
    Public Sub New()
        Conecta()
        Sql("DELETE FROM regional WHERE id BETWEEN 9971 AND 9973")
        Sql("INSERT INTO regional (id, descricao) VALUES (9971, ?), (9972, ?), (9973, NULL)", "D'Ávila", "Sul")
    End Sub

    <Fact>
    Public Sub ValidarCampo_por_tipo_de_coluna()
        Dim rs As New ADODB.Recordset
        ' Row 9971 plus NULL casts to DATETIME and SIGNED give one field of each kind that
        ' ValidarCampo handles.
        Assert.True(classMySQL.Consultar("SELECT descricao, id, CAST(NULL AS DATETIME) AS quando, CAST(NULL AS SIGNED) AS numero FROM regional WHERE id = 9971", rs))
        ' Text comes back with its quote doubled, ready to be placed inside an SQL string.
        Assert.Equal("D''Ávila", classPrincipal.ValidarCampo(rs.Fields("descricao")))
        Assert.Equal(9971, classPrincipal.ValidarCampo(rs.Fields("id")))
        ' A NULL date gives empty text and a NULL number gives "0"; a second argument replaces the
        ' number's fallback.
        Assert.Equal("", classPrincipal.ValidarCampo(rs.Fields("quando")))
        Assert.Equal("0", classPrincipal.ValidarCampo(rs.Fields("numero")))
        Assert.Equal("NULL", classPrincipal.ValidarCampo(rs.Fields("numero"), "NULL"))
        ' Moving past the only row leaves the recordset at its end, where the field is expected to
        ' read as empty text.
        rs.MoveNext()
        Assert.Equal("", classPrincipal.ValidarCampo(rs.Fields("descricao")))
    End Sub

    <Fact>
    Public Sub Formato_pelo_tipo_de_dado()
        Assert.Equal("texto", classPrincipal.GetFormatoCampoDataType("varchar"))
        Assert.Equal("inteiro", classPrincipal.GetFormatoCampoDataType("int"))
        Assert.Equal("double", classPrincipal.GetFormatoCampoDataType("bigint"))
        Assert.Equal("decimal", classPrincipal.GetFormatoCampoDataType("decimal"))
        Assert.Equal("data_hora", classPrincipal.GetFormatoCampoDataType("timestamp"))
        Assert.Equal("objeto", classPrincipal.GetFormatoCampoDataType("point"))
        ' Only a bare type name maps to a format: "int(11)", with its size, gives empty text, and
        ' bigint maps to double.
        Assert.Equal("", classPrincipal.GetFormatoCampoDataType("int(11)"))
    End Sub

    <Fact>
    Public Sub Valores_unicos_e_contagens()
        Assert.Equal("Sul", classPrincipal.GetValorCampoTabela("descricao", "regional", "id = 9972"))
        ' Row 9973 has a NULL descricao, so the default comes back, just as for id 0, where no row
        ' matches.
        Assert.Equal("padrão", classPrincipal.GetValorCampoTabela("descricao", "regional", "id = 9973", "padrão"))
        Assert.Equal("nenhum", classPrincipal.GetValorCampoTabela("descricao", "regional", "id = 0", "nenhum"))
        ' With the fifth argument True, the last argument is run as a whole query and the empty
        ' names are not used.
        Assert.Equal(9972, classPrincipal.GetValorCampoTabela("", "", "", Nothing, True, "SELECT MAX(id) FROM regional WHERE id BETWEEN 9971 AND 9972"))
        ' All three rows count, including the one with NULL descricao.
        Assert.Equal(3, classPrincipal.GetCountTabela("regional", , , "id BETWEEN 9971 AND 9973"))
        Assert.Equal(0, classPrincipal.GetCountTabela("regional", , , "id = 0"))
        Assert.Equal(1, classPrincipal.GetCountTabela("regional", "descricao", "descricao", "id BETWEEN 9971 AND 9973"))
        Assert.True(classPrincipal.VerificaRegistroTabela("id", "regional", "id = 9971"))
        Assert.False(classPrincipal.VerificaRegistroTabela("id", "regional", "id = 0"))
    End Sub

    <Fact>
    Public Sub Dados_de_relatorio_e_descricoes_por_id()
        Sql("DELETE FROM empresa WHERE id_empresa = 1")
        ' The single empresa row feeds both the report header and the portrait footer.
        Sql("INSERT INTO empresa (id_empresa, sigla, razao_social, cidade, uf) VALUES (1, 'CEL', ?, ?, 'SC')", "Cooperativa de Eletricidade", "Urussanga")
        Dim cabecalho = classPrincipal.GetCabecalhoRelatorio("Relatório d'OS", "Sub \ título", "frmOs")
        Assert.Equal("Relatório d'OS", cabecalho.Fields("titulo_relatorio").Value)
        Assert.Equal("Sub \ título", cabecalho.Fields("subtitulo_relatorio").Value)
        Assert.Equal("Cooperativa de Eletricidade", cabecalho.Fields("razao_social").Value)
        Dim rodape As ADODB.Recordset = classPrincipal.GetRodapeRelatorioRetrato(1)
        Assert.Equal("Urussanga", rodape.Fields("cidade").Value)
        ' There is no empresa 0, so the footer is Nothing.
        Assert.Null(classPrincipal.GetRodapeRelatorioRetrato(0))

        Sql("DELETE FROM classe WHERE id = 9974")
        Sql("DELETE FROM tarifa_classe WHERE id = 7")
        Sql("INSERT INTO tarifa_classe VALUES (7, 'B1', 'Residencial', 'B1.1', 'Baixa renda')")
        Sql("INSERT INTO classe (id, descricao, id_tarifa_classe) VALUES (9974, 'Residencial', 7)")
        ' The tarifa_classe id is padded to five digits (7 gives 00007), followed by the two code
        ' and description pairs.
        Assert.Equal("00007 / B1 - Residencial / B1.1 - Baixa renda", classPrincipal.GetClasseTarifaria(9974))
        Assert.Equal("", classPrincipal.GetClasseTarifaria(0))

        Sql("DELETE FROM selteza.sistemas WHERE id = 77")
        Sql("INSERT INTO selteza.sistemas (id, prefixo_tabelas) VALUES (77, 'os_')")
        Assert.Equal(77, classPrincipal.GetIdSistema("os_"))
        Assert.Equal(0, classPrincipal.GetIdSistema("nada_"))

        Assert.Equal("9972. Sul", classPrincipal.GetRegional(9972, False))
        Assert.Equal("9972. Sul", classPrincipal.GetRegional(9972, False, "modulos"))
        Assert.Equal("", classPrincipal.GetRegional(9972, True))

        Sql("DELETE FROM material WHERE id = 9975")
        Sql("INSERT INTO material (id, descricao) VALUES (9975, ?)", "Cabo 10mm")
        Assert.Equal("Cabo 10mm", classPrincipal.GetDescricaoMaterial(9975))
        Assert.Equal("<Material não cadastrado>", classPrincipal.GetDescricaoMaterial(0))
        Sql("DELETE FROM familia WHERE id = 9976")
        Sql("INSERT INTO familia (id, descricao) VALUES (9976, ?)", "Postes")
        Assert.Equal("Postes", classPrincipal.GetDescricaoFamilia(9976))
        Assert.Equal("<Família não cadastrada>", classPrincipal.GetDescricaoFamilia(0))
    End Sub

    <Fact>
    Public Sub GetHistorico_troca_so_o_que_foi_dado()
        Sql("DELETE FROM natureza WHERE id = 9977")
        Sql("INSERT INTO natureza (id, historico) VALUES (9977, ?)", "Doc [NRDOCTO] de [DATA] no valor [VALOR]")
        ' Each placeholder that gets a value is replaced. 10.5 is written as 10,50 in the pt-BR
        ' format, with two decimals.
        Assert.Equal("Doc 123 de 05/01/2024 no valor 10,50", classPrincipal.GetHistorico(9977, "123", 10.5, "05/01/2024"))
        ' Placeholders with no value stay in the text, and 1234.5 becomes 1.234,50 with a
        ' thousands dot.
        Assert.Equal("Doc [NRDOCTO] de [DATA] no valor 1.234,50", classPrincipal.GetHistorico(9977, , 1234.5))
        Assert.Equal("", classPrincipal.GetHistorico(0))
    End Sub

    <Fact>
    Public Sub Perguntas_ao_esquema()
        Assert.True(classPrincipal.VerificaSeExisteDabaBase("nss"))
        Assert.False(classPrincipal.VerificaSeExisteDabaBase("nao_existe"))
        Assert.True(classPrincipal.VerificaSeExisteTabela("os"))
        ' Without a database argument, the table is looked up in the current database; medidor
        ' exists only in medicao, so the next check is False.
        Assert.True(classPrincipal.VerificaSeExisteTabela("medidor", "medicao"))
        Assert.False(classPrincipal.VerificaSeExisteTabela("medidor"))
        Assert.True(classPrincipal.VerificaSeExisteColuna("modulos", "os", "prazo"))
        Assert.False(classPrincipal.VerificaSeExisteColuna("modulos", "os", "nao_ha"))
        Assert.True(classPrincipal.VerificaColunaObrigatoria("os", "id_sub"))
        Assert.False(classPrincipal.VerificaColunaObrigatoria("os", "prazo"))
        Assert.Equal("Classes de consumo", classPrincipal.GetTableComment("classe"))
        Assert.Equal("", classPrincipal.GetTableComment("regional"))
        Assert.Equal("Descrição da classe", classPrincipal.GetColumnComment("classe", "descricao"))
        ' The key columns come back as an array, in the order id, id_sub.
        Assert.Equal({"id", "id_sub"}, classPrincipal.GetPrimaryKeysTable("os"))
        Assert.Equal({"cpf_cnpj"}, classPrincipal.GetUniqueKeysTable("consumidor"))
        ' A table with no unique key gives Nothing rather than an empty array.
        Assert.Null(classPrincipal.GetUniqueKeysTable("os"))
        Assert.Equal("decimal", classPrincipal.GetDataTypeColumnName("os", "prazo"))
        Assert.Equal("int", classPrincipal.GetDataTypeColumnName("medidor", "id", "medicao"))
    End Sub

    <Fact>
    Public Sub VerificaValorUniqueKey_com_e_sem_a_propria_chave()
        ' The uc rows that refer to the consumer are deleted first, so the consumer row can go.
        Sql("DELETE FROM uc WHERE id_consumidor = 9978")
        Sql("DELETE FROM consumidor WHERE id = 9978")
        Sql("INSERT INTO consumidor (id, nome, cpf_cnpj) VALUES (9978, ?, ?)", "Ana", "390.533.447-05")
        Assert.True(classPrincipal.VerificaValorUniqueKey("consumidor", "cpf_cnpj", "390.533.447-05"))
        ' The extra condition excludes the row itself, so its own value no longer counts as taken.
        Assert.False(classPrincipal.VerificaValorUniqueKey("consumidor", "cpf_cnpj", "390.533.447-05", " AND id <> 9978"))
        Assert.True(classPrincipal.VerificaValorUniqueKey("consumidor", "id", "9978"))
        ' "abc" does not match any id in the int column, so the value is reported free.
        Assert.False(classPrincipal.VerificaValorUniqueKey("consumidor", "id", "abc"))
        ' turno is created here if it is missing; the TIME column checks a value written as a time
        ' string.
        Sql("CREATE TABLE IF NOT EXISTS turno (id INT PRIMARY KEY, inicio TIME)")
        Sql("REPLACE INTO turno VALUES (2, '14:30:00')")
        Assert.True(classPrincipal.VerificaValorUniqueKey("turno", "inicio", "14:30:00"))
    End Sub

    <Fact>
    Public Sub Registro_em_uso_por_chave_estrangeira()
        Sql("DELETE FROM uc WHERE id = 9979")
        Sql("DELETE FROM consumidor WHERE id IN (9979, 9980)")
        Sql("INSERT INTO consumidor (id, nome) VALUES (9979, 'Usado'), (9980, 'Livre')")
        ' Consumer 9979 is referenced by a uc row, and 9980 is not.
        Sql("INSERT INTO uc (id, nome, id_consumidor) VALUES (9979, 'UC', 9979)")
        Assert.True(classPrincipal.Verifica_Registro_Em_Uso("modulos", "consumidor", 9979))
        Assert.False(classPrincipal.Verifica_Registro_Em_Uso("modulos", "consumidor", 9980))
        ' With uc in the last argument and the table name in backquotes, the reference is expected
        ' not to be counted.
        Assert.False(classPrincipal.Verifica_Registro_Em_Uso("modulos", "`consumidor`", 9979, {"uc"}))
        ' A referenced record is expected to give the text "Unidades consumidoras"; an
        ' unreferenced one gives empty text.
        Assert.Equal("Unidades consumidoras", classPrincipal.VerificaResgistroChaveEstrangeira(9979, "consumidor"))
        Assert.Equal("", classPrincipal.VerificaResgistroChaveEstrangeira(9980, "consumidor"))
        ' Another database: the referring table is read there.
        Sql("CREATE DATABASE IF NOT EXISTS outrobanco")
        ' IF NOT EXISTS and INSERT IGNORE let reruns find the tables and rows already in place.
        Sql("CREATE TABLE IF NOT EXISTS outrobanco.fornecedor (id INT PRIMARY KEY)")
        Sql("CREATE TABLE IF NOT EXISTS outrobanco.nota (id INT PRIMARY KEY, id_fornecedor INT, FOREIGN KEY (id_fornecedor) REFERENCES outrobanco.fornecedor (id))")
        Sql("INSERT IGNORE INTO outrobanco.fornecedor VALUES (1)")
        Sql("INSERT IGNORE INTO outrobanco.nota VALUES (1, 1)")
        Dim emUso As Boolean
        ' Empty shows that no error box opened while the referring table was read in the other
        ' database.
        Assert.Empty(Mensagens(Sub() emUso = classPrincipal.Verifica_Registro_Em_Uso("outrobanco", "fornecedor", 1)))
        Assert.True(emUso)
        ' A database whose name needs quoting.
        Sql("CREATE DATABASE IF NOT EXISTS `outro-banco`")
        ' The hyphen makes the name valid only in backquotes; the check must still find the
        ' reference there.
        Sql("CREATE TABLE IF NOT EXISTS `outro-banco`.fornecedor (id INT PRIMARY KEY)")
        Sql("CREATE TABLE IF NOT EXISTS `outro-banco`.nota (id INT PRIMARY KEY, id_fornecedor INT, FOREIGN KEY (id_fornecedor) REFERENCES `outro-banco`.fornecedor (id))")
        Sql("INSERT IGNORE INTO `outro-banco`.fornecedor VALUES (1)")
        Sql("INSERT IGNORE INTO `outro-banco`.nota VALUES (1, 1)")
        emUso = False
        Assert.Empty(Mensagens(Sub() emUso = classPrincipal.Verifica_Registro_Em_Uso("outro-banco", "fornecedor", 1)))
        Assert.True(emUso)
    End Sub
End Class
