Imports System.Windows
Imports System.Windows.Controls
Imports RBControl
Imports RBControl.DBs
Imports RBControl.ACLs

''' <summary>
''' The billing window: it lists the billable tickets that are not invoiced yet (the dashboard's
''' "Nicht abgerechnet" filter) with their customer, and their activities that are not invoiced
''' yet with net time and billing article. "Abrechnen" marks the chosen tickets and those
''' activities invoiced, so that they show under "Abgerechnet".
''' </summary>
Public Class frmOrder
    ''' <summary>
    ''' Database handle fetched once from DataBaseManager under the ticket ACL's root namespace;
    ''' every table read and write in this window goes through it.
    ''' </summary>
    Private DataBase As TroubleTicketDB = DataBaseManager.DataBase(TroubleTicketACL.RootNameSpace)

    ''' <summary>
    ''' Both tables are rebuilt by LoadOrders; ticketList's Abrechnen column holds the checkbox
    ''' state, and activityList holds the activities of every listed ticket, not just the selected
    ''' one.
    ''' </summary>
    Private ticketList As DataTable
    Private activityList As DataTable

    Public Sub New()
        InitializeComponent()
        Try
            ' A failed load is logged and the window still opens, with empty or partly filled
            ' grids.
            LoadOrders()
        Catch ex As Exception
            LogManager.logError(ex, "Fehler beim Laden der Abrechnung", True)
        End Try
    End Sub

    ''' <summary>
    ''' New tables are built on every call, so checkboxes, the activity filter and the header text
    ''' all reset; btnInvoice_Click relies on this to refresh after saving.
    ''' </summary>
    Private Sub LoadOrders()
        ticketList = New DataTable("Ticket")
        ticketList.Columns.Add("Abrechnen", GetType(Boolean))
        ticketList.Columns.Add("TicketID", GetType(Integer))
        ticketList.Columns.Add("CustomerID", GetType(Integer))
        ticketList.Columns.Add("Kunde", GetType(String))
        ticketList.Columns.Add("Description", GetType(String))

        activityList = New DataTable("Activity")
        activityList.Columns.Add("TicketID", GetType(Integer))
        activityList.Columns.Add("ActivityID", GetType(Integer))
        activityList.Columns.Add("Description", GetType(String))
        activityList.Columns.Add("NetTime", GetType(TimeSpan))
        activityList.Columns.Add("ArticleID", GetType(String))
        activityList.Columns.Add("BillingArticle", GetType(String))
        activityList.Columns.Add("Billable", GetType(Boolean))

        ' Only tickets that are billable and not yet invoiced are listed, newest first by
        ' TicketID.
        For Each ticket As DataRow In DataBase.getTable("Ticket").Select("Invoiced = FALSE AND Billable = TRUE", "TicketID DESC")
            Dim customer() As DataRow = {}
            ' With no CustomerID, or no matching customer row, the Kunde column stays DBNull;
            ' CustomerID 7 gives the filter "[CustomerID] = 7".
            If Not IsDBNull(ticket("CustomerID")) Then customer = DataBase.getTable("Customer").Select("[CustomerID] = " & ticket("CustomerID"))
            ticketList.Rows.Add(False, ticket("TicketID"), ticket("CustomerID"), If(customer.Length > 0, customer(0)("Name1"), DBNull.Value), ticket("Description"))

            ' An activity's own Billable flag is carried as a column but does not filter it out;
            ' only its Invoiced flag does, and rows are ordered by StartTime.
            For Each activity As DataRow In DataBase.getTable("Activity").Select("TicketID = " & ticket("TicketID") & " AND Invoiced = FALSE", "StartTime ASC")
                Dim article() As DataRow = {}
                ' A missing or unmatched BillingArticleID leaves both ArticleID and BillingArticle
                ' as DBNull.
                If Not IsDBNull(activity("BillingArticleID")) Then article = DataBase.getTable("BillingArticle").Select("BillingArticleID = " & activity("BillingArticleID"))
                activityList.Rows.Add(ticket("TicketID"), activity("ActivityID"), activity("Description"), activity("NetTime"),
                                      If(article.Length > 0, article(0)("ArticleID"), DBNull.Value),
                                      If(article.Length > 0, article(0)("Description"), DBNull.Value), activity("Billable"))
            Next
        Next

        dgTickets.ItemsSource = ticketList.DefaultView
        dgActivities.ItemsSource = activityList.DefaultView
        txtActivities.Text = "Tätigkeiten"
    End Sub

    Private Sub dgTickets_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgTickets.SelectionChanged
        ' Selecting a ticket shows only its activities.
        If e.AddedItems.Count > 0 AndAlso TypeOf e.AddedItems(0) Is DataRowView Then
            Dim ticketID As Integer = CType(e.AddedItems(0), DataRowView).Item("TicketID")
            ' Only the view is filtered, so the table keeps the rows of all tickets.
            activityList.DefaultView.RowFilter = "TicketID = " & ticketID
            txtActivities.Text = "Tätigkeiten zu Ticket-Nr " & ticketID
        End If
    End Sub

    ''' <summary>
    ''' Marks every listed ticket; there is no matching button to clear all marks.
    ''' </summary>
    Private Sub btnSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectAll.Click
        For Each order As DataRow In ticketList.Rows
            order("Abrechnen") = True
        Next
    End Sub

    ''' <summary>
    ''' The chosen tickets and their listed activities are copied from the loaded tables; setting
    ''' Invoiced leaves the copies Modified, and UpdateTable writes them by their primary key.
    ''' </summary>
    Private Sub btnInvoice_Click(sender As Object, e As RoutedEventArgs) Handles btnInvoice.Click
        Try
            ' Commits a checkbox edit still in progress so that the Select below sees the last
            ' click.
            dgTickets.CommitEdit(DataGridEditingUnit.Row, True)
            Dim chosen() As DataRow = ticketList.Select("Abrechnen = TRUE")
            If chosen.Length = 0 Then
                MessageBox.Show("Bitte wählen Sie die Tickets aus, die abgerechnet werden sollen.", "Abrechnung", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            ' Any answer other than Yes cancels without changes.
            If MessageBox.Show(String.Format("{0} Ticket(s) und ihre Tätigkeiten als abgerechnet markieren?", chosen.Length), "Abrechnung", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Exit Sub

            ' Clone copies the schema, including the primary key, but no rows; Rows.Find depends
            ' on that key in the loaded tables.
            Dim tickets As DataTable = DataBase.getTable("Ticket").Clone
            Dim activities As DataTable = DataBase.getTable("Activity").Clone
            For Each order As DataRow In chosen
                tickets.ImportRow(DataBase.getTable("Ticket").Rows.Find(order("TicketID")))
                ' activityList.Select ignores the grid's RowFilter, so all listed activities of
                ' each chosen ticket are imported, even those hidden while another ticket is
                ' selected.
                For Each activity As DataRow In activityList.Select("TicketID = " & order("TicketID"))
                    activities.ImportRow(DataBase.getTable("Activity").Rows.Find(activity("ActivityID")))
                Next
            Next
            For Each row As DataRow In tickets.Rows
                row("Invoiced") = True
            Next
            For Each row As DataRow In activities.Rows
                row("Invoiced") = True
            Next

            ' Activities are saved first; if that fails, short-circuiting skips the ticket update.
            ' With no activities, only the tickets are written.
            If (activities.Rows.Count = 0 OrElse DataBase.UpdateTable(activities, "dbo.Activity")) AndAlso DataBase.UpdateTable(tickets, "dbo.Ticket") Then
                txtStatus.Text = String.Format("{0} Ticket(s) abgerechnet.", tickets.Rows.Count)
            Else
                MessageBox.Show("Die Abrechnung konnte nicht gespeichert werden.", "Abrechnung", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            ' Reloads whether or not saving worked, so invoiced tickets drop out and all
            ' checkboxes clear.
            LoadOrders()
        Catch ex As Exception
            ' Any exception, including one from the reload, is logged here.
            LogManager.logError(ex, "Fehler bei der Abrechnung", True)
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
