Imports System.Text

''' <summary>Change tracking, error logs and audit copies.</summary>
Public Class RastreamentoTests

    ''' <summary>
    ''' The constructor runs before each test, since xUnit creates a new instance per test. It
    ''' connects and sets the current user, whose id and login the tracking rows record. It deletes
    ''' regional rows 9981 and 9982 before inserting them, so a rerun neither hits duplicate keys
    ''' nor starts from changed values.
    ''' </summary>
    Public Sub New()
        Conecta()
        classPrincipal.usuario.id = 5
        classPrincipal.usuario.login = "ana"
        ' The apostrophe in the user name checks that quoting survives into the audit copy, which
        ' reads this name back.
        classPrincipal.usuario.nome = "Ana D'Ávila"
        Sql("DELETE FROM regional WHERE id IN (9981, 9982)")
        Sql("INSERT INTO regional (id, descricao) VALUES (9981, ?), (9982, ?)", "Norte", "Sul")
    End Sub

    ''' <summary>The rows that GravarNovoRastreamento wrote for the table after the given id: type, description length, database and user.</summary>
    Private Shared Function Rastros(ByVal desde As Integer) As String()
        ' This gives one entry per tracking row for regional with an id above desde, in id order.
        ' Only the description's length is joined, not its text, so the '|' inside descriptions
        ' cannot break the split.
        Return CStr(Valor("SELECT GROUP_CONCAT(CONCAT(tipo, ' ', LENGTH(descricao), ' ', banco, ' ', cod_usuario, ' ', login_usuario) ORDER BY id SEPARATOR '|') FROM nss.rastreamento WHERE tabela = 'regional' AND id > ?", desde)).Split("|"c)
    End Function

    ''' <summary>
    ''' MySQL's LENGTH counts bytes, not characters, so expected lengths must be UTF-8 byte counts.
    ''' For example, "Ação" has 4 characters but takes 6 bytes.
    ''' </summary>
    Private Shared Function Tamanho(ByVal texto As String) As Integer
        Return Encoding.UTF8.GetByteCount(texto)
    End Function

    <Fact>
    Public Sub Rastreamento_de_inclusao_alteracao_e_exclusao()
        ' This baseline is the highest existing id, or 0 on an empty table, so that only rows
        ' written by this test are compared.
        Dim inicio As Integer = CInt(Valor("SELECT COALESCE(MAX(id), 0) FROM nss.rastreamento"))
        ' An insert records every column as `name`=`value` followed by '|'. For example,
        ' `id`=`9981`| is 12 bytes and `descricao`=`Norte`| is 20, so the first expected entry is
        ' "I 32 modulos 5 ana".
        classPrincipal.GravarNovoRastreamento("regional", "id = 9981", "I", "modulos")
        ' Only the changed column is tracked, and an update that changes nothing writes no row.
        classMySQL.Executar("UPDATE regional SET descricao = 'Leste' WHERE id = 9981")
        classPrincipal.GravarNovoRastreamento("regional", "id = 9981", "U", "modulos")
        classPrincipal.GravarNovoRastreamento("regional", "id = 9981", "U", "modulos")
        ' The row is deleted before the D call, yet the D entry still holds `Leste`. The deleted
        ' values come from the kept copy, not from the table.
        classMySQL.Executar("DELETE FROM regional WHERE id = 9981")
        classPrincipal.GravarNovoRastreamento("regional", "id = 9981", "D", "modulos")
        Assert.Equal({
            "I " & Tamanho("`id`=`9981`|`descricao`=`Norte`|") & " modulos 5 ana",
            "U " & Tamanho("`descricao` de: `Norte` para: `Leste`|") & " modulos 5 ana",
            "D " & Tamanho("`id`=`9981`|`descricao`=`Leste`|") & " modulos 5 ana"}, Rastros(inicio))
        ' A table named with its database: the copy lies in that database, which is also the one tracked.
        Sql("REPLACE INTO medicao.medidor (id, numero) VALUES (9981, 'N1')")
        ' The baseline is taken again so that the medicao comparison ignores the regional rows
        ' above.
        inicio = CInt(Valor("SELECT COALESCE(MAX(id), 0) FROM nss.rastreamento"))
        ' Both calls must run without producing any message that Mensagens collects.
        Assert.Empty(Mensagens(Sub()
                                   classPrincipal.GravarNovoRastreamento("medicao.medidor", "id = 9981", "I", "modulos")
                                   classMySQL.Executar("UPDATE medicao.medidor SET numero = 'N2' WHERE id = 9981")
                                   classPrincipal.GravarNovoRastreamento("medicao.medidor", "id = 9981", "U", "modulos")
                               End Sub))
        ' The fourth argument is "modulos", but banco reads medicao, so the database prefix in the
        ' table name wins.
        Assert.Equal("I medicao,U medicao", Valor("SELECT GROUP_CONCAT(CONCAT(tipo, ' ', banco) ORDER BY id) FROM nss.rastreamento WHERE tabela = 'medicao.medidor' AND id > ?", inicio))
    End Sub

    <Fact>
    Public Sub Rastreamento_de_texto_livre_e_mac()
        ' "Abriu o cadastro" is 16 ASCII bytes, so a length of 16 shows that the text is stored
        ' unchanged, together with the current user's id and login.
        classPrincipal.GravaRastreamento("Abriu o cadastro")
        Assert.Equal("16 5 ana", Valor("SELECT CONCAT(LENGTH(descricao), ' ', cod_usuario, ' ', login_usuario) FROM rastreamento ORDER BY id DESC LIMIT 1"))
        ' The pattern allows zero or more bracketed addresses, each followed by a space, so a
        ' machine with no adapter passes with an empty string.
        Assert.Matches("^(\[([0-9A-F]{2}:){5}[0-9A-F]{2}\] )*$", classPrincipal.GetMacAddress())
        ' A colon goes between every pair of the 12 hex digits.
        Assert.Equal("00:11:22:AA:BB:CC", classPrincipal.FormatMacAddress("001122AABBCC"))
    End Sub

    <Fact>
    Public Sub GravaErro_grava_aqui_e_no_servidor_de_suporte()
        ' The GUID makes the description unique, so lookups in the shared error tables find only
        ' this run's rows.
        Dim marca As String = "erro " & Guid.NewGuid().ToString()
        ' The apostrophe checks quoting; the second argument lands in the `sql` column.
        classPrincipal.GravaErro(marca & " d'água", "SELECT 'x'")
        Assert.Equal("SELECT 'x'", Valor("SELECT `sql` FROM erro WHERE descricao = ?", marca & " d'água"))
        ' The same error is also written to the support server's table, with the current login.
        Assert.Equal("ana", Valor("SELECT login_usuario FROM suporte_timesheet.erro WHERE descricao = ?", marca & " d'água"))
        ' The support server's login comes from the settings: with a wrong password nothing is written there.
        Dim senha = Valor("SELECT valor FROM configuracoes WHERE nome = 'suporte.senha'")
        Sql("UPDATE configuracoes SET valor = 'errada' WHERE nome = 'suporte.senha'")
        ' The Finally block restores the saved password even if GravaErro throws, so later runs
        ' can still reach the support server.
        Try
            classPrincipal.GravaErro(marca & " sem suporte")
        Finally
            Sql("UPDATE configuracoes SET valor = ? WHERE nome = 'suporte.senha'", senha)
        End Try
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM suporte_timesheet.erro WHERE descricao = ?", marca & " sem suporte")))
        ' GravaErroGeral leaves the form column as an empty string.
        classPrincipal.GravaErroGeral(marca & " geral")
        Assert.Equal("", Valor("SELECT form FROM erro WHERE descricao = ?", marca & " geral"))
    End Sub

    <Fact>
    Public Sub Copias_de_auditoria()
        Sql("DELETE FROM os WHERE id = '880101'")
        Sql("DELETE FROM os_auditoria WHERE id = '880101'")
        ' Two rows share the text id '880101' and differ only in id_sub.
        Sql("INSERT INTO os (id, id_sub, historico) VALUES ('880101', 1, 'a'), ('880101', 2, 'b')")
        ' The expected count of 2 shows that one audit copy is made per matching row. The last
        ' argument ends up in codigo_classificacao_comercial, and the user's name fills
        ' nome_usuario_auditoria.
        Assert.True(classPrincipal.SalvarAuditoria("os", 880101, "Alteração", "880101", "2", "30.01"))
        Assert.Equal("2 Alteração Ana D'Ávila 30.01", Valor("SELECT CONCAT(COUNT(*), ' ', MAX(evento), ' ', MAX(nome_usuario_auditoria), ' ', MAX(codigo_classificacao_comercial)) FROM os_auditoria WHERE id = '880101'"))

        ' WHERE FALSE copies regional's columns plus the audit columns with no rows. IF NOT EXISTS
        ' and the DELETE that follows make reruns start empty.
        Sql("CREATE TABLE IF NOT EXISTS regional_auditoria AS SELECT *, 0 AS id_fat_empresa, NOW() AS data_hora, 'evento' AS evento, 0 AS id_usuario, 'nome do usuário' AS nome_usuario FROM regional WHERE FALSE")
        Sql("DELETE FROM regional_auditoria")
        Assert.True(classPrincipal.SalvarAuditoriaSimples("regional", 9982, "E"))
        Assert.True(classPrincipal.SalvarAuditoriaSimples("regional", 9982, "A", "id"))
        ' Sorting by evento in descending order puts E before A, so both calls must have copied
        ' row 9982.
        Assert.Equal("E,A", Valor("SELECT GROUP_CONCAT(evento ORDER BY evento DESC) FROM regional_auditoria WHERE id = 9982"))
        ' With 0 as the second argument, the call returns True but copies nothing.
        Assert.Equal(True, classPrincipal.SalvarAuditoriaSimplesMultipla("regional", 0, "M"))
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM regional_auditoria WHERE evento = 'M'")))
        classPrincipal.SalvarAuditoriaSimplesMultipla("regional", 1, "M")
        ' With 1, every regional row is copied, so the two counts must match.
        Assert.Equal(CInt(Valor("SELECT COUNT(*) FROM regional")), CInt(Valor("SELECT COUNT(*) FROM regional_auditoria WHERE evento = 'M'")))
    End Sub
End Class
