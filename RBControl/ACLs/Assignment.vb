Namespace ACLs
    ''' <summary>
    ''' A user assigned to an object (a ticket or an activity), a row of the table Assignment.
    ''' accessRightID is that row's ID, Nothing while the assignment has never been stored. Delete only
    ''' marks it; ACLManager.saveAssignments removes marked ones from the table and the list.
    ''' </summary>
    Public Class Assignment
        Public ReadOnly Property users As Users
        Public Property accessRightID As Integer?
        Friend objectID As Integer
        Friend tableName As String
        Friend rootNameSpace As String
        Friend accessLevel As Integer
        Private deleted As Boolean

        Public Sub New(user As Users, objectID As Integer, table As String, rootNs As String, accessLevel As Integer)
            Me.users = user
            Me.objectID = objectID
            Me.tableName = table
            Me.rootNameSpace = rootNs
            Me.accessLevel = accessLevel
        End Sub

        Public ReadOnly Property isDeleted As Boolean
            Get
                Return deleted
            End Get
        End Property

        Public Sub Delete()
            deleted = True
        End Sub

        Public Sub Undelete()
            deleted = False
        End Sub
    End Class
End Namespace
