Option Explicit On 

Namespace ApplicationStub
    ''' <summary>
    ''' Creates the program's singletons; the program names none yet, so there is nothing to create.
    ''' </summary>
    Public Class Singletons
        Public Shared Sub Touch()
        End Sub
    End Class
End Namespace
