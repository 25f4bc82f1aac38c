Namespace FilterManager
    ''' <summary>A filter of the dashboard: Tag names the view ("Ticket" or "Activity"), Label its caption,
    ''' Value the RowFilter expression.</summary>
    Public Class Filter
        Public Property Tag As String
        Public Property Label As String
        Public Property Value As String
    End Class
End Namespace
