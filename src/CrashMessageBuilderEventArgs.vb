' Carries a finished crash report to CrashMessageBuildingFinished handlers; the constructor
' rejects Nothing, so Result is never Nothing.
Imports System.ComponentModel

Public Class CrashMessageBuilderEventArgs
    Inherits EventArgs

    Private _result As CrashMessageBuilderResult

    Public ReadOnly Property Result() As CrashMessageBuilderResult
        Get
            Return _result
        End Get
    End Property

    Public Sub New(result As CrashMessageBuilderResult)
        If result Is Nothing Then
            Throw New ArgumentNullException("result")
        End If
        _result = result
    End Sub
End Class
