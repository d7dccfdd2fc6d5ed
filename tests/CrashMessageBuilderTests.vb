Imports System.Threading
Imports NLog
Imports NLog.Config
Imports NLog.Targets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Parallel runs are disabled for the assembly because these tests change process-wide state:
''' NLog's LogManager.Configuration and Environment.CurrentDirectory.
''' </summary>
Public Class CrashMessageBuilderTests
    Private Shared ReadOnly NewLine As String = Environment.NewLine

    Public Sub New()
        ' xUnit makes a new instance for each test, so each test starts with an NLog configuration
        ' that has no targets; this is what yields "No targets available.".
        LogManager.Configuration = New LoggingConfiguration()
    End Sub

    ''' <summary>
    ''' Hands the exception to the builder as a caller does and waits for the finished report.
    ''' </summary>
    Friend Shared Function BuildReport(builder As CrashMessageBuilder, ex As Exception) As CrashMessageBuilderResult
        Dim finished As CrashMessageBuilderResult = Nothing
        ' The report arrives through the event, possibly after OnExceptionOccurred returns. The
        ' handler therefore stores it and signals, and the wait fails the test after 60 seconds
        ' instead of hanging.
        Using done As New ManualResetEventSlim
            Dim handler As EventHandler(Of CrashMessageBuilderEventArgs) =
                Sub(sender, e)
                    finished = e.Result
                    done.Set()
                End Sub
            AddHandler builder.CrashMessageBuildingFinished, handler
            builder.OnExceptionOccurred(ex)
            Assert.True(done.Wait(TimeSpan.FromSeconds(60)), "No report was finished.")
            ' The handler is removed so that a builder reused for several reports, as in
            ' SettingsShowOneALine, keeps no handler that sets an event already disposed.
            RemoveHandler builder.CrashMessageBuildingFinished, handler
        End Using
        ' The event's result must be the very object that the builder then exposes as Result.
        Assert.Same(finished, builder.Result)
        Return finished
    End Function

    Friend Shared Function NewBuilder() As CrashMessageBuilder
        Return New CrashMessageBuilder(New CrashConfiguration, GetType(CrashMessageBuilderTests).Assembly)
    End Function

    Friend Shared Function Thrown() As Exception
        Try
            ' The exception is thrown and caught so that it carries a stack trace and a Source,
            ' and the report uses Source as ApplicationTitle.
            Throw New InvalidOperationException("outer", New ArgumentException("inner"))
        Catch ex As Exception
            Return ex
        End Try
    End Function

    <Fact>
    Public Sub ReportTextHoldsEverySectionInOrder()
        Dim ex = Thrown()
        Dim result = BuildReport(NewBuilder(), ex)
        Assert.Equal(ex.Source, result.ApplicationTitle)
        Assert.Equal("outer", result.Heading)
        Dim text = result.Message.ToString()
        Dim position = 0
        For Each part In {"Exception:", "System.InvalidOperationException: outer", "Inner Exception:",
                          "System.ArgumentException: inner", "Loaded Assemblies:", "Referenced Assemblies:",
                          GetType(CrashMessageBuilder).Assembly.FullName, "Current System Infos:", "CPU Core Count: ",
                          "Available Framework Versions:", "Application Settings:", "Logging Targets:"}
            ' Each search starts where the previous part was found, so a part found only before
            ' its predecessor gives -1; the loop therefore checks order as well as presence.
            position = text.IndexOf(part, position, StringComparison.Ordinal)
            Assert.True(position >= 0, part & " is missing or out of order in:" & NewLine & text)
        Next
    End Sub

    <Fact>
    Public Sub XmlViewHoldsTheSameSections()
        ' In the XML, the system section starts with "System Infos:", whereas the text form reads
        ' "Current System Infos:".
        Dim root = BuildReport(NewBuilder(), Thrown()).XmlView.<CrashMessage>.Single()
        Assert.Equal("outer", root.<Header>.<Message>.Value)
        Assert.Equal("inner", root.<Header>.<InnerMessage>.Value)
        Assert.Contains("System.ArgumentException: inner", root.<Content>.<Exception>.Value)
        Assert.StartsWith("Loaded Assemblies:", root.<Content>.<LoadedAssemblies>.Value)
        Assert.StartsWith("Referenced Assemblies:", root.<Content>.<InitInfo>.<ReferencedAssemblies>.Value)
        Assert.StartsWith("Available Framework Versions:", root.<Content>.<InitInfo>.<DotNetVersion>.Value)
        Assert.StartsWith("System Infos:", root.<Content>.<SystemInfo>.Value)
        Assert.StartsWith("Application Settings:", root.<Content>.<ApplicationInfo>.Value)
        Assert.StartsWith("Logging Targets:", root.<Content>.<Logging>.<LogFilePath>.Value)
    End Sub

    <Fact>
    Public Sub SettingsShowOneALine()
        Dim builder = NewBuilder()
        ' Without SetSettings, the section holds one placeholder line.
        Assert.Contains("Application Settings:" & NewLine & "No settings provided." & NewLine,
                        BuildReport(builder, Thrown()).Message.ToString())

        Dim settings As New ExampleSettings
        ' Values are set through the indexer. The scalar gives "Answer - 42 - 42", while the
        ' collection gives one indented line per item, followed by its XML up to
        ' "</ArrayOfString>".
        settings("Answer") = 42
        settings("Recent") = New StringCollection From {"a", "b"}
        builder.SetSettings(settings)
        Dim text = BuildReport(builder, Thrown()).Message.ToString()
        Assert.Contains(NewLine & "Answer - 42 - 42" & NewLine, text)
        Assert.Contains(NewLine & "Recent - " & NewLine & "    a" & NewLine & "    b" & NewLine & "    <?xml", text)
        Assert.Contains("</ArrayOfString>" & NewLine, text)

        ' A value of Nothing must not throw; both parts after the name come out empty.
        settings("Recent") = Nothing
        Assert.Contains(NewLine & "Recent -  - " & NewLine, BuildReport(builder, Thrown()).Message.ToString())
    End Sub

    <Fact>
    Public Sub LogFileTargetsAreListedAndAttached()
        Dim builder = NewBuilder()
        Dim result = BuildReport(builder, Thrown())
        Assert.Contains("Logging Targets:" & NewLine & "No targets available." & NewLine, result.Message.ToString())
        Assert.Empty(result.IncludeFilesPaths)

        ' The path appears in the text and in IncludeFilesPaths because LogWriter.GetLogFilePaths
        ' renders the FileName of each FileTarget.
        Dim logFile = Path.Combine(Path.GetTempPath(), "crash-reporter-test.log")
        Dim config As New LoggingConfiguration
        config.AddRuleForAllLevels(New FileTarget("file") With {.FileName = logFile})
        LogManager.Configuration = config
        result = BuildReport(builder, Thrown())
        Assert.Contains("Logging Targets:" & NewLine & logFile & NewLine, result.Message.ToString())
        Assert.Equal({logFile}, result.IncludeFilesPaths)
    End Sub

    <Fact>
    Public Sub NothingArgumentsAreRefused()
        ' Assert.Throws also checks ParamName, so these names must match the constructor
        ' parameters exactly.
        Assert.Throws(Of ArgumentNullException)("config", Function() New CrashMessageBuilder(Nothing, GetType(CrashMessageBuilderTests).Assembly))
        Assert.Throws(Of ArgumentNullException)("mainAssembly", Function() New CrashMessageBuilder(New CrashConfiguration, Nothing))
        Assert.Throws(Of ArgumentNullException)("result", Function() New CrashMessageBuilderEventArgs(Nothing))
    End Sub

    <Fact>
    Public Sub NoReportOfManyLosesTheSectionsBuiltAtConstruction()
        ' The test is repeated so that a section built at construction which goes missing only
        ' sometimes is still caught.
        For i = 1 To 300
            Dim text = BuildReport(NewBuilder(), Thrown()).Message.ToString()
            Assert.Contains("Referenced Assemblies:", text)
            Assert.Contains("CPU Core Count: ", text)
            Assert.Contains("Available Framework Versions:", text)
        Next
    End Sub

    <Fact>
    Public Sub FrameworkVersionsAreListedFromTheWindowsFolder()
        ' The fake Windows folder gets a random name. The builder finds Microsoft.NET\Framework
        ' relative to the current directory and lists "v4.0.30319" but not "config".
        Dim windows = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(windows, "Microsoft.NET", "Framework", "v4.0.30319"))
        Directory.CreateDirectory(Path.Combine(windows, "Microsoft.NET", "Framework", "config"))
        Dim previous = Environment.CurrentDirectory
        Try
            Environment.CurrentDirectory = windows
            Dim text = BuildReport(NewBuilder(), Thrown()).Message.ToString()
            Assert.Contains("32bit: v4.0.30319" & NewLine, text)
            Assert.DoesNotContain("32bit: config", text)
            ' There is no Framework64 folder yet, so no 64bit line appears; creating one below
            ' adds that line.
            Assert.DoesNotContain("64bit:", text)

            Directory.CreateDirectory(Path.Combine(windows, "Microsoft.NET", "Framework64", "v4.0.30319"))
            text = BuildReport(NewBuilder(), Thrown()).Message.ToString()
            Assert.Contains("64bit: v4.0.30319" & NewLine, text)
        Finally
            ' The current directory is restored before the folder is deleted, because the folder
            ' is still the current directory until then.
            Environment.CurrentDirectory = previous
            Directory.Delete(windows, True)
        End Try
    End Sub
End Class
