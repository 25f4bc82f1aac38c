Imports RBControl.Configs

''' <summary>
''' The content of the program's telephony window. It hosts the call control of the configured CTI
''' device and turns the control's calls into PhoneCall objects, raised through the shared events.
''' The call control is shared: the window makes a new UCCTI each time it opens, and CloseCTI ends
''' it when the window closes.
''' </summary>
Public Class UCCTI
    ''' <summary>What the call control reports of the caller: the other party's number.</summary>
    Public Class CallInformation
        Public ReadOnly Property phoneNumber As String

        Public Sub New(phoneNumber As String)
            Me.phoneNumber = phoneNumber
        End Sub
    End Class

    ''' <summary>A call rang in, or a dialed call was answered; phoneCallObj is Nothing for an unknown number.</summary>
    Public Shared Event retrievedCallerInfo(strCallerInfo As CallInformation, phoneCallObj As PhoneCall)
    ''' <summary>The call connected (True) or ended (False).</summary>
    Public Shared Event UpdatedPhoneObject(phoneCallObj As PhoneCall, connectionIsOpen As Boolean)
    ''' <summary>The caller of the call in progress, Nothing when there is none or it is unknown.</summary>
    Public Shared currentPhoneCallObj As PhoneCall

    Private Shared WithEvents ctiCC As renveVel.ctiCallControl
    Private Shared deviceID As String
    ''' <summary>The other party's number of the call in progress, Nothing when the line is idle.</summary>
    Private Shared currentNumber As String

    Public Sub New()
        InitializeComponent()
        Try
            If ctiCC Is Nothing Then
                Dim config As TroubleTicketConfig = ConfigManager.getConfig(TroubleTicketConfig.RootNameSpace)
                deviceID = config.CTIDeviceID
                ctiCC = New renveVel.ctiCallControl(config.CTIDeviceID, config.CTITimer)
            End If
            WFHost.Child = ctiCC
        Catch ex As Exception
            LogManager.logError(ex, "UCCTI - CTI konnte nicht gestartet werden. ", True)
        End Try
    End Sub

    Public Shared Sub MakeCall(number As String)
        If ctiCC Is Nothing Then
            LogManager.logError(Nothing, "Anruf nicht möglich, die Telefonie ist geschlossen: " & number, True)
        Else
            ctiCC.CallNumber(number)
        End If
    End Sub

    ''' <summary>Hangs up the call in progress and lets the device go.</summary>
    Public Shared Sub CloseCTI()
        If ctiCC Is Nothing Then Return
        Try
            PhoneLineStub.PhoneLine.Open(deviceID).HangUp()
            ctiCC.Dispose()
        Catch ex As Exception
            LogManager.logError(ex, "UCCTI - CTI konnte nicht geschlossen werden. ", True)
        End Try
        ctiCC = Nothing
        ' When the window had already let the control go, its end of the call never came.
        If currentNumber IsNot Nothing Then endCall()
    End Sub

    Private Shared Sub ctiCC_OnIncomingCall(PhoneNumber As String) Handles ctiCC.OnIncomingCall
        beginCall(PhoneNumber)
    End Sub

    Private Shared Sub ctiCC_OnCallConnected(PhoneNumber As String) Handles ctiCC.OnCallConnected
        ' A dialed call has not been looked up yet.
        If PhoneNumber <> currentNumber Then beginCall(PhoneNumber)
        RaiseEvent UpdatedPhoneObject(currentPhoneCallObj, True)
    End Sub

    Private Shared Sub ctiCC_OnCallEnd(PhoneNumber As String) Handles ctiCC.OnCallEnd
        endCall()
    End Sub

    Private Shared Sub beginCall(number As String)
        currentNumber = number
        Try
            currentPhoneCallObj = CallerLookup.getPhoneCall(TroubleTicketConfig.RootNameSpace, number)
        Catch ex As Exception
            currentPhoneCallObj = Nothing
            LogManager.logError(ex, "UCCTI - Anrufer konnte nicht gesucht werden: " & number, True)
        End Try
        RaiseEvent retrievedCallerInfo(New CallInformation(number), currentPhoneCallObj)
    End Sub

    Private Shared Sub endCall()
        Dim endedCall As PhoneCall = currentPhoneCallObj
        currentNumber = Nothing
        currentPhoneCallObj = Nothing
        RaiseEvent UpdatedPhoneObject(endedCall, False)
    End Sub
End Class
