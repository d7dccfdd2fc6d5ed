Imports NLog
Imports Obdedex.CrashReporter.Crash

''' <summary>
''' An application that crashes: it hands its exception to CrashMessageBuilder, prints the report
''' and quits.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Usage: ObdedexCrashReporterCrashExample.exe <message> [<inner message>]")
            Return 1
        End If
        LogManager.GetCurrentClassLogger().Info("Example started.")

        Dim settings As New ExampleSettings
        Console.WriteLine("Answer: " & settings.Answer & ", recent entries: " & settings.Recent.Count)

        ' This assembly is passed as the main assembly. The settings are attached before the
        ' exception is handed over, so the report's settings section lists them rather than "No
        ' settings provided.".
        Dim builder As New CrashMessageBuilder(New CrashConfiguration, GetType(Program).Assembly)
        builder.SetSettings(settings)
        AddHandler builder.CrashMessageBuildingFinished, AddressOf ReportFinished
        Try
            ' With a second argument, that argument becomes the inner exception, which the report
            ' lists under its own heading. Throwing and catching, rather than only constructing,
            ' gives the exception a stack trace.
            Throw New InvalidOperationException(args(0), If(args.Length > 1, New Exception(args(1)), Nothing))
        Catch ex As Exception
            builder.OnExceptionOccurred(ex)
        End Try
        Call New Wait().Forever()
        Return 0
    End Function

    Private Sub ReportFinished(sender As Object, e As CrashMessageBuilderEventArgs)
        ' Heading is the outer exception's message, as the tests check with "outer".
        Console.WriteLine(e.Result.Heading)
        Console.WriteLine(e.Result.Message)
        Console.WriteLine(e.Result.XmlView)
        For Each path In e.Result.IncludeFilesPaths
            Console.WriteLine("Attach: " & path)
        Next
        Call New Quit().Now()
    End Sub
End Module
