' A WPF user control that shows tickets and activities in two DataGrids, each bound to a DataView
' whose RowFilter the ribbon buttons, search boxes and ticket selection rewrite. InitializeMe
' loads the config and starts database and ACL setup; DataBaseInitialized then runs on the UI
' thread, builds ticketView for the current user, wraps the Activity table in activityView and
' binds both grids. Ribbon clicks enter through HandleRibbonButtonEvent, which dispatches by
' upper-cased button name to the ticket or activity filter handlers, and these end in
' setTicketFilter or setActivityFilter. Database change and refresh events run DatabaseHadChanges,
' which reapplies the checked ticket filter and refreshes both grids. When CTI is configured, an
' incoming call starts a timer, and if the call lasts longer than the interval an ActivityForm
' opens for the caller's contact.
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Documents
Imports System.Windows.Input
Imports RBControl
''' <summary>
''' ticketView and activityView are the shared state of this control: filters, searches and
''' selection change their RowFilter in place, and only setTicketFilter swaps in a new ticketView,
''' always rebinding dgTickets when it does.
''' </summary>
Public Class ucDashboard
    ''' <summary>
    ''' Holds the ticket window opened last; each open replaces the reference without closing
    ''' windows opened earlier.
    ''' </summary>
    Private fTicket As TicketWindow
    Private fTaetigkeit As ActivityForm
    Private Username As String = Environment.UserName
    ''' <summary>
    ''' Border brush given to an expander while it is expanded; it is built once in the constructor
    ''' so the four expander handlers can reuse it.
    ''' </summary>
    Private bbColor As Media.Brush

    Private ticketView As DataView
    Private activityView As DataView

    ''' <summary>
    ''' Shared, so all instances of this control see one reference, set each time
    ''' DataBaseInitialized reaches its UI-thread branch.
    ''' </summary>
    Public Shared WithEvents DataBase As DBs.TroubleTicketDB

    Public Sub New()
        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()
        ' The hex colour string is converted once here, so the expander handlers never have to
        ' parse it.
        Dim converter As BrushConverter = New BrushConverter()
        bbColor = CType(converter.ConvertFrom("#FFA5E194"), Brush)
        ' If the markup starts the expanders collapsed, these assignments raise the Expanded
        ' handlers, which size the grid rows; once both are open the ticket row gets 2* against 1*
        ' for activities.
        expTickets.IsExpanded = True
        expActivities.IsExpanded = True
    End Sub

    ''' <summary>
    ''' Namespace key that every database, ACL and refresh event is compared against; events that
    ''' carry any other key are ignored.
    ''' </summary>
    Private RootNameSpace As String = ACLs.TroubleTicketACL.RootNameSpace
    Private config As Configs.TroubleTicketConfig
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, which is why its handler
    ''' marshals to the dispatcher before it touches any window.
    ''' </summary>
    Private CTIMinimumTimer As New Timers.Timer()
    ''' <summary>
    ''' Must run before any filter or search method, because DataBase, ticketView and activityView
    ''' are only assigned once DataBaseInitialized has run; exceptions are logged and not rethrown.
    ''' </summary>
    Public Sub InitializeMe()
        Try
            'Config laden
            config = Configs.ConfigManager.getConfig(RootNameSpace)
            DBs.DataBaseManager.InitializeDataBase(RootNameSpace, True)
            ACLs.ACLManager.InitializeACL(RootNameSpace)
            AddHandler ACLs.ACLManager.ACLInitialized, AddressOf DataBaseInitialized
            ' The handler is attached before this check, so setup completes either through the
            ' event or through this direct call, even when initialization finished before the
            ' handler existed.
            If DBs.DataBaseManager.isDBInitialized(RootNameSpace) Then
                DataBaseInitialized(RootNameSpace)
            End If

            ' CTI handlers are wired only when the config enables CTI; each CTI handler also
            ' checks the flag again before acting.
            If config.CTIAvailable = True Then
                ' Timer intervals are in milliseconds; the same CTITimer value is later subtracted
                ' as milliseconds to back-date the start time of the activity.
                CTIMinimumTimer.Interval = config.CTITimer
                CTIMinimumTimer.AutoReset = True
                AddHandler CTIMinimumTimer.Elapsed, AddressOf fCTI_OnCallMinimumTimeExceeded
                AddHandler UCCTI.retrievedCallerInfo, AddressOf fCTI_OnCallIncoming
                AddHandler UCCTI.UpdatedPhoneObject, AddressOf fCTI_OnCallEnd
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Could not Initialize TroubleTicketDashboard. ", True)
        End Try
    End Sub

    ''' <summary>
    ''' Delegate with the same signature as DataBaseInitialized, so Dispatcher.Invoke can pass the
    ''' namespace argument back into it.
    ''' </summary>
    Private Delegate Sub dataBaseInitializedDelegate(RNS As String)
    ''' <summary>
    ''' Runs twice when called off the UI thread: the first pass re-invokes itself synchronously
    ''' through the dispatcher, and only the UI-thread pass builds the views and binds the grids.
    ''' </summary>
    Friend Sub DataBaseInitialized(RNS As String)
        If RNS = RootNameSpace Then
            'Data Base has been initialized, remove handler and Initialize Database
            RemoveHandler DBs.DataBaseManager.dataBaseInitialized, AddressOf DataBaseInitialized
            ' Dispatcher.Invoke blocks the calling thread until the UI-thread pass has finished;
            ' an interrupt during the sleep or the wait is swallowed, so setup is then skipped
            ' without a log entry.
            If Not Me.Dispatcher.CheckAccess Then
                'Invoke
                Try
                    System.Threading.Thread.Sleep(100)
                    Me.Dispatcher.Invoke(New dataBaseInitializedDelegate(AddressOf DataBaseInitialized), System.Windows.Threading.DispatcherPriority.Normal, RNS)
                Catch ex As System.Threading.ThreadInterruptedException

                End Try
            Else
                'Do General Stuff
                Try
                    DataBase = DBs.DataBaseManager.DataBase(RootNameSpace)

                    ' With no current user, ticketView keeps its previous value, so on first setup
                    ' it is still Nothing and both warnings below are shown in turn.
                    If Not IsNothing(ACLs.ACLManager.getCurrentUser(RootNameSpace)) Then
                        ticketView = DataBase.createRelationFilteredView(DataBase.getTable("Ticket"), "UsersID", ACLs.ACLManager.getCurrentUser(RootNameSpace).usersID, False)
                    Else
                        MessageBox.Show("Benutzer kann nicht gefunden werden. Bitte ergänzen Sie Ihre Benutzerinformationen in den Optionen und starten Sie neu.", "Hinweis", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If
                    If IsNothing(ticketView) Then
                        MessageBox.Show("Ticketzuordnungen können nicht geladen werden. Bitte ergänzen Sie Ihre Benutzerinformationen in den Optionen und starten Sie neu.", "Hinweis", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If
                Catch ex As Exception
                    LogManager.logFatalError(ex, "DataBaseInitialization of ucDashboard failed. ")
                End Try

                Try
                    ' The default filter and sort are applied only when the view has rows, and the
                    ' filter matches the open-tickets case of setTicketFilter; if getStateID
                    ' returned 5, the filter would read "StateID <> 5".
                    If ticketView.Count > 0 Then
                        ticketView.RowFilter = "StateID <> " & DataBase.getStateID("Ticket", False)
                        ticketView.Sort = "TicketID DESC"
                    End If
                    ' SelectedIndex -1 leaves no row selected, so dgTickets_SelectionChanged does
                    ' not narrow the activity grid to a ticket nobody chose.
                    dgTickets.ItemsSource = ticketView
                    dgTickets.SelectedIndex = -1
                Catch ex As Exception
                    LogManager.logFatalError(ex, "Ticketininit failed. ")
                End Try


                Try
                    ' The activity view starts unfiltered over the whole Activity table; ticket
                    ' selection, ribbon filters and search narrow it later.
                    activityView = New DataView(DataBase.getTable("Activity"))
                    dgActivities.ItemsSource = activityView
                    dgActivities.SelectedIndex = -1

                    ' Subscribed only after both views exist, because DatabaseHadChanges refreshes
                    ' both grids.
                    AddHandler DataBase.ChangedDataSet, AddressOf DatabaseHadChanges

                Catch ex As Exception
                    LogManager.logFatalError(ex, "Activityinit failed. ")
                End Try
            End If

        End If

    End Sub

    ''' <summary>
    ''' Skipped in the designer; at runtime it fills the user combo box in the host window's ribbon
    ''' with the ACL users, selects the current user and applies the open-tickets filter to a view
    ''' rebuilt for that user.
    ''' </summary>
    Private Sub Me_Loaded() Handles MyBase.Loaded
        If Not DesignerProperties.GetIsInDesignMode(Me) Then
            Dim acl As ACLs.TroubleTicketACL = ACLs.ACLManager.getCompleteACL(ACLs.TroubleTicketACL.RootNameSpace)
            If Not IsNothing(acl) Then
                'ComboBox Users
                Try
                    ' Late-bound call: the host window must expose getMyRibbonTabs(String); if it
                    ' does not, the MissingMemberException is caught and logged below.
                    Dim MyRibbonTabs = CObj(Window.GetWindow(Me)).getMyRibbonTabs("TroubleTicketSystem")
                    For Each Ribbontab In MyRibbonTabs
                        Dim cb As ComboBox = VisualTreeHelpers.FindChild(Of ComboBox)(Ribbontab, "rbCbUsers")
                        If Not IsNothing(cb) Then
                            cb.ItemsSource = acl.Users
                            cb.SelectedValuePath = "usersID"
                            ' SelectedValuePath makes SelectedValue compare against each user's
                            ' usersID; if getCurrentUser returns Nothing this line throws and the
                            ' combo box stays without a filter.
                            cb.SelectedValue = ACLs.ACLManager.getCurrentUser(RootNameSpace).usersID
                            ' createNewView True forces setTicketFilter to rebuild ticketView for
                            ' the selected user before the open filter is set on it.
                            setTicketFilter("rbbtnShowOpenTickets", CType(cb.SelectedValue, Integer?), True)
                            ' Only the first ribbon tab that holds the combo box is set up.
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    LogManager.logError(ex, "Could not initialize UserFilter. ", True)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Can be raised from any thread; off the UI thread it re-invokes itself synchronously through
    ''' the dispatcher, and on it reapplies the ticket filter and refreshes both grids.
    ''' </summary>
    Private Sub DatabaseHadChanges()
        Try
            If Not Me.Dispatcher.CheckAccess Then
                'Invoke
                Try
                    System.Threading.Thread.Sleep(100)
                    Me.Dispatcher.Invoke(New Action(AddressOf DatabaseHadChanges), System.Windows.Threading.DispatcherPriority.Normal)
                Catch ex As System.Threading.ThreadInterruptedException

                End Try
            Else
                ' Passing Nothing works because ComboBoxSelectionChanged never reads sender or e;
                ' it rebuilds ticketView from the checked filter toggle.
                ComboBoxSelectionChanged(Nothing, Nothing) 'Refresh Ticket Data

                ' Items.Refresh makes each grid re-read its view, so changed rows show even when
                ' the filter expression is the same as before.
                dgTickets.Items.Refresh()
                dgActivities.Items.Refresh()

            End If
        Catch ex As Exception
            LogManager.logError(ex, "DatabaseHadChanges", True)
        End Try
    End Sub

    ''' <summary>
    ''' WithEvents wires the Handles clause below as soon as this field is assigned during
    ''' construction.
    ''' </summary>
    Private WithEvents dbManager As New DBs.DataBaseManager
    Private Sub dbManager_refreshComplete(RNS As String, tableName As String) Handles dbManager.refreshComplete
        ' Table names are compared ignoring case, so "ticket" or "ACTIVITY" also trigger a
        ' refresh; because And and Or evaluate both sides, tableName is read even when the
        ' namespace differs.
        If RNS = RootNameSpace And (tableName.Equals("Ticket", StringComparison.CurrentCultureIgnoreCase) Or tableName.Equals("Activity", StringComparison.CurrentCultureIgnoreCase)) Then
            DatabaseHadChanges()
        End If
    End Sub

