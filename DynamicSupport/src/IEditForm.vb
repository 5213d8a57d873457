Option Explicit On 

Public Interface IEditForm
    ReadOnly Property IsDirty() As Boolean
    ''' <summary>
    ''' Takes the MDI parent the form is opened inside.
    ''' </summary>
    Sub Show(ByVal frmMDIParent As Form)
    Sub Save()
    Sub MakeNew()
    Sub Close(ByVal e As System.ComponentModel.CancelEventArgs)  'app will call this up to close the form
End Interface
