Imports Obdedex.CrashReporter.Crash.Window

Public Class CrashWindowTestTests
    <Fact>
    Public Sub ShowsAReportAndRaisesItsEvents()
        ' The window is used both through the interface and directly, since OnClosed,
        ' OnCopyToClipboard, OnSendToCloud and CrashOnShowDialog are not part of
        ' ICanDisplayCrashes.
        Dim window As New CrashWindowTest
        Dim display As ICanDisplayCrashes = window
        Dim raised As New List(Of String)
        AddHandler display.MessageUpdated, Sub() raised.Add("MessageUpdated")
        AddHandler display.Showed, Sub() raised.Add("Showed")
        AddHandler display.Closed, Sub() raised.Add("Closed")
        AddHandler display.CopyToClipboard, Sub() raised.Add("CopyToClipboard")
        AddHandler display.SendToCloud, Sub() raised.Add("SendToCloud")

        Dim result = CrashMessageBuilderTests.BuildReport(CrashMessageBuilderTests.NewBuilder(), CrashMessageBuilderTests.Thrown())
        display.SetResult(result)
        Assert.Equal(result.Message.ToString(), window.Message)
        Assert.Equal("outer", display.Heading)
        display.ShowDialog()
        window.OnClosed()
        window.OnCopyToClipboard()
        window.OnSendToCloud()
        ' The order shows that SetResult raised MessageUpdated and ShowDialog raised Showed, and
        ' that each event was raised once.
        Assert.Equal({"MessageUpdated", "Showed", "Closed", "CopyToClipboard", "SendToCloud"}, raised)

        window.CrashOnShowDialog = True
        Assert.Throws(Of NotSupportedException)(Sub() display.ShowDialog())
        ' A ShowDialog that throws raises no event, so the count stays at five.
        Assert.Equal(5, raised.Count)
    End Sub
End Class
