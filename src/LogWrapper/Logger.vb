Imports NLog
Imports NLog.Targets

Namespace Global.Obdedex.LogWrapper.Base
    ''' <summary>
    ''' The base of the loggers: it holds the writer that the log goes to.
    ''' </summary>
    Public MustInherit Class Logger
        Public ReadOnly Property LogWriter As New LogWriter
    End Class
End Namespace

Namespace Global.Obdedex.LogWrapper
    ''' <summary>
    ''' The logger of the application, writing through NLog.
    ''' </summary>
    Public Class Logger
        Inherits Base.Logger
    End Class

    ''' <summary>
    ''' Writes the log through NLog's current configuration.
    ''' </summary>
    Public Class LogWriter
        ''' <summary>
        ''' The file name of each file target in NLog's current configuration; empty when there is
        ''' none.
        ''' </summary>
        Public Function GetLogFilePaths() As ReadOnlyCollection(Of String)
            Dim paths As New List(Of String)
            Dim config = LogManager.Configuration
            If config IsNot Nothing Then
                For Each target In config.AllTargets.OfType(Of FileTarget)()
                    paths.Add(target.FileName.Render(LogEventInfo.CreateNullEvent()))
                Next
            End If
            Return paths.AsReadOnly()
        End Function
    End Class
End Namespace
