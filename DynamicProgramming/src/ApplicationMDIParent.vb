Public Class ApplicationMDIParent
    Inherits DynamicSupport.BaseMDIParent

    ' Entry point for application
    '----------------------------


	Public Shared Sub Main()
		' Run blocks until this window closes; the constructor creates the singletons before the
		' message loop starts.
		System.Windows.Forms.Application.Run(New ApplicationMDIParent())
	End Sub

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
        InitForm()
    End Sub

    Private Sub InitForm()
        ' Ensure the singletons are created right away
        ApplicationStub.Singletons.Touch()
    End Sub

    Protected Overrides ReadOnly Property MainMenu() As System.Windows.Forms.MainMenu
        Get
            ' Nothing until InitializeComponent runs, so reading this during MyBase.New() gets no
            ' menu.
            Return mnuMain
        End Get
    End Property

End Class
