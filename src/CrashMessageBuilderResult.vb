''' <summary>
''' A finished crash report, as CrashMessageBuilder builds it.
''' </summary>
Public Class CrashMessageBuilderResult
    Public Property ApplicationTitle As String
    Public Property Heading As String
    Public Property Message As StringBuilder
    Public Property LogFileContent As StringBuilder
    Public Property XmlView As XDocument
    Public Property IncludeFilesPaths As ReadOnlyCollection(Of String)
End Class
