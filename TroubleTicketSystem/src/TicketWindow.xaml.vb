' A WPF window for editing one existing trouble ticket or creating a new one. The constructor
' copies the ticket row from the shared TroubleTicketDB into the one-row TicketTable, or builds a
' fresh row when the ID is 0, and makes that table the window's DataContext. The due-date picker,
' the customer text boxes and the assignment checkboxes write their values back into that row or
' into the ticketAssignments list. The save handlers push TicketTable to the database with
' UpdateTable for existing tickets or WriteTable for new ones, then save ticketAssignments through
' ACLManager. MyID is the shared state that steers everything: while it is 0 the ticket is unsaved
' and checkbox changes are not recorded, so after the first write the checked boxes are replayed
' through HandleCheck.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports RBControl.DBs
Imports RBControl.LogManager
Imports RBControl.Configs
Imports RBCalendar
Imports RBControl
Imports RBControl.ACLs

''' <summary>
''' Each instance edits exactly one ticket, identified by MyID, and keeps its editable copy in row 0
''' of TicketTable.
''' </summary>
Public Class TicketWindow
#Region "Properties"
    ''' <summary>
    ''' Shared database for the trouble ticket namespace; getTable returns its live tables, which
    ''' the views and lookups below read directly.
    ''' </summary>
    Dim DataBase As TroubleTicketDB = DataBaseManager.DataBase(TroubleTicketACL.RootNameSpace)

    ''' <summary>
    ''' Ticket key, where 0 means the ticket has not been written yet. The constructor sets it, and
    ''' the first save replaces it with the ID returned by WriteTable.
    ''' </summary>
    Dim MyID As Integer
    ''' <summary>
    ''' Schema clone of the Ticket table holding a single row (index 0). Every handler reads and
    ''' writes that row, and the save and delete calls send the whole table.
    ''' </summary>
    Dim TicketTable As DataTable

    Dim fTaetigkeit As ActivityForm
    ''' <summary>
    ''' Shared by the customer, customer-of and activities popups, so each popup button rebuilds it.
    ''' The filter TextChanged handlers act on whichever view was assigned last.
    ''' </summary>
    Dim DGView As DataView

    Dim chkBox As New DataGridCheckBoxColumn

    ''' <summary>
    ''' Holds the Activity rows of this ticket for dgActivities; GetTicketActivity rebuilds it.
    ''' </summary>
    Dim activityView As DataView
    ''' <summary>
    ''' Customer view sorted by Name1, whose RowFilter SearchCustomer rewrites.
    ''' </summary>
    Dim custView As DataView
    ''' <summary>
    ''' View on Customer_Employee that backs txtContactPerson and is filtered together with custView
    ''' in SearchCustomer.
    ''' </summary>
    Dim custEmpView As DataView

    ''' <summary>
    ''' Border brush applied when the activities expander opens; built once in the constructor.
    ''' </summary>
    Dim bbColor As System.Windows.Media.Brush

    Private items As Collections.ObjectModel.ObservableCollection(Of ComboBoxItem)

    ''' <summary>
    ''' Assignments of this ticket loaded from ACLManager. HandleCheck and HandleUnCheck change the
    ''' list, and the save handlers write it back.
    ''' </summary>
    Private ticketAssignments As List(Of Assignment)
    ''' <summary>
    ''' Calendar appointments already linked to this ticket, used only to decide whether a new
    ''' appointment may be created.
    ''' </summary>
    Private myAppointments As List(Of Appointment)

    ''' <summary>
    ''' One-shot timer that clears the status bar. setStatusMessage sets its interval in
    ''' milliseconds and starts it, and the Tick handler stops it.
    ''' </summary>
    Private WithEvents tmeClearStatus As New Forms.Timer()

    ''' <summary>
    ''' Full ACL of the namespace; its Users list supplies the assignment checkboxes.
    ''' </summary>
    Private ttsACL As TroubleTicketACL = ACLManager.getCompleteACL(TroubleTicketACL.RootNameSpace)
    Private config As RBControl.Configs.TroubleTicketConfig = RBControl.Configs.ConfigManager.getConfig(TroubleTicketACL.RootNameSpace)

#End Region

