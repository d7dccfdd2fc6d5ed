' Assembles a crash report for an exception in three forms: a text message, an XML document, and a
' list of log files to attach. The constructor starts Init on a background thread, which collects
' referenced assemblies, hardware and OS data and installed framework folders into _initResult.
' OnExceptionOccurred then runs ExceptionOcurredAsync on another background thread. That method
' first waits for Init to finish, then combines those precomputed sections with data read at crash
' time. When it completes, ExceptionOcurredFinished stores the outcome in Result and raises
' CrashMessageBuildingFinished on the worker thread; call SetSettings beforehand to include
' application settings.
Imports System.Security.Permissions
Imports System.Text
Imports System.Configuration
Imports System.Reflection
Imports System.IO
Imports System.Management
Imports System.Collections.ObjectModel
Imports System.Runtime.Remoting.Messaging
Imports System.Globalization
Imports Obdedex.LogWrapper
Imports Obdedex.CrashReporter.XmlViewer

''' <summary>
''' Builds up a crash message 
''' </summary>
Public Class CrashMessageBuilder

    Private Delegate Sub InitDelegate()
    Private Delegate Function ExceptionOcurredDelegate(ex As Exception) As CrashMessageBuilderResult

    Private ReadOnly _assembly As Assembly

    ''' <summary>
    ''' Nothing from the moment OnExceptionOccurred is called until the matching
    ''' ExceptionOcurredFinished assigns the built result.
    ''' </summary>
    Private _result As CrashMessageBuilderResult

    Public Event CrashMessageBuildingFinished As EventHandler(Of CrashMessageBuilderEventArgs)

#Region "Initialization of message detail informations"

    Private _settings As ApplicationSettingsBase

    ''' <summary>
    ''' Kept as fields so BeginInvoke can run Init and ExceptionOcurredAsync on thread-pool threads;
    ''' _exceptionOcurred is also passed as the async state so the callback can call EndInvoke on
    ''' that same delegate.
    ''' </summary>
    Private ReadOnly _init As New InitDelegate(AddressOf Init)
    Private ReadOnly _exceptionOcurred As New ExceptionOcurredDelegate(AddressOf ExceptionOcurredAsync)

    Private Class CrashMessageInitResult
        Public ReferencedAssemblies As StringBuilder
        Public GeneralSystem As StringBuilder
        Public DotNetVersion As StringBuilder
    End Class

    ''' <summary>
    ''' Handle of the background Init run; ExceptionOcurredAsync blocks on its wait handle before
    ''' reading _initResult.
    ''' </summary>
    Private ReadOnly _asyncInitResult As AsyncResult

    ''' <summary>
    ''' Starts with all three builders Nothing; Init replaces the whole object only after every
    ''' section is built, so readers see either this empty instance or a complete one.
    ''' </summary>
    Private _initResult As New CrashMessageInitResult

    Friend ReadOnly Property AsyncInitResult() As AsyncResult
        Get
            Return _asyncInitResult
        End Get
    End Property

