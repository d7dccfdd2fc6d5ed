Namespace Window
''' <summary>
''' A display that shows a crash report to the user.
''' </summary>
Public Interface ICanDisplayCrashes
    Event Closed As EventHandler
    Event CopyToClipboard As EventHandler
    Event SendToCloud As EventHandler
    Event SendByMail As EventHandler
    Event Showed As EventHandler
    Event MessageUpdated As EventHandler
    Property ApplicationTitle As String
    Property Heading As String
    ReadOnly Property Message As XDocument
    Sub Close()
    Sub ShowDialog()
    Sub SetResult(result As CrashMessageBuilderResult)
End Interface
End Namespace
