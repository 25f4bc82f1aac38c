' Main ribbon window of the ticket system: it loads the configuration, database and user list,
' then binds customer and vendor grids to DataViews over the shared dataset and filters them
' through the search boxes. Ribbon toggle buttons pass ticket and activity filter choices to the
' dashboard control ucDash, and the user combo box sets both that filter and the appointment
' calendar. Database status events arrive from dbManager, possibly on worker threads, and are
' marshalled onto the UI dispatcher before they touch the status icons. When telephony is enabled,
' an always-on-top tool window hosts UCCTI, and its shared call events fill a caller info panel
' from which a call activity, and if needed a call ticket, can be opened.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports RBControl
Imports RBControl.DBs
Imports RBControl.ACLs
Imports RBControl.Configs
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Shell
Imports System.ComponentModel
Imports System.Threading
Imports RBControl.FilterManager

Class frmMain
	''' <summary>
	''' Held WithEvents so the options dialog's events can be handled here; each click on the
	''' options menu replaces it with a new dialog.
	''' </summary>
	Dim WithEvents fOptions As TroubleTicketOptions
	''' <summary>
	''' Views over the Customer, Customer_Employee, Vendor and Vendor_Employee tables, created in
	''' RibbonWindow_Loaded; the search handlers change their RowFilter, and the employee views
	''' supply extra IDs that are OR-ed into the company filters.
	''' </summary>
	Dim custView As DataView
	Dim custEmpView As DataView
	Dim suppView As DataView
	Dim suppEmpView As DataView
	''' <summary>
	''' Border brush of an expanded expander; New sets it before changing any expander state,
	''' because the Expanded handlers read it.
	''' </summary>
	Dim bbColor As Brush
	Dim blnCalenderInitialize As Boolean = False
	''' <summary>
	''' Shared fields start from the entry assembly's namespace when the type is first used; New
	''' loads config and DataBase again under the same key.
	''' </summary>
	Public Shared config As TroubleTicketConfig = ConfigManager.getConfig(System.Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace)
	Public Shared WithEvents DataBase As TroubleTicketDB = DataBaseManager.DataBase(System.Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace)
	Public Shared RootNameSpace As String = System.Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace
	''' <summary>
	''' The ACL is looked up under TroubleTicketACL.RootNameSpace, not under this class's
	''' RootNameSpace.
	''' </summary>
	Public ttsACL As TroubleTicketACL = ACLManager.getCompleteACL(TroubleTicketACL.RootNameSpace)
	''' <summary>
	''' Raises allOnline and connectionStringOffline, which drive the status icons.
	''' </summary>
	Dim WithEvents dbManager As New DataBaseManager

	''' <summary>
	''' Separate Try blocks let a failure in UI setup or in config loading be logged on its own
	''' while the rest of the constructor still runs.
	''' </summary>
	Sub New()
		Try
			Try
				InitializeComponent()
				ucDash.InitializeMe()
			Catch ex As Exception
				LogManager.logFatalError(ex, "frmMain Initialization")
			End Try

			Try
				config = ConfigManager.getConfig(RootNameSpace)
				AddHandler ConfigManager.defaultConfigLoaded, AddressOf defaultConfigLoaded

				' With no config only a message box appears; DataBase keeps the value from the
				' shared initializer, and ucDash is told the database is initialized either way.
				If Not IsNothing(config) AndAlso config.logDebug Then LogManager.logDebug("Config initialized.", True)

				If IsNothing(config) Then
					MessageBox.Show("Es konnte keine Konfiguration geladen werden.")
				Else
					DataBase = DataBaseManager.DataBase(RootNameSpace)
					If config.logDebug Then LogManager.logDebug("DataBase initialized.", True)
				End If
				ucDash.DataBaseInitialized(RootNameSpace)
			Catch ex As Exception
				LogManager.logFatalError(ex, "frmMain config and DataBaseInit")
			End Try

			' The user combo box lists every ACL user keyed by usersID and starts on the current
			' user, whose ID SetAppointments later reads.
			If Not IsNothing(ttsACL) Then
				rbCbUsers.ItemsSource = ttsACL.Users
				rbCbUsers.SelectedValuePath = "usersID"
				rbCbUsers.SelectedValue = ACLManager.getCurrentUser(RootNameSpace).usersID
			End If

			Dim bc As New BrushConverter
			bbColor = bc.ConvertFrom("#FFA5E194")

			' Changing IsExpanded raises the Expanded or Collapsed handlers below, which size
			' RightGrid and LayoutRoot.
			expAppointments.IsExpanded = False
			expCust.IsExpanded = True
			expSupp.IsExpanded = True

		Catch ex As Exception
			LogManager.logFatalError(ex, "frmMain New")
		End Try
	End Sub

	''' <summary>
	''' Lets DatabaseHadChanges queue a call to itself on the UI dispatcher.
	''' </summary>
	Public Delegate Sub DataBaseHadChangesDelegate()

	Private Sub CloseCommandHandler(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
		Me.Close()
	End Sub

	''' <summary>
	''' dbManager may raise this from a non-UI thread, so the icon change and the offline check are
	''' posted to the image's dispatcher and run there.
	''' </summary>
	Private Sub dataBaseOnline() Handles dbManager.allOnline
		Try
			imgOnlineStatus.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Normal, Sub()
																									Dim logo As BitmapImage = New BitmapImage()
																									logo.BeginInit()
																									logo.UriSource = New Uri("pack://application:,,,/TTS_Ribbon;component/Images/user-online-2.png")
																									logo.EndInit()
																									imgOnlineStatus.Source = logo
																									' Back online, changes kept offline can be written: their icon is offered.
																									DataBaseManager.CheckForOfflineData(RootNameSpace)
																									If DataBaseManager.offlineDataAvailable Then imgOfflineDataAvailable.Visibility = Windows.Visibility.Visible
																								End Sub)
		Catch ex As Exception
			LogManager.logError(ex, "Fehler beim setzen des Status. ", True)
		End Try
	End Sub

	''' <summary>
	''' Only an outage of the connection string in this application's config turns the icon red;
	''' other connection strings are ignored, and a missing config ends in the logged exception.
	''' </summary>
	Private Sub dataBaseOffline(ByVal connectionString As String) Handles dbManager.connectionStringOffline
		Try
			If connectionString = config.ConnectionString Then
				imgOnlineStatus.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Normal, Sub()
																										Dim logo As BitmapImage = New BitmapImage()
																										logo.BeginInit()
																										logo.UriSource = New Uri("pack://application:,,,/TTS_Ribbon;component/Images/user-offline-2-red.png")
																										logo.EndInit()
																										imgOnlineStatus.Source = logo
																									End Sub)
			End If
		Catch ex As Exception
			LogManager.logError(ex, "Fehler beim setzen des Status. ", True)
		End Try
	End Sub

	''' <summary>
	''' The icon is disabled while stored offline changes are written, then the check runs again, so
	''' the icon stays visible only while offline data remains.
	''' </summary>
	Private Sub imgOfflineData_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles imgOfflineDataAvailable.MouseLeftButtonDown
		imgOfflineDataAvailable.IsEnabled = False
		DataBaseManager.MakeOfflineChanges(RootNameSpace)
		imgOfflineDataAvailable.IsEnabled = True
		DataBaseManager.CheckForOfflineData(RootNameSpace)
		If DataBaseManager.offlineDataAvailable Then
			imgOfflineDataAvailable.Visibility = Windows.Visibility.Visible
		Else
			imgOfflineDataAvailable.Visibility = Windows.Visibility.Hidden
		End If
	End Sub

	Private Sub MainWindow_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
		Try
			If e.Key = Input.Key.F5 Then
				' F5 reloads the data of this application's namespace; other keys do nothing.
				DataBaseManager.RefreshData(RootNameSpace, Nothing, True)
			Else
				Select Case e.Key
					Case Input.Key.F5
					Case Else
				End Select
			End If
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	Private Sub RibbonWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		Try
			' The whole dataset becomes the DataContext, so XAML bindings can reach any table by
			' name.
			Me.DataContext = DataBase.dsData
			My.Application.MainWindow = Me

			custView = New DataView(DataBase.getTable("Customer"))
			' A sort is set only when the table has rows at load time.
			If custView.Count > 0 Then custView.Sort = "Name1 ASC"

			custEmpView = New DataView(DataBase.getTable("Customer_Employee"))

			suppView = New DataView(DataBase.getTable("Vendor"))
			If suppView.Count <> 0 Then suppView.Sort = "Name1 ASC"

			suppEmpView = New DataView(DataBase.getTable("Vendor_Employee"))

			dgCust.ItemsSource = custView
			' Index -1 clears any selection, so no customer or vendor row starts selected.
			dgCust.SelectedIndex = -1

			dgSupp.ItemsSource = suppView
			dgSupp.SelectedIndex = -1
			' Changes kept offline in an earlier session are offered through the status bar icon.
			DataBaseManager.CheckForOfflineData(RootNameSpace)
			If DataBaseManager.offlineDataAvailable Then imgOfflineDataAvailable.Visibility = Windows.Visibility.Visible

			' With telephony on, the call window opens at start and the shared UCCTI events feed
			' the caller info panel.
			If config.CTIAvailable Then
				Me.OpenCTIWindow()
				AddHandler UCCTI.retrievedCallerInfo, AddressOf fCTI_OnCallIncoming
				AddHandler UCCTI.UpdatedPhoneObject, AddressOf fCTI_OnCallEnd
			End If

			' Open tickets is the default ticket filter when the window loads.
			Me.rbbtnShowOpenTickets.IsChecked = True
			Me.SetAppointments()


			AddHandler DataBase.ChangedDataSet, AddressOf DatabaseHadChanges

		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Starts as a window that is never shown, so IsVisible is False and OpenCTIWindow creates the
	''' first real one.
	''' </summary>
	Private CTIWindow As New Window

	''' <summary>
	''' Builds a new tool window only when none is visible, so repeated calls never open a second
	''' one.
	''' </summary>
	Private Sub OpenCTIWindow()
		If Not CTIWindow.IsVisible Then
			CTIWindow = New Window
			Dim cti = New UCCTI
			Dim gadgetStyle As Style = Nothing

			CTIWindow.Title = "Telefonie"
			CTIWindow.WindowStyle = Windows.WindowStyle.ToolWindow

			AddHandler CTIWindow.Closed, AddressOf closeCTI

			' The gadget style is used only with desktop glass; otherwise Style stays Nothing and
			' the default look applies.
			If SystemParameters.IsGlassEnabled Then
				gadgetStyle = My.Application.Resources("GadgetStyle")
			End If

			CTIWindow.Style = gadgetStyle
			CTIWindow.Name = "toolWindow"
			CTIWindow.Height = 175
			CTIWindow.Width = 550
			CTIWindow.Content = cti
			CTIWindow.ShowInTaskbar = False
			' Places the window in the bottom-right corner of the primary screen's working area;
			' with 1920 x 1040 it gets Top 865 and Left 1370.
			CTIWindow.Top = Forms.Screen.PrimaryScreen.WorkingArea.Height - CTIWindow.Height
			CTIWindow.Left = Forms.Screen.PrimaryScreen.WorkingArea.Width - CTIWindow.Width
			CTIWindow.Topmost = True
			CTIWindow.Show()
		End If
	End Sub

	''' <summary>
	''' Runs when the call window closes, so UCCTI can shut down its side of the telephony.
	''' </summary>
	Private Sub closeCTI()
		UCCTI.CloseCTI()
	End Sub

	''' <summary>
	''' The parameter hides the shared RootNameSpace, so the comparison uses the entry assembly's
	''' namespace directly; defaults loaded for other namespaces show no message.
	''' </summary>
	Private Sub defaultConfigLoaded(ByVal RootNameSpace As String)
		If RootNameSpace = System.Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace Then MessageBox.Show("Standardkonfiguration wurde geladen. Bitte erzeugen Sie zuerst eine gültige Konfiguration")
	End Sub

	''' <summary>
	''' Raised by DataBase.ChangedDataSet, which may fire on another thread.
	''' </summary>
	Private Sub DatabaseHadChanges()
		Try
			' Off the UI thread, the method waits 100 ms and then calls itself synchronously on
			' the dispatcher, where CheckAccess is True; an interrupt during the wait or the call
			' is swallowed.
			If Not Me.Dispatcher.CheckAccess() Then
				Try
					System.Threading.Thread.Sleep(100)
					Me.Dispatcher.Invoke(New DataBaseHadChangesDelegate(AddressOf DatabaseHadChanges), Windows.Threading.DispatcherPriority.Normal)
				Catch exx As System.Threading.ThreadInterruptedException
				End Try
				Exit Sub
			End If
		Catch ex As Exception
			LogManager.logError(ex, "DatabaseHadChanges", True)
		End Try
	End Sub

	''' <summary>
	''' A fresh modal options dialog opens each time: with the current config, or through the
	''' default constructor when none was loaded.
	''' </summary>
	Private Sub menuBtnOptions_Click(sender As Object, e As RoutedEventArgs) Handles menuBtnOptions.Click
		Try
			If IsNothing(config) Then
				fOptions = New TroubleTicketOptions
			Else
				fOptions = New TroubleTicketOptions(config)
			End If
			fOptions.ShowDialog()
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	Private Sub menuBtnExit_Click(sender As Object, e As RoutedEventArgs) Handles menuBtnExit.Click
		Try
			My.Application.Shutdown()
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Both the ribbon button and its quick-access copy open an empty ticket window owned by this
	''' window, so it stays in front of the main window.
	''' </summary>
	Private Sub rbbtnNewTicket_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnNewTicket.Click, rbbtnQNewTicket.Click
		Try
			Dim t As New TicketWindow(0, 0)
			t.Owner = Me
			t.Show()
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' The activity form has no owner, unlike the ticket window.
	''' </summary>
	Private Sub rbbtnNewActivity_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnNewActivity.Click, rbbtnQNewActivity.Click
		Try
			Dim a As New ActivityForm(0, 0, Nothing, Nothing, 0)
			a.Show()
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Opens the call window again after it was closed; when it is already visible or telephony is
	''' off, nothing happens.
	''' </summary>
	Private Sub rbbtnNewCall_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnNewCall.Click, rbbtnQNewCall.Click
		Try
			If config.CTIAvailable AndAlso Not CTIWindow.IsVisible Then
				Me.OpenCTIWindow()
			End If
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
		e.Handled = True
	End Sub

	Private Sub imgCloseCallerInfo_Click(sender As Object, e As RoutedEventArgs) Handles imgCloseCallerInfo.MouseDown
		Try
			Me.CallerInfo.Visibility = Visibility.Hidden
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
		e.Handled = True
	End Sub

	''' <summary>
	''' Makes the six ticket filter buttons act like a radio group: every button is cleared, then
	''' the clicked one is checked again.
	''' </summary>
	Private Sub handleRbbtnFilterClicks(sender As Object, e As RoutedEventArgs)
		Try
			rbbtnShowAllTickets.IsChecked = False
			rbbtnShowOpenTickets.IsChecked = False
			rbbtnShowClosedTickets.IsChecked = False
			rbbtnShowUnAssignedTickets.IsChecked = False
			rbbtnShowBilledTickets.IsChecked = False
			rbbtnShowNotBilledTickets.IsChecked = False
			' sender is late-bound, so IsChecked and Name are looked up at run time; the button's
			' Name is the filter key that ucDash receives.
			sender.ischecked = True

			' The user filter applies only while the user combo box is enabled; otherwise Nothing
			' is passed and no user filter applies.
			If rbCbUsers.IsEnabled Then
				ucDash.setTicketFilter(sender.name, rbCbUsers.SelectedValue, False)
			Else
				ucDash.setTicketFilter(sender.name, Nothing, False)
			End If

			' The calendar is refilled for the selected user after every filter change.
			Me.SetAppointments()

		Catch ex As Exception
			LogManager.logError(ex, "Error applying main window Ticketfilter: ", True)
		End Try
		e.Handled = True
	End Sub

	''' <summary>
	''' Toggles the user filter and reapplies the current ticket filter at once through the
	''' drop-down handler.
	''' </summary>
	Private Sub handleRbTBtnEnableUser(sender As Object, e As RoutedEventArgs)
		Try
			rbCbUsers.IsEnabled = Not rbCbUsers.IsEnabled
			rbCbUsers_DropDownClosed(sender, e)
		Catch ex As Exception
			LogManager.logError(ex, "Error enabling/disabling main window userfilter. ", True)
		End Try
		e.Handled = True
	End Sub

	''' <summary>
	''' Reapplies the ticket filter with the selected user. The active filter is found again from
	''' the checked button, in the order below; with no button checked the key is an empty string.
	''' </summary>
	Private Sub rbCbUsers_DropDownClosed(sender As Object, e As EventArgs) Handles rbCbUsers.DropDownClosed
		Try
			Dim lastTicketFilter As String = ""
			If rbbtnShowUnAssignedTickets.IsChecked Then
				lastTicketFilter = "rbbtnShowUnAssignedTickets"
			ElseIf rbbtnShowClosedTickets.IsChecked Then
				lastTicketFilter = "rbbtnShowClosedTickets"
			ElseIf rbbtnShowOpenTickets.IsChecked Then
				lastTicketFilter = "rbbtnShowOpenTickets"
			ElseIf rbbtnShowAllTickets.IsChecked Then
				lastTicketFilter = "rbbtnShowAllTickets"
			ElseIf rbbtnShowBilledTickets.IsChecked Then
				lastTicketFilter = "rbbtnShowBilledTickets"
			ElseIf rbbtnShowNotBilledTickets.IsChecked Then
				lastTicketFilter = "rbbtnShowNotBilledTickets"
			End If

			If rbCbUsers.IsEnabled Then
				ucDash.setTicketFilter(lastTicketFilter, rbCbUsers.SelectedValue, True)
			Else
				ucDash.setTicketFilter(lastTicketFilter, Nothing, True)
			End If

			Me.SetAppointments()

		Catch ex As Exception
			LogManager.logError(ex, sender.ToString & vbNewLine, True)
		End Try
	End Sub

	''' <summary>
	''' When sender is Nothing or its click just unchecked it, ucDash gets the "Kein Filter"
	''' Activity filter and the ribbon label and icon go back to their defaults.
	''' </summary>
	Private Sub handleRbbtnActivityFilterClicks(sender As Object, e As RoutedEventArgs)
		Try
			If IsNothing(sender) OrElse sender.isChecked = False Then
				Dim activityFilter As New Filter
				activityFilter.Tag = "Activity"
				activityFilter.Label = "Kein Filter"
				activityFilter.Value = ""

				'Remove the current filter
				ucDash.setFilters(New List(Of Filter) From {activityFilter})
				FilterActivity.LargeImageSource = rbbtnShowOpenActivities.SmallImageSource
				FilterActivity.Label = "Filter Tätigkeit"
			End If
			' The three activity buttons act like a radio group; a non-null sender ends up checked
			' and its Name goes to ucDash in either case.
			rbbtnShowOpenActivities.IsChecked = False
			rbbtnShowInvoicedActivities.IsChecked = False
			rbbtnShowUnAssignedActivities.IsChecked = False
			If Not IsNothing(sender) Then
				sender.ischecked = True
				ucDash.setActivityFilter(sender.name)
			End If
		Catch ex As Exception
			LogManager.logError(ex, "Error applying main window Activity filter: ", True)
		End Try
	End Sub

	''' <summary>
	''' Opens the order form without blocking; the evaluation button below opens it as a modal
	''' dialog.
	''' </summary>
	Private Sub rbbtnAbrechnung_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnAbrechnung.Click
		Try
			Dim fOrder As New frmOrder
			fOrder.Show()
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString & vbNewLine, True)
		End Try
	End Sub

	Private Sub rbbtnAbrechnungAuswerten_Click(sender As Object, e As RoutedEventArgs) Handles rbbtnAbrechnungAuswerten.Click
		Dim fOrder As New frmOrder

		Try
			fOrder.ShowDialog()
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString & vbNewLine, True)
		End Try
	End Sub