#Region "Init"

    ''' <summary>
    ''' A TicketID of 0 opens the window for a new ticket. CustomerID is used only in that case, to
    ''' prefill the customer number.
    ''' </summary>
    Public Sub New(ByVal TicketID As Integer, Optional CustomerID As Integer = 0)

        Try
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            Me.CommandBindings.Add(New CommandBinding(ApplicationCommands.Close, AddressOf ApplicationCloseExecuted))
            ' The Save command is available exactly when the Save ribbon button is enabled, so
            ' enabling or disabling that button also governs the command.
            Me.CommandBindings.Add(New CommandBinding(ApplicationCommands.Save, AddressOf rbbtnSave_Click, Sub(s, a) a.CanExecute = rbbtnSave.IsEnabled))
            Dim cBrush As System.Windows.Media.BrushConverter = New System.Windows.Media.BrushConverter()
            ' Parses the hex colour string once into the brush that expActivities_Expanded uses.
            bbColor = DirectCast(cBrush.ConvertFrom("#FFA5E194"), System.Windows.Media.Brush)
            Me.expActivities.IsExpanded = True

            ' Ticket states ordered by GroupOrder. CopyToDataTable throws when no State row
            ' matches, which ends in the outer Catch and the rethrow.
            Dim states As DataTable = DataBase.getTable("State").Select("StateGroup = 'Ticket'", "GroupOrder ASC").CopyToDataTable()
            For Each state As DataRow In states.Rows
                ' Each state is inserted at its row index, so combobox index 0 is the first state
                ' by GroupOrder; a new ticket selects it and takes its StateID.
                cboStatus.Items.Insert(states.Rows.IndexOf(state), state("StateText"))
            Next

            MyID = TicketID
            ' The assignments are loaded before CheckBoxAssignedTo runs, because that method reads
            ' them to set the checkboxes of an existing ticket.
            ticketAssignments = ACLManager.getAssignmentsByObjectID(TroubleTicketACL.RootNameSpace, "Ticket", MyID)


            'Das TicketTable anlegen
            TicketTable = DataBase.getTable("Ticket").Clone

            Dim isInternalState As Boolean = False


            If TicketID <> 0 Then
                Dim invoiced As Boolean
                Title = "TicketID: " & TicketID
                ' Find uses the primary key of the shared Ticket table. The Rows.Count check below
                ' handles the case where no row was imported.
                TicketTable.ImportRow(DataBase.getTable("Ticket").Rows.Find(TicketID))

                If TicketTable.Rows.Count > 0 Then
                    If Not IsDBNull(TicketTable.Rows(0)("DueTo")) Then
                        dateTmePckDueTo.Value = TicketTable.Rows(0)("DueTo")
                    Else
                        ' A ticket without a due date shows a fixed early date instead of an empty
                        ' picker value.
                        dateTmePckDueTo.Value = CDate("01.01.1900")
                    End If

                    ' Setting txtCustomerNo.Text raises txtCustomerNo_TextChanged, which shows the
                    ' customer's name, writes CustomerID back and enables the save buttons.
                    If Not IsDBNull(TicketTable.Rows(0)("CustomerID")) AndAlso TicketTable.Rows(0)("CustomerID") <> 0 Then
                        Try
                            ' Find returns Nothing for an unknown customer, and indexing Nothing
                            ' throws, so an unknown ID leaves the box empty.
                            txtCustomerNo.Text = DataBase.getTable("Customer").Rows.Find(TicketTable.Rows(0)("CustomerID"))("CustomerID")

                        Catch ex As Exception
                            txtCustomerNo.Text = ""
                        End Try

                    End If

                    If Not IsDBNull(TicketTable.Rows(0)("CustomerOfCompany")) AndAlso TicketTable.Rows(0)("CustomerOfCompany") <> 0 Then
                        Try
                            ' If CustomerOfCompany is not found among the customers, the row falls
                            ' back to config.OwnCustomerID and the text box stays unset.
                            txtCustomerOf.Text = DataBase.getTable("Customer").Rows.Find(TicketTable.Rows(0)("CustomerOfCompany"))("CustomerID")
                        Catch ex As Exception
                            Try
                                TicketTable.Rows(0)("CustomerOfCompany") = config.OwnCustomerID
                            Catch ex2 As Exception
                                txtCustomerOf.Text = ""
                            End Try
                        End Try


                    End If
                Else
                    MessageBox.Show("Es ist ein Fehler aufgetreten. Das Ticket kann nicht gefunden werden.", "Fehler beim Auslesen des Tickets", MessageBoxButton.OK, MessageBoxImage.Error)
                    ' Closing inside the constructor and returning leaves a window that is already
                    ' closed.
                    Me.Close()
                    Return
                End If

                ' The ticket counts as internal when its StateID equals the ID getStateID returns
                ' for ("Ticket", False).
                If TicketTable.Rows(0)("StateID") = DataBase.getStateID("Ticket", False) Then
                    isInternalState = True
                End If

                ' The Invoiced flag together with isInternalState decides below whether the window
                ' becomes read-only.
                invoiced = Convert.ToBoolean(TicketTable.Rows(0)("Invoiced"))

                myAppointments = CalendarManager.getAppointmentsByObjectID(MyID)
                If Not IsNothing(myAppointments) Then
                    If myAppointments.Count > 0 Then
                        ' Only one appointment per ticket is created from this window, so an
                        ' existing appointment disables the button.
                        rbbtnNewAppointment.IsEnabled = False
                    End If
                End If

                'disable all controls, if ticket is already invoiced
                If isInternalState And invoiced Then
                    ' When the ticket is both internal and invoiced, every editing control and
                    ' every save, delete and activity button is disabled.
                    menuBtnSave.IsEnabled = False
                    rbbtnSave.IsEnabled = False
                    rbbtnSaveClose.IsEnabled = False
                    rbbtnDel.IsEnabled = False
                    rbbtnActivities.IsEnabled = False
                    rbbtnNewActivity.IsEnabled = False

                    dateTmePckDueTo.IsEnabled = False

                    cboStatus.IsEnabled = False
                    cboPriority.IsEnabled = False

                    txtCreateTime.IsEnabled = False

                    BorderCustomerNo.IsEnabled = False
                    txtContactPerson.IsEnabled = False
                    BorderCustomerOf.IsEnabled = False
                    txtAssignedTo.IsEnabled = False
                    cboAssignment.IsEnabled = False

                    txtSubject.IsEnabled = False
                    txtText.IsEnabled = False

                End If

            Else
                ' A new ticket cannot be saved until a valid customer number is entered;
                ' txtCustomerNo_TextChanged enables the save buttons again.
                rbbtnSave.IsEnabled = False
                rbbtnSaveClose.IsEnabled = False
                rbbtnDel.IsEnabled = False
                rbbtnNewActivity.IsEnabled = False
                rbbtnActivities.IsEnabled = False
                lblCreator.Visibility = Visibility.Hidden
                txtCreator.Visibility = Visibility.Hidden
                lblCreateTime.Visibility = Visibility.Hidden
                ' The creator and creation time do not exist before the first save, so their
                ' fields are hidden.
                txtCreateTime.Visibility = Visibility.Hidden

                ' Appointments need a ticket ID; rbbtnSave_Click enables this button after the
                ' first successful write.
                rbbtnNewAppointment.IsEnabled = False

                ' Details, Invoiced and Billable are set explicitly; all other columns keep their
                ' defaults until the form fills them.
                Dim row As DataRow = TicketTable.NewRow
                row("Details") = ""
                row("Invoiced") = False
                row("Billable") = True
                TicketTable.Rows.Add(row)

                Title = "Neues Ticket anlegen"

                ' Formularfelder belegen:
                dateTmePckDueTo.Value = Date.Now.AddHours(1)
                ' Index 0 is the first state by GroupOrder, matching the StateID set further down.
                cboStatus.SelectedIndex = 0

                Try
                    ' The fixed ID is stored in the row first. Setting the text then raises
                    ' txtCustomerOf_TextChanged, which shows the name when that customer exists.
                    row("CustomerOfCompany") = 50000
                    txtCustomerOf.Text = DataBase.getTable("Customer").Rows.Find(TicketTable.Rows(0)("CustomerOfCompany"))("CustomerID")
                Catch ex As Exception
                    txtCustomerOf.Text = ""
                End Try

                If CustomerID <> 0 Then
                    ' Raises txtCustomerNo_TextChanged, which looks up the customer, fills
                    ' CustomerID and enables saving when the customer exists.
                    txtCustomerNo.Text = CustomerID
                End If
                If states.Rows.Count > 0 Then
                    row("StateID") = states.Rows(0)("StateID")
                End If

            End If

            ' Bindings resolve against the table's default view and therefore show the single row
            ' 0.
            Me.DataContext = TicketTable
            ' The customer popup binds to the dataset's relations rather than to TicketTable.
            popup_C.DataContext = DataBase.dsData.Relations

            'Zuweisungen Checkboxen
            CheckBoxAssignedTo()

            'DataViews für die DataGrids schaffen
            custView = New DataView(DataBase.getTable("Customer"))
            ' Sorting by Name1 only orders the view; SearchCustomer sets the filter later.
            custView.Sort = "Name1 ASC"

            custEmpView = New DataView(DataBase.getTable("Customer_Employee"))
            ' The contact person box is bound to the unfiltered employee view until SearchCustomer
            ' filters it.
            txtContactPerson.DataContext = custEmpView

            'Tätigkeit füllen
            GetTicketActivity()


        Catch ex As Exception
            ' Logged with the flag set to True before the rethrow, so the failure is recorded even
            ' if the caller catches it.
            logError(ex, "Fehler bei der Initialisierung des Tickets", True)
            ' A window that could not be set up is not handed to the caller.
            Throw
        End Try

    End Sub
