' Hosts a telephony call-control inside this window and turns its phone-number events into
' customer or supplier lookups. The control is created in the constructor, placed into WFHost on
' Loaded, and a tray icon with a two-item menu is set up there too. Each control event passes a
' number; the handler looks for a customer first, then a supplier, shows a balloon tip for
' incoming and connected calls, and raises this window's own event with exactly one of the two
' rows set. Closing only hides the window; the tray icon is disposed in Closed.
Imports System.Windows.Forms
Imports RBControl.DBs
Imports RBControl.Configs

Partial Class frmCTI

    ''' <summary>
    ''' The database is chosen by the namespace of the entry assembly's entry-point type, the same
    ''' key the constructor uses to load the config.
    ''' </summary>
    Private DataBase As TroubleTicketDB = DataBaseManager.DataBase(Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace)
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to it once the constructor assigns it.
    ''' </summary>
    Private WithEvents ctiCC As renveVel.ctiCallControl
    Private WithEvents tray As New NotifyIcon
    Private WithEvents cMenu As New ContextMenu
    ''' <summary>
    ''' Only the device ID and timer are read from this config; window position and size come from
    ''' frmMain.config instead.
    ''' </summary>
    Dim config As TroubleTicketConfig
    Public Log As RBControl.Logger = RBControl.Logger.LogWriter
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        config = ConfigManager.getConfig(Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace)
        ' Without a config the window is not created: FocusTextPhoneNumber, CallNumber and
        ' Loaded all assume ctiCC was created.
        If IsNothing(config) Then
            MessageBox.Show("CTI: Es konnte keine Konfiguration geladen werden.")
            ' Throwing aborts construction, so the caller gets no half-built window after the user
            ' has seen the message.
            Throw New InvalidOperationException("CTI: Es konnte keine Konfiguration geladen werden.")
        End If
        ' Created before Loaded, which is where it is placed into WFHost.
        ctiCC = New renveVel.ctiCallControl(config.CTIDeviceID, config.CTITimer)

        ' Wired by AddHandler rather than a Handles clause; it runs only when closing is not
        ' cancelled by frmCTI_Closing.
        AddHandler Closed, AddressOf frmCTI_Closed
    End Sub

    Public Sub FocusTextPhoneNumber()
        ctiCC.FocusTextPhoneNumber()
    End Sub

    Private Sub frmCTI_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' Any exception in this block skips the remaining steps, so a failure here leaves the
            ' tray icon unset and the window at its default position.
            WFHost.Child = ctiCC

            'Kontextmenü aufbauen
            cMenu.MenuItems.Add(0, New MenuItem("Schließen", AddressOf cMenu_Mini_Click))
            cMenu.MenuItems.Add(1, New MenuItem("Öffnen", AddressOf cMenu_Show_Click))

            'NotificationIcon (tray) mit Logo versehen und einblenden
            With tray
                .Icon = My.Resources.PhoneGreen
                .Visible = True
                .BalloonTipIcon = ToolTipIcon.Info
                .BalloonTipTitle = "Anruf"
                .BalloonTipText = ""
                .ContextMenu = cMenu
            End With

            'Position und Größe des Fensters vorgeben
            Me.Top = frmMain.config.frmCTIPosition.Y
            Me.Left = frmMain.config.frmCTIPosition.X
            Me.Width = frmMain.config.frmCTISize.Width
            Me.Height = frmMain.config.frmCTISize.Height
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the window still opens.
            Log.logFatalError("Fehler beim Laden des CTI " & vbNewLine & ex.Message & vbNewLine & ex.Source.ToString & vbNewLine & ex.TargetSite.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Setting Cancel on every close keeps the control and its call state alive; the tray click or
    ''' the "Öffnen" item brings the window back.
    ''' </summary>
    Private Sub frmCTI_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'Fenster nicht schließen sondern ausblenden
        e.Cancel = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Closed comes only when the window really goes (the application ends), so the tray icon is
    ''' released here and leaves the notification area.
    ''' </summary>
    Private Sub frmCTI_Closed(sender As Object, e As EventArgs)
        tray.Visible = False
        tray.Dispose()
    End Sub

    Public Sub CallNumber(PhoneNumber As String)
        ctiCC.CallNumber(PhoneNumber)
    End Sub

    ''' <summary>
    ''' When any of these row events is raised, exactly one argument holds a row and the other is
    ''' Nothing, so handlers can test which one is set.
    ''' </summary>
    Public Event OnSearchByTelNumber(ByVal custRow As DataRow, ByVal suppRow As DataRow)
    Public Event OnCallIncoming(ByVal custRow As DataRow, ByVal suppRow As DataRow)
    Public Event OnCallConnected(ByVal custRow As DataRow, ByVal suppRow As DataRow)
    Public Event OnCallMinimumTimeExceeded(ByVal custRow As DataRow, ByVal suppRow As DataRow)
    Public Event OnCallEnd()
    ''' <summary>
    ''' A supplier is queried only when no customer matches; if neither matches, no event is raised
    ''' and no balloon is shown.
    ''' </summary>
    Private Sub ctiCC_MinTimeExceeded(ByVal PhoneNumber As String) Handles ctiCC.MinTimeExceeded

        'Kunden aus der Datenbank holen
        Dim customerRow As DataRow = DataBase.SelectCustomerFromTelNumber(PhoneNumber)
        Dim supplierRow As DataRow

        'Falls der Kunde gefunden wurde
        If Not IsNothing(customerRow) Then
            ''Neuen Trouble anlegen
            RaiseEvent OnCallMinimumTimeExceeded(customerRow, Nothing)

        Else
            'Lieferant holen
            supplierRow = DataBase.SelectSupplierFromTelNumber(PhoneNumber)

            'Falls der Lieferant gefunden wurde
            If Not IsNothing(supplierRow) Then

                RaiseEvent OnCallMinimumTimeExceeded(Nothing, supplierRow)

            End If
        End If
    End Sub

    ''' <summary>
    ''' The customer lookup takes precedence; the supplier table is only searched when no customer
    ''' row comes back.
    ''' </summary>
    Private Sub ctiCC_CallConnected(ByVal PhoneNumber As String) Handles ctiCC.OnCallConnected

        'Kunden aus der Datenbank holen
        Dim customerRow As DataRow = DataBase.SelectCustomerFromTelNumber(PhoneNumber)
        Dim supplierRow As DataRow

        'Falls der Kunde gefunden wurde
        If Not IsNothing(customerRow) Then
            'Infos anzeigen
            tray.BalloonTipText = $"{customerRow.Item("Name1")} {customerRow.Item("Name2")}" & Environment.NewLine & $"{customerRow.Item("Anrede")} {customerRow.Item("Vorname")} {customerRow.Item("Name")}"
            ' The balloon is requested for 2000 milliseconds.
            tray.ShowBalloonTip(2000)

            ''Angemommenen Kunden
            RaiseEvent OnCallConnected(customerRow, Nothing)

        Else
            'Lieferant holen
            supplierRow = DataBase.SelectSupplierFromTelNumber(PhoneNumber)

            'Falls der Lieferant gefunden wurde
            If Not IsNothing(supplierRow) Then
                'Infos anzeigen
                tray.BalloonTipText = $"{supplierRow.Item("Name1")} {supplierRow.Item("Name2")}" & Environment.NewLine & $"{supplierRow.Item("Anrede")} {supplierRow.Item("Vorname")} {supplierRow.Item("Name")}"
                tray.ShowBalloonTip(2000)

                'Anrufen
                RaiseEvent OnCallConnected(Nothing, supplierRow)
            Else
                'Temporär
                If Not PhoneNumber.Trim = String.Empty Then
                    tray.BalloonTipText = PhoneNumber.Trim
                    tray.ShowBalloonTip(2000)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The number is dropped; subscribers only learn that the call ended.
    ''' </summary>
    Private Sub ctiCC_OnCallEnd(ByVal PhoneNumber As String) Handles ctiCC.OnCallEnd
        RaiseEvent OnCallEnd()
    End Sub

    ''' <summary>
    ''' Same lookup and balloon as ctiCC_CallConnected, but raises OnCallIncoming.
    ''' </summary>
    Private Sub ctiCC_OnIncomingCall(ByVal PhoneNumber As String) Handles ctiCC.OnIncomingCall

        'Kunden aus der Datenbank holen
        Dim customerRow As DataRow = DataBase.SelectCustomerFromTelNumber(PhoneNumber)
        Dim supplierRow As DataRow

        'Falls der Kunde gefunden wurde
        If Not IsNothing(customerRow) Then
            'Infos anzeigen
            tray.BalloonTipText = $"{customerRow.Item("Name1")} {customerRow.Item("Name2")}" & Environment.NewLine & $"{customerRow.Item("Anrede")} {customerRow.Item("Vorname")} {customerRow.Item("Name")}"
            tray.ShowBalloonTip(2000)

            'Neuen Trouble anlegen
            RaiseEvent OnCallIncoming(customerRow, Nothing)

        Else
            'Lieferant holen
            supplierRow = DataBase.SelectSupplierFromTelNumber(PhoneNumber)

            'Falls der Lieferant gefunden wurde
            If Not IsNothing(supplierRow) Then
                'Infos anzeigen
                tray.BalloonTipText = $"{supplierRow.Item("Name1")} {supplierRow.Item("Name2")}" & Environment.NewLine & $"{supplierRow.Item("Anrede")} {supplierRow.Item("Vorname")} {supplierRow.Item("Name")}"
                tray.ShowBalloonTip(2000)

                'Annahme eines Lieferanten
                RaiseEvent OnCallIncoming(Nothing, supplierRow)
            Else
                'Temporär
                If Not PhoneNumber.Trim = String.Empty Then
                    tray.BalloonTipText = PhoneNumber.Trim
                    tray.ShowBalloonTip(2000)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Unlike the call handlers, no balloon is shown, and a number matching neither table produces
    ''' a message box instead of silence.
    ''' </summary>
    Private Sub ctiCC_OnSearchByTelNumber(ByVal PhoneNumber As String) Handles ctiCC.OnSearchByTelNumber
        'Kunden aus der Datenbank holen
        Dim customerRow As DataRow = DataBase.SelectCustomerFromTelNumber(PhoneNumber)
        Dim supplierRow As DataRow
        'Falls der Kunde gefunden wurde

        If Not IsNothing(customerRow) Then
            'Neuen Trouble anlegen
            RaiseEvent OnSearchByTelNumber(customerRow, Nothing)
        Else
            'Lieferant holen
            supplierRow = DataBase.SelectSupplierFromTelNumber(PhoneNumber)

            'Falls der Lieferant gefunden wurde
            If Not IsNothing(supplierRow) Then

                RaiseEvent OnSearchByTelNumber(Nothing, supplierRow)
            Else
                MessageBox.Show("Keine Informationen zu dieser Telefonnummer gefunden", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub

    Public Event OnBalloonTipClick()
    ''' <summary>
    ''' Forwarded so the owner can react to a click on the call balloon.
    ''' </summary>
    Private Sub tray_BalloonTipClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles tray.BalloonTipClicked
        RaiseEvent OnBalloonTipClick()
    End Sub

    ''' <summary>
    ''' Activate runs even when the window is already visible, bringing it to the front.
    ''' </summary>
    Private Sub tray_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tray.Click
        If Me.IsVisible = False Then
            Me.Visibility = Windows.Visibility.Visible
        End If
        Me.Activate()
    End Sub

    Private Sub cMenu_Show_Click()
        If Me.IsVisible = False Then
            Me.Visibility = Windows.Visibility.Visible
        End If
        Me.Activate()
    End Sub

    ''' <summary>
    ''' Hides the window the same way frmCTI_Closing does, without closing it.
    ''' </summary>
    Private Sub cMenu_Mini_Click()
        If Me.IsVisible = True Then
            Me.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

End Class
