Namespace ACLs
    ''' <summary>
    ''' The users (table Users) and their assignments to tickets and activities (table Assignment) of a
    ''' root namespace, read from and written to that namespace's TroubleTicketDB.
    ''' </summary>
    Public Class ACLManager
        Public Shared Event ACLInitialized(RNS As String)
        Private Shared acls As New Dictionary(Of String, TroubleTicketACL)

        ''' <summary>The namespace's one ACL object; InitializeACL refills its Users.</summary>
        Public Shared Function getCompleteACL(ns As String) As TroubleTicketACL
            If Not acls.ContainsKey(ns) Then loadUsers(ns)
            Return acls(ns)
        End Function

        ''' <summary>Reads the users of the namespace again and raises ACLInitialized.</summary>
        Public Shared Sub InitializeACL(ns As String)
            loadUsers(ns)
            RaiseEvent ACLInitialized(ns)
        End Sub

        Private Shared Sub loadUsers(ns As String)
            Dim acl As TroubleTicketACL = Nothing
            If Not acls.TryGetValue(ns, acl) Then
                acl = New TroubleTicketACL
                acls(ns) = acl
            End If
            acl.Users.Clear()
            Dim t As DataTable = DBs.DataBaseManager.DataBase(ns).getTable("Users")
            If t Is Nothing Then Return
            For Each r As DataRow In t.Rows
                acl.Users.Add(New Users With {.usersID = CInt(r("UsersID")), .fullName = r("FullName").ToString,
                    .abbreviatedName = r("AbbreviatedName").ToString, .login = r("Login").ToString, .rootNameSpace = ns})
            Next
        End Sub

        ''' <summary>The user whose Login is Environment.UserName (case ignored), Nothing if none.</summary>
        Public Shared Function getCurrentUser(ns As String) As Users
            Return getCompleteACL(ns).Users.Find(Function(u) String.Equals(u.login, Environment.UserName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Shared Function getUserObject(ns As String, usersID As Integer) As Users
            Return getCompleteACL(ns).Users.Find(Function(u) u.usersID = usersID)
        End Function

        ''' <summary>The stored assignments of one object; those of unknown users are left out.</summary>
        Public Shared Function getAssignmentsByObjectID(ns As String, table As String, id As Integer) As List(Of Assignment)
            Dim result As New List(Of Assignment)
            For Each r As DataRow In DBs.DataBaseManager.DataBase(ns).getTable("Assignment").Rows
                If r("TableName").ToString = table AndAlso CInt(r("ObjectID")) = id AndAlso r("RootNameSpace").ToString = ns Then
                    Dim user As Users = getUserObject(ns, CInt(r("UsersID")))
                    If user IsNot Nothing Then
                        result.Add(New Assignment(user, id, table, ns, CInt(r("AccessLevel"))) With {.accessRightID = CInt(r("AssignmentID"))})
                    End If
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Stores the assignments never stored (and gives them their accessRightID), deletes the
        ''' stored ones marked deleted and removes every marked one from the list. Throws when the
        ''' database refuses.
        ''' </summary>
        Public Shared Sub saveAssignments(ns As String, assignments As List(Of Assignment))
            Dim db As DBs.TroubleTicketDB = DBs.DataBaseManager.DataBase(ns)
            For Each a As Assignment In assignments.ToList
                Dim t As DataTable = db.getTable("Assignment").Clone
                If a.isDeleted Then
                    If a.accessRightID.GetValueOrDefault > 0 Then
                        t.Rows.Add(a.accessRightID)
                        If Not db.DeleteTable(t, "dbo.Assignment") Then Throw New ApplicationException("Zuordnung " & a.accessRightID & " konnte nicht gelöscht werden.")
                    End If
                    assignments.Remove(a)
                ElseIf a.accessRightID.GetValueOrDefault = 0 Then
                    t.Rows.Add(Nothing, a.users.usersID, a.tableName, a.objectID, a.rootNameSpace, a.accessLevel)
                    Dim id As Integer = db.WriteTable(t, "dbo.Assignment")
                    If id = 0 Then Throw New ApplicationException("Zuordnung von " & a.users.fullName & " konnte nicht gespeichert werden.")
                    a.accessRightID = id
                End If
            Next
        End Sub

        ''' <summary>True when the list holds an assignment of the user not marked deleted.</summary>
        Public Shared Function isUserAssignedTo(assignments As List(Of Assignment), user As Users) As Boolean
            Return assignments IsNot Nothing AndAlso assignments.Exists(Function(a) Not a.isDeleted AndAlso a.users.Equals(user))
        End Function
    End Class
End Namespace