#Region "Display-Container click events"
    ''' <summary>
    ''' The sender's Tag must read "ticketID|activityID": "12|34" opens activity 34 of ticket 12. If
    ''' either part is 0 or not numeric, nothing opens and the event is not marked handled; a tag
    ''' without "|" makes Substring throw, which is logged.
    ''' </summary>
    Private Sub topContActivity_click(Sender As Object, e As MouseButtonEventArgs)
        'activityContorl.open
        Dim tag As String = Sender.Tag
        Dim ticketID As Integer = 0
        Dim taetigkeitid As Integer = 0
        Try
            ' Substring keeps the text before the first "|", and Remove drops everything up to and
            ' including it.
            Integer.TryParse(tag.Substring(0, tag.IndexOf("|")), ticketID)
            Integer.TryParse(tag.Remove(0, tag.IndexOf("|") + 1), taetigkeitid)
            If taetigkeitid = 0 Or ticketID = 0 Then Exit Sub
            fTaetigkeit = New ActivityForm(ticketID, taetigkeitid, Date.MinValue, Nothing, 0)
            fTaetigkeit.Show()
            fTaetigkeit.Activate()
        Catch ex As Exception
            LogManager.logError(ex, Sender.ToString, True)
        End Try

        e.Handled = True
    End Sub
    ''' <summary>
    ''' Only the text after the first "|" is used: "X|12" opens ticket 12, and a tag with no "|"
    ''' gives IndexOf -1, so Remove(0, 0) leaves the whole tag to be parsed as the ID.
    ''' </summary>
    Private Sub topContTicket_click(Sender As Object, e As MouseButtonEventArgs)
        'fTicket.open
        Dim tag As String = Sender.Tag
        Dim ticketID As Integer = 0
        Try
            Integer.TryParse(tag.Remove(0, tag.IndexOf("|") + 1), ticketID)
            If ticketID = 0 Then Exit Sub
            fTicket = New TicketWindow(ticketID, 0)
            ' Owning the new window to the host window keeps it above the host window and ties its
            ' lifetime to the host.
            fTicket.Owner = Window.GetWindow(Me)
            fTicket.Show()
            fTicket.Activate()
        Catch ex As Exception
            LogManager.logError(ex, Sender.ToString, True)
        End Try
        e.Handled = True
    End Sub

#End Region


    Private Sub btnCallCustFromTicket_Click(sender As Object, e As RoutedEventArgs)

    End Sub

#Region "Ticketstuff"

    ''' <summary>
    ''' Sets the Ticket Filter
    ''' </summary>
    ''' <param name="filtername">name.</param>
    Public Sub setTicketFilter(filterName As String, userID As Integer?, Optional createNewView As Boolean = False)
        ' A Tag of "Unassigned" marks a view built by the unassigned branch; every other filter
        ' then rebuilds a per-user view first, and createNewView forces that rebuild. The Tag is
        ' cleared here, and only the unassigned branch sets it again.
        If dgTickets.Tag = "Unassigned" Or createNewView = True Then
            ' With no user, an empty string is passed as the relation value in place of an ID.
            If userID.HasValue Then
                ticketView = DataBase.createRelationFilteredView(DataBase.getTable("Ticket"), "UsersID", userID.Value, False)
            Else
                ticketView = DataBase.createRelationFilteredView(DataBase.getTable("Ticket"), "UsersID", "", False)
            End If
            dgTickets.ItemsSource = ticketView
            dgTickets.Tag = ""
        End If

        ' Names are matched exactly and case-sensitively; an unknown name leaves RowFilter as it
        ' was, though sorting and expanding still happen.
        Select Case filterName
            Case "rbbtnShowUnAssignedTickets"
                If userID.HasValue Then
                    ' The unassigned case always builds a new view with the last argument True and
                    ' clears its RowFilter, so no earlier state or search filter carries over into
                    ' it.
                    ticketView = DataBase.createRelationFilteredView(DataBase.getTable("Ticket"), "UsersID", userID.Value, True)
                Else
                    ticketView = DataBase.createRelationFilteredView(DataBase.getTable("Ticket"), "UsersID", "", True)
                End If
                ticketView.RowFilter = ""
                dgTickets.ItemsSource = ticketView
                dgTickets.Tag = "Unassigned"
                TicketExpName.Text = "Nicht zugeordnete Tickets"
                setBitmapImage("/RBControl;component/Resources/Images/TicketOpen.png", imgTicket)
            Case "rbbtnShowClosedTickets"
                ' Closed and open tickets split on the same getStateID("Ticket", False) value, so
                ' together they cover every ticket in the view.
                ticketView.RowFilter = "StateID = " & DataBase.getStateID("Ticket", False)
                TicketExpName.Text = "Geschlossene Tickets"
                setBitmapImage("/RBControl;component/Resources/Images/TicketClosed.png", imgTicket)
            Case "rbbtnShowOpenTickets"
                ticketView.RowFilter = "StateID <> " & DataBase.getStateID("Ticket", False)
                TicketExpName.Text = "Offene Tickets"
                setBitmapImage("/RBControl;component/Resources/Images/TicketOpen.png", imgTicket)
            Case "rbbtnShowAllTickets"
                ticketView.RowFilter = ""
                TicketExpName.Text = "Alle Tickets"
                setBitmapImage("/RBControl;component/Resources/Images/Ticket.png", imgTicket)
            Case "rbbtnShowBilledTickets"
                ' Invoiced and Billable are compared as booleans; a ticket that is neither
                ' invoiced nor billable appears in neither the billed list nor the not-billed
                ' list.
                ticketView.RowFilter = "Invoiced = TRUE"
                TicketExpName.Text = "Abgerechnete Tickets"
                setBitmapImage("/RBControl;component/Resources/Images/TicketClosed.png", imgTicket)
            Case "rbbtnShowNotBilledTickets"
                ticketView.RowFilter = "Invoiced = FALSE AND Billable = TRUE"
                TicketExpName.Text = "NICHT Abgerechnete Tickets"
                setBitmapImage("/RBControl;component/Resources/Images/TicketClosed.png", imgTicket)
        End Select
        ' The sort is reapplied on every call because ticketView may just have been replaced.
        ticketView.Sort = "TicketID DESC"
        expTickets.IsExpanded = True
    End Sub
    ''' <summary>
    ''' The path is a relative pack URI into the RBControl assembly; OnLoad reads the image during
    ''' EndInit, and any exception swaps in the DialogCancel image.
    ''' </summary>
    Private Sub setBitmapImage(ByVal sourceString As String, ByRef imageToSet As Image)
        Dim bitmap = New BitmapImage()
        Try
            bitmap.BeginInit()
            bitmap.CacheOption = BitmapCacheOption.OnLoad
            bitmap.UriSource = New Uri(sourceString, UriKind.Relative)
            imageToSet.Source = bitmap
            bitmap.EndInit()
        Catch ex As Exception
            bitmap = New BitmapImage()
            bitmap.BeginInit()
            bitmap.CacheOption = BitmapCacheOption.OnLoad
            bitmap.UriSource = New Uri("/RBControl;component/Resources/Images/DialogCancel.png", UriKind.Relative)
            imageToSet.Source = bitmap
            bitmap.EndInit()
        End Try
    End Sub

    ''' <summary>
    ''' The open state ID is read from the State table row whose group is Activity and whose text is
    ''' 'Offen'; if no row matches or its value fails to parse, stateID stays -1, so the open filter
    ''' reads "StateID = -1" and shows nothing.
    ''' </summary>
    Public Sub setActivityFilter(ByVal filterName As String)
        Dim stateID As Integer = -1
        Dim r() = DataBase.getTable("State").Select("StateGroup = 'Activity' AND StateText = 'Offen'")
        If r.Count > 0 Then Integer.TryParse(r(0).Item("StateID"), stateID)
        Select Case filterName
            Case "rbbtnShowOpenActivities"
                activityView.RowFilter = "StateID = " & stateID
                ActivityExpName.Text = "Offene Tätigkeiten"
                setBitmapImage("/RBControl;component/Resources/Images/Activity.png", imgActivity)
            Case "rbbtnShowInvoicedActivities"
                activityView.RowFilter = "Invoiced = True"
                ActivityExpName.Text = "Geschlossene Tätigkeiten"
                setBitmapImage("/RBControl;component/Resources/Images/TicketClosed.png", imgActivity)
            Case "rbbtnShowUnAssignedActivities"
                activityView.RowFilter = "TicketID = 0 OR TicketID IS NULL"
                ActivityExpName.Text = "Nicht zugeordnete Tätigkeiten"
                setBitmapImage("/RBControl;component/Resources/Images/DialogCancel.png", imgActivity)
        End Select
        ' Collapsing the ticket expander raises expTickets_Collapsed, which gives the activity row
        ' the freed space.
        expTickets.IsExpanded = False
    End Sub

    ''' <summary>
    ''' Each filter's Tag picks its target: "Activity" or "Ticket" sets that view's RowFilter to
    ''' Value and that header to Label, and any other tag is skipped. With no Try here, an invalid
    ''' filter expression throws to the caller.
    ''' </summary>
    Public Sub setFilters(ByRef pendingFilters As List(Of FilterManager.Filter))
        If Not IsNothing(pendingFilters) AndAlso pendingFilters.Count > 0 Then
            For Each filtr In pendingFilters
                Select Case filtr.Tag
                    Case "Activity"
                        ActivityExpName.Text = filtr.Label
                        activityView.RowFilter = filtr.Value
                    Case "Ticket"
                        TicketExpName.Text = filtr.Label
                        ticketView.RowFilter = filtr.Value
                End Select
            Next
        End If
    End Sub

#End Region

#Region "FilterButtons"  'Filterclicks

    ''' <summary>
    ''' Handles all Ribbonbutton click events
    ''' </summary>
    Public Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        'make sure sender has tag value
        If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) Then
            ' Names are upper-cased on both sides, so matching ignores case; senders with an empty
            ' Tag are ignored, yet e.Handled is still set below.
            Dim name As String = sender.Name.ToString().ToUpper
            'Check for Tickets
            If name = "rbbtnShowAllTickets".ToUpper Then 'rbbtnShowAllTickets
                handleRbbtnFilterClicks(sender, e)
            ElseIf name = "rbbtnShowOpenTickets".ToUpper Then 'rbbtnShowOpenTickets
                handleRbbtnFilterClicks(sender, e)
            ElseIf name = "rbbtnShowClosedTickets".ToUpper Then
                handleRbbtnFilterClicks(sender, e)
            ElseIf name = "rbbtnShowUnAssignedTickets".ToUpper Then
                handleRbbtnFilterClicks(sender, e)
            ElseIf name = "rbbtnShowBilledTickets".ToUpper Then
                handleRbbtnFilterClicks(sender, e)
            ElseIf name = "rbbtnShowNotBilledTickets".ToUpper Then
                handleRbbtnFilterClicks(sender, e)
                'Check for Activities
            ElseIf name = "rbbtnShowOpenActivities".ToUpper Then
                ' The three activity buttons share one handler, which chooses the filter from the
                ' sender's name.
                handleRbbtnActivityFilterClicks(sender, e)
            ElseIf name = "rbbtnShowInvoicedActivities".ToUpper Then
                handleRbbtnActivityFilterClicks(sender, e)
            ElseIf name = "rbbtnShowUnAssignedActivities".ToUpper Then
                handleRbbtnActivityFilterClicks(sender, e)
            ElseIf name = "rbbtnNewTicket".ToUpper Then
                rbbtnNewTicket_Click(sender, e)
            ElseIf name = "rbbtnNewActivity".ToUpper Then
                rbbtnNewActivity_Click(sender, e)
            ElseIf name = "rbbtnBillingWindow".ToUpper Then
                rbbtnBillingWindow_Click(sender, e)
            ElseIf name = "rbTBtnEnableUser".ToUpper Then
                handleRbTBtnEnableUser(sender, e)
            ElseIf name = "rbCbUsers".ToUpper Then
                ' The user combo box goes through the same entry point and reapplies the checked
                ' ticket filter for the selected user.
                ComboBoxSelectionChanged(sender, e)
            End If
        End If
        ' Marked handled for every sender, ignored ones included, so the click does not bubble on.
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Delegate with the timer handler's signature, so the elapsed event can be re-invoked on the
    ''' UI thread with its original arguments.
    ''' </summary>
    Private Delegate Sub fCTI_OnCallMinimumTimeExceededDelegate(sender As Object, e As Timers.ElapsedEventArgs)
    ''' <summary>
    ''' Fires when a call has lasted the configured interval without ending. The timer is stopped
    ''' first, so AutoReset does not fire it again; then, on the UI thread, an ActivityForm opens
    ''' for a caller whose referenced object is a Contact.
    ''' </summary>
    Private Sub fCTI_OnCallMinimumTimeExceeded(sender As Object, e As Timers.ElapsedEventArgs)
        Try
            If config.CTIAvailable Then
                CTIMinimumTimer.Stop()
                If Not Me.Dispatcher.CheckAccess Then
                    'Invoke
                    Try
                        System.Threading.Thread.Sleep(100)
                        Me.Dispatcher.Invoke(New fCTI_OnCallMinimumTimeExceededDelegate(AddressOf fCTI_OnCallMinimumTimeExceeded), System.Windows.Threading.DispatcherPriority.Normal, sender, e)
                    Catch ex As System.Threading.ThreadInterruptedException

                    End Try
                Else
                    If Not IsNothing(UCCTI.currentPhoneCallObj) AndAlso Not IsNothing(UCCTI.currentPhoneCallObj.referencedObject) AndAlso TypeOf (UCCTI.currentPhoneCallObj.referencedObject) Is Contact Then
                        ' The start time is back-dated by the interval: with CTITimer at 30000,
                        ' the activity starts 30 seconds before now. TimeSpan(0, 0, 0, 0, ms)
                        ' takes days, hours, minutes, seconds and milliseconds.
                        Dim fActivity As New ActivityForm(0, 0, Now - New TimeSpan(0, 0, 0, 0, config.CTITimer), UCCTI.currentPhoneCallObj.referencedObject, 0)
                        fActivity.Show()
                    End If
                End If
            End If
        Catch ex As Exception
            LogManager.logFatalError(ex, "fCTI_OnCallMinimumTimeExceeded")
        End Try
    End Sub
    Private Sub fCTI_OnCallIncoming(strCallerInfo As UCCTI.CallInformation, phoneCallObj As PhoneCall)
        Try
            ' An incoming call only starts the countdown; the activity window opens later, in the
            ' elapsed handler.
            If config.CTIAvailable = True Then CTIMinimumTimer.Start()
        Catch ex As Exception
            LogManager.logFatalError(ex, "fCTI_OnCallIncoming")
        End Try
    End Sub
    Private Sub fCTI_OnCallEnd(phoneCallObj As PhoneCall, connectionIsOpen As Boolean)
        Try
            ' The timer stops only when the update reports the connection closed; updates while
            ' the call is still open let the countdown run on.
            If config.CTIAvailable = True And connectionIsOpen = False Then
                CTIMinimumTimer.Stop()
            End If
        Catch ex As Exception
            LogManager.logFatalError(ex, "fCTI_OnCallEnd")
        End Try
    End Sub

    Private Sub rbbtnNewTicket_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' This local shadows the fTicket field, so the field keeps its previous window; ID 0
            ' is passed for a new ticket.
            Dim fTicket As New TicketWindow(0, 0)
            fTicket.Owner = Window.GetWindow(Me)
            fTicket.Show()
        Catch ex As Exception
            LogManager.logFatalError(ex, sender.ToString)
        End Try
    End Sub

    Private Sub rbbtnNewActivity_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim fActivity As New ActivityForm(0, 0, Date.MinValue, Nothing, 0)
            fActivity.Owner = Window.GetWindow(Me)
            fActivity.Show()
        Catch ex As Exception
            LogManager.logFatalError(ex, sender.ToString)
        End Try
    End Sub

    Private Sub rbbtnBillingWindow_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim fBilling As New frmOrder
            fBilling.Show()
        Catch ex As Exception
            LogManager.logFatalError(ex, sender.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Found lazily by getCBUsers and then cached; it stays Nothing while no ribbon tab holds the
    ''' combo box, so callers check it again before use.
    ''' </summary>
    Private rbCbUsers As ComboBox
    ''' <summary>
    ''' Enabling or disabling the combo box switches the ticket filter between the selected user and
    ''' no user, since ComboBoxSelectionChanged passes a user only while the box is enabled.
    ''' </summary>
    Private Sub handleRbTBtnEnableUser(sender As Object, e As RoutedEventArgs)
        Try
            If IsNothing(rbCbUsers) Then getCBUsers()
            ' If getCBUsers found no combo box, this line throws a NullReferenceException, which
            ' the Catch logs.
            rbCbUsers.IsEnabled = Not rbCbUsers.IsEnabled
            ComboBoxSelectionChanged(sender, e)
        Catch ex As Exception
            LogManager.logError(ex, "Error enabling/disabling main window userfilter. ", True)
        End Try
    End Sub

    Private Sub getCBUsers()
        Try
            Dim MyRibbonTabs = CObj(Window.GetWindow(Me)).getMyRibbonTabs("TroubleTicketSystem")
            For Each Ribbontab In MyRibbonTabs
                Dim cb As ComboBox = VisualTreeHelpers.FindChild(Of ComboBox)(Ribbontab, "rbCbUsers")
                If Not IsNothing(cb) Then
                    rbCbUsers = cb
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogManager.logError(ex, "Was Not able To Set cbUsers. ", True)
        End Try
    End Sub

    ''' <summary>
    ''' Looks in each ribbon tab's "FilterTickets" group for the first checked RibbonToggleButton
    ''' and reapplies its filter on a rebuilt view. The user is taken from the combo box only while
    ''' it is enabled; if no toggle is checked, nothing changes.
    ''' </summary>
    Public Sub ComboBoxSelectionChanged(sender As Object, e As EventArgs)
        Try
            'Ticketfilter anpassen
            Dim win As Object = Window.GetWindow(Me)
            If Not IsNothing(win) Then
                Dim MyRibbonTabs = win.getMyRibbonTabs("TroubleTicketSystem")
                For Each Ribbontab In MyRibbonTabs
                    For Each item In Ribbontab.items
                        Dim filtername = ""
                        If Not IsNothing(item) AndAlso item.Name = "FilterTickets" Then
                            For Each RibbonButton In item.Items
                                ' Matching compares the runtime type name as text, so a subclass
                                ' with a different name is not treated as a filter toggle.
                                If RibbonButton.GetType().Name = "RibbonToggleButton" Then
                                    If RibbonButton.isChecked Then
                                        filtername = RibbonButton.name
                                        If IsNothing(rbCbUsers) Then getCBUsers()
                                        If Not IsNothing(rbCbUsers) AndAlso rbCbUsers.IsEnabled() Then
                                            ' SelectedValue is converted late to Integer?; with
                                            ' nothing selected it gives Nothing, the same as
                                            ' passing no user.
                                            setTicketFilter(filtername, rbCbUsers.SelectedValue(), True)
                                        Else
                                            setTicketFilter(filtername, Nothing, True)
                                        End If
                                        Exit For
                                    End If
                                End If
                            Next
                            ' Stops after the first "FilterTickets" group in this tab; the outer
                            ' loop still goes on to the next tab.
                            Exit For
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            LogManager.logFatalError(ex, "Error while setting user in ComboBox. ")
        End Try
    End Sub

    ''' <summary>
    ''' Makes the filter toggles act as a radio group by unchecking every toggle in the
    ''' "FilterTickets" groups and then checking the sender. The filter is applied with
    ''' createNewView False, so the current per-user view is kept unless its Tag is "Unassigned".
    ''' </summary>
    Private Sub handleRbbtnFilterClicks(sender As Object, e As RoutedEventArgs)
        Try
            'fix Ribbontilts
            Dim MyRibbonTabs = CObj(Window.GetWindow(Me)).getMyRibbonTabs("TroubleTicketSystem")
            For Each Ribbontab In MyRibbonTabs
                For Each item In Ribbontab.items
                    If Not IsNothing(item) AndAlso item.Name = "FilterTickets" Then
                        For Each RibbonButton In item.Items
                            If RibbonButton.GetType().Name = "RibbonToggleButton" Then
                                RibbonButton.isChecked = False
                            End If
                        Next
                        Exit For
                    End If
                Next
            Next

            'set tictet filter / Cb
            sender.ischecked = True
            If IsNothing(rbCbUsers) Then getCBUsers()
            If Not IsNothing(rbCbUsers) AndAlso rbCbUsers.IsEnabled() Then
                setTicketFilter(sender.name, rbCbUsers.SelectedValue(), False)
            Else
                setTicketFilter(sender.name, Nothing, False)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error applying main window Ticketfilter: ", True)
        End Try
    End Sub

    Private Sub handleRbbtnActivityFilterClicks(sender As Object, e As RoutedEventArgs)
        Try
            ' A click that has just unchecked the toggle first resets the activity view to no
            ' filter through setFilters; the sender is then checked again below, so repeating a
            ' click reapplies the same filter.
            If IsNothing(sender) OrElse sender.isChecked = False Then
                Dim f As New FilterManager.Filter()
                f.Tag = "Activity"
                f.Label = "Kein Filter"
                f.Value = ""
                setFilters(New List(Of FilterManager.Filter) From {f})
            End If
            Dim MyRibbonTabs = CObj(Window.GetWindow(Me)).getMyRibbonTabs("TroubleTicketSystem")

            If Not IsNothing(sender) Then
                sender.ischecked = True
                setActivityFilter(sender.name)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error applying main window Activity filter: ", True)
        End Try
    End Sub

#End Region

#Region "Expander control events"
    ''' <summary>
    ''' MiddleGrid row 0 holds tickets and row 1 activities; with both open the rows split 2:1 (600
    ''' px gives 400 and 200), one open expander takes the star row while the other shrinks to Auto,
    ''' and with both closed both rows are Auto.
    ''' </summary>
    Private Sub expTickets_Expanded(sender As Object, e As RoutedEventArgs) Handles expTickets.Expanded
        Try
            expTickets.BorderBrush = bbColor
            If expActivities.IsExpanded Then
                MiddleGrid.RowDefinitions(0).Height = New GridLength(2, GridUnitType.Star)
                MiddleGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Star)
            Else
                MiddleGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star)
                MiddleGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)
            End If


        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try

    End Sub
    ''' <summary>
    ''' Collapsing tickets turns row 0 to Auto, and row 1 gets all the star space if activities are
    ''' open.
    ''' </summary>
    Private Sub expTickets_Collapsed(sender As Object, e As RoutedEventArgs) Handles expTickets.Collapsed
        Try
            expTickets.BorderBrush = Brushes.Transparent
            If expActivities.IsExpanded Then
                MiddleGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
                MiddleGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Star)
            Else
                MiddleGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
                MiddleGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)
            End If
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same layout rules as expTickets_Expanded, seen from the activity side.
    ''' </summary>
    Private Sub expActivities_Expanded(sender As Object, e As RoutedEventArgs) Handles expActivities.Expanded
        Try
            expActivities.BorderBrush = bbColor
            If expTickets.IsExpanded Then
                MiddleGrid.RowDefinitions(0).Height = New GridLength(2, GridUnitType.Star)
                MiddleGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Star)
            Else
                MiddleGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
                MiddleGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Star)
            End If

        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
    End Sub
    ''' <summary>
    ''' Collapsing activities turns row 1 to Auto and leaves row 0 star-sized only while tickets are
    ''' open.
    ''' </summary>
    Private Sub expActivities_Collapsed(sender As Object, e As RoutedEventArgs) Handles expActivities.Collapsed
        Try
            expActivities.BorderBrush = Brushes.Transparent
            If expTickets.IsExpanded Then
                MiddleGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star)
                MiddleGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)
            Else
                MiddleGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
                MiddleGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)
            End If
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
    End Sub
#End Region

#Region "TicketData-Grid"
    ''' <summary>
    ''' Last TicketID selected in the grid; the double-click handler opens it.
    ''' </summary>
    Private selectedTicketID As Integer
    Private Sub dgTickets_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgTickets.SelectionChanged
        Try
            ' Only DataRowView items are read, so items of any other type leave the selection
            ' state unchanged.
            If e.AddedItems.Count > 0 AndAlso e.AddedItems(0).GetType() Is GetType(System.Data.DataRowView) Then
                selectedTicketID = CType(e.AddedItems(0), System.Data.DataRowView).Item("TicketID")
                If Not IsNothing(activityView) Then
                    ' Selecting a ticket replaces any ribbon or search filter on activities:
                    ' ticket 42 gives "TicketID = 42" and the header "Tätigkeiten zu Ticket-Nr
                    ' 42".
                    activityView.RowFilter = "TicketID = " & selectedTicketID
                    ActivityExpName.Text = "Tätigkeiten zu Ticket-Nr " & selectedTicketID

                End If
            End If
        Catch ex As Exception
            LogManager.logFatalError(ex, sender.ToString)
        End Try
    End Sub

    Private Sub dgTickets_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles dgTickets.MouseDoubleClick
        Try
            ' Opens the ticket stored by SelectionChanged; clearing the selection afterwards
            ' raises SelectionChanged with no added items, so the activity filter stays on that
            ' ticket.
            If Not IsNothing(Me.dgTickets.SelectedCells) AndAlso dgTickets.SelectedIndex >= 0 Then
                fTicket = New TicketWindow(selectedTicketID, 0)
                fTicket.Show()
                fTicket.Activate()
            End If
            dgTickets.SelectedIndex = -1
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
        e.Handled = True
    End Sub

    Private Sub btnOpenTicket_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The button's CommandParameter is converted to text before it is passed; if the
            ' parameter is absent, ToString throws and the Catch logs it.
            fTicket = New TicketWindow(CType(sender, Button).CommandParameter.ToString(), 0)
            fTicket.Show()
            fTicket.Activate()
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
        e.Handled = True
    End Sub