#End Region


    Public ReadOnly Property Result() As CrashMessageBuilderResult
        Get
            Return _result
        End Get
    End Property

    Public Sub New(config As CrashConfiguration, mainAssembly As Assembly)
        If config Is Nothing Then
            Throw New ArgumentNullException("config")
        End If

        If mainAssembly Is Nothing Then
            Throw New ArgumentNullException("mainAssembly")
        End If

        _assembly = mainAssembly
        ' Init starts here, so the WMI queries and directory scans run in the background from
        ' construction on, not when a crash occurs.
        _asyncInitResult = _init.BeginInvoke(Nothing, Nothing)
    End Sub

    Public Sub SetSettings(settings As ApplicationSettingsBase)
        _settings = settings
    End Sub

    Public Sub OnExceptionOccurred(ex As Exception)
        ' Clears the previous result so Result reads Nothing while the new report is built; the
        ' call returns at once.
        _result = Nothing
        _exceptionOcurred.BeginInvoke(ex, AddressOf ExceptionOcurredFinished, _exceptionOcurred)
    End Sub

    Private Sub ExceptionOcurredFinished(ar As IAsyncResult)
        ' The async state is the delegate that started the call, so EndInvoke returns its result,
        ' and an exception thrown inside ExceptionOcurredAsync is rethrown here, before the event
        ' is raised.
        Dim finishedArResult As CrashMessageBuilderResult =
            DirectCast(ar.AsyncState, ExceptionOcurredDelegate).EndInvoke(ar)
        _result = finishedArResult
        ' Raised on the thread-pool thread that finished the work, so UI handlers have to marshal
        ' to their own thread.
        RaiseEvent CrashMessageBuildingFinished(Me, New CrashMessageBuilderEventArgs(finishedArResult))
    End Sub

    ''' <summary>
    ''' Initializes the CrashMessage 
    ''' </summary>
    Private Sub Init()
        Dim initResult As New CrashMessageInitResult
        initResult.ReferencedAssemblies = CreateReferencedAssemblies()
        initResult.GeneralSystem = CreateSystemInfo()
        initResult.DotNetVersion = CreateDotNetVersionInfo()
        _initResult = initResult
    End Sub

    Private Function ExceptionOcurredAsync(ex As Exception) As CrashMessageBuilderResult
        ' Blocks until Init has filled _initResult; without this the referenced assembly, system
        ' and framework sections could still be Nothing.
        _asyncInitResult.AsyncWaitHandle.WaitOne()

        Dim content As New StringBuilder
        Dim logFileContent As New StringBuilder
        Dim result As New CrashMessageBuilderResult()
        result.ApplicationTitle = ex.Source
        result.Heading = ex.Message
        result.Message = content
        result.LogFileContent = logFileContent

        ' The XML view fills its own builders, separate from the text message below.
        result.XmlView = BuildXmlView(ex)

        ' The text message follows a fixed order: exception chain, loaded assemblies, referenced
        ' assemblies, crash-time memory and culture, hardware and OS, framework folders, settings,
        ' then logging targets.
        AddException(content, ex)
        AddLoadedAssemblies(content)

        AddInitInfo(content, _initResult.ReferencedAssemblies)

        AddCurrentSystemInfo(content)

        AddInitInfo(content, _initResult.GeneralSystem)
        AddInitInfo(content, _initResult.DotNetVersion)

        AddApplicationSettings(content)

        AddLogFilePath(content)

        ' These paths become IncludeFilesPaths, the files to go with the report; AddLogFilePath
        ' also lists the same paths in the text.
        Dim logFiles = AddLog()
        result.IncludeFilesPaths = New ReadOnlyCollection(Of String)(logFiles)

        Return result
    End Function

    ''' <summary>
    ''' Lists the assemblies named in the main assembly's metadata, which can include ones never
    ''' loaded, unlike AddLoadedAssemblies.
    ''' </summary>
    Friend Function CreateReferencedAssemblies() As StringBuilder
        Dim content As New StringBuilder
        content.AppendLine("Referenced Assemblies: ")
        For Each referencedAssembly As AssemblyName In _assembly.GetReferencedAssemblies()
            content.AppendLine(referencedAssembly.FullName)
        Next

        Return content
    End Function

    Friend Shared Function CreateSystemInfo() As StringBuilder
        Dim content As New StringBuilder
        content.AppendLine("System Infos:")
        content.AppendLine("Name: " & My.Computer.Name)
        AppendCpuInfo(content)
        content.Append(vbNewLine)

        ' Bytes are divided twice by 1024 and printed with four decimals in invariant culture;
        ' 8589934592 bytes gives "8192.0000 MB".
        content.AppendLine("Total Memory (pysical): " & (My.Computer.Info.TotalPhysicalMemory / 1024 / 1024).ToString("F4", CultureInfo.InvariantCulture) & " MB")
        content.AppendLine("Total Memory (virtual): " & (My.Computer.Info.TotalVirtualMemory / 1024 / 1024).ToString("F4", CultureInfo.InvariantCulture) & " MB")

        content.AppendLine("Installed Culture: " & My.Computer.Info.InstalledUICulture.EnglishName)
        content.AppendLine("OS: " & My.Computer.Info.OSFullName)
        content.AppendLine("Platform: " & My.Computer.Info.OSPlatform)
        content.AppendLine("Version: " & My.Computer.Info.OSVersion)

        Return content
    End Function

    Private Shared Sub AppendCpuInfo(s As StringBuilder)
        AppendCpuType(s)
        AppendCpuProcessorCount(s)
        AppendCoreCount(s)
        AppendLogicalProcessorCount(s)
    End Sub

    Friend Shared Sub AppendLogicalProcessorCount(s As StringBuilder)
        s.AppendLine("CPU Logical Processor Count: " & Environment.ProcessorCount)
    End Sub

    Friend Shared Sub AppendCoreCount(stringBuilder As StringBuilder)
        Dim coreCount = 0
        Using processorCountQuery As New ManagementObjectSearcher("Select * from Win32_Processor")
            For Each item As ManagementBaseObject In processorCountQuery.Get()
                ' Sums NumberOfCores over every Win32_Processor instance, so two processors of
                ' four cores each report 8.
                coreCount += Integer.Parse(item("NumberOfCores").ToString(), CultureInfo.InvariantCulture)
            Next
        End Using
        stringBuilder.AppendLine("CPU Core Count: " & coreCount)
    End Sub

    Friend Shared Sub AppendCpuProcessorCount(stringBuilder As StringBuilder)
        Using searcher As New ManagementObjectSearcher("Select * from Win32_ComputerSystem")
            For Each resource As ManagementBaseObject In searcher.Get()
                ' Writes one line per Win32_ComputerSystem instance found; if none is found, no
                ' line is written.
                stringBuilder.AppendLine("CPU Processor Count: " & CStr(resource("NumberOfProcessors")))
            Next
        End Using
    End Sub

    Private Shared Sub AppendCpuType(s As StringBuilder)
        s.AppendLine("CPU: ")

        ' Late-bound WMI query through the winmgmts moniker; each processor adds its device id,
        ' trimmed name and maximum clock speed, separated by spaces, with no line break after
        ' them.
        For Each p As Object In GetObject("winmgmts:").InstancesOf("Win32_Processor")
            s.Append(p.DeviceID & " ")
            s.Append(Trim(p.Name) & " ")
            s.Append(p.MaxClockSpeed & " ")
        Next
    End Sub

    Friend Shared Function CreateDotNetVersionInfo() As StringBuilder
        Dim stringBuilder As New StringBuilder
        Try
            stringBuilder.AppendLine("Available Framework Versions:")
            ' The pattern matches folder names of v, one character, a dot, then anything, so only
            ' version-named framework folders are listed, by folder name alone.
            For Each fw32 As String In Directory.GetDirectories(GetDotNetPath(), "v?.*")
                stringBuilder.AppendLine("32bit: " & Path.GetFileName(fw32))
            Next
            ' The 64-bit folder may be absent, and GetDirectories throws on a missing folder, so
            ' it is checked first.
            If Directory.Exists(GetDotNet64Path()) Then
                For Each dotnet64 As String In Directory.GetDirectories(GetDotNet64Path(), "v?.*")
                    stringBuilder.AppendLine("64bit: " & Path.GetFileName(dotnet64))
                Next
            End If
            stringBuilder.AppendLine()

            stringBuilder.AppendLine("Current Framework Version:")
            stringBuilder.AppendLine(Environment.Version.ToString())
        Catch ex As Exception
            stringBuilder.Append("Error while evaluating .Net Version: " & ex.ToString())
        End Try
        Return stringBuilder
    End Function

    Private Shared Function GetDotNetPath() As String
        ' With the Windows folder C:\Windows this yields C:\Windows\Microsoft.NET\Framework;
        ' GetDotNet64Path appends "64" to that string to get Framework64.
        Return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Microsoft.NET"), "Framework")
    End Function

    Private Shared Function GetDotNet64Path() As String
        Return GetDotNetPath() & "64"
    End Function

    Private Shared Sub AddCurrentSystemInfo(s As StringBuilder)
        s.AppendLine("Current System Infos:")
        ' Unlike CreateSystemInfo, these values are read at crash time; the GC figure is taken
        ' without forcing a collection.
        s.AppendLine("Total Memory Available (physical): " & (My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024).ToString("F4", CultureInfo.InvariantCulture) & " MB")
        s.AppendLine("Total Memory Available (virtual): " & (My.Computer.Info.AvailableVirtualMemory / 1024 / 1024).ToString("F4", CultureInfo.InvariantCulture) & " MB")
        s.AppendLine("Memory Working Set: " & (My.Application.Info.WorkingSet / 1024 / 1024).ToString("F4", CultureInfo.InvariantCulture) & " MB")
        s.AppendLine("Total Memory (GC): " & (GC.GetTotalMemory(False) / 1024 / 1024).ToString("F4", CultureInfo.InvariantCulture) & " MB")
        s.AppendLine("Current Culture: " & CultureInfo.CurrentCulture.EnglishName)
    End Sub

    Friend Shared Sub AddLoadedAssemblies(s As StringBuilder)
        s.AppendLine("Loaded Assemblies: ")
        For Each loadedAssembly As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            s.AppendLine(loadedAssembly.FullName)
        Next
    End Sub

    ''' <summary>
    ''' Writes the exception, then walks InnerException recursively; each level is headed "Inner
    ''' Exception:" and printed in the same form until an exception without an inner one is reached.
    ''' </summary>
    Friend Shared Sub AddException(s As StringBuilder, ex As Exception)
        s.AppendLine("Exception:")
        AddOuterException(s, ex)
        AddInnerException(s, ex.InnerException)
    End Sub

    ''' <summary>
    ''' Type and message share one line; then come the source after a blank line, the failing method
    ''' and the stack trace, each only when not Nothing.
    ''' </summary>
    Private Shared Sub AddOuterException(s As StringBuilder, ex As Exception)
        s.Append(ex.GetType().ToString())
        s.Append(": ")
        s.AppendLine(ex.Message)
        If ex.Source IsNot Nothing Then
            s.AppendLine()
            s.AppendLine(ex.Source)
        End If

        If ex.TargetSite IsNot Nothing Then
            s.AppendLine(ex.TargetSite.ToString())
        End If

        If ex.StackTrace IsNot Nothing Then
            s.AppendLine(ex.StackTrace)
        End If
    End Sub

    Private Shared Sub AddInnerException(s As StringBuilder, ex As Exception)
        If ex IsNot Nothing Then
            s.AppendLine("Inner Exception:")
            AddOuterException(s, ex)
            AddInnerException(s, ex.InnerException)
        End If
    End Sub

    ''' <summary>
    ''' Copies one precomputed Init section into the target builder.
    ''' </summary>
    Private Shared Sub AddInitInfo(s As StringBuilder, stringBuilder As StringBuilder)
        s.Append(stringBuilder)
    End Sub

    Friend Shared Function AddLog() As ReadOnlyCollection(Of String)
        ' A fresh logger is created per call, so AddLog and AddLogFilePath each query the log
        ' writer for its paths separately.
        Dim logger As Base.Logger = New LogWrapper.Logger
        Return logger.LogWriter.GetLogFilePaths()
    End Function

    Friend Shared Sub AddLogFilePath(s As StringBuilder)
        Dim logger As Base.Logger = New LogWrapper.Logger
        Dim logFilePaths = logger.LogWriter.GetLogFilePaths()
        s.AppendLine("Logging Targets:")
        ' An empty collection is written as an explicit notice instead of leaving the section
        ' blank.
        If logFilePaths.Count = 0 Then
            s.AppendLine("No targets available.")
        Else
            For Each path As String In logFilePaths
                s.AppendLine(path)
            Next
        End If
        s.AppendLine()
    End Sub

    Friend Sub AddApplicationSettings(s As StringBuilder)
        s.AppendLine("Application Settings:")
        ' Nothing here means SetSettings was never called or was called with Nothing.
        If _settings Is Nothing Then
            s.AppendLine("No settings provided.")
            Return
        End If

        For Each setting As SettingsPropertyValue In _settings.PropertyValues
            OutputOneSetting(s, setting)
        Next setting
    End Sub

    Private Shared Sub OutputOneSetting(s As StringBuilder, settingValue As SettingsPropertyValue)
        s.Append(settingValue.Name)
        s.Append(" - ")
        Dim value As Object = settingValue.PropertyValue
        ' List values get one indented line per element followed by the indented serialized value;
        ' any other value gives "Name - value - serialized", for example "Timeout - 30 - 30".
        If TypeOf value Is IList Then
            s.AppendLine()
            For Each o As Object In CType(value, IEnumerable)
                s.Append("    ")
                s.Append(o.ToString())
                s.AppendLine()
            Next o
            s.Append("    ")
            s.Append(settingValue.SerializedValue)
        Else
            s.Append(value)
            s.Append(" - ")
            s.Append(settingValue.SerializedValue)
        End If
        s.AppendLine()
    End Sub

    Private Function BuildXmlView(ex As Exception) As XDocument
        Dim content As New StringBuilder
        Dim loadedAssemblies As New StringBuilder
        Dim initInfoAssemblies As New StringBuilder
        Dim systemInfo As New StringBuilder
        Dim dotNetVersion As New StringBuilder
        Dim applicationSettings As New StringBuilder
        Dim logFilePath As New StringBuilder

        ' ReSharper disable AssignNullToNotNullAttribute
        AddException(content, ex)
        AddLoadedAssemblies(loadedAssemblies)
        AddInitInfo(initInfoAssemblies, _initResult.ReferencedAssemblies)
        AddInitInfo(systemInfo, _initResult.GeneralSystem)
        AddInitInfo(dotNetVersion, _initResult.DotNetVersion)
        AddApplicationSettings(applicationSettings)
        AddLogFilePath(logFilePath)

        Dim message As String
        If ex IsNot Nothing Then
            message = ex.Message
        End If

        Dim innerMessage As String
        ' When there is no inner exception, innerMessage stays Nothing and InnerMessage is
        ' written as an empty element.
        If ex.InnerException IsNot Nothing Then
            innerMessage = ex.InnerException.Message
        End If
        ' ReSharper restore AssignNullToNotNullAttribute

        Dim doc As New XDocument(New XDeclaration("1.0", "utf-8", "yes"))
        ' Each StringBuilder is written as its text; SystemInfo holds only the startup hardware
        ' and OS section, so the crash-time memory figures appear only in the text message.
        doc.Add(
            New XElement("CrashMessage",
                         New XElement("Header",
                                      New XElement("Message", message),
                                      New XElement("InnerMessage", innerMessage)),
                         New XElement("Content",
                                      New XElement("Exception", content),
                                      New XElement("LoadedAssemblies", loadedAssemblies),
                                      New XElement("InitInfo",
                                                   New XElement("ReferencedAssemblies", initInfoAssemblies),
                                                   New XElement("DotNetVersion", dotNetVersion)),
                                      New XElement("SystemInfo", systemInfo),
                                      New XElement("ApplicationInfo", applicationSettings),
                                      New XElement("Logging",
                                                   New XElement("LogFilePath", logFilePath)))))
        Return doc
    End Function
End Class