#End Region 'New + Init


#Region "Focus"
    ''' <summary>
    ''' Focus can be set only once the content has rendered, so the customer lookup button is
    ''' focused here.
    ''' </summary>
    Private Sub frmTicket_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        'Focus
        btnCustomerNo.Focus()
    End Sub

#End Region

#Region "General"

    Private Sub frmTicket_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        ' Ctrl+S runs the same handler as the Save button, and only while that is enabled.
        If Keyboard.Modifiers = ModifierKeys.Control And e.Key = Key.S AndAlso rbbtnSave.IsEnabled Then
            rbbtnSave_Click(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' Target of the Close command binding set up in the constructor.
    ''' </summary>
    Private Sub ApplicationCloseExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>Opens the options dialog, as the main window's menu does.</summary>
    Private Sub menuBtnOptions_Click(sender As Object, e As RoutedEventArgs) Handles menuBtnOptions.Click
        ' Any exception from the options dialog is logged and swallowed, so the ticket window
        ' stays open.
        Try
            Dim fOptions As New TroubleTicketOptions(config)
            fOptions.ShowDialog()
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
    End Sub

    ''' <summary>
    ''' Der tmeClearStatus_Tick entfernt die Statusmeldung nach einer bestimmten Zeit wieder.
    ''' </summary>
    Private Sub tmeClearStatus_Tick(sender As Object, e As EventArgs) Handles tmeClearStatus.Tick
        'Statusmeldung entfernen
        StatusBar.Items.Clear()
        ' Stopping makes the timer fire once per message; the next setStatusMessage starts it
        ' again.
        tmeClearStatus.Stop()
    End Sub

    ''' <summary>
    ''' Die setStatusMessage-Methode zeigt in der Statusbar je nach statType
    ''' unterschiedlich gefärbt eine Benachrichtigung an für einen festen Zeitraum.
    ''' </summary>
    Private Sub setStatusMessage(Statusmessage As String, statType As StatusType)
        ' Messages are added, not replaced, so several can show at once until the next tick clears
        ' every item. Errors stay 6000 ms, while information and success messages stay 2000 ms.
        Dim tbStatusmessage As New TextBlock
        Select Case statType
            Case StatusType.ErrorMessage
                'Messagebox rot
                tbStatusmessage.Text = Statusmessage
                tbStatusmessage.Foreground = Brushes.Red
                StatusBar.Items.Add(tbStatusmessage)
                tmeClearStatus.Interval = 6000
                tmeClearStatus.Start()
            Case StatusType.InformationMessage
                'Messagebox blue
                tbStatusmessage.Text = Statusmessage
                tbStatusmessage.TextTrimming = TextTrimming.WordEllipsis
                tbStatusmessage.Foreground = Brushes.Blue
                StatusBar.Items.Add(tbStatusmessage)
                tmeClearStatus.Interval = 2000
                tmeClearStatus.Start()
            Case StatusType.SuccessMessage
                tbStatusmessage.Text = Statusmessage
                tbStatusmessage.TextTrimming = TextTrimming.WordEllipsis
                tbStatusmessage.Foreground = Brushes.Green
                StatusBar.Items.Add(tbStatusmessage)
                tmeClearStatus.Interval = 2000
                tmeClearStatus.Start()
        End Select
    End Sub

#End Region

#Region "Ticket"

    ''' <summary>
    ''' Runs for every change, including the values the constructor assigns, so DueTo always matches
    ''' the picker; the guard skips the case of no row.
    ''' </summary>
    Private Sub dateTmePckDueTo_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles dateTmePckDueTo.ValueChanged
        If TicketTable.Rows.Count > 0 Then
            TicketTable.Rows(0)("DueTo") = dateTmePckDueTo.Value
        End If
    End Sub

#End Region

#Region "TicketActivity"

    ''' <summary>
    ''' Also runs as the Closed handler of a new ActivityForm, so the grid picks up an activity
    ''' added there.
    ''' </summary>
    Private Sub GetTicketActivity()
        If MyID <> 0 Then
            activityView = New DataView(DataBase.getTable("Activity"))
            ' The view filters the shared Activity table by the ticket ID, so rows added to that
            ' table show up without rebuilding the view.
            activityView.RowFilter = "TicketID = " & MyID
            dgActivities.ItemsSource = activityView
            ' Clearing the selection keeps dgActivities_MouseDoubleClick from acting on a row that
            ' was never chosen.
            dgActivities.SelectedIndex = -1
        Else
            ' An unsaved ticket has no activities, so the grid gets a view without a table.
            activityView = New DataView()
            dgActivities.ItemsSource = activityView
        End If
    End Sub
#End Region

#Region "Dropdown"

    ''' <summary>
    ''' Each loop pass appends to custView's filter, e.g. "[CustomerID] = 5 OR [CustomerID] = 7 OR [CustomerID] = 9".
    ''' </summary>
    Public Sub SearchCustomer(SearchText As String)
        'aufgerufen wenn von der tätigkeit von einer anderen MDI ein kunde angezeigt wird
        'Search CustomerID 
        Dim i As Integer

        ' A numeric search matches the customer ID and the employee rows whose ReferencedID equals
        ' it; any other text matches names.
        If IsNumeric(SearchText) = True Then
            'filter BusinessParter
            custView.RowFilter = String.Format("[CustomerID] = {0}", SearchText)
            custEmpView.RowFilter = String.Format("ReferencedID = {0}", SearchText)

            If custEmpView.Count > 0 Then
                For i = 0 To custEmpView.Count - 1
                    'filter the list of the MDI employee list of the salesperson  
                    custView.RowFilter &= " OR " & String.Format("[CustomerID] = {0}", custEmpView(i)(1))
                Next
            End If
        Else
            ' Single quotes are doubled for the filter syntax; for example a'b becomes "Name1 like
            ' '*a''b*'".
            custView.RowFilter = String.Format("Name1 like '*{0}*'", Replace(SearchText, "'", "''"))
            custEmpView.RowFilter = String.Format("Name like '*{0}*'", Replace(SearchText, "'", "''"))

            If custEmpView.Count > 0 Then
                For i = 0 To custEmpView.Count - 1
                    'filter the list of the MDI employee list of the salesperson  
                    custView.RowFilter &= " OR " & String.Format("[CustomerID] = {0}", custEmpView(i)(1))

                Next
            End If
        End If
    End Sub

#End Region


#Region "Actions"

#Region "Save"

    ''' <summary>
    ''' Also reached through the Save command and Ctrl+S. Moving focus first makes the control being
    ''' edited commit its value into TicketTable before the table is written.
    ''' </summary>
    Private Sub rbbtnSave_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnSave.Click

        ' ComboBoxitem beim Fireing des Events nachträglich verschieben:
        dateTmePckDueTo.Focus()

        If MyID <> 0 Then

            ' Assignments are saved only after the ticket row has been written. A failure there
            ' shows an error next to the success message, since status messages accumulate.
            If DataBase.UpdateTable(TicketTable, "dbo.Ticket") = True Then
                Try
                    ACLManager.saveAssignments(TroubleTicketACL.RootNameSpace, ticketAssignments)
                Catch ex As Exception
                    logError(ex, "Could not save TicketAssignments", True)
                    setStatusMessage("Die Ticketzuweisung konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                End Try

                setStatusMessage("Das Ticket wurde abgespeichert.", StatusType.SuccessMessage)
            Else
                setStatusMessage("Das Ticket konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
            End If
        Else

            'Neuen Eintrag anlegen
            MyID = DataBase.WriteTable(TicketTable, "dbo.Ticket")

            'MyID hat nun wert, kann also alts update support...

            'Falls eintrag erstellt werden konnte:
            If MyID > 0 Then

                Try
                    'alle Checkboxen checken
                    Dim cb As CheckBox
                    ' HandleCheck ignores clicks while MyID is 0, so each box still checked is
                    ' replayed now that an ID exists. The Find in HandleCheck prevents duplicate
                    ' entries.
                    For Each cb In cboAssignment.Items

                        If cb.IsChecked = True Then
                            HandleCheck(cb, Nothing)
                        End If

                    Next

                    ACLManager.saveAssignments(TroubleTicketACL.RootNameSpace, ticketAssignments)
                Catch ex As Exception
                    logError(ex, "Could not save TicketAssignments", True)
                End Try
            End If
            ' 0 means the ticket was not written: it stays new and the buttons stay as they are.
            If MyID = 0 Then
                setStatusMessage("Das Ticket konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                Return
            End If
            setStatusMessage("Das Ticket wurde abgespeichert.", StatusType.SuccessMessage)

            ' These buttons need a saved ticket; the ticket now has an ID, so they are enabled.
            rbbtnSave.IsEnabled = True

            rbbtnDel.IsEnabled = True
            rbbtnNewActivity.IsEnabled = True
            rbbtnActivities.IsEnabled = True

            rbbtnNewAppointment.IsEnabled = True

        End If


    End Sub

    ''' <summary>
    ''' Same steps as rbbtnSave_Click, but the window closes once the ticket row is written, even
    ''' when saving the assignments failed. A failed write keeps the window open.
    ''' </summary>
    Private Sub rbbtnSaveClose_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnSaveClose.Click
        ' ComboBoxitem beim Fireing des Events nachträglich verschieben:
        dateTmePckDueTo.Focus()

        If MyID <> 0 Then

            If DataBase.UpdateTable(TicketTable, "dbo.Ticket") = True Then
                Try
                    ACLManager.saveAssignments(TroubleTicketACL.RootNameSpace, ticketAssignments)

                Catch ex As Exception
                    logError(ex, "Could not save TicketAssignments", True)
                    setStatusMessage("Die Ticketzuweisung konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                End Try
                Me.Close()
            Else
                setStatusMessage("Das Ticket konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
            End If
        Else
            'Neuen Eintrag anlegen
            MyID = DataBase.WriteTable(TicketTable, "dbo.Ticket")

            'MyID hat nun wert, kann also alts update support...

            'Falls eintrag erstellt werden konnte:
            If MyID > 0 Then

                Try
                    'alle Checkboxen checken
                    Dim cb As CheckBox
                    For Each cb In cboAssignment.Items

                        If cb.IsChecked = True Then
                            HandleCheck(cb, Nothing)
                        End If

                    Next

                    ACLManager.saveAssignments(TroubleTicketACL.RootNameSpace, ticketAssignments)

                Catch ex As Exception
                    logError(ex, "Could not save TicketAssignments", True)
                    setStatusMessage("Die Ticketzuweisung konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                End Try
                Me.Close()
            Else
                setStatusMessage("Das Ticket konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
            End If

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Only a saved ticket can be deleted; the window closes when DeleteTable reports success.
    ''' </summary>
    Private Sub rbbtnDel_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnDel.Click

        If MyID <> 0 Then
            If DataBase.DeleteTable(TicketTable, "dbo.Ticket") = True Then
                Me.Close()
            Else
                setStatusMessage("Das Ticket konnte nicht gelöscht werden.", StatusType.ErrorMessage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles the activities popup and rebuilds DGView with this ticket's current activity rows on
    ''' every click. StaysOpen False lets a click outside close it.
    ''' </summary>
    Private Sub rbbtnActivities_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnActivities.Click

        If MyID <> 0 Then

            popup_Act.IsOpen = Not popup_Act.IsOpen
            popup_Act.StaysOpen = False
            popup_Act.Visibility = Visibility.Visible
            popup_Act.BringIntoView()


            DGView = New DataView(DataBase.getTable("Activity"), "TicketID = " & MyID, "", DataViewRowState.CurrentRows)

            DataGridActivities.ItemsSource = DGView
        End If
    End Sub

    ''' <summary>
    ''' The activity form receives this ticket's ID and its CustomerID, or 0 when that field is
    ''' null; its Closed event refreshes dgActivities.
    ''' </summary>
    Private Sub rbbtnNewActivity_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnNewActivity.Click
        fTaetigkeit = New ActivityForm(0, MyID, Nothing, Nothing, CInt(If(IsDBNull(TicketTable.Rows(0)("CustomerID")), 0, TicketTable.Rows(0)("CustomerID"))))
        AddHandler fTaetigkeit.Closed, AddressOf GetTicketActivity

        fTaetigkeit.Show()
        fTaetigkeit.Activate()
        e.Handled = True
    End Sub

    Private Sub rbbtnNewAppointment_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnNewAppointment.Click

        If MyID <> 0 Then
            ' The button is disabled only when Save returns a positive value, so a failed save can
            ' be retried.
            If createAppointmentForTicket(MyID).Save() > 0 Then
                rbbtnNewAppointment.IsEnabled = False

            End If
        End If


    End Sub


#End Region

#Region "Public methods called from other forms"

    ''' <summary>
    ''' Reads the stored row from the shared Ticket table, not TicketTable, so edits not yet saved
    ''' in this window are not used. Returns Nothing when no row matches.
    ''' </summary>
    Public Function createAppointmentForTicket(TicketID As Integer) As Appointment
        Dim rows() As DataRow = DataBase.getTable("Ticket").Select("TicketID = " & TicketID)
        Dim newAppointment As Appointment

        If rows.Count > 0 Then
            newAppointment = createAppointmentForTicket(rows(0))
        Else
            newAppointment = Nothing
        End If

        Return newAppointment
    End Function

    ''' <summary>
    ''' Builds the appointment but does not save it; the caller calls Save, as
    ''' rbbtnNewAppointment_Click does.
    ''' </summary>
    Public Function createAppointmentForTicket(TicketRow As DataRow) As Appointment
        'Appointment wird erstellt,  zurückgegeben, besetzt, dann gespeichert.

        Dim newAppointment As Appointment = Nothing

        If Not IsNothing(TicketRow) Then
            ' The ticket's user assignments are translated into appointment relations, so the
            ' appointment goes to the same users.
            Dim assignments As List(Of AppointmentRelation) = CalendarManager.TranslateAssignmentsToCalendarAssignments(ACLManager.getAssignmentsByObjectID(TroubleTicketACL.RootNameSpace, "Ticket", CInt(TicketRow("TicketID"))))

            ' Description becomes the first argument and Details the second. DueTo is passed as
            ' both start and end, so the appointment has no length.
            newAppointment = New Appointment(TicketRow("Description").ToString, CType(TicketRow("Details"), String), CDate(TicketRow("DueTo")), CDate(TicketRow("DueTo")), assignments)
            ' Records which ticket the appointment belongs to.
            newAppointment.referencedID = TicketRow("TicketID").ToString
            newAppointment.referencedTable = "Ticket"
        End If

        If IsNothing(newAppointment) Then
            logDebug("Error returning appointment for Ticket: " & TicketRow("Description").ToString & TicketRow("Details") & TicketRow("DueTo") & TicketRow("DueTo"), True)
        End If

        Return newAppointment
    End Function
#End Region

#Region "Customer"

    Private Sub btnCallCustContact_Click(sender As Object, e As RoutedEventArgs)

        Dim btn As Button = CType(sender, Button)
    End Sub

#Region "Combobox - Customer"
    Private Sub txtCustomerNo_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCustomerNo.TextChanged
        ' Only text that parses as an Integer reaches the lookup. An unknown number changes
        ' nothing, so the previous CustomerID and label remain.
        If txtCustomerNo.Text <> "" And Integer.TryParse(txtCustomerNo.Text, Nothing) Then
            ' Only a whole number is put into the Select expression.
            Dim r As DataRow() = DataBase.getTable("Customer").Select("[CustomerID] = " & txtCustomerNo.Text)
            If r.Count > 0 Then

                Dim textBlock As New TextBlock
                textBlock.TextTrimming = TextTrimming.CharacterEllipsis
                textBlock.Text = r(0)("Name1")
                lblCustomerName.Content = textBlock
                ' Writes the customer's own ID into the ticket row and then enables saving, which
                ' matters for a new ticket.
                TicketTable.Rows(0)("CustomerID") = r(0)("CustomerID")

                'customer richtig gesetzt. Jetzt kann gespeichert werden:
                rbbtnSave.IsEnabled = True
                rbbtnSaveClose.IsEnabled = True
            End If

        End If
    End Sub
    ''' <summary>
    ''' Each click toggles the popup and rebuilds DGView over all customers sorted by Name1,
    ''' applying the filter text already typed.
    ''' </summary>
    Private Sub btnCustomerNo_Click(sender As Object, e As RoutedEventArgs) Handles btnCustomerNo.Click

        popup_C.IsOpen = Not popup_C.IsOpen

        DGView = New DataView(DataBase.getTable("Customer"), "", "", DataViewRowState.CurrentRows)
        DGView.Sort = "Name1 ASC"

        If txtFilterCustomerNo.Text <> "" Then
            If IsNumeric(txtFilterCustomerNo.Text) = True Then
                DGView.RowFilter = "[CustomerID] = " & txtFilterCustomerNo.Text
            Else
                ' Text matches Name1 or Name2 as a substring; for example ab gives "Name1 LIKE
                ' '*ab*' or Name2 LIKE '*ab*'".
                DGView.RowFilter = "Name1 LIKE '*" & Replace(txtFilterCustomerNo.Text, "'", "''") & "*' or Name2 LIKE '*" & Replace(txtFilterCustomerNo.Text, "'", "''") & "*'"
            End If
        End If
        DataGridCustomerNo.ItemsSource = DGView


        txtFilterCustomerNo.Focus()
        popup_C.StaysOpen = False
    End Sub

    ''' <summary>
    ''' Refilters whichever view DGView currently holds, which is the customer view once
    ''' btnCustomerNo_Click has run; empty text removes the filter.
    ''' </summary>
    Private Sub txtFilterCustomerNo_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFilterCustomerNo.TextChanged
        If txtFilterCustomerNo.Text <> "" Then
            If IsNumeric(txtFilterCustomerNo.Text) = True Then
                DGView.RowFilter = "[CustomerID] = " & txtFilterCustomerNo.Text
            Else
                DGView.RowFilter = "Name1 LIKE '*" & Replace(txtFilterCustomerNo.Text, "'", "''") & "*' or Name2 LIKE '*" & Replace(txtFilterCustomerNo.Text, "'", "''") & "*'"
            End If
        Else
            DGView.RowFilter = ""
        End If
    End Sub

    Private Sub DataGridCustomerNo_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles DataGridCustomerNo.MouseDoubleClick
        If Not IsNothing(DataGridCustomerNo.SelectedCells) AndAlso DataGridCustomerNo.SelectedIndex >= 0 Then
            Dim row As DataRowView = CType(DataGridCustomerNo.Items.Item(DataGridCustomerNo.SelectedIndex), DataRowView)

            ' Only the text box is set here; txtCustomerNo_TextChanged then fills the name, the
            ' ticket row and the save buttons.
            txtCustomerNo.Text = row.Row("CustomerID")

            popup_C.IsOpen = False
        End If
    End Sub
#End Region

#Region "Combobox - CustomerOf"
    ''' <summary>
    ''' Same lookup as txtCustomerNo_TextChanged, but it writes CustomerOfCompany and leaves the
    ''' save buttons as they are.
    ''' </summary>
    Private Sub txtCustomerOf_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCustomerOf.TextChanged
        If txtCustomerOf.Text <> "" And Integer.TryParse(txtCustomerOf.Text, Nothing) Then
            Dim r As DataRow() = DataBase.getTable("Customer").Select("[CustomerID] = " & txtCustomerOf.Text)
            If r.Count > 0 Then
                Dim textBlock As New TextBlock
                textBlock.TextTrimming = TextTrimming.CharacterEllipsis
                textBlock.Text = r(0)("Name1")
                lblCustomerOfName.Content = textBlock
                TicketTable.Rows(0)("CustomerOfCompany") = r(0)("CustomerID")
            End If

        End If
    End Sub
    ''' <summary>
    ''' Same toggle-and-rebuild as btnCustomerNo_Click but unsorted, and afterwards only the ID and
    ''' name columns are shown.
    ''' </summary>
    Private Sub btnCustomerOf_Click(sender As Object, e As RoutedEventArgs) Handles btnCustomerOf.Click
        popup_CO.IsOpen = Not popup_CO.IsOpen

        DGView = New DataView(DataBase.getTable("Customer"), "", "", DataViewRowState.CurrentRows)

        If txtFilterCustomerOf.Text <> "" Then
            If IsNumeric(txtFilterCustomerOf.Text) = True Then
                DGView.RowFilter = "[CustomerID] = " & txtFilterCustomerOf.Text
            Else
                DGView.RowFilter = "Name1 LIKE '*" & Replace(txtFilterCustomerOf.Text, "'", "''") & "*' or Name2 LIKE '*" & Replace(txtFilterCustomerOf.Text, "'", "''") & "*'"
            End If
        End If
        DataGridCustomerOf.ItemsSource = DGView

        'Hier müssen wir die Kolumnen verstecken, die wir nicht benötigen.
        'header muss die Ziel-Zelle ausgeben.
        For Each col As DataGridColumn In DataGridCustomerOf.Columns
            col.Visibility = Visibility.Hidden
        Next
        ' The grid columns are addressed by the Customer table's column indexes, which assumes the
        ' grid's columns are in the table's column order.
        DataGridCustomerOf.Columns(DataBase.getTable("Customer").Columns.IndexOf("CustomerID")).Visibility = Visibility.Visible

        DataGridCustomerOf.Columns(DataBase.getTable("Customer").Columns.IndexOf("CustomerID")).Header = "Kunden-Nr"
        DataGridCustomerOf.Columns(DataBase.getTable("Customer").Columns.IndexOf("Name1")).Visibility = Visibility.Visible
        DataGridCustomerOf.Columns(DataBase.getTable("Customer").Columns.IndexOf("Name2")).Visibility = Visibility.Visible

        txtFilterCustomerOf.Focus()
        popup_CO.StaysOpen = False


    End Sub

    Private Sub txtFilterCustomerOf_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFilterCustomerOf.TextChanged
        If txtFilterCustomerOf.Text <> "" Then
            If IsNumeric(txtFilterCustomerOf.Text) = True Then
                DGView.RowFilter = "[CustomerID] = " & txtFilterCustomerOf.Text
            Else
                DGView.RowFilter = "Name1 LIKE '*" & Replace(txtFilterCustomerOf.Text, "'", "''") & "*' or Name2 LIKE '*" & Replace(txtFilterCustomerOf.Text, "'", "''") & "*'"
            End If
        Else
            DGView.RowFilter = ""
        End If
    End Sub

    Private Sub DataGridCustomerOf_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles DataGridCustomerOf.MouseDoubleClick
        If Not IsNothing(DataGridCustomerOf.SelectedCells) AndAlso DataGridCustomerOf.SelectedIndex >= 0 Then
            Dim row As DataRowView = CType(DataGridCustomerOf.Items.Item(DataGridCustomerOf.SelectedIndex), DataRowView)
            ' Setting the text lets txtCustomerOf_TextChanged write the ID and show the name.
            txtCustomerOf.Text = row.Row("CustomerID")
            popup_CO.IsOpen = False
        End If
    End Sub
#End Region

#Region "DataGrid ContactPerson"
    Private Sub dgContactPerson_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
    End Sub
#End Region

#End Region

#Region "Assignments"

#Region "Combobox"

    ''' <summary>
    ''' Creates one checkbox per ACL user. The handlers are attached before IsChecked is set, so
    ''' setting it already runs HandleCheck. An unsaved ticket checks only the current user; a saved
    ''' one checks the users found in ticketAssignments.
    ''' </summary>
    Private Sub CheckBoxAssignedTo()

        Dim cb As CheckBox

        For Each user As Users In ttsACL.Users

            cb = New CheckBox()
            ' The user ID is encoded in the name, and the handlers read back everything after the
            ' first underscore; for example user 12 gives "CheckBox_12" and Substring yields "12".
            cb.Name = "CheckBox_" & user.usersID
            AddHandler cb.Checked, AddressOf HandleCheck
            AddHandler cb.Unchecked, AddressOf HandleUnCheck
            cb.Content = user.fullName

            If MyID = 0 Then
                If user.Equals(ACLManager.getCurrentUser(TroubleTicketACL.RootNameSpace)) Then

                    cb.IsChecked = True
                End If
            Else
                cb.IsChecked = ACLManager.isUserAssignedTo(ticketAssignments, user)
            End If

            cboAssignment.Items.Add(cb)

        Next


        ' Fills the summary label and combobox text once all boxes exist.
        setAssignmentTexts()

        cboAssignment.MaxDropDownHeight = 100

    End Sub


    ''' <summary>
    ''' Records a checked user only when the ticket has an ID. A user already in the list is not
    ''' added twice, and one marked deleted is undeleted instead.
    ''' </summary>
    Private Sub HandleCheck(sender As Object, e As RoutedEventArgs)

        If MyID <> 0 Then

            ' sender is late-bound here, so any sender with a Name of the form "CheckBox_<id>"
            ' works, including the direct calls from the save handlers.
            Dim user As Users = ACLManager.getUserObject(TroubleTicketACL.RootNameSpace, CInt(sender.Name.Substring(sender.Name.IndexOf("_") + 1)))

            Dim assignment As Assignment = ticketAssignments.Find(Function(x As Assignment) x.users.Equals(user))
            If IsNothing(assignment) Then
                'assignment no found, save a new one!
                ticketAssignments.Add(New Assignment(user, MyID, "Ticket", Configs.TroubleTicketConfig.RootNameSpace, -1))


            ElseIf assignment.isDeleted Then
                'habe fall für checkbox: checked -> unchecked -> checked
                assignment.Undelete()

            End If

        End If
        setAssignmentTexts()

    End Sub

    ''' <summary>
    ''' An unchecked user whose assignment has no accessRightID, or an accessRightID of 0, is simply
    ''' removed from the list. Otherwise the assignment is marked with Delete, so saveAssignments
    ''' receives it.
    ''' </summary>
    Private Sub HandleUnCheck(sender As Object, e As RoutedEventArgs)

        If MyID <> 0 Then

            Dim user As Users = ACLManager.getUserObject(TroubleTicketACL.RootNameSpace, CInt(sender.Name.Substring(sender.Name.IndexOf("_") + 1)))

            Dim assignment As Assignment = ticketAssignments.Find(Function(x As Assignment) x.users.Equals(user))
            If IsNothing(assignment.accessRightID) OrElse assignment.accessRightID = 0 Then
                ticketAssignments.Remove(assignment)
            Else
                assignment.Delete()
            End If

        End If

        setAssignmentTexts()
    End Sub


    ''' <summary>
    ''' Joins the abbreviated names of the checked users with "; " and trims the last separator when
    ''' the text is longer than 3. For example AB and CD give "AB; CD; ", length 8, which becomes
    ''' "AB; CD".
    ''' </summary>
    Private Sub setAssignmentTexts()
        Dim txt As String = ""

        For Each itm As CheckBox In cboAssignment.Items
            If itm.IsChecked = True Then

                Dim user As Users = ACLManager.getUserObject(TroubleTicketACL.RootNameSpace, CInt(itm.Name.Substring(itm.Name.IndexOf("_") + 1)))

                txt &= user.abbreviatedName & "; "
            End If
        Next
        If txt.Length > 3 Then
            txt = txt.Remove(txt.Length - 2, 2)
        End If

        lblAssignedToName.Content = txt
        cboAssignment.Text = txt
    End Sub

    ''' <summary>
    ''' When the dropdown closes, the combobox text is set back to the summary held in
    ''' lblAssignedToName.
    ''' </summary>
    Private Sub cboAssignment_DropDownClosed(sender As Object, e As EventArgs)
        cboAssignment.Text = lblAssignedToName.Content
    End Sub

#End Region

#End Region

#Region "Docking"

#Region "Tätigkeit"
    ''' <summary>
    ''' Opens the activity whose ID is in the first column of the selected row, passing 0 as the
    ''' ticket. The selection is cleared afterwards in every case.
    ''' </summary>
    Private Sub dgActivities_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgActivities.MouseDoubleClick

        If Not IsNothing(dgActivities.SelectedCells) AndAlso dgActivities.SelectedIndex >= 0 Then
            If dgActivities.Items.Count > 0 Then

                Dim ID As Integer = CInt(dgActivities.Items.Item(dgActivities.SelectedIndex).Item(0))


                fTaetigkeit = New ActivityForm(ID, 0, Nothing, Nothing, 0)
                fTaetigkeit.Show()
                fTaetigkeit.Activate()
            End If
        End If

        dgActivities.SelectedIndex = -1

        e.Handled = True
    End Sub

    Private Sub expActivities_Expanded(sender As Object, e As RoutedEventArgs) Handles expActivities.Expanded
        expActivities.BorderBrush = bbColor
        ' The expanded activities area takes one third of the height (2:1 star split).
        MiddleGrid.RowDefinitions(0).Height = New GridLength(2, GridUnitType.Star)
        MiddleGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Star)

    End Sub

    Private Sub expActivities_Collapsed(sender As Object, e As RoutedEventArgs) Handles expActivities.Collapsed
        expActivities.BorderBrush = Brushes.Transparent
        MiddleGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star)
        ' The collapsed activities row sizes to its header, and the upper row takes the rest.
        MiddleGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)

    End Sub

    ''' <summary>
    ''' Opens the selected activity with this ticket's ID. The popup closes even when nothing was
    ''' selected.
    ''' </summary>
    Private Sub DataGridActivities_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles DataGridActivities.MouseDoubleClick
        If Not IsNothing(DataGridActivities.SelectedCells) AndAlso DataGridActivities.SelectedIndex >= 0 Then
            Dim row As DataRowView = CType(DataGridActivities.Items.Item(DataGridActivities.SelectedIndex), DataRowView)

            fTaetigkeit = New ActivityForm(row.Row("ActivityID"), MyID, Nothing, Nothing, 0)
            fTaetigkeit.ShowActivated = True
            fTaetigkeit.Show()
            fTaetigkeit.Activate()
        End If
        popup_Act.IsOpen = False
    End Sub

    Private Sub btnOpenActivity_Click(sender As Object, e As RoutedEventArgs)
        ' The button's CommandParameter must hold the activity ID as text that converts to an
        ' Integer.
        fTaetigkeit = New ActivityForm(CInt(CType(sender, Button).CommandParameter.ToString), 0, Nothing, Nothing, 0)
        fTaetigkeit.Show()
        fTaetigkeit.Activate()
        e.Handled = True
    End Sub

    Private Sub btnCallCustFromTaetigkeit_Click(sender As Object, e As RoutedEventArgs)

        ' The button's DataContext is an activity row, and its CustomerID is passed on as the
        ' search text.
        SearchCustomer(CType(sender.datacontext, DataRowView)("CustomerID"))

    End Sub
#End Region


#End Region

    ''' <summary>
    ''' Chooses the colour and the display time in setStatusMessage.
    ''' </summary>
    Private Enum StatusType As Integer
        ErrorMessage = 0
        InformationMessage = 1
        SuccessMessage = 2
    End Enum
End Class
