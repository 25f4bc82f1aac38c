Imports RBControl
Imports RBControl.ACLs
Imports RBControl.DBs

''' <summary>
''' Tests of access lists, assignments, caller lookup and ticket appointments. Each test starts from
''' a fresh database made by TestDatabase.Create.
''' </summary>
Public Class AclTests
    ''' <summary>
    ''' Every manager call below is keyed by this namespace. The ACL, database, lookup and calendar
    ''' calls all get it.
    ''' </summary>
    Private Const NS As String = "TroubleTicketSystem"

    ''' <summary>A fresh database with the users 1 "Eva Muster" (login: the current user's, in upper case) and 2 "Max Meier", read by InitializeACL.</summary>
    Private Shared Function CreateWithUsers() As TroubleTicketDB
        Dim db As TroubleTicketDB = TestDatabase.Create()
        Dim t As DataTable = db.getTable("Users").Clone()
        ' The ID column is left Nothing so the database assigns it, giving users 1 and 2 in insert
        ' order as the tests expect. The first login is the current user name in upper case, so
        ' the current-user check below runs against an upper-cased login.
        t.Rows.Add(Nothing, "Eva Muster", "EM", Environment.UserName.ToUpper())
        t.Rows.Add(Nothing, "Max Meier", "MM", "mmeier")
        db.WriteTable(t, "dbo.Users")
        ' InitializeACL reads the users, so it must come after they are written. The
        ' ACLInitialized event caught in the first test is raised here.
        ACLManager.InitializeACL(NS)
        Return db
    End Function

    Private Shared Function AddTicket() As Integer
        ' Execute returns the first value of the result, here the new TicketID from RETURNING.
        ' RefreshData then reloads Ticket into the cache so later lookups by ID see the row.
        Dim id As Integer = TestDatabase.Execute("INSERT INTO dbo.""Ticket"" (""CustomerID"", ""Description"") VALUES (50000, 'Kopftext') RETURNING ""TicketID""")
        DataBaseManager.RefreshData(NS, "Ticket", True)
        Return id
    End Function

    <Fact>
    Public Sub CurrentUserFoundByLoginOrMissing()
        TestDatabase.Create()
        ACLManager.InitializeACL(NS)
        ' With an empty Users table no login matches and Nothing comes back.
        Assert.Null(ACLManager.getCurrentUser(NS))

        Dim raised As String = Nothing
        ' The handler is kept in a variable so RemoveHandler gets the same delegate. A second
        ' lambda written in its place would be a different delegate and would not be removed.
        Dim handler As ACLManager.ACLInitializedEventHandler = Sub(rns) raised = rns
        AddHandler ACLManager.ACLInitialized, handler
        CreateWithUsers()
        RemoveHandler ACLManager.ACLInitialized, handler

        Assert.Equal(NS, raised)
        Assert.Equal("Eva Muster", ACLManager.getCurrentUser(NS).fullName)
        ' Both users are in the complete ACL, and user 2 is found by ID with its abbreviation.
        Assert.Equal(2, ACLManager.getCompleteACL(NS).Users.Count)
        Assert.Equal("MM", ACLManager.getUserObject(NS, 2).abbreviatedName)
    End Sub

    ''' <summary>The ticket window's assignment list: saved, read back, one deleted (after an undelete), and the dashboard's views over them.</summary>
    <Fact>
    Public Sub AssignmentsSavedReadBackDeletedAndUndeleted()
        Dim db As TroubleTicketDB = CreateWithUsers()
        Dim eva As Users = ACLManager.getUserObject(NS, 1), max As Users = ACLManager.getUserObject(NS, 2)
        Dim ticket As Integer = AddTicket()
        ' Both assignments start with -1 as the last argument. After the first save each
        ' accessRightID is above 0, and saving the same list again adds no rows, since two are
        ' read back.
        Dim list As New List(Of Assignment) From {New Assignment(eva, ticket, "Ticket", NS, -1), New Assignment(max, ticket, "Ticket", NS, -1)}
        ACLManager.saveAssignments(NS, list)
        Assert.True(list.All(Function(a) a.accessRightID > 0))
        ACLManager.saveAssignments(NS, list)

        Dim stored As List(Of Assignment) = ACLManager.getAssignmentsByObjectID(NS, "Ticket", ticket)
        Assert.Equal(2, stored.Count)
        ' Assignments are keyed by object type as well as ID, so the same ID under "Activity"
        ' yields none.
        Assert.Empty(ACLManager.getAssignmentsByObjectID(NS, "Activity", ticket))
        Dim maxs As Assignment = stored.Find(Function(a) a.users.Equals(max))
        ' Delete only marks the entry: isUserAssignedTo ignores it at once and Undelete brings it
        ' back. The row leaves the database only when the list is saved again.
        maxs.Delete()
        Assert.False(ACLManager.isUserAssignedTo(stored, max))
        maxs.Undelete()
        Assert.True(ACLManager.isUserAssignedTo(stored, max))
        maxs.Delete()
        ACLManager.saveAssignments(NS, stored)

        ' Saving also drops the deleted entry from the list itself, leaving one in the list and
        ' one row in the table.
        Assert.Single(stored)
        Assert.Equal(1L, TestDatabase.Execute("SELECT count(*) FROM dbo.""Assignment"""))
        stored = ACLManager.getAssignmentsByObjectID(NS, "Ticket", ticket)
        Assert.True(ACLManager.isUserAssignedTo(stored, eva))
        Assert.False(ACLManager.isUserAssignedTo(stored, max))
        ' The dashboard views: user 1 sees the ticket and user 2 none. An empty user with True
        ' (tickets with no assignment) finds none, since the ticket is assigned.
        Assert.Equal(1, db.createRelationFilteredView(db.getTable("Ticket"), "UsersID", eva.usersID, False).Count)
        Assert.Equal(0, db.createRelationFilteredView(db.getTable("Ticket"), "UsersID", max.usersID, False).Count)
        Assert.Equal(0, db.createRelationFilteredView(db.getTable("Ticket"), "UsersID", "", True).Count)
    End Sub

    <Fact>
    Public Sub PhoneNumberGivesContactCustomerVendorOrNothing()
        TestDatabase.Create()
        TestDatabase.Execute("INSERT INTO dbo.""Customer"" VALUES (1, 'Muster GmbH', 'Technik', '0711 / 100', 'Hauptstr. 1', '70173', 'Stuttgart');" &
            "INSERT INTO dbo.""Customer_Employee"" (""ReferencedID"", ""Title"", ""Name"", ""SurName"", ""Phone"", ""Mobile"") VALUES (1, 'Frau', 'Eva', 'Muster', '0711-101', '0170 555');" &
            "INSERT INTO dbo.""Vendor"" (""VendorID"", ""Name1"", ""Phone"") VALUES (2, 'Lieferant AG', '089 200');" &
            "INSERT INTO dbo.""Vendor_Employee"" (""ReferencedID"", ""Name"", ""SurName"", ""Phone"") VALUES (2, 'Max', 'Meier', '089 201')")
        DataBaseManager.RefreshData(NS, Nothing, True)

        ' The number is matched with spaces ignored: "0170555" finds the contact stored with
        ' mobile "0170 555". The contact's own referencedObject is the company.
        Dim contact As Contact = CallerLookup.getPhoneCall(NS, "0170555").referencedObject
        Assert.Equal("Frau Eva Muster 1", $"{contact.title} {contact.name} {contact.surName} {contact.referencedID}")
        Dim customer As Customer = contact.referencedObject
        Assert.Equal("Muster GmbH Technik Hauptstr. 1 70173 Stuttgart", $"{customer.name1} {customer.name2} {customer.address.street} {customer.address.postcode} {customer.address.location}")
        Dim vendorContact As Contact = CallerLookup.getPhoneCall(NS, "089 201").referencedObject
        Assert.Equal(2, CType(vendorContact.referencedObject, Vendor).vendorID)
        ' A company's own phone number gives the company itself rather than one of its contacts.
        Assert.Equal(1, CType(CallerLookup.getPhoneCall(NS, "0711100").referencedObject, Customer).customerID)
        Assert.Equal("Lieferant AG", CType(CallerLookup.getPhoneCall(NS, "089200").referencedObject, Vendor).name1)
        ' A number found on no record gives Nothing instead of an empty call.
        Assert.Null(CallerLookup.getPhoneCall(NS, "0123 456"))
    End Sub

    ''' <summary>The ticket window's "Termin" button and the main window's month calendar.</summary>
    <Fact>
    Public Sub AppointmentForTicketFoundByTicketAndInItsUsersList()
        CreateWithUsers()
        Dim ticket As Integer = AddTicket()
        ACLManager.saveAssignments(NS, New List(Of Assignment) From {New Assignment(ACLManager.getUserObject(NS, 1), ticket, "Ticket", NS, -1)})
        ' The ticket's assignments become the appointment's calendar relations. That is why the
        ' appointment shows in user 1's list and not in user 2's.
        Dim relations = CalendarManager.TranslateAssignmentsToCalendarAssignments(ACLManager.getAssignmentsByObjectID(NS, "Ticket", ticket))
        Dim due As New Date(2026, 3, 5, 10, 0, 0)
        Dim apt As New Appointment("Kopftext", "Details", due, due, relations) With {.referencedID = ticket.ToString, .referencedTable = "Ticket"}

        ' Save returns the new appointment ID. The appointment is then found by the ticket ID held
        ' in referencedID, while an ID one higher finds nothing.
        Assert.True(apt.Save() > 0)
        Assert.Equal("Kopftext", CalendarManager.getAppointmentsByObjectID(ticket).Single().subject)
        Assert.Equal(due, ACLManager.getUserObject(NS, 1).appointmentList.Single().startTime.Value)
        Assert.Empty(ACLManager.getUserObject(NS, 2).appointmentList)
        Assert.Empty(CalendarManager.getAppointmentsByObjectID(ticket + 1))
    End Sub
End Class
