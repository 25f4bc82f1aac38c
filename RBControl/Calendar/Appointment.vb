''' <summary>
''' An appointment (table Appointment) of the users in its AppointmentRelations, optionally for a
''' referenced object (referencedTable "Ticket", referencedID its TicketID).
''' </summary>
Public Class Appointment
    Public Property subject As String
    Public Property details As String
    Public Property startTime As Date?
    Public Property endTime As Date?
    Public Property referencedID As String
    Public Property referencedTable As String
    Private relations As List(Of AppointmentRelation)

    Public Sub New(subject As String, details As String, start As Date, [end] As Date, rel As List(Of AppointmentRelation))
        Me.subject = subject
        Me.details = details
        Me.startTime = start
        Me.endTime = [end]
        Me.relations = If(rel, New List(Of AppointmentRelation))
    End Sub

    ''' <summary>Stores the appointment and its users; returns its new ID (offline the temporary negative key), 0 when it was not stored.</summary>
    Public Function Save() As Integer
        Dim db As DBs.TroubleTicketDB = DBs.DataBaseManager.DataBase(ACLs.TroubleTicketACL.RootNameSpace)
        Dim t As DataTable = db.getTable("Appointment").Clone
        t.Rows.Add(Nothing, subject, details, startTime, endTime, referencedTable, referencedID)
        Dim id As Integer = db.WriteTable(t, "dbo.Appointment")
        If id <> 0 AndAlso relations.Count > 0 Then
            Dim rel As DataTable = db.getTable("AppointmentRelation").Clone
            For Each r In relations
                rel.Rows.Add(Nothing, id, r.usersID)
            Next
            If db.WriteTable(rel, "dbo.AppointmentRelation") = 0 Then LogManager.logError(Nothing, "Teilnehmer des Termins " & id & " konnten nicht gespeichert werden.", True)
        End If
        Return id
    End Function
End Class

''' <summary>A user taking part in an appointment (table AppointmentRelation).</summary>
Public Class AppointmentRelation
    Friend usersID As Integer

    Friend Sub New(usersID As Integer)
        Me.usersID = usersID
    End Sub
End Class

''' <summary>Reads appointments of the Trouble Ticket System's database.</summary>
Public Class CalendarManager
    ''' <summary>The appointments whose referencedID is the given ID (tickets).</summary>
    Public Shared Function getAppointmentsByObjectID(id As Integer) As List(Of Appointment)
        Dim t As DataTable = DBs.DataBaseManager.DataBase(ACLs.TroubleTicketACL.RootNameSpace).getTable("Appointment")
        Return (From r As DataRow In t.Rows Where r("ReferencedID").ToString = id.ToString Select fromRow(r)).ToList
    End Function

    ''' <summary>One AppointmentRelation per assignment not marked deleted.</summary>
    Public Shared Function TranslateAssignmentsToCalendarAssignments(l As List(Of ACLs.Assignment)) As List(Of AppointmentRelation)
        Return (From a In l Where Not a.isDeleted Select New AppointmentRelation(a.users.usersID)).ToList
    End Function

    Friend Shared Function getAppointmentsByUser(ns As String, usersID As Integer) As List(Of Appointment)
        Dim db As DBs.TroubleTicketDB = DBs.DataBaseManager.DataBase(ns)
        Dim ids As New HashSet(Of Integer)(From r As DataRow In db.getTable("AppointmentRelation").Rows Where CInt(r("UsersID")) = usersID Select CInt(r("AppointmentID")))
        Return (From r As DataRow In db.getTable("Appointment").Rows Where ids.Contains(CInt(r("AppointmentID"))) Select fromRow(r)).ToList
    End Function

    Private Shared Function fromRow(r As DataRow) As Appointment
        Return New Appointment(r("Subject").ToString, r("Details").ToString, Nothing, Nothing, Nothing) With {
            .startTime = If(IsDBNull(r("StartTime")), Nothing, CType(r("StartTime"), Date?)),
            .endTime = If(IsDBNull(r("EndTime")), Nothing, CType(r("EndTime"), Date?)),
            .referencedID = r("ReferencedID").ToString, .referencedTable = r("ReferencedTable").ToString}
    End Function
End Class
