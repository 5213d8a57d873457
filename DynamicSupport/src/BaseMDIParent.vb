Option Explicit On 

Imports System.Reflection

''' <summary>
''' MDI parent that fills its MainMenu with the program's edit forms and offers New, Save and
''' Close for the active one.
''' </summary>
Public MustInherit Class BaseMDIParent
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The enabled state of these three File commands is set only by RefreshCommands. Each click
    ''' handler acts on whichever form mActiveForm holds at that moment.
    ''' </summary>
    Private WithEvents mnuNew As New MenuItem("New")
    Private WithEvents mnuSave As New MenuItem("Save")
    Private WithEvents mnuClose As New MenuItem("Close")
    ''' <summary>
    ''' This is Nothing when no child is active or when the active child is not a BaseEditForm.
    ''' Assigning a new form moves the Closed and StateChanged handlers below from the old form to
    ''' the new one.
    ''' </summary>
    Private WithEvents mActiveForm As BaseEditForm

    Public Sub New()
        MyBase.New()
        ' Children opened from the menus attach to this form as MDI children, so it must be a
        ' container.
        IsMdiContainer = True
    End Sub

    ''' <summary>
    ''' OnLoad adds items to this menu, so it must be non-Nothing by then. Items already in it stay
    ''' first in their menus.
    ''' </summary>
    Protected MustOverride ReadOnly Property MainMenu() As MainMenu

    ''' <summary>
    ''' The menus are built here, not in the constructor: MainMenu is Nothing until the derived
    ''' InitializeComponent has run.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Only assemblies loaded at this moment are scanned. Forms in assemblies loaded later get
        ' no menu item.
        For Each asm As [Assembly] In AppDomain.CurrentDomain.GetAssemblies()
            ' This library's own assembly is included, so BaseEditForm itself is listed under
            ' Forms.
            If asm Is GetType(BaseMDIParent).Assembly OrElse UsesDynamicSupport(asm) Then
                For Each type As Type In asm.GetTypes()
                    AddMenuForm(type)
                Next
            End If
        Next
        MainMenu.MenuItems.Add(Utility.BuildSubMenu("File", mnuNew, mnuSave, mnuClose))
        ' No child exists yet, so New, Save and Close all start disabled.
        RefreshCommands()
        ' The base OnLoad runs last, so Load handlers see the finished menus.
        MyBase.OnLoad(e)
    End Sub

    ' Only an assembly that references this library can hold its edit forms.
    Private Function UsesDynamicSupport(ByVal asm As [Assembly]) As Boolean
        For Each name As AssemblyName In asm.GetReferencedAssemblies()
            ' Only simple names are compared; version and public key are ignored.
            If name.Name = GetType(BaseMDIParent).Assembly.GetName().Name Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub AddMenuForm(ByVal type As Type)
        ' Menu items create instances, so interfaces, structures and abstract classes are skipped.
        If Not type.IsClass OrElse type.IsAbstract Then Return
        ' A type qualifies by implementing IEditForm or by carrying IncludeInMenu. Attributes are
        ' looked up by full type name.
        If Not GetType(IEditForm).IsAssignableFrom(type) AndAlso Utility.GetCustomTypeAttribute(type, GetType(IncludeInMenuAttribute).FullName) Is Nothing Then Return
        ' ExcludeFromMenus wins over both IEditForm and IncludeInMenu.
        If Not Utility.GetCustomTypeAttribute(type, GetType(ExcludeFromMenusAttribute).FullName) Is Nothing Then Return

        Dim text As String = type.Name
        Dim caption As MenuCaptionAttribute = Utility.GetCustomTypeAttribute(type, GetType(MenuCaptionAttribute).FullName)
        If Not caption Is Nothing Then text = caption.Caption
        Dim baseMenu As String = "Forms"
        Dim baseMenuAttribute As BaseMenuAttribute = Utility.GetCustomTypeAttribute(type, GetType(BaseMenuAttribute).FullName)
        If Not baseMenuAttribute Is Nothing Then baseMenu = baseMenuAttribute.BaseMenu

        ' The item keeps the type, so MenuFormClick can build a fresh instance on every click.
        Dim item As New MenuItemWithType(text, AddressOf MenuFormClick, type)
        ' The first top menu whose text matches exactly receives the item, whether it came from
        ' the designer or was made earlier in this scan. For example, BaseMenu("Second") lands
        ' after the four designer items of Second.
        For Each topItem As MenuItem In MainMenu.MenuItems
            If topItem.Text = baseMenu Then
                topItem.MenuItems.Add(item)
                Return
            End If
        Next
        ' When no top menu matches, a new one is appended; later forms with the same BaseMenu join
        ' it.
        MainMenu.MenuItems.Add(Utility.BuildSubMenu(baseMenu, item))
    End Sub

    Private Sub MenuFormClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim frm As Form = Utility.CreateInstance(CType(sender, MenuItemWithType).ShowType)
        ' Edit forms attach themselves through their own Show(Me). Any other form is made a child
        ' here.
        If TypeOf frm Is IEditForm Then
            CType(frm, IEditForm).Show(Me)
        Else
            frm.MdiParent = Me
            frm.Show()
        End If
    End Sub

    Protected Overrides Sub OnMdiChildActivate(ByVal e As System.EventArgs)
        MyBase.OnMdiChildActivate(e)
        ' RefreshCommands then disables everything for a non-edit child such as PlainForm.
        mActiveForm = TryCast(ActiveMdiChild, BaseEditForm)
        RefreshCommands()
    End Sub

    ' Mono raises no MdiChildActivate when the active child closes; by now it has made the next
    ' child (or none) active.
    Private Sub mActiveForm_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles mActiveForm.Closed
        OnMdiChildActivate(e)
    End Sub

    ''' <summary>
    ''' This also handles StateChanged, so the commands follow the active form's state between
    ''' activations.
    ''' </summary>
    Private Sub RefreshCommands() Handles mActiveForm.StateChanged
        mnuNew.Enabled = Not mActiveForm Is Nothing AndAlso mActiveForm.CanMakeNew()
        mnuSave.Enabled = Not mActiveForm Is Nothing AndAlso mActiveForm.CanSave()
        mnuClose.Enabled = Not mActiveForm Is Nothing AndAlso mActiveForm.CanClose()
    End Sub

    Private Sub mnuNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNew.Click
        ' This relies on New being enabled only while mActiveForm is set; the same holds for Save
        ' and Close below.
        mActiveForm.MakeNew()
    End Sub

    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSave.Click
        mActiveForm.DoSave()
    End Sub

    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        mActiveForm.DoClose()
    End Sub

End Class
