Imports PhoneLineStub

''' <summary>
''' The call control of the telephony window: a box for the number, dial / answer / hang up / search,
''' and the list of calls. It drives the phone line opened by the device ID and raises its events
''' with the other party's number when the line rings, connects and ends.
''' </summary>
Public Class ctiCallControl
    Inherits UserControl

    Public Event OnIncomingCall(PhoneNumber As String)
    Public Event OnCallConnected(PhoneNumber As String)
    ''' <summary>Raised once per call that is still connected minimumTime ms after it connected.</summary>
    Public Event MinTimeExceeded(PhoneNumber As String)
    Public Event OnCallEnd(PhoneNumber As String)
    Public Event OnSearchByTelNumber(PhoneNumber As String)

    Private WithEvents line As PhoneLine
    Private WithEvents minTimer As New System.Windows.Forms.Timer
    Private WithEvents txtPhoneNumber As New TextBox With {.Name = "txtPhoneNumber", .Width = 140}
    Private WithEvents btnDial As New Button With {.Name = "btnDial", .Text = "Wählen", .AutoSize = True}
    Private WithEvents btnAnswer As New Button With {.Name = "btnAnswer", .Text = "Annehmen", .AutoSize = True}
    Private WithEvents btnHangUp As New Button With {.Name = "btnHangUp", .Text = "Auflegen", .AutoSize = True}
    Private WithEvents btnSearch As New Button With {.Name = "btnSearch", .Text = "Suchen", .AutoSize = True}
    Private lstCalls As New ListBox With {.Name = "lstCalls", .Dock = DockStyle.Fill, .IntegralHeight = False}

    Public Sub New(deviceID As String, minimumTime As Integer)
        line = PhoneLine.Open(deviceID)
        minTimer.Interval = minimumTime
        Dim pnlTop As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        pnlTop.Controls.AddRange({txtPhoneNumber, btnDial, btnAnswer, btnHangUp, btnSearch})
        ' Docking goes from the last added control to the first, so the list fills what the top row leaves.
        Controls.Add(lstCalls)
        Controls.Add(pnlTop)
    End Sub

    Public Sub CallNumber(PhoneNumber As String)
        txtPhoneNumber.Text = PhoneNumber
        listCall("Anruf an", PhoneNumber)
        line.Dial(PhoneNumber)
    End Sub

    Public Sub FocusTextPhoneNumber()
        txtPhoneNumber.Select()
    End Sub

    Private Sub listCall(direction As String, PhoneNumber As String)
        lstCalls.Items.Insert(0, New ListBoxCallItem With {.Text = $"{Now:dd.MM. HH:mm} {direction} {PhoneNumber}", .PhoneNumber = PhoneNumber})
    End Sub

    Private Sub line_Ringing(PhoneNumber As String) Handles line.Ringing
        listCall("Anruf von", PhoneNumber)
        RaiseEvent OnIncomingCall(PhoneNumber)
    End Sub

    Private Sub line_Connected(PhoneNumber As String) Handles line.Connected
        minTimer.Start()
        RaiseEvent OnCallConnected(PhoneNumber)
    End Sub

    Private Sub minTimer_Tick(sender As Object, e As EventArgs) Handles minTimer.Tick
        minTimer.Stop()
        If line.IsConnected Then RaiseEvent MinTimeExceeded(line.Number)
    End Sub

    Private Sub line_Ended(PhoneNumber As String) Handles line.Ended
        minTimer.Stop()
        RaiseEvent OnCallEnd(PhoneNumber)
    End Sub

    Private Sub btnDial_Click(sender As Object, e As EventArgs) Handles btnDial.Click
        CallNumber(txtPhoneNumber.Text.Trim)
    End Sub

    Private Sub btnAnswer_Click(sender As Object, e As EventArgs) Handles btnAnswer.Click
        line.Answer()
    End Sub

    Private Sub btnHangUp_Click(sender As Object, e As EventArgs) Handles btnHangUp.Click
        line.HangUp()
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        RaiseEvent OnSearchByTelNumber(txtPhoneNumber.Text.Trim)
    End Sub

    Private Sub txtPhoneNumber_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPhoneNumber.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            RaiseEvent OnSearchByTelNumber(txtPhoneNumber.Text.Trim)
        End If
    End Sub

    ''' <summary>
    ''' The line is shared by device ID and outlives the control, so its call is hung up and its
    ''' events are let go here.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso line IsNot Nothing Then
            line.HangUp()
            line = Nothing
            minTimer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