#Region "Ausfahrbare Elemente"
	'CUSTOMER LIEFERANTEN
	Private Sub expCust_Expanded(sender As Object, e As RoutedEventArgs) Handles expCust.Expanded
		' Row 0 of RightGrid holds the customers and row 1 the vendors: with both open they share
		' the height 2:1, with only customers open row 0 fills it and row 1 shrinks to the
		' collapsed header.
		Try
			expCust.BorderBrush = bbColor
			If expSupp.IsExpanded Then
				RightGrid.RowDefinitions(0).Height = New GridLength(2, GridUnitType.Star)
				RightGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Star)
			Else
				RightGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star)
				RightGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)
			End If
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Customers collapsed: row 0 shrinks to its header, and row 1 takes the rest if vendors are
	''' open, otherwise it also shrinks.
	''' </summary>
	Private Sub expCust_Collapsed(sender As Object, e As RoutedEventArgs) Handles expCust.Collapsed
		Try
			expCust.BorderBrush = Brushes.Transparent
			If expSupp.IsExpanded Then
				RightGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
				RightGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Star)
			Else
				RightGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
				RightGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)
			End If
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Same sizing as in the customer handlers, seen from the vendor side, so the layout depends
	''' only on which of the two expanders is open.
	''' </summary>
	Private Sub expSupp_Expanded(sender As Object, e As RoutedEventArgs) Handles expSupp.Expanded
		Try
			expSupp.BorderBrush = bbColor
			If expCust.IsExpanded Then
				RightGrid.RowDefinitions(0).Height = New GridLength(2, GridUnitType.Star)
				RightGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Star)
			Else
				RightGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
				RightGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Star)
			End If
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	Private Sub expSupp_Collapsed(sender As Object, e As RoutedEventArgs) Handles expSupp.Collapsed
		Try
			expSupp.BorderBrush = Brushes.Transparent
			If expCust.IsExpanded Then
				RightGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star)
				RightGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)
			Else
				RightGrid.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
				RightGrid.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)
			End If
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	'Termine
	Private Sub expAppointments_Expanded(sender As Object, e As RoutedEventArgs) Handles expAppointments.Expanded
		' Replaces column 0 of LayoutRoot, so the appointments column gets a 2* share while
		' expanded.
		Try
			expAppointments.BorderBrush = bbColor
			Dim gcColumnDef As New ColumnDefinition
			gcColumnDef.Width = New GridLength(2, GridUnitType.Star)

			LayoutRoot.ColumnDefinitions(0) = gcColumnDef
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Collapsed, the appointments column is a fixed 45 pixels, enough for the collapsed expander.
	''' </summary>
	Private Sub expAppointments_Collapsed(sender As Object, e As RoutedEventArgs) Handles expAppointments.Collapsed
		Try

			expAppointments.BorderBrush = Brushes.Transparent
			Dim gcColumnDef As New ColumnDefinition
			gcColumnDef.Width = New GridLength(45, GridUnitType.Pixel)

			LayoutRoot.ColumnDefinitions(0) = gcColumnDef
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Refills the calendar when it moves to another month; a failure is logged only as a debug
	''' message.
	''' </summary>
	Private Sub DisplayMonthChanged(e As RBCalendar.MonthChangedEventArgs) Handles AptCalendar.DisplayMonthChanged
		Try
			SetAppointments()
		Catch ex As Exception
			LogManager.logDebug("DisplayMonthChanged", True)
		End Try
	End Sub

	''' <summary>
	''' Gives the calendar the selected user's appointments whose start time lies in the calendar's
	''' displayed month and year; appointments without a start time are left out.
	''' </summary>
	Private Sub SetAppointments()
		' CInt of an empty selection gives 0, which is passed to getUserObject as the user ID.
		AptCalendar.appointmentList = ACLManager.getUserObject(RootNameSpace, CInt(rbCbUsers.SelectedValue)).appointmentList.FindAll(Function(apt) apt.startTime.HasValue AndAlso apt.startTime.Value.Month = AptCalendar.DisplayStartDate.Month AndAlso apt.startTime.Value.Year = AptCalendar.DisplayStartDate.Year)
	End Sub
#End Region

#Region "Kunden"
	''' <summary>
	''' Puts the text in the search box and filters the customer grid; the ribbon and other code can
	''' call it to show a given customer.
	''' </summary>
	Sub SearchCustomer(SearchText As String)
		Try
			Me.txtCustSearch.Text = SearchText

			' Numeric text is an exact CustomerID match, and the contact view keeps its old
			' filter; other text matches company names and contact names.
			If IsNumeric(SearchText) Then
				Me.custView.RowFilter = String.Format("[CustomerID] = {0}", SearchText)
			Else
				' Apostrophes are doubled so the text stays one DataView string literal; "O'Neil"
				' becomes 'O''Neil' inside the like pattern.
				Me.custView.RowFilter = String.Format("Name1 like '*{0}*'", Replace(SearchText, "'", "''"))
				Me.custEmpView.RowFilter = String.Format("Name like '*{0}*' or SurName like '*{0}*'", Replace(SearchText, "'", "''"))
				If Me.custEmpView.Count > 0 Then
					' Each matching contact adds its company through column 1; two contacts of
					' companies 12 and 40 give "Name1 like '*x*' OR [CustomerID] = 12 OR
					' [CustomerID] = 40".
					For i As Integer = 0 To Me.custEmpView.Count - 1
						Me.custView.RowFilter &= " OR " & String.Format("[CustomerID] = {0}", Me.custEmpView(i)(1))
					Next
				End If
			End If

			Me.dgCust.SelectedIndex = -1
		Catch ex As Exception
			LogManager.logError(ex, "SearchCustomer", True)
		End Try
	End Sub

	''' <summary>
	''' Searches only on Return; an empty box removes the customer filter but leaves the contact
	''' view filter as it was.
	''' </summary>
	Private Sub txtCustSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtCustSearch.KeyDown
		Try
			If e.Key = Input.Key.Return Then
				If Me.txtCustSearch.Text.Length = 0 Then
					Me.custView.RowFilter = ""
				Else
					SearchCustomer(Me.txtCustSearch.Text)
				End If
			End If
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Clears the search text, the filter and the selection together, so the grid shows every
	''' customer again.
	''' </summary>
	Private Sub btnClearSearchKunde_Click(sender As Object, e As RoutedEventArgs) Handles btnClearSearchKunde.Click
		Try
			Me.txtCustSearch.Text = ""
			Me.custView.RowFilter = ""
			Me.dgCust.SelectedIndex = -1
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' The button's CommandParameter is dialled as text, and only when telephony is enabled; the
	''' other call buttons below work the same way.
	''' </summary>
	Private Sub btnCallCust_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim btn As Button = sender
			If config.CTIAvailable Then UCCTI.MakeCall(btn.CommandParameter.ToString)
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	Private Sub btnCallCustContact_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim btn As Button = sender
			If config.CTIAvailable Then UCCTI.MakeCall(btn.CommandParameter.ToString)
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Leaving the grid clears its selection.
	''' </summary>
	Private Sub dgCust_LostFocus(sender As Object, e As RoutedEventArgs) Handles dgCust.LostFocus
		Try
			dgCust.SelectedIndex = -1
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' The button's DataContext is its grid row, so the new ticket gets that row's CustomerID.
	''' </summary>
	Private Sub btnCreateCustTicket_Click(sender As Object, e As RoutedEventArgs)
		Dim custID As Integer = CType(sender.DataContext, DataRowView).Item("CustomerID")
		Dim newTicket As New TicketWindow(0, custID)

		Try
			newTicket.Owner = Me
			newTicket.Show()
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try

	End Sub
#End Region

#Region "Lieferanten"

	''' <summary>
	''' Same search as SearchCustomer but only by name: vendor names, plus each matching vendor
	''' contact's company taken from its ReferencedID column.
	''' </summary>
	Private Sub txtSuppSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSuppSearch.KeyDown
		Try
			If e.Key = Input.Key.Return Then
				If Me.txtSuppSearch.Text.Length = 0 Then
					Me.suppView.RowFilter = ""
				Else
					Me.suppView.RowFilter = String.Format("Name1 like '*{0}*'", Replace(Me.txtSuppSearch.Text, "'", "''"))
					Me.suppEmpView.RowFilter = String.Format("Name like '*{0}*' or SurName like '*{0}*'", Replace(Me.txtSuppSearch.Text, "'", "''"))
					If Me.suppEmpView.Count > 0 Then
						For i As Integer = 0 To Me.suppEmpView.Count - 1
							' One OR term is added per matching contact row, so the expression
							' grows with the number of matches.
							Me.suppView.RowFilter &= " OR " & String.Format("[VendorID] = {0}", Me.suppEmpView(i)("ReferencedID"))
						Next
					End If
					Me.dgSupp.SelectedIndex = -1
				End If
			End If
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Removes only the vendor filter; the vendor contact view keeps its last filter, which is
	''' reset by the next search.
	''' </summary>
	Private Sub btnClearSearchLieferant_Click(sender As Object, e As RoutedEventArgs) Handles btnClearSearchLieferant.Click
		Try
			Me.txtSuppSearch.Text = ""
			Me.suppView.RowFilter = ""
			Me.dgSupp.SelectedIndex = -1
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	Private Sub btnCallSupp_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim btn As Button = sender
			If config.CTIAvailable Then UCCTI.MakeCall(btn.CommandParameter.ToString)
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	Private Sub btnCallSuppContact_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim btn As Button = sender
			If config.CTIAvailable Then UCCTI.MakeCall(btn.CommandParameter.ToString)
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

	''' <summary>
	''' Leaving the grid clears its selection, as for customers.
	''' </summary>
	Private Sub dgSupp_LostFocus(sender As Object, e As RoutedEventArgs) Handles dgSupp.LostFocus
		Try
			dgSupp.SelectedIndex = -1
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub

