' Forms that only the menu rules below read; the program's parent lists them beside its own.
<ExcludeFromMenus()> Public Class HiddenForm
    Inherits BaseEditForm
End Class
''' <summary>
''' This class carries no attribute itself. The tests expect HiddenForm's exclusion to reach it too.
''' </summary>
Public Class HiddenChildForm
    Inherits HiddenForm
End Class
''' <summary>
''' This is not an edit form, so only IncludeInMenu lists it, and the parent sets its MdiParent
''' directly.
''' </summary>
<IncludeInMenu(), MenuCaption("Plain Form"), BaseMenu("Second")> Public Class PlainForm
    Inherits Form
End Class
''' <summary>
''' With no caption it is listed by its type name, in a Tools menu created just for it.
''' </summary>
<BaseMenu("Tools")> Public Class ToolForm
    Inherits BaseEditForm
End Class

Public Class MenuTests

    ''' <summary>
    ''' Returns only the direct children's texts, in menu order.
    ''' </summary>
    Private Shared Function Texts(ByVal menu As Menu) As String()
        Dim result As New System.Collections.Generic.List(Of String)
        For Each item As MenuItem In menu.MenuItems
            result.Add(item.Text)
        Next
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Returns the first top-level item with that text, or Nothing when none matches.
    ''' </summary>
    Private Shared Function TopMenu(ByVal parent As Form, ByVal text As String) As MenuItem
        For Each item As MenuItem In parent.Menu.MenuItems
            If item.Text = text Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Calls the protected Control.OnClick through reflection to simulate a click on the form. The
    ''' form's resulting state shows in its Text.
    ''' </summary>
    Private Shared Sub Surface(ByVal frm As Form)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(frm, New Object() {EventArgs.Empty})
    End Sub

    <Fact()> Public Sub ProgramOpensAnEditFormFromItsMenusAndDrivesIt()
        Using parent As New DynamicProgramming.ApplicationMDIParent()
            parent.Show()
            ' The first four items come from the program's own designer; forms sent to Second are
            ' appended after them.
            Assert.Equal(New String() {"FIrst", "Second", "-", "Third"}, Texts(TopMenu(parent, "Second")).Take(4).ToArray())
            Assert.Contains("BaseEditForm", Texts(TopMenu(parent, "Forms")))
            Dim file As MenuItem = TopMenu(parent, "File")
            Assert.Equal(New String() {"New", "Save", "Close"}, Texts(file))
            ' Before any child opens, mActiveForm is Nothing, so all three commands are disabled.
            Assert.False(file.MenuItems(0).Enabled Or file.MenuItems(1).Enabled Or file.MenuItems(2).Enabled)

            ' The item is found by its caption's position, because other forms share the Forms
            ' menu.
            TopMenu(parent, "Forms").MenuItems(Array.IndexOf(Texts(TopMenu(parent, "Forms")), "BaseEditForm")).PerformClick()
            Dim child As BaseEditForm = Assert.IsType(Of BaseEditForm)(parent.ActiveMdiChild)
            Assert.Same(parent, child.MdiParent)
            Assert.Equal("BaseEditForm", child.Name)
            Assert.Equal("False - False", child.Text)
            ' A fresh form allows New and Close but has nothing to save.
            Assert.Equal(New Boolean() {True, False, True}, New Boolean() {file.MenuItems(0).Enabled, file.MenuItems(1).Enabled, file.MenuItems(2).Enabled})

            Surface(child)
            Assert.Equal("True - False", child.Text)
            ' The StateChanged event refreshed the menu without any change of active child.
            Assert.True(file.MenuItems(1).Enabled)
            ' Saving clears the first flag in the text and disables Save again.
            file.MenuItems(1).PerformClick()
            Assert.Equal("False - False", child.Text)
            Assert.False(file.MenuItems(1).Enabled)
            file.MenuItems(0).PerformClick()
            Assert.Equal("False - True", child.Text)
            Assert.False(file.MenuItems(0).Enabled)

            ' Closing disposes the child. The Closed handler then finds no active child and
            ' disables every command.
            file.MenuItems(2).PerformClick()
            Assert.True(child.IsDisposed)
            Assert.Empty(parent.MdiChildren)
            Assert.False(file.MenuItems(0).Enabled Or file.MenuItems(1).Enabled Or file.MenuItems(2).Enabled)
        End Using
    End Sub

    <Fact()> Public Sub MenusFollowTheFormsAttributes()
        Using parent As New DynamicProgramming.ApplicationMDIParent()
            parent.Show()
            For Each top As MenuItem In parent.Menu.MenuItems
                Assert.DoesNotContain("HiddenForm", Texts(top))
                Assert.DoesNotContain("HiddenChildForm", Texts(top))
            Next
            Dim second As MenuItem = TopMenu(parent, "Second")
            ' Index 4 is the first slot after the designer's four items.
            Assert.Equal("Plain Form", second.MenuItems(4).Text)
            Assert.Equal(New String() {"ToolForm"}, Texts(TopMenu(parent, "Tools")))

            second.MenuItems(4).PerformClick()
            ' PlainForm took the non-edit path, so MenuFormClick set its MdiParent directly.
            Assert.Same(parent, Assert.IsType(Of PlainForm)(parent.ActiveMdiChild).MdiParent)
        End Using
    End Sub

    <Fact()> Public Sub BuildSubMenuIndexesItsItemsInOrder()
        Dim a As New MenuItem("a"), b As New MenuItem("b"), c As New MenuItem("c")
        Dim menu As MenuItem = Utility.BuildSubMenu("Menu", a, b, c)
        Assert.Equal(New String() {"a", "b", "c"}, Texts(menu))
        ' Index follows each item's position in the arguments.
        Assert.Equal(New Integer() {0, 1, 2}, New Integer() {a.Index, b.Index, c.Index})
    End Sub

    <Fact()> Public Sub GetCustomTypeAttributeFindsByFullNameOrGivesNothing()
        Assert.IsType(Of MenuCaptionAttribute)(Utility.GetCustomTypeAttribute(GetType(PlainForm), "DynamicSupport.MenuCaptionAttribute"))
        ' A short name without its namespace finds nothing.
        Assert.Null(Utility.GetCustomTypeAttribute(GetType(PlainForm), "MenuCaptionAttribute"))
        Assert.Null(Utility.GetCustomTypeAttribute(GetType(ToolForm), "DynamicSupport.MenuCaptionAttribute"))
    End Sub

End Class
