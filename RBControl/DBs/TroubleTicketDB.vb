Namespace DBs
    ''' <summary>The tables of one root namespace, loaded from PostgreSQL into dsData.</summary>
    Partial Public Class TroubleTicketDB
        Public dsData As New DataSet
        Public Event ChangedDataSet()

        Public Function getTable(name As String) As DataTable
            Return dsData.Tables(name)
        End Function

        Public Function WriteTable(t As DataTable, dbTable As String) As Integer
            Return 0
        End Function

        Public Function UpdateTable(t As DataTable, dbTable As String) As Boolean
            Return False
        End Function

        Public Function DeleteTable(t As DataTable, dbTable As String) As Boolean
            Return False
        End Function

        Public Function writeTableHoldConn(t As DataTable, dbTable As String, holdConnection As Boolean, conn As Object) As Integer
            Return 0
        End Function

        Public Function getStateID(group As String, flag As Boolean) As Integer
            Return 0
        End Function

        Public Function GetOpenTickets(customerID As Integer) As Integer
            Return 0
        End Function

        Public Function SelectCustomerFromTelNumber(number As String) As DataRow
            Return Nothing
        End Function

        Public Function SelectSupplierFromTelNumber(number As String) As DataRow
            Return Nothing
        End Function

        Public Function createRelationFilteredView(t As DataTable, column As String, value As Object, flag As Boolean) As DataView
            Return New DataView(t)
        End Function
    End Class
End Namespace