#End Region

#Region "CTI"
	''' <summary>
	''' Fills the caller info panel from the object the call is linked to: a contact of a customer,
	''' of a vendor or of no company, or a customer or vendor directly.
	''' </summary>
	Private Sub fCTI_OnCallIncoming(ByVal strCallerInfo As UCCTI.CallInformation, ByVal phoneCallObj As PhoneCall)
		Try
			' Calls without a linked object leave the panel untouched.
			If config.CTIAvailable AndAlso Not IsNothing(phoneCallObj) AndAlso Not IsNothing(phoneCallObj.referencedObject) Then
				Dim contactObj = TryCast(phoneCallObj.referencedObject, Contact)
				' ciNr's Tag holds the caller's customer ID; a vendor or a contact without customer has none.
				Me.ciNr.Tag = 0

				' For a contact, its parent decides the company line: customer, vendor, or none,
				' with the contact's own address.
				If Not IsNothing(contactObj) Then
					Dim custObj As Customer = TryCast(contactObj.referencedObject, Customer)
					Dim suppObj As Vendor = TryCast(contactObj.referencedObject, Vendor)

					' Only the customer branches set ciNr's Tag, which ciNr_Click needs to create
					' a ticket.
					If Not IsNothing(custObj) Then
						Me.ciFirma.Text = String.Format("{0} {1}", custObj.name1, custObj.name2)
						Me.ciName.Text = String.Format("{0} {1} {2}", contactObj.title, contactObj.name, contactObj.surName)
						If Not IsNothing(custObj.address) Then
							Me.ciStrasse.Text = custObj.address.street
							Me.ciOrt.Text = String.Format("{0} {1}", custObj.address.postcode, custObj.address.location)
						End If
						Me.ciNr.Content = custObj.customerID
						Me.ciNr.Tag = custObj.customerID
						Me.CallerInfo.Visibility = Windows.Visibility.Visible
					ElseIf Not IsNothing(suppObj) Then
						Me.ciFirma.Text = String.Format("{0} {1}", suppObj.name1, suppObj.name2)
						Me.ciName.Text = String.Format("{0} {1} {2}", contactObj.title, contactObj.name, contactObj.surName)
						If Not IsNothing(suppObj.address) Then
							Me.ciStrasse.Text = suppObj.address.street
							Me.ciOrt.Text = String.Format("{0} {1}", suppObj.address.postcode, suppObj.address.location)
						End If
						Me.ciNr.Content = suppObj.vendorID
						Me.CallerInfo.Visibility = Windows.Visibility.Visible
					Else
						Me.ciFirma.Text = ""
						Me.ciName.Text = String.Format("{0} {1} {2}", contactObj.title, contactObj.name, contactObj.surName)
						If Not IsNothing(contactObj.address) Then
							Me.ciStrasse.Text = contactObj.address.street
							Me.ciOrt.Text = String.Format("{0} {1}", contactObj.address.postcode, contactObj.address.location)
						End If
						Me.ciNr.Content = contactObj.contactID
						Me.CallerInfo.Visibility = Windows.Visibility.Visible
					End If
				Else
					' A call linked directly to a company has no contact, so the name line is
					' emptied.
					Dim custObj As Customer = TryCast(phoneCallObj.referencedObject, Customer)

					If Not IsNothing(custObj) Then
						Me.ciFirma.Text = String.Format("{0} {1}", custObj.name1, custObj.name2)
						Me.ciName.Text = ""
						If Not IsNothing(custObj.address) Then
							Me.ciStrasse.Text = custObj.address.street
							Me.ciOrt.Text = String.Format("{0} {1}", custObj.address.postcode, custObj.address.location)
						End If
						Me.ciNr.Content = custObj.customerID
						Me.ciNr.Tag = custObj.customerID
						Me.CallerInfo.Visibility = Windows.Visibility.Visible
					Else
						Dim suppObj As Vendor = TryCast(phoneCallObj.referencedObject, Vendor)

						If Not IsNothing(suppObj) Then
							Me.ciFirma.Text = String.Format("{0} {1}", suppObj.name1, suppObj.name2)
							Me.ciName.Text = ""
							If Not IsNothing(suppObj.address) Then
								Me.ciStrasse.Text = suppObj.address.street
								Me.ciOrt.Text = String.Format("{0} {1}", suppObj.address.postcode, suppObj.address.location)
							End If
							Me.ciNr.Content = suppObj.vendorID
							Me.CallerInfo.Visibility = Windows.Visibility.Visible
						End If
					End If
				End If
			End If
		Catch ex As Exception
			LogManager.logError(ex, "fCTI_OnCallIncoming", True)
		End Try
	End Sub

	''' <summary>
	''' Hides the panel once UCCTI reports that the call connection has closed.
	''' </summary>
	Private Sub fCTI_OnCallEnd(ByVal phoneCallObj As PhoneCall, ByVal connectionIsOpen As Boolean)
		Try
			If config.CTIAvailable And Not connectionIsOpen Then
				Me.CallerInfo.Visibility = Windows.Visibility.Hidden
			End If
		Catch ex As Exception
			LogManager.logError(ex, "fCTI_OnCallEnd", True)
		End Try
	End Sub

	''' <summary>
	''' Opens an activity for calls linked to a contact, backdated to when the call began.
	''' </summary>
	Private Sub fCTI_OnCallMinimumTimeExceeded(sender As Object, e As Timers.ElapsedEventArgs)
		Try
			If config.CTIAvailable AndAlso Not IsNothing(UCCTI.currentPhoneCallObj) AndAlso Not IsNothing(UCCTI.currentPhoneCallObj.referencedObject) AndAlso TypeOf UCCTI.currentPhoneCallObj.referencedObject Is Contact Then
				' Start time is now minus CTITimer milliseconds; with CTITimer 30000 the activity
				' starts 30 seconds ago.
				Dim newActivity As New ActivityForm(0, 0, Now - New TimeSpan(0, 0, 0, 0, config.CTITimer), UCCTI.currentPhoneCallObj.referencedObject, 0)
				newActivity.Show()
			End If
		Catch ex As Exception
			LogManager.logError(ex, "fCTI_OnCallMinimumTimeExceeded", True)
		End Try
	End Sub

	Private Sub ciNr_Click(sender As Object, e As RoutedEventArgs) Handles ciNr.Click
		' A result of 0 means no open ticket exists for the caller's customer (ciNr's Tag), and a
		' call ticket due in one hour is created; a caller without customer gets no ticket.
		Dim customerID As Integer = CInt(ciNr.Tag)
		Dim ticketID As Integer = If(customerID = 0, 0, DataBase.GetOpenTickets(customerID))

		Try
			If ticketID = 0 AndAlso customerID <> 0 Then
				' Clone copies the Ticket table's schema without its rows, so the temporary table
				' holds just the one new row.
				Dim tmpTable As DataTable = DataBase.getTable("Ticket").Clone
				Dim newRow As DataRow = tmpTable.NewRow

				tmpTable.Rows.Add(newRow)
				newRow("CustomerOfCompany") = 50000
				newRow("CustomerID") = customerID
				newRow("Description") = "Anrufticket " & ciFirma.Text
				newRow("DueTo") = DateTime.Now.AddHours(1)
				' The state comes from getStateID for the Ticket table with True.
				newRow("StateID") = DataBase.getStateID("Ticket", True)

				tmpTable.Rows(0).AcceptChanges()
				' WriteTable's return value becomes the ticket ID the activity below is linked to.
				ticketID = DataBase.WriteTable(tmpTable, "dbo.Ticket")
			End If

			' Backdated by CTITimer milliseconds like the timer-based activity; with no customer,
			' ticket and customer IDs are 0.
			Dim newActivity As New ActivityForm(0, ticketID, Now - New TimeSpan(0, 0, 0, 0, config.CTITimer), Nothing, customerID)
			newActivity.Show()
		Catch ex As Exception
			LogManager.logError(ex, sender.ToString, True)
		End Try
	End Sub
#End Region

	''' <summary>
	''' Maps each table name in a tab's Tag to the ribbon tabs carrying it; with setInvisible each
	''' tagged tab is also collapsed.
	''' </summary>
	Private Function getRibbonTabs(Optional setInvisible As Boolean = False) As Dictionary(Of String, List(Of RibbonTab))
		Dim result As New Dictionary(Of String, List(Of RibbonTab))

		For Each tab As RibbonTab In Ribbon.Items
			If Not String.IsNullOrEmpty(tab.Tag) Then
				Dim tagStr As String = DirectCast(tab.Tag, String)
				' A tag "Ticket,Activity" lists the tab under both keys; pieces are used exactly
				' as split, so a space after a comma stays in the key.
				If tagStr.Contains(",") Then
					For Each TableName As String In tagStr.Split(",").ToList
						If result.ContainsKey(TableName) Then
							result.Item(TableName).Add(tab)
						Else
							result.Add(TableName, New List(Of RibbonTab) From {tab})
						End If
					Next
				Else
					If result.ContainsKey(tagStr) Then
						result.Item(tagStr).Add(tab)
					Else
						result.Add(tagStr, New List(Of RibbonTab) From {tab})
					End If
				End If
				' Untagged tabs are skipped completely and keep their visibility.
				If setInvisible Then tab.Visibility = Visibility.Collapsed
			End If
		Next

		getRibbonTabs = result
	End Function

	''' <summary>
	''' Compares table names case-insensitively, does not change visibility, and returns Nothing
	''' when no tab carries the name.
	''' </summary>
	Public Function getMyRibbonTabs(TableName As String) As List(Of RibbonTab)
		getMyRibbonTabs = Nothing
		For Each kvP In getRibbonTabs()
			If kvP.Key.ToUpper = TableName.ToUpper Then Return kvP.Value
		Next
	End Function

End Class
