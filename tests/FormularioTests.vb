''' <summary>Key filters, required fields, lists and the strip controls.</summary>
Public Class FormularioTests

    <Fact>
    Public Sub SomenteInteger_numeros_sinal_e_backspace()
        ' The key character is passed by reference. It is rejected by setting it to Chr(0) and
        ' accepted by leaving it as it is.
        Dim c0 As Char = "5"c : classPrincipal.SomenteInteger(c0, New TextBox, False) : Assert.Equal("5"c, c0)
        ' The third argument allows a minus sign, but only in an empty box: with "1" already typed
        ' it is rejected.
        Dim c1 As Char = "-"c : classPrincipal.SomenteInteger(c1, New TextBox, True) : Assert.Equal("-"c, c1)
        Dim c2 As Char = "-"c : classPrincipal.SomenteInteger(c2, New TextBox With {.Text = "1"}, True) : Assert.Equal(Chr(0), c2)
        Dim c3 As Char = "-"c : classPrincipal.SomenteInteger(c3, New TextBox, False) : Assert.Equal(Chr(0), c3)
        Dim c4 As Char = "a"c : classPrincipal.SomenteInteger(c4, New TextBox, True) : Assert.Equal(Chr(0), c4)
        ' Backspace passes even when signs are not allowed.
        Dim c5 As Char = Chr(8) : classPrincipal.SomenteInteger(c5, New TextBox, False) : Assert.Equal(Chr(8), c5)
    End Sub

    <Fact>
    Public Sub SomenteDouble_virgula_ponto_e_sinal()
        Dim vazio As New TextBox
        ' A point typed into an empty box is rejected as a key, and the box text becomes "0,"
        ' directly.
        Dim c1 As Char = "."c : classPrincipal.SomenteDouble(c1, vazio, False)
        Assert.Equal(Chr(0), c1)
        Assert.Equal("0,", vazio.Text)
        ' After digits, a point is turned into the decimal comma.
        Dim c2 As Char = "."c : classPrincipal.SomenteDouble(c2, New TextBox With {.Text = "12"}, False) : Assert.Equal(","c, c2)
        ' A second comma is rejected.
        Dim c3 As Char = ","c : classPrincipal.SomenteDouble(c3, New TextBox With {.Text = "1,2"}, False) : Assert.Equal(Chr(0), c3)
        Dim c4 As Char = "-"c : classPrincipal.SomenteDouble(c4, New TextBox, True) : Assert.Equal("-"c, c4)
        Dim c5 As Char = "-"c : classPrincipal.SomenteDouble(c5, New TextBox, False) : Assert.Equal(Chr(0), c5)
        Dim c6 As Char = "x"c : classPrincipal.SomenteDouble(c6, New TextBox, True) : Assert.Equal(Chr(0), c6)
        Dim c7 As Char = Chr(8) : classPrincipal.SomenteDouble(c7, New TextBox With {.Text = "1"}, False) : Assert.Equal(Chr(8), c7)
    End Sub

    <Fact>
    Public Sub TrataCampoCodIdModulo10_letras_digitos_e_simbolos()
        ' Letters of either case, digits and the symbols # / \ | pass unchanged. The asterisk
        ' below is rejected.
        For Each permitido In "aZ9#/\|"
            Dim c As Char = permitido : classPrincipal.TrataCampoCodIdModulo10(c, New TextBox) : Assert.Equal(permitido, c)
        Next
        Dim c2 As Char = "*"c : classPrincipal.TrataCampoCodIdModulo10(c2, New TextBox) : Assert.Equal(Chr(0), c2)
    End Sub

    <Fact>
    Public Sub Campos_obrigatorios_listados_e_lista_zerada()
        ' The name box is empty, the date box holds a partial date, and the "Ok" box is filled.
        ' The CPF text is registered with its own message.
        Using f As New Form, nome As New TextBox, cpf As New TextBox With {.Text = "111.444.777-36"}, data As New TextBox With {.Text = "01/01/"}, ok As New TextBox With {.Text = "x"}
            f.Controls.AddRange({nome, cpf, data, ok})
            classPrincipal.ValidarCampoObrigatorio(nome, "Nome")
            ' Even with "_/" passed, "01/01/" is still reported as missing, as the message below
            ' shows.
            classPrincipal.ValidarCampoObrigatorio(data, "Data", "_/")
            classPrincipal.ValidarCampoObrigatorio(ok, "Ok")
            classPrincipal.ValidarCampoCPF_CNPJ(cpf, "CPF inválido")
            Dim resultado As Boolean = True
            ' The call returns False and shows one message. Each failing field appears as "-
            ' label" on its own line, in the order the fields were registered, and the filled
            ' field is left out.
            Dim textos = Mensagens(Sub() resultado = classPrincipal.MostrarCamposNaoPreenchidos())
            Assert.False(resultado)
            Dim texto = Assert.Single(textos)
            Assert.Contains("- Nome" & vbCrLf & "- Data" & vbCrLf & "- CPF inválido" & vbCrLf, texto)
            Assert.DoesNotContain("Ok", texto)
            ' pstrMsgForm holds exactly one entry at this point.
            Assert.Single(classPrincipal.pstrMsgForm)
            ' With nothing left to report, no message.
            Assert.True(classPrincipal.MostrarCamposNaoPreenchidos())
        End Using
    End Sub

    <Fact>
    Public Sub CenterFormByOwner_centraliza()
        Using dono As New Form With {.Left = 100, .Top = 50, .Width = 400, .Height = 300}, f As New Form With {.Width = 200, .Height = 100}
            ' Centered on the owner: 100 + (400 - 200) / 2 = 200 and 50 + (300 - 100) / 2 = 150.
            classPrincipal.CenterFormByOwner(f, dono)
            Assert.Equal(200, f.Left)
            Assert.Equal(150, f.Top)
        End Using
    End Sub

    <Fact>
    Public Sub Marca_e_desmarca_todos_os_itens()
        Using lista As New ListView With {.CheckBoxes = True}, caixa As New CheckedListBox
            lista.Items.AddRange({New ListViewItem("a"), New ListViewItem("b")})
            caixa.Items.AddRange({"a", "b", "c"})
            classPrincipal.checkAllListViewItens(lista)
            Assert.Equal(2, lista.CheckedItems.Count)
            classPrincipal.unCheckAllListViewItens(lista)
            Assert.Equal(0, lista.CheckedItems.Count)
            classPrincipal.checkAllListBoxItens(caixa)
            Assert.Equal(3, caixa.CheckedItems.Count)
            classPrincipal.unCheckAllListBoxItens(caixa)
            Assert.Equal(0, caixa.CheckedItems.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ListViewColumnSorter_crescente_decrescente_e_nenhum()
        Dim ordenador As New ListViewColumnSorter With {.SortColumn = 1}
        Dim a As New ListViewItem({"1", "beta"}), b As New ListViewItem({"2", "Alfa"})
        ' With Order left unset, the sorter reports every pair as equal.
        Assert.Equal(0, ordenador.Compare(a, b))
        ordenador.Order = SortOrder.Ascending
        ' Ascending puts "beta" after "Alfa", and Descending reverses the sign.
        Assert.True(ordenador.Compare(a, b) > 0)
        ordenador.Order = SortOrder.Descending
        Assert.True(ordenador.Compare(a, b) < 0)
    End Sub

    <Fact>
    Public Sub Controles_de_lista_e_de_barra_numa_janela()
        ' The form is shown and its messages pumped, so the controls exist on screen before
        ' sorting. The strip controls are only checked for holding the items they were given.
        Using f As New Form, lista As New ListViewEx With {.View = View.Details, .Dock = DockStyle.Fill}, barra As New ToolStripEx(New ToolStripButton("Salvar")), menu As New MenuStripEx
            lista.Columns.Add("Nome")
            lista.Items.AddRange({New ListViewItem("b"), New ListViewItem("c"), New ListViewItem("a")})
            lista.ListViewItemSorter = New ListViewColumnSorter With {.Order = SortOrder.Ascending}
            menu.Items.Add(New ToolStripMenuItem("Arquivo"))
            f.Controls.AddRange({lista, barra, menu})
            f.Show()
            Application.DoEvents()
            ' The sorter was set with Ascending and its default column, so the items reorder by
            ' their text.
            lista.Sort()
            Assert.Equal({"a", "b", "c"}, lista.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())
            Assert.Equal("Salvar", barra.Items(0).Text)
            Assert.Equal("Arquivo", menu.Items(0).Text)
            f.Close()
        End Using
    End Sub
End Class
