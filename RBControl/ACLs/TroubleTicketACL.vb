Namespace ACLs
    ''' <summary>The users of the Trouble Ticket System, filled by ACLManager.InitializeACL.</summary>
    Public Class TroubleTicketACL
        Public Shared RootNameSpace As String = "TroubleTicketSystem"
        Public Users As New List(Of Users)
    End Class
End Namespace
