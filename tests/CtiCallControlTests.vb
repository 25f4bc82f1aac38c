Imports System.Windows.Forms
Imports PhoneLineStub
Imports renveVel

''' <summary>
''' Each test puts a ctiCallControl on a shown form (buttons only click when visible), on a line of
''' its own, and records the control's events as "Event number".
''' </summary>
Public Class CtiCallControlTests
    Implements IDisposable

    Private ReadOnly frm As New Form
    Private ReadOnly cti As ctiCallControl
    Private ReadOnly line As PhoneLine
    Private ReadOnly events As New List(Of String)

    Public Sub New()
        Dim deviceID As String = Guid.NewGuid.ToString
        cti = New ctiCallControl(deviceID, 200)
        line = PhoneLine.Open(deviceID)
        AddHandler cti.OnIncomingCall, Sub(n) events.Add("OnIncomingCall " & n)
        AddHandler cti.OnCallConnected, Sub(n) events.Add("OnCallConnected " & n)
        AddHandler cti.MinTimeExceeded, Sub(n) events.Add("MinTimeExceeded " & n)
        AddHandler cti.OnCallEnd, Sub(n) events.Add("OnCallEnd " & n)
        AddHandler cti.OnSearchByTelNumber, Sub(n) events.Add("OnSearchByTelNumber " & n)
        frm.Controls.Add(cti)
        frm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        frm.Dispose()
    End Sub

    Private Function Find(Of T As Control)(name As String) As T
        Return DirectCast(cti.Controls.Find(name, True).Single, T)
    End Function

    ''' <summary>Lets the control's timer run for the given time.</summary>
    Private Sub Pump(ms As Integer)
        Dim deadline As Date = Now.AddMilliseconds(ms)
        Do While Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    <Fact>
    Public Sub IncomingCallIsListedAnsweredExceedsTheMinimumTimeOnceAndEnds()
        line.Ring("0301234")
        Assert.Equal("0301234", DirectCast(Find(Of ListBox)("lstCalls").Items(0), ListBoxCallItem).PhoneNumber)
        Find(Of Button)("btnAnswer").PerformClick()
        Assert.True(line.IsConnected)
        Pump(1000)
        Find(Of Button)("btnHangUp").PerformClick()
        Assert.Null(line.Number)
        Assert.Equal({"OnIncomingCall 0301234", "OnCallConnected 0301234", "MinTimeExceeded 0301234", "OnCallEnd 0301234"}, events)
    End Sub

    <Fact>
    Public Sub CallEndedBeforeTheMinimumTimeRaisesNoMinTimeExceeded()
        line.Ring("0301234")
        line.Answer()
        line.HangUp()
        Pump(400)
        Assert.Equal({"OnIncomingCall 0301234", "OnCallConnected 0301234", "OnCallEnd 0301234"}, events)
    End Sub

    <Fact>
    Public Sub CallNumberDialsOnTheLineAndTheTypedNumberIsSearched()
        Dim dialed As String = Nothing
        AddHandler line.Dialed, Sub(n) dialed = n
        cti.CallNumber("0409876")
        Assert.Equal("0409876", dialed)
        Assert.Equal("0409876", DirectCast(Find(Of ListBox)("lstCalls").Items(0), ListBoxCallItem).PhoneNumber)
        Find(Of Button)("btnSearch").PerformClick()
        Assert.Equal({"OnSearchByTelNumber 0409876"}, events)
    End Sub
End Class
