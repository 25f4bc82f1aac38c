Imports Npgsql
Imports RBControl
Imports RBControl.DBs

''' <summary>
''' Tests of TroubleTicketDB and DataBaseManager against a PostgreSQL test database. Each test
''' rebuilds it with TestDatabase.Create for the TroubleTicketSystem namespace.
''' </summary>
Public Class DataBaseTests
    <Fact>
    Public Sub InitializeLoadsTablesKeysRelationsAndStates()
        Dim initialized As String = Nothing
        Dim handler As DataBaseManager.dataBaseInitializedEventHandler = Sub(ns) initialized = ns
        ' The handler is attached before Create so the dataBaseInitialized raised during creation
        ' is caught.
        AddHandler DataBaseManager.dataBaseInitialized, handler
        Dim db As TroubleTicketDB = TestDatabase.Create()
        RemoveHandler DataBaseManager.dataBaseInitialized, handler

        Assert.Equal("TroubleTicketSystem", initialized)
        Assert.True(DataBaseManager.isDBInitialized("TroubleTicketSystem"))
        Assert.Same(db, DataBaseManager.DataBase("TroubleTicketSystem"))
        ' All fifteen tables are loaded, and an unknown table name gives Nothing instead of an
        ' error.
        Assert.Equal(15, db.dsData.Tables.Count)
        Assert.Null(db.getTable("Unbekannt"))
        Assert.NotNull(db.dsData.Relations("Customer_Employee"))
        Assert.NotNull(db.dsData.Relations("Vendor_Employee"))
        ' Customer 50000 exists in every fresh database, and the other tests write their tickets
        ' for it.
        Assert.NotNull(db.getTable("Customer").Rows.Find(50000))
        Dim ticket As DataTable = db.getTable("Ticket").Clone()
        Assert.Equal("TicketID", ticket.PrimaryKey(0).ColumnName)
        ' A row added to the clone gets a negative TicketID, kept apart from the positive IDs the
        ' server gives stored tickets.
        Assert.InRange(CInt(ticket.Rows.Add().Item("TicketID")), Integer.MinValue, -1)

        ' getStateID gives the open state for True and the closed one for False. An unknown table
        ' gives 0.
        Assert.Equal("Offen", db.getTable("State").Rows.Find(db.getStateID("Activity", True))("StateText"))
        Assert.Equal("Geschlossen", db.getTable("State").Rows.Find(db.getStateID("Ticket", False))("StateText"))
        Assert.Equal(0, db.getStateID("Unbekannt", True))
    End Sub

    ''' <summary>The new-ticket path of frmMain/ActivityForm, then the ticket window's save and delete.</summary>
    <Fact>
    Public Sub TicketWriteUpdateDeleteAndOpenTickets()
        Dim db As TroubleTicketDB = TestDatabase.Create()
        Dim changed As Integer = 0
        ' Counts ChangedDataSet: one each for write, update and delete, three in all.
        AddHandler db.ChangedDataSet, Sub() changed += 1
        ' GetOpenTickets returns the ID of an open ticket of the customer, or 0 when there is
        ' none.
        Assert.Equal(0, db.GetOpenTickets(50000))

        Dim t As DataTable = db.getTable("Ticket").Clone()
        Dim row As DataRow = t.NewRow()
        ' The row is added first, filled, then accepted, so it is Unchanged when WriteTable gets
        ' it. WriteTable still inserts it.
        t.Rows.Add(row)
        row("CustomerOfCompany") = 50000
        row("CustomerID") = 50000
        row("Description") = "Anrufticket"
        row("DueTo") = Now.AddHours(1)
        row("StateID") = db.getStateID("Ticket", True)
        row.AcceptChanges()
        ' WriteTable returns the new server ID. Columns left unset take the database defaults
        ' (empty Details, not invoiced, billable), as the query checks.
        Dim id As Integer = db.WriteTable(t, "dbo.Ticket")

        Assert.True(id > 0)
        Assert.Equal(1L, TestDatabase.Execute($"SELECT count(*) FROM dbo.""Ticket"" WHERE ""TicketID"" = {id} AND ""Details"" = '' AND NOT ""Invoiced"" AND ""Billable"""))
        ' The cached Ticket table gains the row too, with its defaults filled in.
        Assert.Equal(False, db.getTable("Ticket").Rows.Find(id)("Invoiced"))
        Assert.Equal(id, db.GetOpenTickets(50000))

        ' The window's next save updates its own row, which now carries the new ID.
        Assert.Equal(id, row("TicketID"))
        ' Closing the ticket and updating makes GetOpenTickets return 0 for the customer.
        row("StateID") = db.getStateID("Ticket", False)
        Assert.True(db.UpdateTable(t, "dbo.Ticket"))
        Assert.Equal(db.getStateID("Ticket", False), TestDatabase.Execute($"SELECT ""StateID"" FROM dbo.""Ticket"" WHERE ""TicketID"" = {id}"))
        Assert.Equal(0, db.GetOpenTickets(50000))

        ' DeleteTable removes the row on the server and from the cache, raising the third
        ' ChangedDataSet.
        Assert.True(db.DeleteTable(t, "dbo.Ticket"))
        Assert.Equal(0L, TestDatabase.Execute("SELECT count(*) FROM dbo.""Ticket"""))
        Assert.Null(db.getTable("Ticket").Rows.Find(id))
        Assert.Equal(3, changed)

        ' An unknown target table makes WriteTable return 0. Updating the ticket after its delete
        ' returns False.
        Assert.Equal(0, db.WriteTable(t, "dbo.Unbekannt"))
        Assert.False(db.UpdateTable(t, "dbo.Ticket"))
    End Sub

    ''' <summary>ActivityForm's materials (held connection, a Deleted row) and frmOptionen's billing types (rows pending in dsData).</summary>
    <Fact>
    Public Sub ArticleRowsByRowStateAndPendingRowsWithoutDuplicates()
        Dim db As TroubleTicketDB = TestDatabase.Create()
        Dim articles As DataTable = db.getTable("ActivityArticle").Clone()
        ' The ID is left Nothing for the database, and both articles belong to activity 7.
        articles.Rows.Add(Nothing, 7, "A-1", 2D, "x")
        articles.Rows.Add(Nothing, 7, "A-2", 1.5D, "y")
        Dim one As DataTable = articles.Clone()
        one.ImportRow(articles.Rows(0))
        ' Each article goes through a one-row table, the first call with True as third argument
        ' and the second with False. Both are stored, and the second call's ID is kept for the
        ' delete.
        Assert.True(db.writeTableHoldConn(one, "dbo.ActivityArticle", True, Nothing) > 0)
        ' Clear and ImportRow reuse the same one-row table for the second article.
        one.Rows.Clear()
        one.ImportRow(articles.Rows(1))
        Dim id As Integer = db.writeTableHoldConn(one, "dbo.ActivityArticle", False, Nothing)
        Assert.Equal(2L, TestDatabase.Execute("SELECT count(*) FROM dbo.""ActivityArticle"" WHERE ""ActivityID"" = 7"))

        one = db.getTable("ActivityArticle").Clone()
        ' The stored row is copied from the cache by its ID and marked Deleted. DeleteTable
        ' removes rows in that state, leaving only "A-1".
        one.ImportRow(db.getTable("ActivityArticle").Rows.Find(id))
        one.Rows(0).Delete()
        Assert.True(db.DeleteTable(one, "dbo.ActivityArticle"))
        Assert.Equal("A-1", TestDatabase.Execute("SELECT string_agg(""ArticleNo"", ',') FROM dbo.""ActivityArticle"""))

        ' This is the live cached table, not a clone. Its pending rows are written through a view
        ' of only the Added ones.
        Dim billing As DataTable = db.getTable("BillingArticle")
        billing.Rows.Add(Nothing, 3, "AE-1", "Stunde")
        billing.Rows.Add(Nothing, 3, "AE-2", "Anfahrt")
        Dim added As New DataView(billing) With {.RowStateFilter = DataViewRowState.Added}
        Assert.True(db.WriteTable(added.ToTable(), "dbo.BillingArticle") > 0)
        ' Stored rows are accepted at once, so frmOptionen's RejectChanges after a later failed batch keeps them.
        Assert.True(billing.Rows.Cast(Of DataRow).All(Function(r) r.RowState = DataRowState.Unchanged))
        ' AcceptChanges finds nothing left to accept, and no duplicates appear: still two rows,
        ' each with a positive server ID in column 0.
        billing.AcceptChanges()
        Assert.Equal(2, billing.Rows.Count)
        Assert.Equal(2L, TestDatabase.Execute("SELECT count(*) FROM dbo.""BillingArticle"" WHERE ""UsersID"" = 3"))
        Assert.True(billing.Rows.Cast(Of DataRow).All(Function(r) CInt(r(0)) > 0))
    End Sub

    <Fact>
    Public Sub PhoneNumberLookups()
        Dim db As TroubleTicketDB = TestDatabase.Create()
        TestDatabase.Execute("INSERT INTO dbo.""Customer"" (""CustomerID"", ""Name1"", ""Name2"", ""Phone"") VALUES (1, 'Muster GmbH', 'Technik', '0711 / 100');" &
            "INSERT INTO dbo.""Customer_Employee"" (""ReferencedID"", ""Title"", ""Name"", ""SurName"", ""Phone"", ""Mobile"") VALUES (1, 'Frau', 'Eva', 'Muster', '0711-101', '0170 555');" &
            "INSERT INTO dbo.""Vendor"" (""VendorID"", ""Name1"", ""Phone"") VALUES (2, 'Lieferant AG', '089 200');" &
            "INSERT INTO dbo.""Vendor_Employee"" (""ReferencedID"", ""Name"", ""SurName"", ""Phone"") VALUES (2, 'Max', 'Meier', '089 201')")

        ' The customer lookup returns one joined row: company fields plus the contact's title,
        ' first name and name under German column names.
        Dim contact As DataRow = db.SelectCustomerFromTelNumber("0170555")
        Assert.Equal("Muster GmbH Technik Frau Eva Muster", $"{contact("Name1")} {contact("Name2")} {contact("Anrede")} {contact("Vorname")} {contact("Name")}")
        ' For the company's own number the contact columns are DBNull.
        Dim company As DataRow = db.SelectCustomerFromTelNumber("0711100")
        Assert.Equal("Muster GmbH", company("Name1"))
        Assert.True(IsDBNull(company("Vorname")))
        Assert.Equal("Meier", db.SelectSupplierFromTelNumber("089201")("Name"))
        Assert.Equal("Lieferant AG", db.SelectSupplierFromTelNumber("089 200")("Name1"))
        ' The customer lookup does not find vendor numbers, and the vendor lookup finds nothing
        ' for an empty number.
        Assert.Null(db.SelectCustomerFromTelNumber("089200"))
        Assert.Null(db.SelectSupplierFromTelNumber(""))
    End Sub

    ''' <summary>The dashboard's ticket views: of one user, of any user, not assigned.</summary>
    <Fact>
    Public Sub RelationFilteredViewSelectsTicketsByAssignment()
        Dim db As TroubleTicketDB = TestDatabase.Create()
        ' Tickets 1 to 3 are written directly, then the cache is refreshed so the views see them.
        TestDatabase.Execute("INSERT INTO dbo.""Ticket"" (""TicketID"", ""CustomerID"") VALUES (1, 1), (2, 1), (3, 1)")
        DataBaseManager.RefreshData("TroubleTicketSystem", Nothing, True)
        Dim assignments As DataTable = db.getTable("Assignment").Clone()
        assignments.Rows.Add(Nothing, 5, "Ticket", 1, "TroubleTicketSystem", -1)
        assignments.Rows.Add(Nothing, 6, "Ticket", 2, "TroubleTicketSystem", -1)
        ' Ticket 3 is assigned only as an Activity, so for the ticket views it counts as not
        ' assigned.
        assignments.Rows.Add(Nothing, 5, "Activity", 3, "TroubleTicketSystem", -1)
        db.WriteTable(assignments, "dbo.Assignment")

        ' Joins a view's TicketIDs in ascending order for a stable comparison.
        Dim ids = Function(v As DataView) String.Join(",", From r As DataRowView In v Order By r("TicketID") Select r("TicketID"))
        Assert.Equal("1", ids(db.createRelationFilteredView(db.getTable("Ticket"), "UsersID", 5, False)))
        ' An empty user with False gives tickets assigned to anyone. True gives the ticket with no
        ' ticket assignment.
        Assert.Equal("1,2", ids(db.createRelationFilteredView(db.getTable("Ticket"), "UsersID", "", False)))
        Assert.Equal("3", ids(db.createRelationFilteredView(db.getTable("Ticket"), "UsersID", 5, True)))
    End Sub

    <Fact>
    Public Sub RefreshDataReloadsFromServer()
        Dim db As TroubleTicketDB = TestDatabase.Create()
        Dim refreshed As New List(Of String)
        ' Records each table name that a refresh reports.
        Dim handler As DataBaseManager.refreshCompleteEventHandler = Sub(ns, table) refreshed.Add(table)
        Dim changed As Boolean = False
        AddHandler db.ChangedDataSet, Sub() changed = True
        AddHandler DataBaseManager.refreshComplete, handler
        ' The row is written straight to the server, so only the refresh can bring it into the
        ' cache.
        TestDatabase.Execute("INSERT INTO dbo.""Ticket"" (""CustomerID"", ""Description"") VALUES (50000, 'vom Server')")
        ' Nothing as table refreshes every table, as the reports for Ticket and Activity show.
        DataBaseManager.RefreshData("TroubleTicketSystem", Nothing, True)
        RemoveHandler DataBaseManager.refreshComplete, handler

        Assert.Equal("vom Server", db.getTable("Ticket").Rows(0)("Description"))
        Assert.Contains("Ticket", refreshed)
        Assert.Contains("Activity", refreshed)
        Assert.True(changed)
    End Sub

    ''' <summary>
    ''' Changes made while the server cannot be reached (TicketWindow writes a ticket and saves it
    ''' again, ActivityForm writes an activity and the ticket window an appointment with its user,
    ''' frmOptionen writes its pending billing type) are kept in dsData and the offline file, and
    ''' written later with the keys the server gives.
    ''' </summary>
    <Fact>
    Public Sub OfflineChangesAreKeptAndMadeLaterWithTheStoredKeys()
        Dim db As TroubleTicketDB = TestDatabase.Create()
        Dim offline As String = Nothing, online As Boolean = False
        Dim offHandler As DataBaseManager.connectionStringOfflineEventHandler = Sub(cs) offline = cs
        Dim onHandler As DataBaseManager.allOnlineEventHandler = Sub() online = True
        AddHandler DataBaseManager.connectionStringOffline, offHandler
        AddHandler DataBaseManager.allOnline, onHandler
        ' The database name and the server named by TTS_TEST_SERVER are used to switch connections
        ' to the test database off and back on.
        Dim dbName As String = New NpgsqlConnectionStringBuilder(TestDatabase.ConnectionString).Database
        Dim server As String = Environment.GetEnvironmentVariable("TTS_TEST_SERVER")
        Dim users As DataTable = db.getTable("Users").Clone()
        users.Rows.Add(Nothing, "Eva Muster", "EM", "emuster")
        Dim usersID As Integer = db.WriteTable(users, "dbo.Users")
        ' The user must be in the ACL before the offline appointment can be related to it.
        ACLs.ACLManager.InitializeACL("TroubleTicketSystem")
        Try
            ' Refusing new connections and clearing the pool makes each later call fail to
            ' connect, as an unreachable server would.
            TestDatabase.Execute($"ALTER DATABASE {dbName} ALLOW_CONNECTIONS false", server)
            NpgsqlConnection.ClearAllPools()
            Dim ticket As DataTable = db.getTable("Ticket").Clone()
            ' Values in column order, with the ID left Nothing.
            ticket.Rows.Add(Nothing, 50000, 50000, "offline", "", Now.AddHours(1), db.getStateID("Ticket", True), False, True)
            ' Offline, WriteTable raises connectionStringOffline with the connection string and
            ' returns a negative temporary ID.
            Dim tempID As Integer = db.WriteTable(ticket, "dbo.Ticket")
            Assert.Equal(TestDatabase.ConnectionString, offline)
            Assert.InRange(tempID, Integer.MinValue, -1)
            ' The cached row is held to check later that this same object receives the server's
            ' key.
            Dim kept As DataRow = db.getTable("Ticket").Rows.Find(tempID)
            ticket.Rows(0)("Description") = "geändert"
            ' Updating the ticket that is not yet stored still succeeds offline.
            Assert.True(db.UpdateTable(ticket, "dbo.Ticket"))
            Dim activity As DataTable = db.getTable("Activity").Clone()
            ' The activity refers to the ticket by its temporary ID and gets a negative ID of its
            ' own.
            activity.Rows.Add(Nothing, tempID, 50000)
            Assert.InRange(db.WriteTable(activity, "dbo.Activity"), Integer.MinValue, -1)
            Dim assignment As New ACLs.Assignment(ACLs.ACLManager.getUserObject("TroubleTicketSystem", usersID), tempID, "Ticket", "TroubleTicketSystem", -1)
            ' The appointment also refers to the temporary ticket ID and saves with a negative ID.
            Assert.InRange(New Appointment("offline", "", Now, Now, CalendarManager.TranslateAssignmentsToCalendarAssignments(New List(Of ACLs.Assignment) From {assignment})) With {.referencedID = tempID.ToString, .referencedTable = "Ticket"}.Save(), Integer.MinValue, -1)
            db.getTable("BillingArticle").Rows.Add(Nothing, 3, "AE-1", "Stunde")
            db.WriteTable(New DataView(db.getTable("BillingArticle")) With {.RowStateFilter = DataViewRowState.Added}.ToTable(), "dbo.BillingArticle")
            ' The offline write does not duplicate the pending billing row.
            Assert.Equal(1, db.getTable("BillingArticle").Rows.Count)
            ' CheckForOfflineData finds the kept changes and sets offlineDataAvailable.
            DataBaseManager.CheckForOfflineData("TroubleTicketSystem")
            Assert.True(DataBaseManager.offlineDataAvailable)

            ' While connections are still refused, the replay cannot write, and the changes stay
            ' pending.
            DataBaseManager.MakeOfflineChanges("TroubleTicketSystem")
            Assert.True(DataBaseManager.offlineDataAvailable)

            TestDatabase.Execute($"ALTER DATABASE {dbName} ALLOW_CONNECTIONS true", server)
            ' With connections allowed, the replay writes everything, raises allOnline and clears
            ' offlineDataAvailable.
            DataBaseManager.MakeOfflineChanges("TroubleTicketSystem")
            Assert.True(online)
            Assert.False(DataBaseManager.offlineDataAvailable)
            ' The ticket is stored once with its later description, under the ID the cached row
            ' now holds. The activity and appointment point to that ID, not the temporary one.
            Assert.Equal($"{kept(0)} geändert", TestDatabase.Execute("SELECT string_agg(""TicketID"" || ' ' || ""Description"", ',') FROM dbo.""Ticket"""))
            Assert.Equal(kept(0), TestDatabase.Execute("SELECT ""TicketID"" FROM dbo.""Activity"""))
            Assert.Equal(kept(0).ToString, TestDatabase.Execute("SELECT ""ReferencedID"" FROM dbo.""Appointment"""))
            ' The relation row carries the appointment's new server ID and the user's ID.
            Assert.Equal($"{TestDatabase.Execute("SELECT ""AppointmentID"" FROM dbo.""Appointment""")} {usersID}", TestDatabase.Execute("SELECT string_agg(""AppointmentID"" || ' ' || ""UsersID"", ',') FROM dbo.""AppointmentRelation"""))
            ' The cached row is the same object, now found under its server key.
            Assert.Same(kept, db.getTable("Ticket").Rows.Find(kept(0)))
        Finally
            ' Connections are allowed again in Finally so a failed assert does not leave the test
            ' database closed to the other tests.
            TestDatabase.Execute($"ALTER DATABASE {dbName} ALLOW_CONNECTIONS true", server)
            RemoveHandler DataBaseManager.connectionStringOffline, offHandler
            RemoveHandler DataBaseManager.allOnline, onHandler
        End Try
    End Sub
End Class
