Namespace ACLs
    ''' <summary>A row of the table Users. Two objects of one user are equal.</summary>
    Public Class Users
        Public Property usersID As Integer
        Public Property fullName As String
        Public Property abbreviatedName As String
        Friend login As String
        Friend rootNameSpace As String

        ''' <summary>The appointments this user takes part in (AppointmentRelation), read on each call.</summary>
        Public ReadOnly Property appointmentList As List(Of Appointment)
            Get
                Return CalendarManager.getAppointmentsByUser(rootNameSpace, usersID)
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As Users = TryCast(obj, Users)
            Return other IsNot Nothing AndAlso other.usersID = usersID
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return usersID
        End Function

        ''' <summary>The user boxes of the main window show their items' text.</summary>
        Public Overrides Function ToString() As String
            Return fullName
        End Function
    End Class
End Namespace
