''' <summary>
''' The configuration that a CrashMessageBuilder is created with.
''' </summary>
Public Class CrashConfiguration
End Class
