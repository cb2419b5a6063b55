''' <summary>Backups and file sizes, the menu tree, accounting.</summary>
Public Class ContabTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test here runs after a fresh connection
    ''' and the integration-data setup.
    ''' </summary>
    Public Sub New()
        Conecta()
        classMySQL.Inicializa_Dados_Integracao()
    End Sub

    ''' <summary>
    ''' Returns the temporary balances of account 9.9.1 as one string. Each period gives one group
    ''' of month, opening, debit, credit and closing, in period order and joined by '|'. One
    ''' assertion can then check the whole running history, including months that were rolled
    ''' forward.
    ''' </summary>
    Private Shared Function Saldos() As String
        Return CStr(Valor("SELECT GROUP_CONCAT(CONCAT_WS(' ', DATE_FORMAT(periodo, '%m'), saldoanterior, debito, credito, saldoatual) ORDER BY periodo SEPARATOR '|') FROM contab.ctb_saldos_temp WHERE conta = '9.9.1'"))
    End Function

    <Fact>
    Public Sub Backup_e_tamanho_de_arquivo()
        ' Removing every 'modulos' backup row first means only the row inserted next can satisfy
        ' the check, so the 2 March lookup must come back false.
        Sql("DELETE FROM plano_contas.backup WHERE `database` = 'modulos'")
        Sql("INSERT INTO plano_contas.backup (data, `database`) VALUES (?, 'modulos')", New Date(2031, 3, 1))
        Assert.True(classPrincipal.BackupExiste("modulos", New Date(2031, 3, 1)))
        Assert.False(classPrincipal.BackupExiste("modulos", New Date(2031, 3, 2)))
        Dim arquivo = Path.GetTempFileName()
        ' New Byte(1233) sets the upper bound, not the length, so the file holds 1234 zero bytes,
        ' which is the size the next assertion expects.
        File.WriteAllBytes(arquivo, New Byte(1233) {})
        Assert.Equal(1234, classPrincipal.GetFileSize(arquivo))
        File.Delete(arquivo)
    End Sub

    <Fact>
    Public Sub GravaMenusSistema_numera_e_liga_os_menus()
        ' System id 98 picks out the rows that the final query reads. The menu built below has six
        ' items at three depths, one of them a separator.
        classPrincipal.intIdSistema = 98
        Using menu As New MenuStrip
            Dim arquivo As New ToolStripMenuItem("&Arquivo") With {.Name = "mnuArquivo"}
            Dim exportar As New ToolStripMenuItem("E&xportar") With {.Name = "mnuExportar"}
            exportar.DropDownItems.Add(New ToolStripMenuItem("PDF") With {.Name = "mnuPdf"})
            arquivo.DropDownItems.AddRange({New ToolStripMenuItem("Abrir") With {.Name = "mnuAbrir"}, New ToolStripSeparator With {.Name = "sep1"}, exportar})
            menu.Items.AddRange({arquivo, New ToolStripMenuItem("Editar") With {.Name = "mnuEditar"}})
            ' Mensagens collects the message texts shown while the call runs. Exactly one text is
            ' expected, the success notice.
            Dim textos = Mensagens(Sub() modPermissaoMenu.GravaMenusSistema(menu, True))
            Assert.Equal("Menus atualizados com sucesso!", Assert.Single(textos))
        End Using
        ' Ids are numbered depth-first from 1. Top-level items carry parent -1, and children carry
        ' their parent's id, so mnuPdf points to mnuExportar, which is 4. The ampersand is dropped
        ' from the text, and the separator is stored with a dash line as its text.
        Assert.Equal("1 -1 mnuArquivo Arquivo|2 1 mnuAbrir Abrir|3 1 sep1 –––––––––––––––––––––––––|4 1 mnuExportar Exportar|5 4 mnuPdf PDF|6 -1 mnuEditar Editar",
                     Valor("SELECT GROUP_CONCAT(CONCAT_WS(' ', id_children, id_parent, name, text) ORDER BY id_children SEPARATOR '|') FROM nss.menu_sistema WHERE id_sistema = 98"))
    End Sub

    <Fact>
    Public Sub Log_do_balancete_um_por_periodo_e_tipo()
        ' Three calls in March 2031 leave only two rows, BALANCETE and LCTO. The day of the month
        ' does not split the period, and no type is logged twice for it.
        Sql("DELETE FROM contab.CTB_LOG_LCTO_BALANCETE WHERE PERIODO = '2031-03-01'")
        classContab.grava_saldos_temp_novo(New Date(2031, 3, 15))
        classContab.grava_saldos_temp_novo(New Date(2031, 3, 20), "QUALQUER")
        classContab.grava_saldos_temp_novo(New Date(2031, 3, 20), "BALANCETE")
        Assert.Equal("BALANCETE,LCTO", Valor("SELECT GROUP_CONCAT(tipo ORDER BY tipo) FROM contab.CTB_LOG_LCTO_BALANCETE WHERE PERIODO = '2031-03-01'"))
    End Sub

    <Fact>
    Public Sub Saldos_mensais_lancados_e_levados_adiante()
        ' Clearing the account makes the first entry below take the no-rows path.
        Sql("DELETE FROM contab.ctb_saldos_temp WHERE conta = '9.9.1'")
        Dim contab As New classContab
        ' An account with no rows opens at zero.
        contab.gravaSaldosTemp("9.9.1", New Date(2031, 3, 10), 100, "D")
        Assert.Equal("03 0.00 100.00 0.00 100.00", Saldos())
        ' The newest month is updated in place.
        contab.gravaSaldosTemp("9.9.1", New Date(2031, 3, 20), 30, "C")
        ' Closing is opening plus debit minus credit: 0 + 100 - 30 = 70.
        Assert.Equal("03 0.00 100.00 30.00 70.00", Saldos())
        ' A later month opens at the balance before it.
        contab.gravaSaldosTemp("9.9.1", New Date(2031, 5, 5), 50.5, "D")
        ' May opens at March's closing of 70, and 70 + 50.50 = 120.50.
        Assert.Equal("03 0.00 100.00 30.00 70.00|05 70.00 50.50 0.00 120.50", Saldos())
        ' An earlier month rolls the later ones forward.
        contab.gravaSaldosTemp("9.9.1", New Date(2031, 3, 25), 10, "D")
        ' March's debit grows to 110 and its closing to 80. May's opening follows to 80, giving 80
        ' + 50.50 = 130.50.
        Assert.Equal("03 0.00 110.00 30.00 80.00|05 80.00 50.50 0.00 130.50", Saldos())
        ' So does a month between them that has no row yet.
        contab.gravaSaldosTemp("9.9.1", New Date(2031, 4, 2), 5, "C")
        ' April is inserted opening at March's 80 and closes at 75, and May then reopens at 75,
        ' giving 125.50.
        Assert.Equal("03 0.00 110.00 30.00 80.00|04 80.00 0.00 5.00 75.00|05 75.00 50.50 0.00 125.50", Saldos())
        ' An exclusion undoes an entry.
        contab.gravaSaldosTemp("9.9.1", New Date(2031, 5, 9), 50.5, "D", "E")
        ' The "E" call with the same value and side takes 50.50 off May's debit, so May closes at
        ' its opening of 75.
        Assert.Equal("03 0.00 110.00 30.00 80.00|04 80.00 0.00 5.00 75.00|05 75.00 0.00 0.00 75.00", Saldos())
    End Sub

    <Fact>
    Public Sub Codigo_de_lancamento_lote_e_nome_da_conta()
        Sql("DELETE FROM contab.ctb_diario_header")
        ' On an empty header table the next code is 1. Otherwise it is the highest id_header plus
        ' one, so 41 gives 42.
        Assert.Equal(1, classContab.Carrega_Ultimo_CodLcto())
        Sql("INSERT INTO contab.ctb_diario_header (id_header) VALUES (41)")
        Assert.Equal(42, classContab.Carrega_Ultimo_CodLcto())

        Sql("DELETE FROM contab.ctb_lote WHERE periodo LIKE '%/2031'")
        ' March holds an open PRINCIPAL lot and April a closed one. May only has a lot of another
        ' type.
        Sql("INSERT INTO contab.ctb_lote (periodo, tipo, aberto_fechado) VALUES ('03/2031', 'PRINCIPAL', 'A'), ('04/2031', 'PRINCIPAL', 'F'), ('05/2031', 'OUTRO', 'A')")
        Dim contab As New classContab
        Dim ok As Boolean
        ' A single date in an open PRINCIPAL lot passes and shows nothing.
        Assert.Empty(Mensagens(Sub() ok = contab.verificaLote(New Date(2031, 3, 1), Nothing, Nothing, True, True)))
        Assert.True(ok)
        ' A range that reaches April's closed lot fails. Its one message mentions reversing and
        ' names the period as " - 04/2031".
        Dim textos = Mensagens(Sub() ok = contab.verificaLote(Nothing, New Date(2031, 3, 1), New Date(2031, 4, 30), False, False))
        Assert.False(ok)
        Assert.Contains("estornar", Assert.Single(textos))
        Assert.Contains(" - 04/2031", textos(0))
        ' May's only lot is not PRINCIPAL, so the lookup reports the lot as not found.
        textos = Mensagens(Sub() ok = contab.verificaLote(New Date(2031, 5, 1), Nothing, Nothing, True, True))
        Assert.False(ok)
        Assert.Contains("não foi encontrado", Assert.Single(textos))

        ' The description is stored with surrounding spaces and an apostrophe. The lookup returns
        ' it trimmed, and returns a fixed notice for an account with no row.
        Sql("REPLACE INTO contab.ctb_plano_contas (CONTA, `DESCRIÇÃO`) VALUES ('9.9.1', ?)", " Caixa d'água ")
        Assert.Equal("Caixa d'água", contab.GetNomeContaContabil("9.9.1"))
        Assert.Equal("Conta não cadastrada!", contab.GetNomeContaContabil("0.0"))
    End Sub
End Class
