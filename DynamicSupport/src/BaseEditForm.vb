' Tracks two flags on an edit form: whether it has unsaved changes (dirty) and whether it holds a
' new record. It reports every change through the StateChanged event. A click sets dirty, DoSave
' clears both flags, and MakeNew clears dirty and sets new. Every change goes through
' OnStateChanged, so handlers can then re-query CanSave and CanMakeNew.
Option Explicit On 

Public Class BaseEditForm
    Implements IEditForm

    Public Event StateChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Any click on the form's surface counts as an edit, even if no data changed.
    ''' </summary>
    Protected Overloads Overrides Sub OnClick(ByVal e As System.EventArgs)
        mIsDirty = True
        OnStateChanged(Me, e)
    End Sub

    Protected Overloads Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs) Implements IEditForm.Close
        If mIsDirty Then
            ' Any answer other than Yes sets Cancel, so whoever closes the form must check it to
            ' learn the form stayed open.
            If System.Windows.Forms.MessageBox.Show("You will lose your unsaved changes if you close the form. Do you want to continuge", "Did you think about this", MessageBoxButtons.YesNo) <> DialogResult.Yes Then
                e.Cancel = True
            Else
                OnStateChanged(Nothing, New EventArgs)
            End If
        Else
            ' Both close paths raise with a Nothing sender, which lets handlers tell a closing
            ' notice from an ordinary one.
            OnStateChanged(Nothing, New EventArgs)
        End If
    End Sub

    Protected mIsDirty As Boolean
    Protected mIsNew As Boolean

    ReadOnly Property IsDirty() As Boolean Implements IEditForm.IsDirty
        Get
            Return mIsDirty
        End Get
    End Property
    Overridable Sub MakeNew() Implements IEditForm.MakeNew
        mIsDirty = False
        mIsNew = True
        OnStateChanged(Me, New System.EventArgs)
    End Sub
    Overridable Sub DoSave() Implements IEditForm.Save
        mIsDirty = False
        mIsNew = False
        OnStateChanged(Me, New System.EventArgs)
    End Sub

    Overridable Sub DoShow(ByVal frmMDIParent As Form) Implements IEditForm.Show
        MdiParent = frmMDIParent
        MyBase.Show()
        OnStateChanged(Me, New System.EventArgs)
    End Sub
    Overridable Sub DoClose()
        Close()
    End Sub

    Private Sub OnStateChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' After MakeNew, for example, the caption reads "False - True".
        Me.Text = mIsDirty.ToString + " - " + mIsNew.ToString
        RaiseEvent StateChanged(sender, New EventArgs)
    End Sub
    Function CanSave() As Boolean
        Return mIsDirty
    End Function
    Function CanMakeNew() As Boolean
        ' Stays False from MakeNew until DoSave resets mIsNew.
        Return Not mIsNew
    End Function
    Function CanClose() As Boolean
        Return True
    End Function
End Class
