' This is an options dialog that edits the current user's billing articles and offers an article
' lookup popup, with data loaded through the data layer keyed by the entry assembly's root
' namespace. The constructor chooses a first-run mode (bFirst) or a normal mode, and only the
' normal mode fills database, userID and the bound views. Grid edits stay in the in-memory
' BillingArticle table until OK is clicked. OK then sends the added, modified and deleted rows to
' the database through SaveAbrArtikel, saves the configs, and sets DialogResult according to
' whether both connection strings are set.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input
Imports RBControl
Imports RBControl.Configs
Imports RBControl.DBs

Public Class TroubleTicketOptions
    Inherits Window
    Implements INotifyPropertyChanged

    Private database As TroubleTicketDB
    ''' <summary>
    ''' This is the namespace of the type that declares the entry point, and it is the key passed to
    ''' ConfigManager, DataBaseManager and ACLManager.
    ''' </summary>
    Private RootNameSpace As String = System.Reflection.Assembly.GetEntryAssembly().EntryPoint.DeclaringType.Namespace

    Private AbrArtikelView As DataView
    Private ArtikelView As DataView
    ''' <summary>
    ''' This is set when the config is the default one or either connection string is empty; in that
    ''' case database and both views stay Nothing.
    ''' </summary>
    Private bFirst As Boolean = False
    Private config As TroubleTicketConfig
    ''' <summary>
    ''' A value of 0 means no current user was resolved, so the billing views are not built and
    ''' adding a row is refused.
    ''' </summary>
    Private userID As Integer = 0

    Public Property DefaultBillingArticleID As Integer
        Get
            Try
                ' If config is Nothing, this access throws and the getter returns 0.
                Return config.DefaultBillingArticleID
            Catch ex As Exception
                Return 0
            End Try

        End Get
        Set(value As Integer)
            Try
                config.DefaultBillingArticleID = value
                ' The change is raised only after the config value is written, so listeners read
                ' the new value.
                Me.OnPropertyChanged("DefaultBillingArticleID")
            Catch ex As Exception
                config.DefaultBillingArticleID = -1
            End Try
        End Set
    End Property


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Public Sub New()
        ' Passing Nothing makes the other constructor load the config from ConfigManager.
        Me.New(Nothing)
    End Sub

    Public Sub New(conf As TroubleTicketConfig)
        Try
            config = conf
            InitializeComponent()
            ' A config passed in is used as is; otherwise one is looked up by root namespace. A
            ' failure is logged and can leave config Nothing, which skips all loading below.
            If IsNothing(config) Then
                config = ConfigManager.getConfig(RootNameSpace)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Initializing config failed. " & Environment.NewLine, True)
        End Try
        If Not IsNothing(config) Then
            Try
                ' Any one of the three conditions is enough to select first-run mode.
                If (ConfigManager.isDefaultConfig(RootNameSpace)) Or
                (config.WiWaConnectionString = "") Or
                (config.ConnectionString = "") Then
                    bFirst = True
                Else
                    database = DataBaseManager.DataBase(RootNameSpace)
                    userID = ACLs.ACLManager.getCurrentUser(RootNameSpace).usersID
                    ' The grid and combo box are bound only when the table exists and a user was
                    ' resolved.
                    If Not IsNothing(database.getTable("BillingArticle")) And userID <> 0 Then
                        AbrArtikelView = New DataView(database.getTable("BillingArticle"),
                            "UsersID = " & userID,
                            "BillingArticleID", DataViewRowState.CurrentRows)
                        GridAbrArtikel.DataContext = AbrArtikelView

                        ' This second view has the same user filter and the default CurrentRows
                        ' state, so the combo box also lists rows that were added but not yet
                        ' saved.
                        Dim filterView As New DataView(database.getTable("BillingArticle"))
                        filterView.RowFilter = "UsersID=" & userID
                        cbDefaultAbrID.ItemsSource = filterView
                        cbDefaultAbrID.DisplayMemberPath = "Description"
                        cbDefaultAbrID.SelectedValuePath = "BillingArticleID"
                    End If
                    If Not IsNothing(database.getTable("Article")) Then
                        ' The view starts limited to article numbers beginning with AE- (the * is
                        ' the DataView LIKE wildcard) and is sorted by number. The search box
                        ' later replaces this filter.
                        ArtikelView = New DataView(database.getTable("Article"),
                                                   "[ArticleNo] LIKE 'AE-*'",
                                                  "[ArticleNo]", DataViewRowState.CurrentRows)
                        dgArtikel.DataContext = ArtikelView

                    End If
                End If
            Catch ex As Exception
                LogManager.logFatalError(ex, "frmOptionen - New" & vbCrLf)
            End Try
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Skipped on first run, or when the tables could not be loaded, so the config is still saved.
        ' When the billing types cannot be saved, the dialog says so and stays open.
        If Not bFirst AndAlso Not IsNothing(database.getTable("BillingArticle")) Then
            If Not SaveAbrArtikel() Then
                MessageBox.Show("Die Abrechnungsarten konnten nicht gespeichert werden.", "Fehler", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
        End If

        ' The config is saved even when a connection string is empty; DialogResult then tells the
        ' caller whether both strings are set.
        ConfigManager.saveConfig(config)

        TroubleTicketConfig.saveConfig()
        CalendarConfig.saveConfig()
        If config.ConnectionString <> "" And config.WiWaConnectionString <> "" Then
            Me.DialogResult = True
        Else
            Me.DialogResult = False
        End If
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btnSearchArtikel_Click(sender As Object, e As RoutedEventArgs) Handles btnSearchArtikel.Click
        ' The popup opens at the clicked button, shifted 380 units left and 20 down.
        popupArticle.PlacementTarget = sender
        popupArticle.HorizontalOffset = -380
        popupArticle.VerticalOffset = 20
        popupArticle.IsOpen = True
    End Sub

    Private Sub btnAddAbrArt_Click(sender As Object, e As RoutedEventArgs) Handles btnAddAbrArt.Click
        If userID <> 0 Then
            ' The new row has the current user's ID, so it passes the filter of both billing
            ' views.
            database.getTable("BillingArticle").Rows.Add(Nothing, userID, "", "")
            ' New rows get negative keys, so the newest comes first in the view sorted by BillingArticleID.
            dgAbrArtikel.SelectedIndex = 0
        Else
            LogManager.logFatalError(Nothing, "Abrechnungsart kann nicht gespeichert werden. Dem Benutzer kann keine ID zugeordnet werden.")
        End If
    End Sub

    Private Sub btnDelAbrArt_Click(sender As Object, e As RoutedEventArgs) Handles btnDelAbrArt.Click
        Try
            ' The row is chosen by the grid's index, which relies on the grid showing
            ' AbrArtikelView in the same order. With no selection the index is -1, the call
            ' throws, and the empty Catch ignores it. A row that was only added and never saved is
            ' removed outright rather than marked Deleted.
            AbrArtikelView.Delete(dgAbrArtikel.SelectedIndex)
            dgAbrArtikel.Items.Refresh()
        Catch ex As Exception

        End Try
    End Sub

    Private Function SaveAbrArtikel() As Boolean
        ' This view has no user filter, so it covers every pending change in the table. Changing
        ' RowStateFilter selects added, then modified, then deleted rows, and each set is copied
        ' with ToTable and sent by its own call.
        Dim AbrArtikelModify = New DataView(database.getTable("BillingArticle"))
        Dim res As Boolean = True

        Dim tableCreate As DataTable
        AbrArtikelModify.RowStateFilter = DataViewRowState.Added
        tableCreate = AbrArtikelModify.ToTable()
        If tableCreate.Rows.Count > 0 Then
            ' WriteTable returning 0 is treated as a failure.
            If database.WriteTable(tableCreate, "dbo.BillingArticle") = 0 Then res = False
        End If

        Dim tableUpdate As DataTable
        AbrArtikelModify.RowStateFilter = DataViewRowState.ModifiedCurrent
        tableUpdate = AbrArtikelModify.ToTable()
        If tableUpdate.Rows.Count > 0 Then
            If Not database.UpdateTable(tableUpdate, "dbo.BillingArticle") Then res = False
        End If

        Dim tableDelete As DataTable
        AbrArtikelModify.RowStateFilter = DataViewRowState.Deleted
        tableDelete = AbrArtikelModify.ToTable()
        If tableDelete.Rows.Count > 0 Then
            If Not database.DeleteTable(tableDelete, "dbo.BillingArticle") Then res = False
        End If

        ' One failure rejects every pending change in the table, and success accepts them all, so
        ' each outcome leaves the table with no pending changes.
        If res Then
            database.getTable("BillingArticle").AcceptChanges()
        Else
            database.getTable("BillingArticle").RejectChanges()
        End If

        AbrArtikelModify.Dispose()
        Return res
    End Function

    Private Sub tbSucheArtikel_KeyDown(sender As Object, e As KeyEventArgs) Handles tbSucheArtikel.KeyDown
        If (e.Key = System.Windows.Input.Key.Return) Then
            If (tbSucheArtikel.Text.Length > 0) Then
                ' The text is used as the LIKE pattern, with only single quotes doubled; for
                ' example, O'Neil becomes 'O''Neil' and matches exactly unless the user types
                ' wildcards. This filter and the empty one below both drop the initial AE-
                ' restriction.
                ArtikelView.RowFilter = System.String.Format("[ArticleNo] like '{0}' OR [Description] like '{0}' OR [Description2] like '{0}'", tbSucheArtikel.Text.Replace("'", "''"))
            Else
                ArtikelView.RowFilter = ""
            End If
        End If
    End Sub

    Private Sub dgArtikel_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles dgArtikel.MouseDoubleClick
        Try
            If Not IsNothing(dgArtikel.SelectedCells) Then
                ' With no row selected the index is -1, the lookup throws, and the Catch shows the
                ' message.
                Dim selectedRow As DataRowView = dgArtikel.Items.Item(dgArtikel.SelectedIndex)
                ' The article number and description are copied into the form, and the popup is
                ' then closed.
                tbArtikelNr.Text = selectedRow.Row.Item("ArticleNo")
                tbBezeichnung.Text = selectedRow.Row.Item("Description")
                tbArtikelNr.Focus()
                popupArticle.IsOpen = False
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString, "Fehler", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub btnClosePopUp_Click(sender As Object, e As RoutedEventArgs) Handles btnClosePopUp.Click
        popupArticle.IsOpen = False
    End Sub
End Class
