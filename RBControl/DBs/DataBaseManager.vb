Namespace DBs
    ''' <summary>Holds one TroubleTicketDB per root namespace and its online/offline state.</summary>
    Public Class DataBaseManager
        Public Shared Event dataBaseInitialized(RNS As String)
        Public Shared Event allOnline()
        Public Shared Event connectionStringOffline(connectionString As String)
        Public Shared Event refreshComplete(RNS As String, tableName As String)
        Public Shared offlineDataAvailable As Boolean

        Public Shared Function DataBase(ns As String) As TroubleTicketDB
            Return New TroubleTicketDB
        End Function

        Public Shared Sub InitializeDataBase(ns As String, flag As Boolean)
        End Sub

        Public Shared Function isDBInitialized(ns As String) As Boolean
            Return False
        End Function

        Public Shared Sub MakeOfflineChanges(ns As String)
        End Sub

        Public Shared Sub CheckForOfflineData(ns As String)
        End Sub

        Public Shared Sub RefreshData(ns As String, table As Object, flag As Boolean)
        End Sub
    End Class
End Namespace