#End Region

#Region "TicketSearch"
    ''' <summary>
    ''' Wraps [, ], * and % in brackets so that LIKE matches them as plain characters, and doubles
    ''' single quotes so the value cannot end the quoted literal: "50%'s" becomes "50[%]''s". Null
    ''' or empty input comes back unchanged.
    ''' </summary>
    Private Shared Function EscapeFilterLikeValue(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "["c, "]"c, "*"c, "%"c
                    sb.Append("[").Append(ch).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Numeric text is matched against both IDs, so "123" gives "[CustomerID] = 123 Or [TicketID] =
    ''' 123"; any other text becomes a Description substring match. The search replaces any ribbon
    ''' filter on ticketView.
    ''' </summary>
    Public Sub SearchTicket(SearchText As String)
        Try
            'Eingabe im Searchfeld anzeigen
            txtCustSearchTicket.Text = SearchText
            If IsNumeric(SearchText) Then
                ticketView.RowFilter = String.Format("[CustomerID] = {0} Or [TicketID] = {0}", SearchText)
            Else
                ticketView.RowFilter = String.Format("Description Like '*{0}*'", EscapeFilterLikeValue(SearchText))
            End If
            dgTickets.SelectedIndex = -1
        Catch ex As Exception
            LogManager.logFatalError(ex, "SearchTicket")
        End Try
    End Sub

    Private Sub txtCustSearchTicket_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles txtCustSearchTicket.KeyDown
        Try
            If e.Key = Key.Enter Then
                ' Enter on an empty box clears the filter entirely rather than restoring the
                ' ribbon filter.
                If txtCustSearchTicket.Text.Length = 0 Then
                    'Eingabefeld geleert
                    ticketView.RowFilter = ""
                Else
                    SearchTicket(txtCustSearchTicket.Text)
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
    End Sub

    Private Sub btnClearSearchTicket_Click(sender As Object, e As RoutedEventArgs) Handles btnClearSearchTicket.Click
        Try
            txtCustSearchTicket.Text = ""
            ' Also drops any ribbon filter, so the grid then shows every row of the current view.
            ticketView.RowFilter = ""
            dgTickets.SelectedIndex = -1
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
    End Sub

