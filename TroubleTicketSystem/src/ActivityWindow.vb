' Edits one activity, kept in row 0 of TaetigkeitTable, together with its article rows in
' articleTable, and writes both through the shared TroubleTicketDB object. Change handlers copy
' control values into row 0: the start and end pickers, the customer number, and the ticket or
' customer picked in the popups. Edited article cells are checked and their state is recorded in
' cellDictionary, and saving checks that record before it writes anything. Saving either updates
' the existing activity and applies each article row's pending change one by one, or inserts a new
' activity and writes all articles with the returned ID. Status messages go into the status bar
' and are cleared by a timer.
Imports RBControl
Imports RBControl.DBs
Imports System.Windows.Input
Imports RBControl.Configs
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media


Public Class ActivityWindow

    ''' <summary>
    ''' Shared by all instances and fetched once, keyed by the root namespace of
    ''' TroubleTicketConfig.
    ''' </summary>
    Public Shared config As TroubleTicketConfig = ConfigManager.getConfig(TroubleTicketConfig.RootNameSpace)
    Public Shared DataBase As TroubleTicketDB = DataBaseManager.DataBase(TroubleTicketConfig.RootNameSpace)

    'Variables
    Dim dtCall As Date
    ''' <summary>
    ''' Zero means the activity has not been written yet. Save uses it to choose between insert and
    ''' update, ContentRendered uses it to preselect the default article, and delete does nothing
    ''' while it is zero.
    ''' </summary>
    Dim MyID As Integer
    ''' <summary>
    ''' Set when a ticket is picked in the popup, and read by the open-ticket button.
    ''' </summary>
    Dim TicketID As Integer
    ''' <summary>
    ''' Holds the activity in row 0, and most handlers index Rows(0) directly, so the table needs a
    ''' row before they run.
    ''' </summary>
    Dim TaetigkeitTable As DataTable
    ''' <summary>
    ''' Rebuilt each time the ticket popup is opened. txtFilterTickets_TextChanged changes its
    ''' CustomFilter, so the popup has to have been opened once before that handler runs.
    ''' </summary>
    Dim DGView As BindingListCollectionView
    Dim DGViewCust As DataView
    Dim DGV As DataRowView
    Private WithEvents tmeActivate As System.Windows.Forms.Timer
    Private WithEvents tmeClearStatus As System.Windows.Forms.Timer
    Private WithEvents userControlSearch As ucSearch
    ''' <summary>
    ''' Pending row states (Added, Modified, Deleted) decide what a save of an existing activity
    ''' writes for each article.
    ''' </summary>
    Private WithEvents articleTable As DataTable
    Private fticket As TicketWindow
    Private _bAuto As Boolean
    ''' <summary>
    ''' Maps an edited Quantity or AdditionalInfo cell to whether it held text. Entries are
    ''' overwritten but never removed, and a single False blocks saving.
    ''' </summary>
    Private cellDictionary As Dictionary(Of DataGridCell, Boolean)
    Shared Log As Logger = Logger.LogWriter

    ''' <summary>
    ''' Selects the colour and the display time used by setStatusMessage.
    ''' </summary>
    Private Enum StatusType As Integer
        ErrorMessage = 0
        InformationMessage = 1
        SuccessMessage = 2
    End Enum

    ''' <summary>
    ''' Type is upper-cased, so "checks" and "CHECKS" both select the CheckID branch. Any other type
    ''' leaves row 0 unchanged but still shows the device-book label and text box.
    ''' </summary>
    Public Sub setDeviceBookReference(Type As String, Reference As Integer)
        'Referenz einstellen
        txtDeviceBook.Visibility = Windows.Visibility.Visible
        lblDeviceBook.Visibility = Windows.Visibility.Visible
        Select Case Type.ToUpper
            Case "REPAIRORDER"
                ' The reference goes into row 0 first, and the text box is then bound to that
                ' column with PropertyChanged, so typing writes back at once.
                TaetigkeitTable.Rows(0).Item("RepairOrderID") = Reference
                lblDeviceBook.Content = "Reparaturnummer"
                Dim b As New Binding("RepairOrderID")
                ' FallbackValue is shown when the binding path cannot be resolved.
                b.FallbackValue = "0"
                b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                txtDeviceBook.SetBinding(TextBox.TextProperty, b)
                ' Text is assigned directly here as well, while the check branch relies on the
                ' binding alone.
                txtDeviceBook.Text = Reference

            Case "CHECKS"
                TaetigkeitTable.Rows(0).Item("CheckID") = Reference
                lblDeviceBook.Content = "Prüfnummer"
                Dim b As New Binding("CheckID")
                b.FallbackValue = "0"
                b.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                txtDeviceBook.SetBinding(TextBox.TextProperty, b)
        End Select
    End Sub

    Private Sub frmTaetigkeit_Loaded(sender As Object, e As Windows.RoutedEventArgs)
        ' Position and size come from the shared config object when the window loads.
        Me.Top = config.frmTaetigkeitPosition.Y
        Me.Left = config.frmTaetigkeitPosition.X
        Me.Width = config.frmTaetigkeitSize.Width
        Me.Height = config.frmTaetigkeitSize.Height
    End Sub

    Private Sub frmTaetigkeit_ContentRendered(sender As Object, e As EventArgs)
        'set calltime
        If dtCall <> Date.MinValue Then
            dateTmePckStartTime.Value = dtCall
            dateTmePckEndTime.Value = Date.Now
        End If

        'Grundeinstellungen...
        If MyID = 0 Then
            ' Only a new activity gets the default billing article preselected.
            cboArtikel.SelectedValue = config.DefaultBillingArticleID
        End If

        'Focus...
        txtDescription.Focus()

    End Sub

    Private Sub frmTaetigkeit_KeyDown(sender As Object, e As KeyEventArgs)
        ' Keyboard.Modifiers must equal Control exactly, so Ctrl+Shift+S does not save, and the
        ' Save button must be enabled.
        If Keyboard.Modifiers = ModifierKeys.Control And e.Key = Key.S AndAlso rbbtnSave.IsEnabled Then
            rbbtnSave_Click(Me, e)
        End If
    End Sub

    Private Sub ApplicationCloseExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub CloseCommandHandler(sender As Object, e As System.ConsoleCancelEventArgs)
        If MsgBox("Sind Sie sicher?") <> True Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Brings the window to the front once, then drops Topmost, so the window stays on top only
    ''' until the first tick.
    ''' </summary>
    Private Sub tmeActivate_Tick(sender As Object, e As System.EventArgs) Handles tmeActivate.Tick
        Me.Activate()
        Me.Topmost = False

        tmeActivate.Stop()
        tmeActivate.Enabled = False
    End Sub

    Private Sub tmeClearStatus_Tick(sender As Object, e As System.EventArgs) Handles tmeClearStatus.Tick
        ' Removes every status item, not only the one whose message started the timer.
        StatusBar.Items.Clear()
        tmeClearStatus.Stop()
    End Sub

    ''' <summary>
    ''' Wraps the text in a coloured TextBlock and appends it to the status bar. Errors stay for
    ''' 6000 ms; information and success messages stay for 2000 ms and are trimmed with an ellipsis.
    ''' </summary>
    Private Sub setStatusMessage(ByVal Statusmessage As String, ByVal statType As StatusType)
        Dim tb As TextBlock = New TextBlock

        Select Case statType
            Case StatusType.ErrorMessage
                tb.Text = Statusmessage
                tb.Foreground = System.Windows.Media.Brushes.Red
                StatusBar.Items.Add(tb)
                tmeClearStatus.Interval = 6000
                tmeClearStatus.Start()
            Case StatusType.InformationMessage
                tb.Text = Statusmessage
                tb.TextTrimming = TextTrimming.WordEllipsis
                tb.Foreground = System.Windows.Media.Brushes.Blue
                StatusBar.Items.Add(tb)
                tmeClearStatus.Interval = 2000
                tmeClearStatus.Start()
            Case StatusType.SuccessMessage
                tb.Text = Statusmessage
                tb.TextTrimming = TextTrimming.WordEllipsis
                tb.Foreground = System.Windows.Media.Brushes.Green
                StatusBar.Items.Add(tb)
                tmeClearStatus.Interval = 2000
                tmeClearStatus.Start()
        End Select
    End Sub

    ''' <summary>
    ''' Order: ask about the running stopwatch, check the recorded cells, compute NetTime and
    ''' CustomerID, apply the 24-hour check, then insert or update.
    ''' </summary>
    Private Sub rbbtnSave_Click(sender As Object, e As Windows.RoutedEventArgs) Handles rbbtnSave.Click

        Try
            ' Answering No leaves the stopwatch running, and the save still goes on.
            If Me.tTimer.IsEnabled AndAlso MessageBox.Show("Die Stoppuhr läuft noch. Soll diese beendet werden?", "Stoppuhr", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Me.tTimer.Stop()
            End If

            ' One invalid cell stops the save before anything is written.
            For Each itm As KeyValuePair(Of DataGridCell, Boolean) In cellDictionary
                If Not itm.Value Then
                    setStatusMessage("Die Artikel enthalten Fehler. Speichern kann nicht durchgeführt werden. ", StatusType.ErrorMessage)
                    Log.logError("Die Artikel enthalten Fehler. Speichern kann nicht durchgeführt werden.", True)
                    Exit Sub
                End If
            Next

            Dim startTime As Date
            Dim endTime As Date
            startTime = TaetigkeitTable.Rows(0).Item("StartTime")
            endTime = TaetigkeitTable.Rows(0).Item("EndTime")

            ' Clone copies only the schema. The copy serves as a one-row buffer for each article
            ' write.
            Dim articleTable_tmp As DataTable = articleTable.Clone
            startTime.AddMilliseconds(-startTime.Millisecond)
            endTime.AddMilliseconds(-endTime.Millisecond)

            ' NetTime is end minus start with the leftover milliseconds removed. Example:
            ' 10:00:00.300 to 10:05:10.800 gives 00:05:10.500, minus 500 ms, so 00:05:10.
            TaetigkeitTable.Rows(0).Item("NetTime") = (endTime - startTime).Subtract(New TimeSpan(0, 0, 0, 0, (endTime - startTime).Milliseconds))
            ' A blank customer number is stored as 0.
            TaetigkeitTable.Rows(0).Item("CustomerID") = IIf(txtCustomerNo.Text.Trim = "", 0, txtCustomerNo.Text)
            ' DateDiff counts the minute boundaries crossed. Example: 08:00 to 07:59 the next day
            ' gives 1439 and is saved; 08:00 to 08:00 the next day gives 1440 and is refused.
            If DateDiff(DateInterval.Minute, startTime, endTime) < (60D * 24D) Then 'Um als Fehler angesehen zu werden, dürfen die Tätigkeiten keinen Tag überschreiten
                If MyID <> 0 Then
                    ' Articles are written only after the activity update succeeds.
                    If DataBase.UpdateTable(TaetigkeitTable, "dbo.Activity") Then
                        For Each TaetigkeitArticle As DataRow In articleTable.Rows
                            If TaetigkeitArticle.RowState = DataRowState.Added Then
                                'Insert
                                TaetigkeitArticle.Item("ActivityID") = MyID

                                articleTable_tmp.Rows.Clear()
                                ' ImportRow keeps the row state, so the buffer row carries the
                                ' same Added state into the write.
                                articleTable_tmp.ImportRow(TaetigkeitArticle)

                                ' The third argument is False only when this row is the table's
                                ' last row.
                                If articleTable.Rows.IndexOf(TaetigkeitArticle) = articleTable.Rows.Count - 1 Then
                                    DataBase.writeTableHoldConn(articleTable_tmp, "dbo.ActivityArticle", False, Nothing)
                                Else
                                    DataBase.writeTableHoldConn(articleTable_tmp, "dbo.ActivityArticle", True, Nothing)
                                End If
                                ' The written row (with its new key) replaces the pending one.
                                TaetigkeitArticle.ItemArray = articleTable_tmp.Rows(0).ItemArray

                            ElseIf TaetigkeitArticle.RowState = DataRowState.Modified Then
                                'Update
                                articleTable_tmp.Rows.Clear()
                                articleTable_tmp.ImportRow(TaetigkeitArticle)

                                ' Same buffer pattern: the single imported row keeps its Modified
                                ' state.
                                DataBase.UpdateTable(articleTable_tmp, "dbo.ActivityArticle")
                            ElseIf TaetigkeitArticle.RowState = DataRowState.Deleted Then
                                'Delete
                                articleTable_tmp.Rows.Clear()
                                articleTable_tmp.ImportRow(TaetigkeitArticle)

                                ' A Deleted row is imported with its Deleted state, so DeleteTable
                                ' sees only that row.
                                DataBase.DeleteTable(articleTable_tmp, "dbo.ActivityArticle")

                            End If
                        Next
                        ' Written rows are no longer pending, so the next save does not write them again.
                        articleTable.AcceptChanges()
                        setStatusMessage("Die Tätigkeit wurde abgespeichert.", StatusType.SuccessMessage)
                    Else
                        setStatusMessage("Die Tätigkeit konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                        Log.logError("Could not save Activity " & MyID, True)
                    End If
                Else
                    ' WriteTable returns the new activity ID. A result of 0 leaves MyID at 0, so
                    ' the next save tries the insert again.
                    MyID = DataBase.WriteTable(TaetigkeitTable, "dbo.Activity")

                    If MyID <> 0 Then
                        ' The articles added before the first save are all new: they are written
                        ' with the new ID.
                        For Each TaetigkeitArticle As DataRow In articleTable.Rows
                            TaetigkeitArticle.Item("ActivityID") = MyID
                        Next
                        ' All articles go out in a single call, and the call is skipped when there
                        ' are none.
                        If articleTable.Rows.Count > 0 Then DataBase.WriteTable(articleTable, "dbo.ActivityArticle")
                        articleTable.AcceptChanges()
                        setStatusMessage("Neue Tätigkeit angelegt.", StatusType.SuccessMessage)
                    Else
                        Dim tb As TextBlock = New TextBlock
                        setStatusMessage("Die Tätigkeit konnte nicht abgespeichert werden.", StatusType.ErrorMessage)
                    End If
                End If
            Else
                Dim tb As TextBlock = New TextBlock

                Log.logError("Could not Save Activity: Die Arbeitszeit darf 24 Stunden nicht überschreiten.", True)
                setStatusMessage("Die Tätigkeit konnte nicht abgespeichert werden. Die Arbeitszeit darf 24 Stunden nicht überschreiten.", StatusType.ErrorMessage)
            End If

        Catch ex As Exception
            ' Passing True reads file and line data, and GetFileLineNumber yields 0 when none is
            ' available.
            Dim st As StackTrace = New StackTrace(ex, True)
            MessageBox.Show(ex.Message & vbCrLf & "Line: " & st.GetFrame(0).GetFileLineNumber().ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes only an activity that has been saved, and closes the window only when DeleteTable
    ''' reports success.
    ''' </summary>
    Private Sub rbbtnDel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles rbbtnDel.Click
        If MessageBox.Show("Möchten Sie diese Tätigkeit wirklich löschen?", "Trouble Ticket System", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            If MyID <> 0 Then
                If DataBase.DeleteTable(TaetigkeitTable, "dbo.Activity") Then
                    Me.Close()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each click toggles the popup and rebuilds the view. A non-empty filter text replaces the
    ''' customer and state filter entirely: numeric text matches TicketID, other text matches
    ''' Description or Details with single quotes doubled.
    ''' </summary>
    Private Sub rbbtnAssignTicket_Click(sender As Object, e As Windows.RoutedEventArgs) Handles rbbtnAssignTicket.Click
        'Listing Grid and open it... Then Assign 
        Try
            popup_Ticket.IsOpen = Not popup_Ticket.IsOpen

            DGView = New BindingListCollectionView(New DataView(DataBase.dsData.Tables("Ticket"), "", "", DataViewRowState.CurrentRows))
            DGView.CustomFilter = "StateID <> 2"

            If Not IsDBNull(TaetigkeitTable.Rows(0).Item("CustomerID")) Then
                ' DBNull is checked first because comparing it with 0 would throw.
                If TaetigkeitTable.Rows(0).Item("CustomerID") <> 0 Then
                    DGView.CustomFilter = "CustomerID = " & TaetigkeitTable.Rows(0).Item("CustomerID") & " AND StateID <> 2"
                End If
            End If

            If txtFilterTickets.Text <> "" Then
                If IsNumeric(txtFilterTickets.Text) Then
                    DGView.CustomFilter = "TicketID = " & txtFilterTickets.Text
                Else
                    DGView.CustomFilter = "Description LIKE '*" & txtFilterTickets.Text.Replace("'", "''") & "*' or Details LIKE '*" & txtFilterTickets.Text.Replace("'", "''") & "*'"
                End If
            End If

            DataGridTickets.ItemsSource = DGView

            If DGView.Count > 0 Then

                ' Grid columns are addressed by the column's position in the Ticket table, which
                ' only works while the grid generates its columns in table order.
                For Each col As DataGridColumn In DataGridTickets.Columns
                    col.Visibility = Visibility.Hidden
                Next

                DataGridTickets.Columns(DataBase.dsData.Tables("Ticket").Columns.IndexOf("TicketID")).Visibility = Visibility.Visible
                DataGridTickets.Columns(DataBase.dsData.Tables("Ticket").Columns.IndexOf("CustomerID")).Visibility = Visibility.Visible
                DataGridTickets.Columns(DataBase.dsData.Tables("Ticket").Columns.IndexOf("CustomerID")).Header = "KundenNr"
                DataGridTickets.Columns(DataBase.dsData.Tables("Ticket").Columns.IndexOf("Description")).Visibility = Visibility.Visible
                DataGridTickets.Columns(DataBase.dsData.Tables("Ticket").Columns.IndexOf("Description")).Header = "Kopftext"
            Else
                ' No matching ticket closes the popup and offers to create one for the customer.
                popup_Ticket.IsOpen = False
                If (MessageBox.Show("Es existiert kein offenes Ticket für diesen Kunden." & vbCrLf & "Möchten Sie ein Ticket anlegen lassen?", "Kein offenes Ticket", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes) Then

                    If Not IsDBNull(TaetigkeitTable.Rows(0).Item("CustomerID")) Then
                        'Erstellen eines neuen Tickets
                        Dim tTickets As DataTable = DataBase.dsData.Tables("Ticket").Clone
                        Dim trNewTicket As DataRow = tTickets.NewRow
                        ' The new ticket is built in a schema clone of the Ticket table, so the
                        ' shared dataset is not touched.
                        tTickets.Rows.Add(trNewTicket)

                        trNewTicket.Item("CustomerOfCompany") = 50000
                        trNewTicket.Item("CustomerID") = TaetigkeitTable.Rows(0).Item("CustomerID")
                        trNewTicket.Item("Description") = TaetigkeitTable.Rows(0).Item("Description")
                        trNewTicket.Item("DueTo") = Date.Now.AddHours(1)
                        trNewTicket.Item("Closed") = False
                        tTickets.Rows(0).AcceptChanges()

                        ' Whatever WriteTable returns becomes the activity's TicketID in row 0.
                        TaetigkeitTable.Rows(0).Item("TicketID") = DataBase.WriteTable(tTickets, "dbo.Ticket")
                    Else
                        MessageBox.Show("Bitte geben ergänzen Sie die Kundennummer, damit ein Ticket angelegt werden kann.", "Kundennummer fehlt", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox("Fehler bei:" & vbCrLf & vbCrLf & ex.TargetSite.ToString & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub rbbtnOpenTicket_Click(sender As Object, e As Windows.RoutedEventArgs) Handles rbbtnOpenTicket.Click
        ' Each click opens a new ticket window for the current TicketID.
        fticket = New TicketWindow(TicketID, 0)
        fticket.Show()
        fticket.Topmost = True
    End Sub

    ''' <summary>
    ''' Same filter rules as opening the popup, but clearing the text removes every filter,
    ''' including the customer and state filter.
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

    Private Sub DataGridTickets_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles DataGridTickets.MouseDoubleClick
        'übertragen der Referenz auf das Tickets, die  zugewiesen werden soll
        If Not IsNothing(DataGridTickets.SelectedCells) AndAlso DataGridTickets.SelectedIndex >= 0 Then
            ' Items holds DataRowView objects because ItemsSource is the
            ' BindingListCollectionView.
            DGV = DataGridTickets.Items.Item(DataGridTickets.SelectedIndex)

            If MessageBox.Show("Wollen Sie diese Tätigkeit einem anderen Ticket zuordnen? Die Änderungen werden erst übernommen, wenn Sie die Tätigkeit abspeichern.", "Zuordnung ändern?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' The new ticket reference lives only in row 0 until the activity is saved, and
                ' Save is enabled so it can be.
                TaetigkeitTable.Rows(0).Item("TicketID") = DGV.Row.Item("TicketID")
                Me.TicketID = DGV.Row.Item("TicketID")
                rbbtnOpenTicket.IsEnabled = True
                rbbtnSave.IsEnabled = True
            End If
            popup_Ticket.IsOpen = False
        End If
    End Sub

    Private Sub dateTmePckStartTime_ValueChanged(sender As Object, e As Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles dateTmePckStartTime.ValueChanged
        ' Row 0 is updated only when it exists, because these handlers can fire while the pickers
        ' are still being set up.
        If TaetigkeitTable.Rows.Count > 0 Then
            TaetigkeitTable.Rows(0).Item("StartTime") = dateTmePckStartTime.Value
        End If
    End Sub

    Private Sub dateTmePckEndTime_ValueChanged(sender As Object, e As Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles dateTmePckEndTime.ValueChanged
        If TaetigkeitTable.Rows.Count > 0 Then
            TaetigkeitTable.Rows(0).Item("EndTime") = dateTmePckEndTime.Value
        End If
    End Sub

    Private Sub txtCustomerNo_TextChanged(sender As Object, e As Windows.Controls.TextChangedEventArgs) Handles txtCustomerNo.TextChanged
        ' Only text that parses as an integer is used in the Select expression. When no customer
        ' matches, CustomerID keeps its earlier value.
        If txtCustomerNo.Text <> "" And Integer.TryParse(txtCustomerNo.Text, Nothing) Then
            ' Only a whole number goes unquoted into the Select expression.
            Dim rows() As DataRow = DataBase.dsData.Tables("Kunden").Select("[Kunden-Nr] = " & txtCustomerNo.Text)

            If rows.Count > 0 Then
                Dim tbCustomerName As New TextBlock
                tbCustomerName.TextTrimming = TextTrimming.CharacterEllipsis
                tbCustomerName.Text = rows(0).Item("Name1")

                TaetigkeitTable.Rows(0).Item("CustomerID") = rows(0).Item("Kunden-Nr")
            End If
        End If

    End Sub

    Private Sub btnCustomerNo_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCustomerNo.Click
        ' Toggles the customer popup and rebuilds its view from the current filter text: numeric
        ' text matches the customer number, other text matches Name1 or Name2.
        popup_C.IsOpen = Not popup_C.IsOpen

        DGViewCust = New DataView(DataBase.dsData.Tables("Kunden"), "", "", DataViewRowState.CurrentRows)

        If (txtFilterCustomerNo.Text <> "") Then

            If IsNumeric(txtFilterCustomerNo.Text) Then
                DGViewCust.RowFilter = "[Kunden-Nr] = " & txtFilterCustomerNo.Text
            Else
                DGViewCust.RowFilter = "Name1 LIKE '*" & txtFilterCustomerNo.Text.Replace("'", "''") & "*' or Name2 LIKE '*" & txtFilterCustomerNo.Text.Replace("'", "''") & "*'"
            End If
        End If

        DataGridCustomerNo.ItemsSource = DGViewCust

        For Each col As DataGridColumn In DataGridCustomerNo.Columns
            col.Visibility = Visibility.Hidden
        Next

        ' Columns are addressed by their position in the Kunden table, under the same column-order
        ' assumption as the ticket grid.
        DataGridCustomerNo.Columns(DataBase.dsData.Tables("Kunden").Columns.IndexOf("Kunden-Nr")).Visibility = Visibility.Visible
        DataGridCustomerNo.Columns(DataBase.dsData.Tables("Kunden").Columns.IndexOf("Kunden-Nr")).Header = "KundenNr"
        DataGridCustomerNo.Columns(DataBase.dsData.Tables("Kunden").Columns.IndexOf("Name1")).Visibility = Visibility.Visible
        DataGridCustomerNo.Columns(DataBase.dsData.Tables("Kunden").Columns.IndexOf("Name2")).Visibility = Visibility.Visible

        txtFilterCustomerNo.Focus()

        ' With StaysOpen off, a click outside the popup closes it.
        popup_C.StaysOpen = False
    End Sub

    ''' <summary>
    ''' Requires DGViewCust, which btnCustomerNo_Click creates.
    ''' </summary>
    Private Sub txtFilterCustomerNo_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFilterCustomerNo.TextChanged
        If txtFilterCustomerNo.Text <> "" Then
            If IsNumeric(txtFilterCustomerNo.Text) Then
                DGViewCust.RowFilter = "[Kunden-Nr] = " & txtFilterCustomerNo.Text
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
                Dim selectedRow As DataRowView = DataGridCustomerNo.Items.Item(DataGridCustomerNo.SelectedIndex)
                ' Setting the text runs txtCustomerNo_TextChanged, which writes the picked number
                ' into CustomerID.
                txtCustomerNo.Text = selectedRow.Row.Item("Kunden-Nr")
                popup_C.IsOpen = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stopwatch that moves the end time forward; rbbtnSave_Click asks to stop it while it is
    ''' running.
    ''' </summary>
    Private WithEvents tTimer As System.Windows.Threading.DispatcherTimer

    Private Sub btnStartTimer_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnStartTimer.Click
        tTimer.Start()
    End Sub

    Private Sub tTimer_Tick(sender As Object, e As EventArgs) Handles tTimer.Tick
        ' Each tick adds one second to the end picker, and its ValueChanged handler copies the new
        ' value into EndTime.
        Dim tmeact As Date = dateTmePckEndTime.Value
        dateTmePckEndTime.Value = tmeact.AddSeconds(1)
    End Sub

    Private Sub btnStopTimer_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnStopTimer.Click
        tTimer.Stop()
    End Sub

    Private Sub btnLoadRepairOrder_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnLoadRepairOrder.Click
    End Sub

    Private Sub btnAddMaterial_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnAddMaterial.Click
        popup_Article.IsOpen = Not popup_Article.IsOpen
        ' A new search control replaces the previous one on every click, and WithEvents moves the
        ' dtaGridDoubleClick handler to the new instance.
        userControlSearch = New ucSearch("Artikel", "")

        popup_Article.AllowsTransparency = True
        popup_Article.Child = userControlSearch
        popup_Article.StaysOpen = False
    End Sub

    Private Sub userControlSearch_dtaGridDoubleClick(ByVal currentRow As System.Data.DataRow) Handles userControlSearch.dtaGridDoubleClick
        ' The picked row's Artikel-Nr becomes a new Added article row. ActivityID is the current
        ' MyID, which is 0 for an unsaved activity until the first save sets it.
        Dim trNewArticle As DataRow = articleTable.NewRow
        Try
            trNewArticle("ActivityID") = MyID
            trNewArticle("ArticleNo") = currentRow.Item("Artikel-Nr")
            articleTable.Rows.Add(trNewArticle)
            'Focus am DataGrid auf neuen Wert setzen
            dataGridArticles.CurrentCell = New DataGridCellInfo(dataGridArticles.Items.Item(dataGridArticles.Items.Count - 1), dataGridArticles.Columns(articleTable.Columns.IndexOf("Quantity")))
            dataGridArticles.SelectedCells.Add(dataGridArticles.CurrentCell)

            'Popup schließen
            popup_Article.IsOpen = False
        Catch ex As Exception
            MsgBox("Fehler bei  " & vbCrLf & ex.Source.ToString & vbCrLf & vbCrLf & ex.TargetSite.ToString & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub dataGridArticles_AutoGeneratedColumns(sender As Object, e As EventArgs) Handles dataGridArticles.AutoGeneratedColumns
        For Each col As DataGridColumn In dataGridArticles.Columns
            If col.Header <> "Quantity" And col.Header <> "AdditionalInfo" Then
                col.IsReadOnly = True
                Dim newColStyle As New Style()
                newColStyle.Setters.Add(New Setter(BackgroundProperty, Brushes.LightGray))
                col.CellStyle = newColStyle
            End If
        Next
    End Sub

    Private Sub dataGridArticles_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dataGridArticles.CellEditEnding
        If e.Column.Header = "Quantity" Or e.Column.Header = "AdditionalInfo" Then
            Dim failStyle As New Style
            failStyle.Setters.Add(New Setter(BorderBrushProperty, Brushes.Red))

            ' The editing element's parent is taken as the DataGridCell, so its style and its
            ' entry in cellDictionary can be set.
            Dim cell As DataGridCell = CType(e.EditingElement.Parent, DataGridCell)

            ' Empty text gets a red border and a False entry. Any other text clears the style and
            ' records True, which lets saving continue.
            If cell.Content.Text = "" Then
                cell.Style = failStyle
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

    Private Sub dataGridArticles_CurrentCellChanged(sender As Object, e As EventArgs) Handles dataGridArticles.CurrentCellChanged
        ' Updating the layout first lets the cells for the new row be found.
        dataGridArticles.UpdateLayout()
        'Prüfen ob in der Spalte Menge ein Wert ist, sonst hervorheben
        For Each col As DataGridColumn In dataGridArticles.Columns
            If col.Header = "Quantity" Or col.Header = "AdditionalInfo" Then
                Dim currentRow As DataRow
                Try
                    ' If the current item has no Row, this throws and the column is skipped.
                    currentRow = dataGridArticles.CurrentCell.Item.Row
                Catch ex As Exception
                    Continue For
                End Try

                Dim iArtId As Integer
                ' The value of the first primary-key column is parsed into an integer and used
                ' with Rows.Find to fetch the article row. Text that fails to parse leaves the
                ' value at 0.
                Integer.TryParse(currentRow.Item(articleTable.PrimaryKey(0)), iArtId)

                ' Only rows still in the Added state are checked; for any other row the whole
                ' method returns.
                If articleTable.Rows.Find(iArtId).RowState <> DataRowState.Added Then
                    Exit Sub
                End If

                ' Checks the cell in the grid's last row, not the current one, and skips the
                ' column when no cell comes back.
                Dim cell As DataGridCell = dataGridCellModifier.GetCell(dataGridArticles, dataGridArticles.Items.Count - 1, col.DisplayIndex)

                If IsNothing(cell) Then
                    Continue For
                End If

                Dim failStyle As New Style
                failStyle.Setters.Add(New Setter(BorderBrushProperty, Brushes.Red))

                If cell.Content.Text = "" Then
                    cell.Style = failStyle
                    If cellDictionary.ContainsKey(cell) Then
                        cellDictionary(cell) = False
                    Else
                        cellDictionary.Add(cell, False)
                    End If

                    ' An empty Quantity cell also gets focus and starts editing, so the quantity
                    ' can be entered at once.
                    If col.Header = "Quantity" Then
                        cell.Focus()
                        dataGridArticles.BeginEdit()
                    End If
                End If
            End If
        Next
    End Sub
End Class
