Imports System.Windows.Forms

Public Module modPermissaoMenu

    ''' <summary>
    ''' These counters live at module level and keep their values between calls, so only
    ''' GravaMenusSistema restarts the numbering.
    ''' </summary>
    Dim menuId As Integer = 0
    Dim menuLevel As Integer = 0

    ' --------------------------------------------------------------------------------
    ' Gravar os menus
    ' --------------------------------------------------------------------------------
    Public Sub GravaMenusSistema(ByVal menuStrip As MenuStrip, ByVal mostrarConfirmacao As Boolean)
        Dim strSql As String = ""

        ' Deleta os menus do sistema
        strSql = "DELETE FROM `nss`.`menu_sistema` WHERE `id_sistema` = " & classPrincipal.intIdSistema & " "

        ' The old rows are deleted first so a save does not duplicate entries, and nothing is
        ' inserted if the delete fails.
        If classMySQL.Executar(strSql, False, True, 0) Then
            menuId = 0
            menuLevel = 0

            ' Recursiva que chama as demais funções para montar os menus
            GetMenuItems(menuStrip)

            If mostrarConfirmacao Then
                MsgBox("Menus atualizados com sucesso!", MsgBoxStyle.Information)
            End If
        End If
    End Sub

    ' --------------------------------------------------------------------------------
    ' Função de busca de itens de um menu
    ' --------------------------------------------------------------------------------
    Public Function GetMenuItems(ByVal menuStrip As MenuStrip) As String
        ' Pegar menus iniciais
        For Each menuItem As ToolStripMenuItem In menuStrip.Items
            ' Ids are given in pre-order, so a parent gets its id before its children, for example
            ' File=1, Open=2, Save=3, Edit=4. Every top-level item must be a ToolStripMenuItem, or
            ' the cast fails.
            menuId += 1
            ' Top-level items get parent -1, and every "&" is removed, so "&File" is stored as
            ' "File".
            InsertMenuStrip(-1, menuId, menuItem.Name, Replace(menuItem.Text, "&", ""))

            ' Recursiva que chama os SubMenus
            GetChildNodes(menuId, menuItem)
        Next

        Return ""
    End Function

    ' --------------------------------------------------------------------------------
    ' Função que verifica seo objeto possui filhos
    ' --------------------------------------------------------------------------------    
    Private Sub GetChildNodes(ByVal parentId As Integer, ByVal toolStripDropDownItem As ToolStripDropDownItem)
        ' Verifica se o objeto atual possui filhos
        menuLevel += 1

        ' Items are late-bound, so every item that is not a separator must be a
        ' ToolStripDropDownItem to be passed to the recursive call.
        For Each obj As Object In toolStripDropDownItem.DropDownItems
            If TypeOf obj Is ToolStripSeparator Then
                ' Insere o separador no menu
                menuId += 1
                InsertMenuStrip(parentId, menuId, obj.Name, "–––––––––––––––––––––––––")
            Else
                ' Insere o obj no menu
                menuId += 1
                InsertMenuStrip(parentId, menuId, obj.Name, Replace(obj.Text, "&", ""))

                ' Recursiva que chama os SubMenus
                GetChildNodes(menuId, obj)
            End If
        Next
        menuLevel -= 1
    End Sub

    ' --------------------------------------------------------------------------------
    ' Função de inserção do menu no banco de dados
    ' --------------------------------------------------------------------------------
    Public Sub InsertMenuStrip(ByVal parentId As Integer, ByVal childrenId As Integer, ByVal name As String, ByVal text As String)
        Dim strSql As String = ""

        ' Insere o menu
        strSql = "INSERT INTO `nss`.`menu_sistema` SET "
        strSql &= "`id_sistema` = " & classPrincipal.intIdSistema & ", "
        strSql &= "`id_parent` = " & parentId & ", "
        strSql &= "`id_children` = " & childrenId & ", "
        strSql &= "`name` = '" & EscapeSql(name) & "', "
        strSql &= "`text` = '" & EscapeSql(text) & "' "
        ' The insert result is not checked, so the remaining items are still written after a
        ' failed insert.
        classMySQL.Executar(strSql, True, True, 0)
    End Sub

    ' --------------------------------------------------------------------------------
    ' Escapa barras e aspas simples de um valor texto para uso no SQL
    ' --------------------------------------------------------------------------------
    Private Function EscapeSql(ByVal value As String) As String
        ' Backslashes are doubled and single quotes are doubled, so O'B\x becomes O''B\\x.
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

End Module
