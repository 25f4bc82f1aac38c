' Creates or edits one activity record, with its billed article rows, its assigned users and its
' link to a ticket. The constructor either copies the stored Activity row or builds a new one in a
' one-row table, which becomes the window's DataContext. It also copies the activity's article
' rows into a second table that feeds the article grid, and the controls and handlers write
' straight into these two tables. Saving writes the activity row first, because a new activity
' only gets its key from that write; its articles and user assignments follow. A one-second
' stopwatch moves the end time forward while it runs, and the window stops it on close.
Imports System.Threading

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Imports System.Windows.Controls.Ribbon

Partial Public Class ActivityForm
    ''' <summary>
    ''' Shared by every instance and read once, when the class is first used, from the config
    ''' manager under the trouble-ticket root namespace.
    ''' </summary>
    Public Shared config As RBControl.Configs.TroubleTicketConfig = RBControl.Configs.ConfigManager.getConfig(RBControl.Configs.TroubleTicketConfig.RootNameSpace)
    ''' <summary>
    ''' Shared database access under the same root namespace; every table read and write in this
    ''' window goes through it, and the clones below take their schemas from its tables.
    ''' </summary>
    Public Shared DataBase As RBControl.DBs.TroubleTicketDB = RBControl.DBs.DataBaseManager.DataBase(RBControl.Configs.TroubleTicketConfig.RootNameSpace)
    ''' <summary>
    ''' Start of the phone call that opened the window; it stays the default DateTime (Nothing) when
    ''' no call time was passed, and frmActivity_ContentRendered tests for exactly that.
    ''' </summary>
    Private dtCall As DateTime
    ''' <summary>
    ''' Key of the activity; 0 means it has not been written yet. The save handlers replace it with
    ''' the key returned by WriteTable, and HandleCheck, HandleUnCheck, SaveArticles and the delete
    ''' handler branch on it.
    ''' </summary>
    Private MyID As Integer = 0
    ''' <summary>
    ''' Ticket of the activity: first the constructor argument, then overwritten by the loaded row's
    ''' TicketID, and changed by double-clicking a ticket in the picker. rbbtnOpenTicket_Click opens
    ''' the ticket with this ID.
    ''' </summary>
    Private TicketID As Integer

    ''' <summary>
    ''' One-row working copy with the Activity table's schema; row 0 is the record the form binds to
    ''' and the save and delete handlers send back.
    ''' </summary>
    Private TaetigkeitTable As DataTable

    ''' <summary>
    ''' Filtered view over the Ticket table for the ticket picker; rbbtnAssignTicket_Click creates
    ''' it and txtFilterTickets_TextChanged changes its filter afterwards.
    ''' </summary>
    Private DGView As System.Windows.Data.BindingListCollectionView
    ''' <summary>
    ''' View over the Customer table for the customer picker; btnCustomerNo_Click rebuilds it on
    ''' each click.
    ''' </summary>
    Private DGViewCust As DataView
    ''' <summary>
    ''' Ticket row the user double-clicked in the ticket picker.
    ''' </summary>
    Private DGV As DataRowView
    ''' <summary>
    ''' Clears the status bar a few seconds after setStatusMessage shows a message; being a Windows
    ''' Forms timer, its Tick arrives through the window's message loop on the UI thread.
    ''' </summary>
    Private WithEvents tmeClearStatus As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Stopwatch: Elapsed fires every 1000 ms on a thread-pool thread, and tTimer_Tick moves the
    ''' end time forward by one second per tick.
    ''' </summary>
    Private WithEvents tTimer As System.Timers.Timer = New System.Timers.Timer() With {
        .Interval = 1000
    }
    ''' <summary>
    ''' Article search control shown in the material popup; because the field is WithEvents, its
    ''' dtaGridDoubleClick handler follows each new instance that btnAddMaterial_Click assigns.
    ''' </summary>
    Private WithEvents userControlSearch As ucSearch

    ''' <summary>
    ''' Signature used to call tTimer_Tick again on the UI thread through Dispatcher.Invoke.
    ''' </summary>
    Private Delegate Sub tTimer_TickDelegate(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Article rows of this activity, with the schema of the shared ActivityArticle table.
    ''' SaveArticles writes them according to their RowState, so the constructor first accepts the
    ''' loaded rows to Unchanged.
    ''' </summary>
    Private WithEvents articleTable As DataTable = DataBase.getTable("ActivityArticle").Clone()
    Private fticket As TicketWindow
    ''' <summary>
    ''' Users assigned to this activity, read for MyID in the constructor; HandleCheck and
    ''' HandleUnCheck edit the list, and the save handlers pass it to saveAssignments.
    ''' </summary>
    Private activityAssignments As List(Of RBControl.ACLs.Assignment)
    ''' <summary>
    ''' ACL that holds the user list; CheckBoxAssignedTo builds one checkbox for each user in it.
    ''' </summary>
    Private ttsACL As RBControl.ACLs.TroubleTicketACL = RBControl.ACLs.ACLManager.getCompleteACL(RBControl.ACLs.TroubleTicketACL.RootNameSpace)
    ''' <summary>
    ''' Validity of edited Quantity and AdditionalInfo cells, keyed by the grid cell: False while a
    ''' cell is empty. A single False entry stops both save handlers before they write anything.
    ''' </summary>
    Private cellDictionary As Dictionary(Of DataGridCell, Boolean) = New Dictionary(Of DataGridCell, Boolean)

    ''' <summary>
    ''' Chooses colour and display time in setStatusMessage: errors are red for 6 s, information is
    ''' blue and success is green for 2 s.
    ''' </summary>
    Private Enum StatusType
        ErrorMessage
        InformationMessage
        SuccessMessage
    End Enum

    ''' <summary>
    ''' TaetigkeitID 0 creates a new activity, and any other value loads that activity.
    ''' CallBeginTime and contactObj are passed when the window opens for a phone call, and
    ''' CustomerID pre-fills a new row. Any exception is caught and logged as fatal.
    ''' </summary>
    Public Sub New(TaetigkeitID As Integer, TicketNr As Integer, Optional CallBeginTime As DateTime = Nothing, Optional contactObj As RBControl.Contact = Nothing, Optional CustomerID As Integer = 0)
        Try
            InitializeComponent()

            ' Lets any source of ApplicationCommands.Close close this window through
            ' ApplicationCloseExecuted.
            Me.CommandBindings.Add(
                New CommandBinding(ApplicationCommands.Close,
                                   AddressOf ApplicationCloseExecuted))

            MyID = TaetigkeitID
            TicketID = TicketNr
            ' Read on both paths; with MyID 0 the lookup asks for assignments of object ID 0.
            activityAssignments = RBControl.ACLs.ACLManager.getAssignmentsByObjectID(RBControl.ACLs.TroubleTicketACL.RootNameSpace, "Activity", MyID)

            dtCall = CallBeginTime

            ' Clone copies only the schema, so the working table starts empty and gets its single
            ' row below.
            TaetigkeitTable = DataBase.getTable("Activity").Clone

            Dim tblState As DataTable
            ' Activity states sorted by GroupOrder; the first of them gives a new activity its
            ' default StateID.
            tblState =
                    DataBase.getTable("State").Select("StateGroup = 'Activity'", "GroupOrder ASC").CopyToDataTable

            For Each State As DataRow In tblState.Rows
                ' Each text is inserted at its row's own index, so the combo items follow tblState
                ' and index 0 holds the lowest GroupOrder.
                cboStatus.Items.Insert(tblState.Rows.IndexOf(State), State.Item("StateText"))
            Next

            If TaetigkeitID <> 0 Then
                ' Rows.Find looks up the Activity table's primary key; ImportRow copies the row
                ' with its values and row state into the working table.
                TaetigkeitTable.ImportRow(DataBase.getTable("Activity").Rows.Find(TaetigkeitID))

                ' If the table is still empty, the constructor stops here, before DataContext, the
                ' article list and the assignment boxes are set up.
                If TaetigkeitTable.Rows.Count = 0 Then
                    setStatusMessage("Tätigkeit konnte nicht geladen werden.", StatusType.ErrorMessage)
                    Return
                End If

                ' A stored TicketID replaces the TicketNr argument; a DBNull one keeps the
                ' argument.
                If Not IsDBNull(TaetigkeitTable.Rows(0)("TicketID")) Then Integer.TryParse(TaetigkeitTable.Rows(0)(
                        "TicketID"), TicketID)

                Me.Title = "TätigkeitID: " & TaetigkeitID & "   TicketID: " & TicketID

                ' A linked activity can open its ticket but not create another; an unlinked one
                ' can create a ticket but has none to open.
                If TicketID = 0 Then
                    rbbtnOpenTicket.IsEnabled = False
                Else
                    rbbtnNewTicket.IsEnabled = False
                End If

                'Bind the form if the user is about to modify a Taetigkeit
                If TaetigkeitTable.Rows.Count > 0 Then
                    ' A DBNull time is shown as a fixed date. Setting Value raises the picker's
                    ' ValueChanged handler, and because the row already exists, that date is
                    ' written back into the row.
                    If Not IsDBNull(TaetigkeitTable.Rows(0)("StartTime")) Then _
                        dateTmePckStartTime.Value = TaetigkeitTable.Rows(0)("StartTime") _
                    Else dateTmePckStartTime.Value = CDate("01.01.1900")
                    If Not IsDBNull(TaetigkeitTable.Rows(0)("EndTime")) Then _
                        dateTmePckEndTime.Value = TaetigkeitTable.Rows(0)("EndTime") _
                    Else dateTmePckEndTime.Value = CDate("01.01.1900")

                    ' RepairOrderID takes precedence over CheckID, and -1 in either column counts
                    ' as no reference. The binding has no Source, so it resolves against the
                    ' DataContext set further down, the working table's first row; FallbackValue
                    ' "0" shows until the path resolves.
                    If Not IsDBNull(TaetigkeitTable.Rows(0)("RepairOrderID")) AndAlso TaetigkeitTable.Rows(0)(
                            "RepairOrderID") <> -1 Then
                        lblDeviceBook.Content = "Reparaturnummer"
                        Dim bndg As Binding = New Binding("RepairOrderID")
                        bndg.FallbackValue = "0"
                        bndg.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                        txtDeviceBook.SetBinding(TextBox.TextProperty, bndg)

                    ElseIf Not IsDBNull(TaetigkeitTable.Rows(0)("CheckID")) AndAlso TaetigkeitTable.Rows(0)(
                            "CheckID") <> -1 Then
                        lblDeviceBook.Content = "Prüfnummer"
                        Dim bndg As Binding = New Binding("CheckID")
                        bndg.FallbackValue = "0"
                        bndg.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                        txtDeviceBook.SetBinding(TextBox.TextProperty, bndg)
                    Else
                        ' Label and box are hidden only when both columns are DBNull; any other
                        ' mix leaves them visible and unbound.
                        If IsDBNull(TaetigkeitTable.Rows(0)("CheckID")) _
                       AndAlso IsDBNull(TaetigkeitTable.Rows(0)("RepairOrderID")) _
                       Then
                            lblDeviceBook.Visibility = Visibility.Hidden
                            txtDeviceBook.Visibility = Visibility.Hidden
                        End If
                    End If
                Else
                    MessageBox.Show(
                        "Es ist ein Fehler aufgetreten. Die Tätigkeit kann nicht gefunden werden.",
                        "Fehler beim Auslesen der Tätigkeit", MessageBoxButton.OK, MessageBoxImage.Stop)
                    Me.Close()
                End If

                ' An invoiced activity opens read-only: saving, options, deleting, every ticket
                ' action and the editing controls listed here are switched off.
                If Convert.ToBoolean(TaetigkeitTable.Rows(0)("Invoiced")) Then
                    Me.menuBtnSave.IsEnabled = False
                    Me.menuBtnOptions.IsEnabled = False
                    Me.rbbtnSave.IsEnabled = False
                    Me.rbbtnSaveClose.IsEnabled = False
                    Me.rbbtnDel.IsEnabled = False
                    Me.rbbtnAssignTicket.IsEnabled = False
                    Me.rbbtnNewTicket.IsEnabled = False
                    Me.rbbtnOpenTicket.IsEnabled = False
                    txtCreator.IsEnabled = False
                    dateTmePckStartTime.IsEnabled = False
                    cboStatus.IsEnabled = False
                    txtCreateTime.IsEnabled = False
                    dateTmePckEndTime.IsEnabled = False
                    btnStartTimer.IsEnabled = False
                    btnStopTimer.IsEnabled = False
                    cboArtikel.IsEnabled = False
                    txtDescription.IsEnabled = False
                    chkAbrechenbar.IsEnabled = False
                    txtText.IsEnabled = False
                    tbNetTime.IsEnabled = False
                    BorderCustomerNo.IsEnabled = False
                    btnAddMaterial.IsEnabled = False
                    dataGridArticles.IsEnabled = False
                End If

            Else
                ' New activity: nothing has been written yet, so deletion is off and creator and
                ' creation time are hidden.
                Me.Title = "Neue Tätigkeit anlegen"
                Me.rbbtnDel.IsEnabled = False
                lblCreator.Visibility = Visibility.Hidden
                txtCreator.Visibility = Visibility.Hidden
                lblCreateTime.Visibility = Visibility.Hidden
                txtCreateTime.Visibility = Visibility.Hidden

                Dim NewDR As DataRow
                NewDR = TaetigkeitTable.NewRow()

                ' When a ticket is given, the row is linked at once and both save buttons are
                ' enabled.
                If TicketID <> 0 Then
                    NewDR("TicketID") = TicketID
                    rbbtnOpenTicket.IsEnabled = True
                    rbbtnNewTicket.IsEnabled = False
                    rbbtnSave.IsEnabled = True
                    rbbtnSaveClose.IsEnabled = True
                Else
                    NewDR("TicketID") = DBNull.Value
                    rbbtnOpenTicket.IsEnabled = False
                End If
                ' Defaults for a new row; StateID 0 is replaced below by the first Activity state
                ' in GroupOrder when one exists.
                NewDR("StateID") = 0
                NewDR("Billable") = True
                NewDR("Invoiced") = False

                If CustomerID <> 0 Then
                    NewDR("CustomerID") = CustomerID
                Else
                    NewDR("CustomerID") = DBNull.Value
                End If

                ' A phone contact's referencedID overrides the CustomerID argument. The
                ' description combines the call time, in the short time format, with the contact's
                ' name and surname, for example "Anruf um 14:05 von" followed by both names.
                If Not IsNothing(contactObj) Then
                    'getting called due to a phonecall.
                    NewDR("Description") = String.Format("Anruf um {0} von {1} {2}", CallBeginTime.ToShortTimeString, contactObj.name, contactObj.surName)
                    NewDR("CustomerID") = contactObj.referencedID
                End If

                If tblState.Rows.Count > 0 Then
                    NewDR("StateID") = tblState.Rows(0)("StateID")
                End If
                ' The pickers are set before the row exists, so their ValueChanged handlers skip
                ' the write because the table is still empty; the two assignments below copy the
                ' values into the row. The end is one second after the start, so the first span is
                ' positive.
                dateTmePckStartTime.Value = DateTime.Now

                dateTmePckEndTime.Value = DateTime.Now.AddSeconds(1)

                NewDR("StartTime") = dateTmePckStartTime.Value
                NewDR("EndTime") = dateTmePckEndTime.Value

                'begin the loading
                TaetigkeitTable.BeginLoadData()
                ' The row is added while loading is switched on by BeginLoadData; only
                ' rbbtnSave_Click calls EndLoadData.
                TaetigkeitTable.Rows.Add(NewDR)
                lblDeviceBook.Visibility = Visibility.Hidden
                txtDeviceBook.Visibility = Visibility.Hidden

                ' A new activity starts timing at once; each tick pushes EndTime one second later
                ' until a stop button or a save prompt stops the stopwatch.
                tTimer.Start()
            End If

            ' Bindings in the window resolve against this table, and through its default view they
            ' reach its first row.
            Me.DataContext = TaetigkeitTable

            Dim tmp As New DataView(DataBase.getTable("BillingArticle"))
            ' Only billing articles whose UsersID is the current user's are offered.
            tmp.RowFilter = "UsersID=" & RBControl.ACLs.ACLManager.getCurrentUser(RBControl.ACLs.TroubleTicketACL.RootNameSpace).usersID
            cboArtikel.ItemsSource = tmp
            cboArtikel.DisplayMemberPath = "Description"
            cboArtikel.SelectedValuePath = "BillingArticleID"
            ' Runs after MyID and activityAssignments are set, because the boxes are ticked from
            ' them.
            CheckBoxAssignedTo()

            ' Picks the material rows whose ActivityID equals MyID.
            Dim ArticleQuery = From TaetigkeitArticle In DataBase.getTable("ActivityArticle")
                               Where TaetigkeitArticle("ActivityID") = MyID
                               Select TaetigkeitArticle
            For Each TaetigkeitArticle As DataRow In ArticleQuery
                articleTable.ImportRow(TaetigkeitArticle)
            Next

            ' Marks all loaded rows Unchanged, so SaveArticles writes only rows that are added,
            ' edited or deleted afterwards.
            articleTable.AcceptChanges()
            dataGridArticles.DataContext = articleTable
            dataGridArticles.ItemsSource = articleTable.DefaultView
        Catch ex As Exception
            ' The log text includes the exception's source and the method that threw.
            RBControl.LogManager.logFatalError(ex, "Fehler bei  " & vbCrLf & ex.Source.ToString & vbCrLf & vbCrLf & ex.TargetSite.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Links the activity to a repair order or a check, matching Type without regard to case
    ''' ("RepairOrder" and "REPAIRORDER" both match). The ID goes into row 0 and txtDeviceBook is
    ''' rebound to that column; nothing reaches the database until a save handler runs. Any other
    ''' Type only makes the label and box visible. The working row must exist.
    ''' </summary>
    Public Sub setDeviceBookReference(ByVal Type As String, ByVal Reference As Integer)
        Me.txtDeviceBook.Visibility = Visibility.Visible
        Me.lblDeviceBook.Visibility = Visibility.Visible
        Dim bndg As Binding
        Select Case Type.ToUpper

            Case "REPAIRORDER"
                TaetigkeitTable.Rows(0)("RepairOrderID") = Reference
                lblDeviceBook.Content = "Reparaturnummer"

                bndg = New Binding("RepairOrderID")
                bndg.FallbackValue = "0"
                bndg.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                txtDeviceBook.SetBinding(TextBox.TextProperty, bndg)

                ' Text is bound two-way, so setting it writes the same Reference back into
                ' RepairOrderID.
                txtDeviceBook.Text = Reference

            Case "CHECKS"
                TaetigkeitTable.Rows(0)("CheckID") = Reference
                lblDeviceBook.Content = "Prüfnummer"

                bndg = New Binding("CheckID")
                bndg.FallbackValue = "0"
                bndg.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                txtDeviceBook.SetBinding(TextBox.TextProperty, bndg)

                Exit Sub
        End Select
    End Sub

    Private Sub frmActivity_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    End Sub

    ''' <summary>
    ''' Runs after the window content is first drawn, after the constructor. A window opened for a
    ''' call gets start = call start and end = now. Example: call at 10:00, window drawn at 10:03 →
    ''' start 10:00, end 10:03, and the running stopwatch counts on from 10:03.
    ''' </summary>
    Private Sub frmActivity_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered, Me.ContentRendered
        If dtCall <> Nothing Then
            dateTmePckStartTime.Value = dtCall
            dateTmePckEndTime.Value = DateTime.Now
        End If
        ' A new activity gets the configured default billing article preselected.
        If MyID = 0 Then cboArtikel.SelectedValue = config.DefaultBillingArticleID
        txtDescription.Focus()
    End Sub

    Private Sub frmActivity_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Only Ctrl alone plus S triggers a save, and only while the Save button is enabled;
        ' Ctrl+Shift+S does not.
        If (Keyboard.Modifiers = ModifierKeys.Control) And e.Key = Key.S AndAlso rbbtnSave.IsEnabled Then
            ' KeyEventArgs derives from RoutedEventArgs, so the key event can be handed straight
            ' to the click handler.
            rbbtnSave_Click(Me, e)
        End If
    End Sub

    ''' <summary>The stopwatch ends with the window, so its ticks no longer reach a closed window.</summary>
    Private Sub frmActivity_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        tTimer.Stop()
    End Sub

#Region "CloseCommand"
    ''' <summary>
    ''' Target of the Close command binding added in the constructor.
    ''' </summary>
    Private Sub ApplicationCloseExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>Opens the options dialog, as the main window's menu does.</summary>
    Private Sub menuBtnOptions_Click(sender As Object, e As RoutedEventArgs) Handles menuBtnOptions.Click
        Try
            ' The options dialog is modal and gets the shared config; any error is logged together
            ' with the sender's text.
            Dim fOptions As New TroubleTicketOptions(config)
            fOptions.ShowDialog()
        Catch ex As Exception
            RBControl.LogManager.logError(ex, sender.ToString, True)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels the close unless the message box returns Yes.
    ''' </summary>
    Private Sub CloseCommandHandler(ByVal sender As Object, ByVal e As ConsoleCancelEventArgs)
        If MessageBox.Show("Sind Sie sicher?") = MessageBoxResult.Yes Then _
        Return
        e.Cancel = True
    End Sub
#End Region

#Region "Serverfunctions"
#Region "Statusbar"
    ''' <summary>
    ''' Removes every status message at once, not only the oldest, and stops so it fires once per
    ''' burst of messages.
    ''' </summary>
    Private Sub tmeClearStatus_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmeClearStatus.Tick
        StatusBar.Items.Clear()
        tmeClearStatus.Stop()
    End Sub

    ''' <summary>
    ''' Each call adds a new TextBlock and restarts tmeClearStatus with the interval for its type,
    ''' so messages pile up until the next tick clears them all. Example: an error followed by a
    ''' success within a second shows both, and both vanish 2 s after the success, because the last
    ''' call set the interval.
    ''' </summary>
    Private Sub setStatusMessage(ByVal Statusmessage As String, ByVal statType As StatusType)
        Dim tblStatus As New TextBlock
        Select Case statType
            Case StatusType.ErrorMessage
                tblStatus.Text = Statusmessage
                tblStatus.Foreground = Brushes.Red
                StatusBar.Items.Add(tblStatus)
                tmeClearStatus.Interval = 6000
                tmeClearStatus.Start()
            Case StatusType.InformationMessage
                tblStatus.Text = Statusmessage
                tblStatus.TextTrimming = TextTrimming.WordEllipsis
                tblStatus.Foreground = Brushes.Blue
                StatusBar.Items.Add(tblStatus)
                tmeClearStatus.Interval = 2000
                tmeClearStatus.Start()
            Case StatusType.SuccessMessage
                tblStatus.Text = Statusmessage
                tblStatus.TextTrimming = TextTrimming.WordEllipsis
                tblStatus.Foreground = Brushes.Green
                StatusBar.Items.Add(tblStatus)
                tmeClearStatus.Interval = 2000
                tmeClearStatus.Start()
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Handles the ribbon button, the menu item and Ctrl+S. The steps run in order: stopwatch
    ''' prompt, article check, NetTime, then the database write. The window stays open.
    ''' </summary>
    Private Sub rbbtnSave_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnSave.Click, menuBtnSave.Click
        Try
            'Fall, dass die Zeit gerade läuft
            If tTimer.Enabled Then
                ' Answering No leaves the stopwatch running, so EndTime keeps moving after the
                ' save.
                If MessageBox.Show(
                    "Die Stoppuhr läuft noch. Soll diese beendet werden?",
                    "Stoppuhr", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then _
                    tTimer.Stop()
            End If

            ' A cell that CellEditEnding or CurrentCellChanged recorded as empty blocks the whole
            ' save, the activity included.
            For Each cell In cellDictionary
                If cell.Value = False Then
                    setStatusMessage("Die Artikel enthalten Fehler. Speichern kann nicht durchgeführt werden. ",
                                     StatusType.ErrorMessage)
                    RBControl.LogManager.logError(Nothing, "Die Artikel enthalten Fehler. Speichern kann nicht durchgeführt werden.", True)
                    Exit Sub
                End If
            Next

            ' Times come from the row, which the pickers keep current through their ValueChanged
            ' handlers.
            Dim sStartTime As DateTime = CDate(TaetigkeitTable.Rows(0)("StartTime"))
            Dim sEndTime As DateTime = CDate(TaetigkeitTable.Rows(0)("EndTime"))

            sStartTime.AddMilliseconds(-sStartTime.Millisecond)
            sEndTime.AddMilliseconds(-sEndTime.Millisecond)
            ' NetTime is the span minus its millisecond part, so whole seconds. Example: start
            ' 10:00:00.300, end 10:05:10.100 → span 5:09.800, minus 800 ms → 00:05:09.
            TaetigkeitTable.Rows(0)("NetTime") =
                (sEndTime - sStartTime).Subtract(New TimeSpan(0, 0, 0, 0, (sEndTime - sStartTime).Milliseconds))

            ' An empty customer box stores 0; otherwise the box text is stored as it stands.
            TaetigkeitTable.Rows(0)("CustomerID") = IIf(txtCustomerNo.Text.Trim = "", 0, txtCustomerNo.Text)
            ' Ends the load mode begun for new rows in the constructor; it runs on every save
            ' through this handler, for new and existing activities alike.
            TaetigkeitTable.EndLoadData()

            ' DateDiff counts minute boundaries crossed, and the limit is 1440 minutes. Example:
            ' 08:00 to 07:59 the next day is 1439 and is saved; 08:00 to 08:00 the next day is
            ' 1440 and is refused.
            If DateDiff(DateInterval.Minute, sStartTime, sEndTime) < 1 * 24 * 60 Then

                If MyID <> 0 Then
                    ' UpdateTable's Boolean result decides the path. On success the assignments
                    ' are saved, then the articles; a failed assignment save is reported but does
                    ' not stop the article save.
                    If DataBase.UpdateTable(TaetigkeitTable, "dbo.Activity") Then
                        Try
                            RBControl.ACLs.ACLManager.saveAssignments(RBControl.ACLs.TroubleTicketACL.RootNameSpace, Me.activityAssignments)
                        Catch ex As Exception
                            RBControl.LogManager.logError(ex, "Could not save ActivityAssignments", True)
                            setStatusMessage("Die Tätigkeitenzuweisung konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                        End Try
                        SaveArticles()
                        setStatusMessage("Die Tätigkeit wurde abgespeichert.", StatusType.SuccessMessage)
                    Else
                        setStatusMessage("Die Tätigkeit konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                        RBControl.LogManager.logError(Nothing, "Could not save Activity " & MyID, True)
                    End If
                Else
                    ' WriteTable returns the new key, which becomes MyID; 0 means the write
                    ' failed, and then nothing else is written.
                    MyID = DataBase.WriteTable(TaetigkeitTable, "dbo.Activity")
                    If MyID <> 0 Then
                        ' Articles are written once MyID is known, so SaveArticles can stamp the
                        ' new ActivityID on them.
                        SaveArticles()
                        Try
                            ' HandleCheck records assignments only while MyID <> 0, so the boxes
                            ' ticked before the first save are replayed now. HandleCheck also
                            ' unticks every other box, so only the first ticked user in list order
                            ' ends up assigned.
                            For Each chk As CheckBox In cboAssignment.Items
                                If chk.IsChecked Then HandleCheck(chk, Nothing)
                            Next

                            RBControl.ACLs.ACLManager.saveAssignments(RBControl.ACLs.TroubleTicketACL.RootNameSpace, Me.activityAssignments)
                        Catch ex As Exception
                            RBControl.LogManager.logError(ex, "Could not save ActivityAssignments", True)
                            setStatusMessage("Die Tätigkeitenzuweisung konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                        End Try
                        setStatusMessage("Neue Tätigkeit angelegt.", StatusType.SuccessMessage)
                    Else
                        Dim tblStatus As New TextBlock
                        setStatusMessage("Die Tätigkeit konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                    End If
                End If

            Else
                Dim tblStatus As New TextBlock
                ' A span of a full day or more is logged and reported, and nothing is written.
                RBControl.LogManager.logError(Nothing, "Could not Save Activity: Die Arbeitszeit darf 24 Stunden nicht überschreiten.", True)
                setStatusMessage("Die Tätigkeit konnte nicht abgespeichert werden. Die Arbeitszeit darf 24 Stunden nicht überschreiten.", StatusType.ErrorMessage)
            End If
        Catch ex As Exception
            RBControl.LogManager.logFatalError(ex, "Error in save_click")
        End Try
    End Sub

    ''' <summary>
    ''' Writes article changes row by row through a one-row scratch table with the same schema,
    ''' choosing by RowState: Added rows are inserted with ActivityID = MyID, Modified rows are
    ''' updated and Deleted rows deleted. Every caller runs it only after the activity write
    ''' succeeded, so MyID is the saved key.
    ''' </summary>
    Private Sub SaveArticles()
        Dim tblPositionArticle = articleTable.Clone
        For Each dr As DataRow In articleTable.Rows
            If dr.RowState = DataRowState.Added Then
                dr("ActivityID") = MyID
                tblPositionArticle.Rows.Clear()
                tblPositionArticle.ImportRow(dr)
                ' The flag passed to writeTableHoldConn is False only when the row is the table's
                ' last row, and True for every row before it.
                If articleTable.Rows.IndexOf(dr) = articleTable.Rows.Count - 1 Then
                    DataBase.writeTableHoldConn(tblPositionArticle, "dbo.ActivityArticle", False, Nothing)
                Else
                    DataBase.writeTableHoldConn(tblPositionArticle, "dbo.ActivityArticle", True, Nothing)
                End If
                ' The written row (with its new key) replaces the pending one.
                dr.ItemArray = tblPositionArticle.Rows(0).ItemArray
            ElseIf dr.RowState = DataRowState.Modified Then
                tblPositionArticle.Rows.Clear()
                tblPositionArticle.ImportRow(dr)
                ' ImportRow keeps the row state, so the scratch row is Modified too.
                DataBase.UpdateTable(tblPositionArticle, "dbo.ActivityArticle")
            ElseIf dr.RowState = DataRowState.Deleted Then
                tblPositionArticle.Rows.Clear()
                tblPositionArticle.ImportRow(dr)
                ' ImportRow keeps the Deleted state, so the scratch row is deleted as well.
                DataBase.DeleteTable(tblPositionArticle, "dbo.ActivityArticle")
            End If
        Next
        ' Written rows are no longer pending, so the next save does not write them again.
        articleTable.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Same checks, NetTime rule and 24-hour limit as rbbtnSave_Click, but the window closes after
    ''' a successful activity write; when the write fails, the window stays open and shows an error.
    ''' </summary>
    Private Sub rbbtnSaveClose_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnSaveClose.Click
        Try
            'Fall, dass die Zeit gerade läuft
            If tTimer.Enabled Then
                If MessageBox.Show(
                    "Die Stoppuhr läuft noch. Soll diese beendet werden?",
                    "Stoppuhr", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    tTimer.Stop()
                    tTimer.Enabled = False
                End If
            End If

            For Each cell In cellDictionary
                If cell.Value = False Then
                    setStatusMessage("Die Artikel enthalten Fehler. Speichern kann nicht durchgeführt werden. ",
                                     StatusType.ErrorMessage)
                    RBControl.LogManager.logError(Nothing, "Die Artikel enthalten Fehler. Speichern kann nicht durchgeführt werden.", True)
                    Exit Sub
                End If
            Next

            Dim sStartTime As DateTime = CDate(TaetigkeitTable.Rows(0)("StartTime"))
            Dim sEndTime As DateTime = CDate(TaetigkeitTable.Rows(0)("EndTime"))

            sStartTime.AddMilliseconds(-sStartTime.Millisecond)
            sEndTime.AddMilliseconds(-sEndTime.Millisecond)
            TaetigkeitTable.Rows(0)("NetTime") =
                (sEndTime - sStartTime).Subtract(New TimeSpan(0, 0, 0, 0, (sEndTime - sStartTime).Milliseconds))

            TaetigkeitTable.Rows(0)("CustomerID") = IIf(txtCustomerNo.Text.Trim = "", 0, txtCustomerNo.Text)

            If DateDiff(DateInterval.Minute, sStartTime, sEndTime) <
               1 * 24 * 60 Then

                If MyID <> 0 Then
                    If DataBase.UpdateTable(TaetigkeitTable, "dbo.Activity") Then

                        ' For an existing activity, this handler writes the articles before the
                        ' assignments, the reverse of rbbtnSave_Click.
                        SaveArticles()

                        Try


                            RBControl.ACLs.ACLManager.saveAssignments(RBControl.ACLs.TroubleTicketACL.RootNameSpace, Me.activityAssignments)
                        Catch ex As Exception
                            RBControl.LogManager.logError(ex, "Could not save ActivityAssignments", True)
                            setStatusMessage("Die Tätigkeitenzuweisung konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                        End Try

                        Me.Close()
                    Else
                        setStatusMessage("Die Tätigkeit konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                        RBControl.LogManager.logError(Nothing, "Could not save Activity " & MyID, True)
                    End If
                Else
                    TaetigkeitTable.Rows(0).AcceptChanges()
                    MyID = DataBase.WriteTable(TaetigkeitTable, "dbo.Activity")
                    If MyID <> 0 Then
                        SaveArticles()
                        ' Assignments are replayed and saved only for a positive new key; the
                        ' window closes either way once WriteTable returned something other than
                        ' 0.
                        If MyID > 0 Then
                            Try
                                For Each chk As CheckBox In cboAssignment.Items
                                    If chk.IsChecked Then HandleCheck(chk, Nothing)
                                Next

                                RBControl.ACLs.ACLManager.saveAssignments(RBControl.ACLs.TroubleTicketACL.RootNameSpace, Me.activityAssignments)
                            Catch ex As Exception
                                RBControl.LogManager.logError(ex, "Could not save ActivityAssignments", True)
                            End Try
                        End If
                        Me.Close()
                    Else
                        Dim tblStatus As New TextBlock
                        setStatusMessage("Die Tätigkeit konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                    End If
                End If

            Else
                Dim tblStatus As New TextBlock
                RBControl.LogManager.logError(Nothing, "Could not Save Activity: Die Arbeitszeit darf 24 Stunden nicht überschreiten.", True)
                setStatusMessage("Die Tätigkeit konnte nicht abgespeichert werden. Die Arbeitszeit darf 24 Stunden nicht überschreiten.", StatusType.ErrorMessage)
            End If
        Catch ex As Exception
            RBControl.LogManager.logFatalError(ex, "Error in SaveClose_click")
        End Try
    End Sub

    ''' <summary>
    ''' Only a saved activity (MyID &lt;&gt; 0) is deleted, by passing the whole one-row working
    ''' table; the window closes only when DeleteTable reports success.
    ''' </summary>
    Private Sub rbbtnDel_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnDel.Click
        If MessageBox.Show("Möchten Sie diese Tätigkeit wirklich löschen?", "Trouble Ticket System", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            If MyID <> 0 Then
                If DataBase.DeleteTable(TaetigkeitTable, "dbo.Activity") Then
                    Me.Close()
                End If
            Else
                setStatusMessage("Die Tätigkeit konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
            End If
        End If

    End Sub
#End Region
#Region "Ticketzuordnung"
    ''' <summary>
    ''' Toggles the ticket picker and rebuilds its view on each click. Typed filter text replaces
    ''' any other filter. Without text, the picker lists tickets whose StateID differs from
    ''' getStateID("Ticket", False), restricted to the activity's customer when CustomerID is
    ''' neither DBNull nor 0. When the view is empty, the popup closes and the user may create a
    ''' ticket instead.
    ''' </summary>
    Private Sub rbbtnAssignTicket_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnAssignTicket.Click
        'Oeffnet Popup
        Try
            popup_Ticket.IsOpen = Not popup_Ticket.IsOpen
            DGView = New System.Windows.Data.BindingListCollectionView(New DataView(DataBase.getTable("Ticket"), "", "", DataViewRowState.CurrentRows))
            DGView.CustomFilter = "StateID <> " & DataBase.getStateID("Ticket", False)
            If Not IsDBNull(TaetigkeitTable.Rows(0)("CustomerID")) AndAlso TaetigkeitTable.Rows(0)("CustomerID") <> 0 Then
                DGView.CustomFilter = "CustomerID = " & TaetigkeitTable.Rows(0)("CustomerID") & " AND StateID <> " & DataBase.getStateID("Ticket", False)
            End If
            If txtFilterTickets.Text <> "" Then
                ' Numeric text matches one ticket exactly, so "1234" gives TicketID = 1234; any
                ' other text searches Description and Details.
                If IsNumeric(txtFilterTickets.Text) Then
                    DGView.CustomFilter = "TicketID = " & txtFilterTickets.Text
                Else
                    ' The * wildcards match the text anywhere in Description or Details.
                    ' Single quotes are doubled so they stay inside the filter literal.
                    DGView.CustomFilter = "Description LIKE '*" & txtFilterTickets.Text.Replace("'", "''") & "*' or Details LIKE '*" & txtFilterTickets.Text.Replace("'", "''") & "*'"
                End If
            End If

            DataGridTickets.ItemsSource = DGView
            If DGView.Count > 0 Then
                ' Columns are generated in the Ticket table's column order, so that table's column
                ' indexes locate the three columns left visible.
                For Each cols In Me.DataGridTickets.Columns
                    cols.Visibility = Visibility.Hidden
                Next
                DataGridTickets.Columns(DataBase.getTable("Ticket").Columns.IndexOf("TicketID")).Visibility = Visibility.Visible
                DataGridTickets.Columns(DataBase.getTable("Ticket").Columns.IndexOf("CustomerID")).Visibility = Visibility.Visible
                DataGridTickets.Columns(DataBase.getTable("Ticket").Columns.IndexOf("CustomerID")).Header = "KundenNr"
                DataGridTickets.Columns(DataBase.getTable("Ticket").Columns.IndexOf("Description")).Visibility = Visibility.Visible
                DataGridTickets.Columns(DataBase.getTable("Ticket").Columns.IndexOf("Description")).Header = "Kopftext"
            Else

                popup_Ticket.IsOpen = False
                ' Reached only when the filtered view holds no tickets; the new ticket copies the
                ' activity's customer and description and is due one hour from now.
                If MessageBox.Show(
                    "Es existiert kein offenes Ticket für diesen Kunden." & vbCrLf & "Möchten Sie ein Ticket anlegen lassen?",
                    "Kein offenes Ticket", MessageBoxButton.YesNo, MessageBoxImage.Question) =
                    MessageBoxResult.Yes Then
                    If Not IsDBNull(TaetigkeitTable.Rows(0)("CustomerID")) Then
                        Dim myTmpTable As DataTable = DataBase.getTable("Ticket").Clone
                        Dim NewDR As DataRow
                        NewDR = myTmpTable.NewRow()
                        myTmpTable.Rows.Add(NewDR)
                        NewDR("CustomerOfCompany") = 50000
                        NewDR("CustomerID") = TaetigkeitTable.Rows(0)("CustomerID")
                        NewDR("Description") = TaetigkeitTable.Rows(0)("Description")
                        NewDR("DueTo") = DateTime.Now.AddHours(1)
                        NewDR("StateID") = DataBase.getStateID("Ticket", True)

                        myTmpTable.Rows(0).AcceptChanges()
                        ' The key returned by WriteTable is stored in the working row and reaches
                        ' the database with the next activity save.
                        TaetigkeitTable.Rows(0)("TicketID") = DataBase.WriteTable(myTmpTable, "dbo.Ticket")
                        Dim tmpAsn As List(Of RBControl.ACLs.Assignment) = New List(Of RBControl.ACLs.Assignment)
                        ' The current user is assigned to the new ticket only when a positive key
                        ' came back; saveAssignments runs with the list either way, even when it
                        ' is empty.
                        If TaetigkeitTable.Rows(0)("TicketID") > 0 Then _
                            tmpAsn.Add(New RBControl.ACLs.Assignment(RBControl.ACLs.ACLManager.getCurrentUser(RBControl.ACLs.TroubleTicketACL.RootNameSpace), CInt(TaetigkeitTable.Rows(0)("TicketID")), "Ticket", RBControl.Configs.TroubleTicketConfig.RootNameSpace, -1))

                        RBControl.ACLs.ACLManager.saveAssignments(RBControl.ACLs.TroubleTicketACL.RootNameSpace, tmpAsn)
                    Else
                        MessageBox.Show("Bitte geben ergänzen Sie die Kundennummer, damit ein Ticket angelegt werden kann.", "Kundennummer fehlt", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If
                End If
            End If
        Catch ex As Exception
            RBControl.LogManager.logError(ex, "Fehler bei:", True)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a ticket as the empty-picker path of rbbtnAssignTicket_Click does, but without
    ''' asking. A DBNull customer is refused, while 0 is accepted. Afterwards the button is
    ''' disabled.
    ''' </summary>
    Private Sub rbbtnNewTicket_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnNewTicket.Click

        If Not IsDBNull(TaetigkeitTable.Rows(0)("CustomerID")) Then
            Dim myTmpTable As DataTable = DataBase.getTable("Ticket").Clone
            Dim NewDR As DataRow
            NewDR = myTmpTable.NewRow()
            myTmpTable.Rows.Add(NewDR)
            NewDR("CustomerOfCompany") = 50000
            NewDR("CustomerID") = TaetigkeitTable.Rows(0)("CustomerID")
            NewDR("Description") = TaetigkeitTable.Rows(0)("Description")
            NewDR("DueTo") = DateTime.Now.AddHours(1)
            NewDR("StateID") = DataBase.getStateID("Ticket", True)

            myTmpTable.Rows(0).AcceptChanges()
            TaetigkeitTable.Rows(0)("TicketID") = DataBase.WriteTable(myTmpTable, "dbo.Ticket")
            Dim tmpAsn As List(Of RBControl.ACLs.Assignment) = New List(Of RBControl.ACLs.Assignment)
            If TaetigkeitTable.Rows(0)("TicketID") > 0 Then _
                tmpAsn.Add(New RBControl.ACLs.Assignment(RBControl.ACLs.ACLManager.getCurrentUser(RBControl.ACLs.TroubleTicketACL.RootNameSpace), CInt(TaetigkeitTable.Rows(0)("TicketID")), "Ticket", RBControl.Configs.TroubleTicketConfig.RootNameSpace, -1))

            RBControl.ACLs.ACLManager.saveAssignments(RBControl.ACLs.TroubleTicketACL.RootNameSpace, tmpAsn)

            rbbtnNewTicket.IsEnabled = False
        Else
            MessageBox.Show("Bitte ergänzen Sie die Kundennummer, damit ein Ticket angelegt werden kann.", "Kundennummer fehlt", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If

    End Sub

    ''' <summary>
    ''' Opens a separate, non-modal TicketWindow for the TicketID field; each click creates a new
    ''' window and replaces the fticket reference. Setting Handled stops the click from routing
    ''' further.
    ''' </summary>
    Private Sub rbbtnOpenTicket_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnOpenTicket.Click

        fticket = New TicketWindow(TicketID, 0)

        fticket.Show()
        fticket.Activate()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Typed text replaces the whole filter, so the state and customer restriction from
    ''' rbbtnAssignTicket_Click no longer applies, and emptying the box lists every ticket.
    ''' </summary>
    Private Sub txtFilterTickets_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFilterTickets.TextChanged
        If txtFilterTickets.Text <> "" Then
            If IsNumeric(txtFilterTickets.Text) Then
                DGView.CustomFilter = "TicketID = " & txtFilterTickets.Text
            Else
                DGView.CustomFilter = "Description LIKE '*" & txtFilterTickets.Text.Replace("'", "''") & "*' or Details LIKE '*" & txtFilterTickets.Text.Replace("'", "''") & "*'"
            End If
        Else
            DGView.CustomFilter = ""
        End If
    End Sub

    ''' <summary>
    ''' Needs a selected row. Confirming changes only the working row and the TicketID field, and
    ''' the change is written on the next save. The popup closes whether or not the user confirms.
    ''' </summary>
    Private Sub DataGridTickets_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles DataGridTickets.MouseDoubleClick
        If Not IsNothing(DataGridTickets.SelectedCells) AndAlso DataGridTickets.SelectedIndex >= 0 Then
            DGV = DataGridTickets.Items(DataGridTickets.SelectedIndex)
            If MessageBox.Show(
                "Wollen Sie diese Tätigkeit einem anderen Ticket zuordnen? Die Änderungen werden erst übernommen, wenn Sie die Tätigkeit abspeichern.",
                "Zuordnung ändern?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                TaetigkeitTable.Rows(0)("TicketID") = DGV.Row("TicketID")
                TicketID = DGV.Row("TicketID")
                rbbtnOpenTicket.IsEnabled = True
                rbbtnSave.IsEnabled = True
                rbbtnSaveClose.IsEnabled = True
            End If

            popup_Ticket.IsOpen = False
        End If
    End Sub
#End Region
#Region "Mitarbeiterzuordnung"
    ''' <summary>
    ''' Fills the assignment combo with one checkbox per ACL user, named "CheckBox_" plus usersID so
    ''' the handlers can parse the ID back ("CheckBox_17" → 17). For a new activity only the current
    ''' user starts ticked; for an existing one, each box follows activityAssignments.
    ''' </summary>
    Private Sub CheckBoxAssignedTo()
        Dim tmpComboBoxItem As CheckBox

        For Each user As RBControl.ACLs.Users In ttsACL.Users
            tmpComboBoxItem = New CheckBox
            tmpComboBoxItem.Name = "CheckBox_" & user.usersID
            ' The handlers are attached before IsChecked is set, so the initial ticks below
            ' already run HandleCheck.
            AddHandler tmpComboBoxItem.Checked, AddressOf HandleCheck
            AddHandler tmpComboBoxItem.Unchecked, AddressOf HandleUnCheck
            tmpComboBoxItem.Content = user.fullName
            If MyID = 0 Then
                If user.Equals(RBControl.ACLs.ACLManager.getCurrentUser(RBControl.ACLs.TroubleTicketACL.RootNameSpace)) Then
                    tmpComboBoxItem.IsChecked = True
                End If
            Else
                tmpComboBoxItem.IsChecked = RBControl.ACLs.ACLManager.isUserAssignedTo(Me.activityAssignments, user)
            End If
            cboAssignment.Items.Add(tmpComboBoxItem)
        Next

        Call setAssignmentTexts()

        cboAssignment.MaxDropDownHeight = 100

    End Sub

    ''' <summary>
    ''' With MyID 0 only the summary text changes, and the save handlers replay the ticks after the
    ''' first write. Otherwise the user's assignment is added, or an assignment marked deleted is
    ''' restored. Then every other box is unticked, which runs HandleUnCheck for each, so one user
    ''' stays assigned.
    ''' </summary>
    Private Sub HandleCheck(sender As Object, e As RoutedEventArgs)
        If Me.MyID <> 0 Then
            Dim user As RBControl.ACLs.Users =
                    RBControl.ACLs.ACLManager.getUserObject(RBControl.ACLs.TroubleTicketACL.RootNameSpace,
                                                            CInt(sender.Name.Substring(sender.Name.IndexOf("_") + 1)))

            Dim assigned As RBControl.ACLs.Assignment = Me.activityAssignments.Find(
                Function(x)
                    Return x.users.Equals(user)
                End Function)
            If IsNothing(assigned) Then
                Me.activityAssignments.Add(
                    New RBControl.ACLs.Assignment(user, Me.MyID, "Activity", RBControl.Configs.TroubleTicketConfig.RootNameSpace, -1))
            Else
                If assigned.isDeleted Then assigned.Undelete()
            End If

            'Wenn nur eine Auswahl gewünscht wird.

            For Each chk As CheckBox In Me.cboAssignment.Items
                If Not Object.Equals(chk, sender) Then chk.IsChecked = False
            Next
        End If

        Call setAssignmentTexts()
    End Sub

    ''' <summary>
    ''' An assignment without an accessRightID (Nothing or 0) is dropped from the list. One with an
    ''' ID is marked deleted and stays in the list, so the next saveAssignments call receives it.
    ''' </summary>
    Private Sub HandleUnCheck(sender As Object, e As RoutedEventArgs)
        If Me.MyID <> 0 Then
            Dim user As RBControl.ACLs.Users =
                    RBControl.ACLs.ACLManager.getUserObject(RBControl.ACLs.TroubleTicketACL.RootNameSpace,
                                                            CInt(sender.Name.Substring(sender.Name.IndexOf("_") + 1)))
            Dim assigned As RBControl.ACLs.Assignment = Me.activityAssignments.Find(
                Function(x)
                    Return x.users.Equals(user)
                End Function)
            If IsNothing(assigned) Then
                ' A user ticked before the first save has no assignment yet and is left alone.
            ElseIf IsNothing(assigned.accessRightID) OrElse assigned.accessRightID = 0 Then
                Me.activityAssignments.Remove(assigned)
            Else
                assigned.Delete()
            End If
        End If
        Call setAssignmentTexts()
    End Sub

    ''' <summary>
    ''' Joins the abbreviated names of ticked users with "; " and removes the trailing separator
    ''' when the text is longer than 3 characters. Example: "AB" and "CD" give "AB; CD; " → "AB;
    ''' CD". The result goes to both the label and the combo text.
    ''' </summary>
    Private Sub setAssignmentTexts()
        Dim tmpTxt As String = ""
        For Each chk As CheckBox In Me.cboAssignment.Items
            If chk.IsChecked Then
                Dim tmpUser As RBControl.ACLs.Users =
                        RBControl.ACLs.ACLManager.getUserObject(RBControl.ACLs.TroubleTicketACL.RootNameSpace,
                                                                CInt(chk.Name.Substring(chk.Name.IndexOf("_") + 1)))
                tmpTxt &= tmpUser.abbreviatedName & "; "
            End If
        Next

        If tmpTxt.Length > 3 Then tmpTxt = tmpTxt.Remove(tmpTxt.Length - 2, 2)
        lblAssignedToName.Content = tmpTxt
        cboAssignment.Text = tmpTxt
    End Sub

    ''' <summary>
    ''' Puts the summary from the label back into the combo box text after the drop-down closes.
    ''' </summary>
    Private Sub cboAssignment_DropDownClosed(sender As Object, e As EventArgs)
        cboAssignment.Text = lblAssignedToName.Content
    End Sub

#End Region

    ''' <summary>
    ''' The row check covers the constructor setting the pickers before a new row exists; a cleared
    ''' picker (Nothing) is not written.
    ''' </summary>
    Private Sub dateTmePckStartTime_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles dateTmePckStartTime.ValueChanged
        If (TaetigkeitTable.Rows.Count > 0) And (Not IsNothing(dateTmePckStartTime.Value)) Then _
            TaetigkeitTable.Rows(0)("StartTime") = dateTmePckStartTime.Value
    End Sub

    ''' <summary>
    ''' Each stopwatch tick also reaches EndTime this way.
    ''' </summary>
    Private Sub dateTmePckEndTime_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles dateTmePckEndTime.ValueChanged
        If (TaetigkeitTable.Rows.Count > 0) And (Not IsNothing(dateTmePckEndTime.Value)) Then _
                    TaetigkeitTable.Rows(0)("EndTime") = dateTmePckEndTime.Value
    End Sub

    Private Sub txtCustomerNo_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCustomerNo.TextChanged
        ' Only a whole number that matches a customer updates the row; otherwise the row keeps its
        ' CustomerID.
        If txtCustomerNo.Text <> "" And Integer.TryParse(txtCustomerNo.Text, Nothing) Then
            ' The text has already parsed as an integer, so only a number, perhaps with a sign or
            ' surrounding spaces, reaches the filter expression.
            Dim tbl() As DataRow = DataBase.getTable("Customer").Select("[CustomerID] = " & txtCustomerNo.Text)
            If tbl.Count > 0 Then
                Dim tbc As TextBlock = New TextBlock
                tbc.TextTrimming = TextTrimming.CharacterEllipsis
                tbc.Text = tbl(0)("Name1")
                TaetigkeitTable.Rows(0)("CustomerID") = tbl(0)("CustomerID")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles the customer picker and rebuilds its view. Numeric text matches a CustomerID
    ''' exactly, and other text searches Name1 and Name2, with single quotes doubled inside the
    ''' literal. StaysOpen False lets an outside click close the popup.
    ''' </summary>
    Private Sub btnCustomerNo_Click(sender As Object, e As RoutedEventArgs) Handles btnCustomerNo.Click
        popup_C.IsOpen = Not popup_C.IsOpen
        DGViewCust = New DataView(DataBase.getTable("Customer"), "", "", DataViewRowState.CurrentRows)
        If txtFilterCustomerNo.Text <> "" Then
            If IsNumeric(txtFilterCustomerNo.Text) Then
                DGViewCust.RowFilter = "[CustomerID] = " & txtFilterCustomerNo.Text
            Else
                DGViewCust.RowFilter = "Name1 LIKE '*" & txtFilterCustomerNo.Text.Replace("'", "''") & "*' or Name2 LIKE '*" & txtFilterCustomerNo.Text.Replace("'", "''") & "*'"
            End If
        End If
        DataGridCustomerNo.ItemsSource = DGViewCust

        ' Columns are generated in the Customer table's column order, so that table's indexes
        ' locate the three visible columns.
        For Each cols In Me.DataGridCustomerNo.Columns
            cols.Visibility = Visibility.Hidden
        Next
        DataGridCustomerNo.Columns(DataBase.getTable("Customer").Columns.IndexOf("CustomerID")).Visibility = Visibility.Visible
        DataGridCustomerNo.Columns(DataBase.getTable("Customer").Columns.IndexOf("CustomerID")).Header = "KundenNr"
        DataGridCustomerNo.Columns(DataBase.getTable("Customer").Columns.IndexOf("Name1")).Visibility = Visibility.Visible
        DataGridCustomerNo.Columns(DataBase.getTable("Customer").Columns.IndexOf("Name2")).Visibility = Visibility.Visible

        txtFilterCustomerNo.Focus()
        popup_C.StaysOpen = False
    End Sub

    ''' <summary>
    ''' Same filter rules as btnCustomerNo_Click; an empty box shows every customer.
    ''' </summary>
    Private Sub txtFilterCustomerNo_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFilterCustomerNo.TextChanged

        If txtFilterCustomerNo.Text <> "" Then
            If IsNumeric(txtFilterCustomerNo.Text) Then
                DGViewCust.RowFilter = "[CustomerID] = " & txtFilterCustomerNo.Text
            Else
                DGViewCust.RowFilter = "Name1 LIKE '*" & txtFilterCustomerNo.Text.Replace("'", "''") & "*' or Name2 LIKE '*" & txtFilterCustomerNo.Text.Replace("'", "''") & "*'"
            End If
        Else
            DGViewCust.RowFilter = ""
        End If
    End Sub

    Private Sub DataGridCustomerNo_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles DataGridCustomerNo.MouseDoubleClick
        If Not IsNothing(DataGridCustomerNo.SelectedCells) Then
            If DataGridCustomerNo.SelectedIndex >= 0 Then
                Dim DGV As DataRowView = DataGridCustomerNo.Items(DataGridCustomerNo.SelectedIndex)
                ' Setting the text raises txtCustomerNo_TextChanged, which puts the customer ID
                ' into the row.
                txtCustomerNo.Text = DGV.Row("CustomerID")
                popup_C.IsOpen = False
            End If
        End If
    End Sub

    Private Sub btnStartTimer_Click(sender As Object, e As RoutedEventArgs) Handles btnStartTimer.Click

        ' Resumes ticking from the end time now shown; the start time is not changed.
        tTimer.Start()
    End Sub

    'Verwendet für die Buchungszeit
    Private Sub tTimer_Tick(sender As Object, e As EventArgs) Handles tTimer.Elapsed
        ' Elapsed arrives on a pool thread, but the picker may only be touched on the dispatcher
        ' thread, so the method calls itself again there through Invoke, which blocks the pool
        ' thread until that call has run.
        If Dispatcher.CheckAccess = False Then
            Try
                Thread.Sleep(100)
                Dispatcher.Invoke(New tTimer_TickDelegate(AddressOf tTimer_Tick), System.Windows.Threading.DispatcherPriority.Normal, sender, e)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            ' Adds one second to whatever the picker shows, so an end time edited by hand keeps
            ' counting from the edited value.
            dateTmePckEndTime.Value = dateTmePckEndTime.Value.Value.AddSeconds(1)
        End If
    End Sub

    Private Sub btnStopTimer_Click(sender As Object, e As RoutedEventArgs) Handles btnStopTimer.Click

        tTimer.Stop()
        tTimer.Enabled = False
    End Sub

    Private Sub btnLoadRepairOrder_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadRepairOrder.Click
    End Sub

#Region "Articles"
    ''' <summary>
    ''' Each click toggles the popup and puts a fresh ucSearch over the Article table into it;
    ''' assigning the WithEvents field moves the double-click handler to the new control.
    ''' </summary>
    Private Sub btnAddMaterial_Click(sender As Object, e As RoutedEventArgs) Handles btnAddMaterial.Click
        popup_Article.IsOpen = Not popup_Article.IsOpen
        userControlSearch = New ucSearch("Article", "")
        popup_Article.AllowsTransparency = True
        popup_Article.Child = userControlSearch
        popup_Article.StaysOpen = False
    End Sub

    Private Sub userControlSearch_dtaGridDoubleClick(currentRow As DataRow) Handles userControlSearch.dtaGridDoubleClick
        Dim article As DataRow = articleTable.NewRow
        Try
            ' ActivityID is MyID, which is 0 for an unsaved activity; SaveArticles sets it again.
            ' The row is Added, so the next save inserts it.
            article("ActivityID") = MyID
            article("ArticleNo") = currentRow("ArticleID")
            articleTable.Rows.Add(article)
            ' Moves the current cell to Quantity in the grid's last item, so the amount is entered
            ' next. This relies on the new row being last and on the grid columns following
            ' articleTable's column order.
            dataGridArticles.CurrentCell = New DataGridCellInfo(dataGridArticles.Items(dataGridArticles.Items.Count - 1), dataGridArticles.Columns(articleTable.Columns.IndexOf("Quantity")))
            dataGridArticles.SelectedCells.Add(dataGridArticles.CurrentCell)
            popup_Article.IsOpen = False
        Catch ex As Exception
            RBControl.LogManager.logFatalError(ex, "Fehler bei  ")
        End Try
    End Sub

    ''' <summary>
    ''' Only Quantity and AdditionalInfo stay editable, and every other generated column is
    ''' read-only with a grey background. Generated headers are the DataTable column names, so the
    ''' names can be compared directly.
    ''' </summary>
    Private Sub dataGridArticles_AutoGeneratedColumns(sender As Object, e As EventArgs) Handles dataGridArticles.AutoGeneratedColumns
        For Each col As DataGridColumn In dataGridArticles.Columns
            If col.Header <> "Quantity" And col.Header <> "AdditionalInfo" Then
                col.IsReadOnly = True
                Dim newStyle As Style = New Style
                newStyle.Setters.Add(New Setter(Control.BackgroundProperty, Brushes.LightGray))
                col.CellStyle = newStyle
            End If
        Next

    End Sub

    ''' <summary>
    ''' When an edit of Quantity or AdditionalInfo ends, empty editor text gives the cell a red
    ''' border and a False entry in cellDictionary; any text clears the style and sets True. Entries
    ''' are keyed by the cell object, so editing the same cell again overwrites its entry.
    ''' </summary>
    Private Sub dataGridArticles_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dataGridArticles.CellEditEnding
        If e.Column.Header = "Quantity" Or e.Column.Header = "AdditionalInfo" Then
            Dim newStyle As Style = New Style
            newStyle.Setters.Add(New Setter(Control.BorderBrushProperty, Brushes.Red))
            ' The editing element's parent is the DataGridCell; its Content is read late-bound as
            ' the editor's Text.
            Dim cell As DataGridCell = e.EditingElement.Parent
            If cell.Content.Text = "" Then
                cell.Style = newStyle
                If cellDictionary.ContainsKey(cell) Then
                    cellDictionary(cell) = False
                Else
                    cellDictionary.Add(cell, False)
                End If
            Else
                cell.Style = Nothing
                If cellDictionary.ContainsKey(cell) Then
                    cellDictionary(cell) = True
                Else
                    cellDictionary.Add(cell, True)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' After each move of the current cell, checks the editable cells of the grid's last item, but
    ''' only while the current row is still Added; a current row in any other state ends the method.
    ''' Empty cells are marked invalid, and an empty Quantity cell gets focus and enters edit mode.
    ''' </summary>
    Private Sub dataGridArticles_CurrentCellChanged(sender As Object, e As EventArgs) Handles dataGridArticles.CurrentCellChanged
        ' Forces the grid to build its cells, so GetCell can find them.
        dataGridArticles.UpdateLayout()
        For Each col As DataGridColumn In dataGridArticles.Columns
            If col.Header = "Quantity" Or col.Header = "AdditionalInfo" Then
                Dim article As DataRow
                Try
                    ' A current cell without a data row behind it is skipped.
                    article = dataGridArticles.CurrentCell.Item.Row()
                Catch ex As Exception
                    Continue For
                End Try
                Dim articleID As Integer
                ' The primary key value is parsed to Integer to find the row again in
                ' articleTable.
                Integer.TryParse(article(articleTable.PrimaryKey(0)), articleID)
                If articleTable.Rows.Find(articleID).RowState <> DataRowState.Added Then Return
                ' GetCell targets the last grid item, the row that
                ' userControlSearch_dtaGridDoubleClick added, whichever row is current.
                Dim cell As DataGridCell = dataGridCellModifier.GetCell(dataGridArticles, dataGridArticles.Items.Count - 1, col.DisplayIndex)
                If Not IsNothing(cell) Then
                    Dim newStyle As Style = New Style
                    newStyle.Setters.Add(New Setter(Control.BorderBrushProperty, Brushes.Red))
                    If cell.Content.Text = "" Then
                        cell.Style = newStyle

                        If cellDictionary.ContainsKey(cell) Then
                            cellDictionary(cell) = False
                        Else
                            cellDictionary.Add(cell, False)
                        End If

                        If col.Header = "Quantity" Then
                            cell.Focus()
                            dataGridArticles.BeginEdit()
                        End If
                    End If
                End If

            End If
        Next
    End Sub

#End Region

#Region "TagCloud"
    ''' <summary>
    ''' A tag already in the TagCloudActivity dictionary is only appended to txtText; an unknown tag
    ''' is first written as a new Dictionary row. In both cases "{tag}" is appended only when
    ''' txtText does not yet contain it, and the input box is cleared. Example: "Netzwerk" appends
    ''' "{Netzwerk}".
    ''' </summary>
    Private Sub btnAddTag_Click(sender As Object, e As RoutedEventArgs) Handles btnAddTag.Click
        If txtNewTag.Text <> "" Then
            Dim tagTbl As DataTable = DataBase.getTable("Dictionary").Clone
            ' Single quotes are doubled so the typed tag stays inside the filter literal.
            Dim tmp As DataRow() = DataBase.getTable("Dictionary").Select("DictionaryName = 'TagCloudActivity' AND Value = '" & txtNewTag.Text.Replace("'", "''") & "'")
            If Not IsNothing(tmp) Then
                If tmp.Count > 0 Then
                    If Not txtText.Text.Contains("{" & txtNewTag.Text & "}") Then
                        txtText.Text += "{" & txtNewTag.Text & "}"
                    End If
                    txtNewTag.Text = ""
                    Exit Sub
                End If
            End If
            Dim dr As DataRow = tagTbl.NewRow
            dr("DictionaryName") = "TagCloudActivity"
            dr("Description") = "Tags for Activity"
            dr("Value") = txtNewTag.Text
            tagTbl.Rows.Add(dr)

            DataBase.WriteTable(tagTbl, "dbo.Dictionary")
            If Not txtText.Text.Contains("{" & txtNewTag.Text & "}") Then
                txtText.Text += "{" & txtNewTag.Text & "}"
            End If
            txtNewTag.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Lists every TagCloudActivity tag. CopyToDataTable throws on an empty sequence, so it runs
    ''' only when rows exist; with no tags, the grid keeps its previous source.
    ''' </summary>
    Private Sub btnTagCloud_Click(sender As Object, e As RoutedEventArgs) Handles btnTagCloud.Click
        popupTagCloud.IsOpen = True
        popupTagCloud.Visibility = Visibility.Visible

        Dim tagRows As DataRow() = DataBase.getTable("Dictionary").Select("DictionaryName = 'TagCloudActivity'")
        Dim tb As DataTable = Nothing
        If tagRows.Length > 0 Then tb = tagRows.CopyToDataTable
        If Not IsNothing(tb) Then
            Me.dgTagCloud.ItemsSource = tb.AsDataView
        End If

    End Sub

    Private Sub txtNewTag_KeyDown(sender As Object, e As KeyEventArgs) Handles txtNewTag.KeyDown
        ' Enter in the tag box acts like the add button.
        If e.Key = Key.Return Then btnAddTag_Click(sender, Nothing)
    End Sub

    ''' <summary>
    ''' Appends the selected tag as "{value}" unless txtText already contains it, then closes the
    ''' tag popup; without a selected row nothing happens.
    ''' </summary>
    Private Sub AddTagToText(Sender As Object, e As RoutedEventArgs)
        If Not IsNothing(dgTagCloud.SelectedCells) Then
            If dgTagCloud.SelectedIndex >= 0 Then
                Dim DGV As DataRowView = dgTagCloud.Items(dgTagCloud.SelectedIndex)
                If Not txtText.Text.Contains("{" & DGV.Item("Value") & "}") Then
                    txtText.Text += "{" & DGV.Item("Value") & "}"
                End If
                popupTagCloud.IsOpen = False
            End If
        End If
    End Sub
#End Region
End Class
