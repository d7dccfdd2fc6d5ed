''' <summary>
''' Ends the whole process at once with exit code 0.
''' </summary>
Public Class Quit
    Public Overridable Sub Now()
        Environment.Exit(0)
    End Sub
End Class