#End Region

#Region "ActivityData-Grid"
    ''' <summary>
    ''' Last ActivityID selected in the activity grid, used by the double-click handler.
    ''' </summary>
    Private selectedTaetigkeitID As Integer
    Private Sub dgActivities_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgActivities.SelectionChanged
        Try
            If e.AddedItems.Count > 0 AndAlso e.AddedItems(0).GetType() Is GetType(DataRowView) Then
                selectedTaetigkeitID = CType(e.AddedItems(0), DataRowView).Item("ActivityID")
            End If
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
    End Sub

    Private Sub dgActivities_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles dgActivities.MouseDoubleClick
        Try
            If Not IsNothing(Me.dgActivities.SelectedCells) AndAlso dgActivities.SelectedIndex >= 0 Then
                ' Passes the stored activity ID as the form's first argument and then clears the
                ' selection, so the next click selects afresh.
                fTaetigkeit = New ActivityForm(selectedTaetigkeitID, 0, Date.MinValue, Nothing, 0)
                fTaetigkeit.Show()
                fTaetigkeit.Activate()
            End If
            dgActivities.SelectedIndex = -1
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
        e.Handled = True
    End Sub

    Private Sub btnOpenActivity_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Same pattern as btnOpenTicket_Click: the button's CommandParameter supplies the ID
            ' as text.
            fTaetigkeit = New ActivityForm(CType(sender, Button).CommandParameter.ToString(), 0, Date.MinValue, Nothing, 0)
            fTaetigkeit.Show()
            fTaetigkeit.Activate()
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
        e.Handled = True
    End Sub

    ''' <summary>Calls the customer of the activity row, as the main window's call buttons do; without customer or number nothing happens.</summary>
    Private Sub btnCallCustFromTaetigkeit_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The button's DataContext is the grid row's DataRowView; Rows.Find looks up the
            ' Customer table by its primary key, so an unknown CustomerID leaves the number empty
            ' and no call is made.
            Dim activity As DataRowView = CType(sender, Button).DataContext
            Dim customer As DataRow = DataBase.getTable("Customer").Rows.Find(activity("CustomerID"))
            Dim number As String = ""
            If Not IsNothing(customer) Then number = customer("Phone").ToString
            If config.CTIAvailable AndAlso number <> "" Then UCCTI.MakeCall(number)
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
        e.Handled = True
    End Sub
