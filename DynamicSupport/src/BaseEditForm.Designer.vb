<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BaseEditForm
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        '
        'BaseEditForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Name = "BaseEditForm"

    End Sub
End Class
