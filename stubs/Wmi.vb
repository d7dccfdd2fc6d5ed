' Stands in for WMI (Windows Management Instrumentation), which this machine lacks. The library
' compiles this file in when the build is not on Windows, so CrashMessageBuilder's WMI lines bind to
' it: it answers Win32_Processor (one instance per physical package) and Win32_ComputerSystem from
' /proc/cpuinfo and, where it exists, /sys/devices/system/cpu/cpu0/cpufreq/cpuinfo_max_freq. Any
' other class throws.

Friend Module Wmi
    ''' <summary>
    ''' Stands in for GetObject("winmgmts:").
    ''' </summary>
    Friend Function GetObject(pathName As String) As Object
        ' pathName is ignored and a new WmiServices is returned on every call, whereas the real
        ' GetObject resolves the moniker it is given.
        Return New WmiServices()
    End Function
End Module

Friend Class WmiServices
    Public Function InstancesOf(className As String) As List(Of ManagementBaseObject)
        Select Case className
            Case "Win32_Processor"
                Return Processors()
            Case "Win32_ComputerSystem"
                Dim system As New ManagementBaseObject
                system.Properties("NumberOfProcessors") = Processors().Count
                Return New List(Of ManagementBaseObject) From {system}
        End Select
        Throw New NotSupportedException("The WMI class " & className & " is not available here.")
    End Function

    Private Shared Function Processors() As List(Of ManagementBaseObject)
        Const maxFrequencyPath = "/sys/devices/system/cpu/cpu0/cpufreq/cpuinfo_max_freq"
        Dim maxClockSpeed = 0
        If IO.File.Exists(maxFrequencyPath) Then
            maxClockSpeed = CInt(Long.Parse(IO.File.ReadAllText(maxFrequencyPath).Trim()) \ 1000)
        End If
        Dim packages As New List(Of ManagementBaseObject)
        Dim packageIds As New List(Of String)
        For Each block In IO.File.ReadAllText("/proc/cpuinfo").Split({vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim fields As New Dictionary(Of String, String)
            For Each line In block.Split(ChrW(10))
                Dim colon = line.IndexOf(":"c)
                If colon > 0 Then fields(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
            Next
            If Not fields.ContainsKey("processor") Then Continue For

            Dim id = If(fields.ContainsKey("physical id"), fields("physical id"), "0")
            If Not packageIds.Contains(id) Then
                Dim speed = maxClockSpeed
                If speed = 0 AndAlso fields.ContainsKey("cpu MHz") Then
                    ' Without cpuinfo_max_freq, this is the current cpu MHz and not a maximum
                    ' speed as Win32_Processor reports.
                    speed = CInt(Double.Parse(fields("cpu MHz"), Globalization.CultureInfo.InvariantCulture))
                End If
                Dim processor As New ManagementBaseObject
                processor.Properties("DeviceID") = "CPU" & packages.Count
                processor.Properties("Name") = If(fields.ContainsKey("model name"), fields("model name"), "")
                processor.Properties("MaxClockSpeed") = speed
                processor.Properties("NumberOfCores") = 0
                packageIds.Add(id)
                packages.Add(processor)
            End If
            Dim package = packages(packageIds.IndexOf(id))
            If fields.ContainsKey("cpu cores") Then
                package.Properties("NumberOfCores") = Integer.Parse(fields("cpu cores"))
            Else
                package.Properties("NumberOfCores") = CInt(package("NumberOfCores")) + 1
            End If
        Next
        Return packages
    End Function
End Class

Friend Class ManagementBaseObject
    Friend ReadOnly Properties As New Dictionary(Of String, Object)

    Default Public ReadOnly Property Item(name As String) As Object
        Get
            Return Properties(name)
        End Get
    End Property

    Public ReadOnly Property DeviceID As Object
        Get
            Return Properties("DeviceID")
        End Get
    End Property

    Public ReadOnly Property Name As Object
        Get
            Return Properties("Name")
        End Get
    End Property

    Public ReadOnly Property MaxClockSpeed As Object
        Get
            Return Properties("MaxClockSpeed")
        End Get
    End Property
End Class

Friend Class ManagementObjectSearcher
    Implements IDisposable

    Private ReadOnly _className As String

    ''' <summary>
    ''' Takes a query of the form "Select * from ClassName".
    ''' </summary>
    Public Sub New(query As String)
        ' Only the text after the last " from " is kept, so a WHERE clause is not applied as the
        ' real searcher applies it; it becomes part of the class name, and InstancesOf throws.
        _className = query.Substring(query.LastIndexOf(" from ", StringComparison.OrdinalIgnoreCase) + 6).Trim()
    End Sub

    Public Function [Get]() As List(Of ManagementBaseObject)
        Return New WmiServices().InstancesOf(_className)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
