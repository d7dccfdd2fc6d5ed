Imports System.Diagnostics.CodeAnalysis


Namespace Window
Public Class CrashWindowTest
#Region "Members"


    Implements ICanDisplayCrashes
    Private _applicationTitle As String
    Private _heading As String
    Private _message As String
    ''' <summary>
    ''' When True, ShowDialog throws NotSupportedException before Showed is raised, so a test can
    ''' drive the failure path of showing the dialog.
    ''' </summary>
    Public Property CrashOnShowDialog As Boolean


#End Region
#Region "Functions"


    Public Sub Close() Implements ICanDisplayCrashes.Close


    End Sub


#End Region
#Region "Events"


    Public Event Closed As EventHandler Implements ICanDisplayCrashes.Closed


    Public Sub OnClosed()


        RaiseEvent Closed(Me, New EventArgs)


    End Sub


    Public Event CopyToClipboard As EventHandler Implements ICanDisplayCrashes.CopyToClipboard


    Public Sub OnCopyToClipboard()


        RaiseEvent CopyToClipboard(Me, New EventArgs)


    End Sub


    Public Event SendToCloud As EventHandler Implements ICanDisplayCrashes.SendToCloud


    Public Sub OnSendToCloud()


        RaiseEvent SendToCloud(Me, New EventArgs)


    End Sub


    Public Event Showed As EventHandler Implements ICanDisplayCrashes.Showed


    Public Event MessageUpdated As EventHandler Implements ICanDisplayCrashes.MessageUpdated


#End Region


    Public Event SendByMail As EventHandler Implements ICanDisplayCrashes.SendByMail


    Public Property ApplicationTitle As String Implements ICanDisplayCrashes.ApplicationTitle
        Get
            Return Me._applicationTitle
        End Get
        Set(ByVal value As String)
            Me._applicationTitle = value
        End Set
    End Property


    Public Property Heading As String Implements ICanDisplayCrashes.Heading
        Get
            Return Me._heading
        End Get
        Set(ByVal value As String)
            Me._heading = value
        End Set
    End Property


    Public Property Message As String
        Get
            Return Me._message
        End Get
        Set(ByVal value As String)
            Me._message = value
            ' Raised on every assignment, even when the value is unchanged, so each SetResult call
            ' fires it once.
            RaiseEvent MessageUpdated(Me, New EventArgs())
        End Set
    End Property


    <SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations")>
    Private ReadOnly Property MessageDocument As XDocument Implements ICanDisplayCrashes.Message
        Get
            Throw New NotImplementedException()
        End Get
    End Property


    Public Sub ShowDialog() Implements ICanDisplayCrashes.ShowDialog


        If Me.CrashOnShowDialog Then
            Throw New NotSupportedException("Test")
        End If
        RaiseEvent Showed(Me, New EventArgs())


    End Sub


    <SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId:="0")>
    Public Sub SetResult(ByVal result As CrashMessageBuilderResult) Implements ICanDisplayCrashes.SetResult


        ' Message is assigned before Heading, so MessageUpdated handlers still see the previous
        ' heading.
        Me.Message = result.Message.ToString()
        Me.Heading = result.Heading


    End Sub


End Class
End Namespace
