' Stand-in (stubs/): a plain phone line in place of the telephone device, which is not rebuilt.
' renveVel.ctiCallControl opens it by its device ID and drives it (Dial, Answer, HangUp); a test or
' the example opens the same line and rings it with a number (Ring). It holds one call, reports
' through its events what is done to it and has no calls of its own.
Public Class PhoneLine
    Private Shared ReadOnly lines As New Dictionary(Of String, PhoneLine)

    ''' <summary>
    ''' The same device ID always gives the same line.
    ''' </summary>
    Public Shared Function Open(deviceID As String) As PhoneLine
        SyncLock lines
            If Not lines.ContainsKey(deviceID) Then lines(deviceID) = New PhoneLine
            Return lines(deviceID)
        End SyncLock
    End Function

    ''' <summary>The other party's number of the current call, Nothing when the line is idle.</summary>
    Public ReadOnly Property Number As String
    Public ReadOnly Property IsConnected As Boolean

    Public Event Ringing(number As String)
    Public Event Dialed(number As String)
    Public Event Connected(number As String)
    Public Event Ended(number As String)

    ''' <summary>Someone calls this line.</summary>
    Public Sub Ring(number As String)
        _Number = number
        _IsConnected = False
        RaiseEvent Ringing(number)
    End Sub

    Public Sub Dial(number As String)
        _Number = number
        _IsConnected = False
        RaiseEvent Dialed(number)
    End Sub

    ''' <summary>Connects the current call: this side answers a ringing call, or the far side a dialed one.</summary>
    Public Sub Answer()
        If Number Is Nothing OrElse IsConnected Then Return
        _IsConnected = True
        RaiseEvent Connected(Number)
    End Sub

    Public Sub HangUp()
        If Number Is Nothing Then Return
        Dim ended As String = Number
        _Number = Nothing
        _IsConnected = False
        RaiseEvent Ended(ended)
    End Sub
End Class
