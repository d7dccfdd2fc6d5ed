''' <summary>
''' Blocks the calling thread indefinitely, waking hourly only to sleep again.
''' </summary>
Public Class Wait
    Public Overridable Sub Forever()
        Do
            Threading.Thread.Sleep(TimeSpan.FromHours(1))
        Loop
    End Sub
End Class
