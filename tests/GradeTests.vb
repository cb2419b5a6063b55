''' <summary>Grids, combo boxes and pictures filled from the database.</summary>
Public Class GradeTests

    Public Sub New()
        Conecta()
        Sql("DELETE FROM regional WHERE id BETWEEN 9911 AND 9913")
        ' The constructor rewrites rows 9911 to 9913 before each test. Their id order (Norte, Sul,
        ' Oeste) differs from their alphabetical order, and the assertions use that difference to
        ' show which ordering applied.
        Sql("INSERT INTO regional (id, descricao) VALUES (9911, ?), (9912, ?), (9913, ?)", "Norte", "Sul", "Oeste")
    End Sub

    ''' <summary>
    ''' The grid has no placeholder new row, so Rows.Count equals the number of data rows. The form
    ''' is shown before filling so the grid is live on screen.
    ''' </summary>
    Private Shared Function Grade(ByVal f As Form) As DataGridView
        Dim dgv As New DataGridView With {.AllowUserToAddRows = False, .Dock = DockStyle.Fill}
        f.Controls.Add(dgv)
        f.Show()
        Return dgv
    End Function

    ''' <summary>
    ''' Names come back in on-screen order (DisplayIndex), not collection order, so the assertions
    ''' check where columns actually appear.
    ''' </summary>
    Private Shared Function Colunas(ByVal dgv As DataGridView) As String()
        Return dgv.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(c) c.DisplayIndex).Select(Function(c) c.Name).ToArray()
    End Function

    <Fact>
    Public Sub FillDataGrid_mostra_a_consulta_e_guarda_a_grade_num_erro()
        Using f As New Form
            Dim dgv = Grade(f)
            ' Columns are named after the query's fields.
            classMySQL.FillDataGrid("SELECT id, descricao FROM regional WHERE id BETWEEN 9911 AND 9913 ORDER BY id", dgv)
            Assert.Equal({"id", "descricao"}, Colunas(dgv))
            Assert.Equal(3, dgv.Rows.Count)
            Assert.Equal("Oeste", dgv.Rows(2).Cells("descricao").Value)
            ' A failing query shows one message and leaves the rows from the earlier fill in
            ' place.
            Dim textos = Mensagens(Sub() classMySQL.FillDataGrid("SELECT * FROM nao_existe", dgv))
            Assert.Single(textos)
            Assert.Equal(3, dgv.Rows.Count)
            ' An empty result clears the rows but keeps the columns.
            classMySQL.FillDataGrid("SELECT id, descricao FROM regional WHERE id = 0", dgv)
            Assert.Equal({"id", "descricao"}, Colunas(dgv))
            Assert.Equal(0, dgv.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FillDataGridNovo_troca_sit_pela_imagem()
        Using f As New Form, imagens As New ImageList
            ' Index 0 of the image list is a blank bitmap and index 1 is solid blue, so a pixel
            ' read tells which image a cell shows.
            imagens.Images.Add(New Bitmap(16, 16))
            Dim azul As New Bitmap(16, 16)
            Using g = Graphics.FromImage(azul)
                g.Clear(Color.Blue)
            End Using
            imagens.Images.Add(azul)
            Dim dgv = Grade(f)
            ' The query's sit column is 0 for 9912 and 1 for the other two ids.
            classMySQL.FillDataGridNovo("SELECT id, descricao, IF(id = 9912, 0, 1) AS sit FROM regional WHERE id BETWEEN 9911 AND 9913 ORDER BY id", dgv, imagens)
            ' The sit column is replaced by an image column named Situacao, shown first.
            Assert.Equal({"Situacao", "id", "descricao"}, Colunas(dgv))
            Assert.Equal(3, dgv.Rows.Count)
            ' Row 1 (9912, sit 0) does not show the blue image, and row 0 (sit 1) does. This
            ' follows sit acting as the image-list index.
            Assert.NotEqual(Color.Blue.ToArgb(), DirectCast(dgv.Rows(1).Cells("Situacao").Value, Bitmap).GetPixel(8, 8).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), DirectCast(dgv.Rows(0).Cells("Situacao").Value, Bitmap).GetPixel(8, 8).ToArgb())
            ' An empty result shows no message and keeps the columns, including Situacao.
            Assert.Empty(Mensagens(Sub() classMySQL.FillDataGridNovo("SELECT id, descricao, 0 AS sit FROM regional WHERE id = 0", dgv, imagens)))
            Assert.Equal({"Situacao", "id", "descricao"}, Colunas(dgv))
        End Using
    End Sub

    <Fact>
    Public Sub FillDataGrid_Os_Ordem_poe_as_colunas_na_ordem_dada()
        Using f As New Form
            Dim dgv = Grade(f)
            ' Listed names go first and the remaining fields follow in query order, so descricao
            ' leads and id and tipo come after it.
            Dim ordem As New List(Of String) From {"descricao"}
            classMySQL.FillDataGrid_Os_Ordem("SELECT id, 'x' AS tipo, descricao FROM regional WHERE id BETWEEN 9911 AND 9913 ORDER BY id", dgv, ordem)
            Assert.Equal({"descricao", "id", "tipo"}, Colunas(dgv))
            Assert.Equal(3, dgv.Rows.Count)
            ' Cells(0) is the description, so the listed column is created first rather than only
            ' moved on screen.
            Assert.Equal("Norte", dgv.Rows(0).Cells(0).Value)
            ' Unlike FillDataGrid, an empty result here leaves the grid with no columns.
            classMySQL.FillDataGrid_Os_Ordem("SELECT id FROM regional WHERE id = 0", dgv, ordem)
            Assert.Equal(0, dgv.Columns.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Carrega_DataGriView_com_tipos_titulos_e_alinhamento()
        Using f As New Form
            Dim dgv = Grade(f)
            ' The arguments are the table, the filter, header and code pairs, the field names, an
            ' empty string and the order "id DESC". That order puts 9913 first. The id column,
            ' coded "D", holds Integer values and is right-aligned, and descricao takes the title
            ' "Descrição" and is read-only.
            ClassDataGridView.Carrega_DataGriView(dgv, "regional", " id BETWEEN 9911 AND 9913", {{"Código", "D"}, {"Descrição", "E"}}, {"id", "descricao"}, "", "id DESC")
            Assert.Equal(3, dgv.Rows.Count)
            Assert.Equal(9913, dgv.Rows(0).Cells("id").Value)
            Assert.Equal(GetType(Integer), dgv.Columns("id").ValueType)
            Assert.Equal("Descrição", dgv.Columns("descricao").HeaderText)
            Assert.Equal(DataGridViewContentAlignment.MiddleRight, dgv.Columns("id").DefaultCellStyle.Alignment)
            Assert.True(dgv.Columns("descricao").ReadOnly)
            ' A NULL shows as an empty cell in a date or number column; a TIME is the time of day on 30/12/1899.
            Sql("DELETE FROM os WHERE id = '880301'")
            Sql("INSERT INTO os (id, id_sub) VALUES ('880301', 1)")
            ClassDataGridView.Carrega_DataGriView(dgv, "os", "id = '880301'", {{"OS", "E"}, {"Prazo", "D"}, {"Conclusão", "C"}}, {"id", "prazo", "data_conclusao"})
            Assert.Equal("", dgv.Rows(0).Cells("data_conclusao").FormattedValue)
            Assert.Equal("", dgv.Rows(0).Cells("prazo").FormattedValue)
            ' A TIME field of '07:30:00' arrives as a Date with 07:30 on 30 December 1899.
            Sql("CREATE TABLE IF NOT EXISTS turno (id INT PRIMARY KEY, inicio TIME)")
            Sql("REPLACE INTO turno VALUES (1, '07:30:00')")
            ClassDataGridView.Carrega_DataGriView(dgv, "turno", "id = 1", {{"Turno", "D"}, {"Início", "C"}}, {"id", "inicio"})
            Assert.Equal(#12/30/1899 7:30:00 AM#, dgv.Rows(0).Cells("inicio").Value)
        End Using
    End Sub

    <Fact>
    Public Sub Combos_de_regional_almoxarifado_e_familia()
        Sql("DELETE FROM almox WHERE id IN (9921, 9922)")
        ' Only 9921 is marked as stocked.
        Sql("INSERT INTO almox (id, descricao, estocado) VALUES (9921, ?, 1), (9922, ?, 0)", "Central", "Obra")
        Sql("DELETE FROM familia WHERE id = 9931")
        Sql("INSERT INTO familia (id, descricao) VALUES (9931, ?)", "Cabos")
        Using cmb As New ComboBox
            classPrincipal.CarregaRegional(cmb, 3)
            Assert.Equal("XX - Todos", cmb.Items(0))
            Assert.Contains("9912 - Sul", cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)))
            Assert.Equal(0, cmb.SelectedIndex)
            classPrincipal.CarregaRegional(cmb, 2)
            Assert.Contains("Sul", cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)))
            ' With these arguments only the stocked 9921 appears, as "id - descricao", and nothing
            ' is selected. The later call with "modulos" lists 9922 as a bare id.
            classPrincipal.CarregaAlmox(cmb, 1, 2)
            Assert.Contains("9921 - Central", cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)))
            Assert.DoesNotContain("9922 - Obra", cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)))
            Assert.Equal(-1, cmb.SelectedIndex)
            classPrincipal.CarregaAlmox(cmb, 4, 3, "modulos")
            Assert.Contains("9922", cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)))
            classPrincipal.CarregaFamilia(cmb, 2)
            Assert.Contains("Cabos", cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)))
        End Using
    End Sub

    <Fact>
    Public Sub CarregaTabelaComboBox_com_itens_de_id_e_texto()
        Using cmb As New ComboBox
            ' Items display the description field and follow the "id DESC" order: Oeste, Sul,
            ' Norte.
            classPrincipal.CarregaTabelaComboBox(cmb, "regional", "`id`", "`descricao`", "id BETWEEN 9911 AND 9913", "id", "DESC", "modulos")
            Assert.Equal({"Oeste", "Sul", "Norte"}, cmb.Items.Cast(Of Object).Select(Function(i) i.ToString()).ToArray())
            ' The values belong to Oeste, the first item: selector 0 gives its id, 1 gives its
            ' text, and 2 gives False.
            Assert.Equal(9913, classPrincipal.GetValorComboBoxWELDAVIK(cmb, 0))
            Assert.Equal("Oeste", classPrincipal.GetValorComboBoxWELDAVIK(cmb, 1))
            Assert.Equal(False, classPrincipal.GetValorComboBoxWELDAVIK(cmb, 2))
            ' The id 9911 is found at index 2. The id 1 matches no item and gives 0.
            Assert.Equal(2, classPrincipal.GetSelectedIndexComboBoxWELDAVIK(cmb, 9911))
            Assert.Equal(0, classPrincipal.GetSelectedIndexComboBoxWELDAVIK(cmb, 1))
            ' The omitted arguments take their defaults, and a filter that matches nothing leaves
            ' the combo empty.
            classPrincipal.CarregaTabelaComboBox(cmb, "regional", , , "id = 0")
            Assert.Equal(0, cmb.Items.Count)
        End Using
        Dim item As New classMeuItemData(7, "Sete")
        ' ToString returns the text, so the combo shows the text while the item also carries its
        ' number.
        Assert.Equal("Sete", item.ToString())
    End Sub

    <Fact>
    Public Sub Combos_de_classe_nacionalidade_e_vencimento()
        Sql("DELETE FROM classe WHERE id IN (9941, 9942, 4000)")
        Sql("DELETE FROM tarifa_classe WHERE id = 9951")
        Sql("INSERT INTO tarifa_classe VALUES (9951, 'B1', 'Residencial', 'B1.1', 'Normal')")
        ' 9941 is active and has a tariff class, 9942 is inactive, and 4000 is active without a
        ' tariff class.
        Sql("INSERT INTO classe (id, descricao, ativo, id_tarifa_classe) VALUES (9941, ?, 1, 9951), (9942, ?, 0, NULL), (4000, ?, 1, NULL)", "Residencial", "Inativa", "Especial")
        Sql("DELETE FROM nacionalidade WHERE id IN (9961, 9962)")
        Sql("INSERT INTO nacionalidade (id, descricao, ativo) VALUES (9961, ?, 1), (9962, ?, 0)", "Brasileira", "Extinta")
        ' Emptying the table leaves only the days 5 and 10 for the vencimento lists below.
        Sql("DELETE FROM dia_vencimento")
        Sql("INSERT INTO dia_vencimento (dia_vencimento, ativo) VALUES (5, 1), (10, 0)")
        Using cmb As New ComboBox
            ' With True, only 9941 appears: the inactive 9942 and class 4000 are both left out.
            ' ListarClasses shows 4000 with False and leaves it out with True.
            classPrincipal.CarregaComboClasse(cmb, True)
            Dim itens = cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)).ToList()
            Assert.Contains("9941 - Residencial", itens)
            Assert.DoesNotContain("4000 - Especial", itens)
            Assert.DoesNotContain("9942 - Inativa", itens)
            Assert.Contains("4000 - Especial", classPrincipal.ListarClasses(False))
            Assert.DoesNotContain("4000 - Especial", classPrincipal.ListarClasses(True))
            classPrincipal.CarregaComboClasseTarifaria(cmb)
            ' The id is padded to five digits, followed by the four tariff fields with their
            ' separators.
            Assert.Contains("09951-B1-Residencial - B1.1 - Normal", cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)))
            classPrincipal.CarregaComboNacionalidade(cmb)
            ' Only the active nationality is listed, with a five-digit id.
            Assert.Contains("09961 - Brasileira", cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)))
            Assert.DoesNotContain("09962 - Extinta", cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)))
            classPrincipal.CarregaVencimento(cmb)
            ' By default only active days are listed, as two digits, and the first is selected.
            ' True below adds the inactive 10.
            Assert.Equal({"05"}, cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)).ToArray())
            Assert.Equal(0, cmb.SelectedIndex)
            classPrincipal.CarregaVencimento(cmb, True)
            Assert.Equal({"05", "10"}, cmb.Items.Cast(Of Object).Select(Function(i) CStr(i)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Combo_de_grade_e_tabela_de_recordset()
        Dim coluna As New DataGridViewComboBoxColumn
        ' The column gets a DataTable with Codigo and Descricao columns and Codigo as its value
        ' member. Descriptions come back in upper case and in alphabetical order (NORTE, OESTE,
        ' SUL), not in id order.
        classPrincipal.populaComboGrid(coluna, "regional", "id", "descricao", "id BETWEEN 9911 AND 9913")
        Dim tabela = DirectCast(coluna.DataSource, DataTable)
        Assert.Equal({"Codigo", "Descricao"}, tabela.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal({"NORTE", "OESTE", "SUL"}, tabela.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Descricao"))).ToArray())
        Assert.Equal("Codigo", coluna.ValueMember)
    End Sub

    <Fact>
    Public Sub Imagens_de_colunas_BLOB()
        Dim bytes As Byte()
        Using imagem As New Bitmap(3, 2), memoria As New MemoryStream
            imagem.Save(memoria, Imaging.ImageFormat.Png)
            bytes = memoria.ToArray()
        End Using
        Assert.Equal(New Size(3, 2), classPrincipal.GetImageFromBLOB(bytes).Size)
        Dim rs As New ADODB.Recordset
        ' BitConverter writes hex pairs joined by dashes. Removing the dashes gives the plain hex
        ' that a MySQL X'...' literal takes. The row carries the PNG in foto and NULL in vazia.
        Assert.True(classMySQL.Consultar("SELECT X'" & BitConverter.ToString(bytes).Replace("-", "") & "' AS foto, NULL AS vazia", rs))
        Using caixa As New PictureBox, botao As New ToolStripButton
            classPrincipal.Get_PictureBox_RecordSet(rs, caixa, "foto")
            Assert.Equal(New Size(3, 2), caixa.Image.Size)
            classPrincipal.Get_ToolStripButton_RecordSet(rs, botao, "foto")
            Assert.Equal(New Size(3, 2), botao.Image.Size)
            ' A NULL field clears the image already shown by the control, for both the PictureBox
            ' and the ToolStripButton.
            classPrincipal.Get_PictureBox_RecordSet(rs, caixa, "vazia")
            Assert.Null(caixa.Image)
            classPrincipal.Get_ToolStripButton_RecordSet(rs, botao, "vazia")
            Assert.Null(botao.Image)
        End Using
    End Sub
End Class