#End Region

#Region "ActivitySearch"

    ''' <summary>
    ''' Mirrors SearchTicket on activityView: numeric text matches CustomerID or TicketID, other
    ''' text is escaped and matched as a Description substring.
    ''' </summary>
    Public Sub SearchActivity(SearchText As String)
        Try
            'Eingabe im Searchfeld anzeigen
            txtSuppSearchActivity.Text = SearchText
            If IsNumeric(SearchText) Then
                activityView.RowFilter = String.Format("[CustomerID] = {0} OR [TicketID] = {0}", SearchText)
            Else
                activityView.RowFilter = String.Format("Description like '*{0}*'", EscapeFilterLikeValue(SearchText))
            End If

            dgActivities.SelectedIndex = -1
        Catch ex As Exception
            LogManager.logFatalError(ex, "SearchActivity")
        End Try
    End Sub

    Private Sub txtSuppSearchActivity_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles txtSuppSearchActivity.KeyDown
        Try
            If e.Key = Key.Enter Then
                ' An empty box on Enter clears the activity filter, including any filter set by
                ' selecting a ticket.
                If txtSuppSearchActivity.Text.Length = 0 Then
                    activityView.RowFilter = ""
                Else
                    SearchActivity(txtSuppSearchActivity.Text)
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
    End Sub

    Private Sub btnClearSearchActivity_Click(sender As Object, e As RoutedEventArgs) Handles btnClearSearchActivity.Click
        Try
            txtSuppSearchActivity.Text = ""
            ' Clears every activity filter, so the grid again shows the whole Activity table.
            activityView.RowFilter = ""
            dgActivities.SelectedIndex = -1
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString, True)
        End Try
    End Sub


#End Region


End Class
