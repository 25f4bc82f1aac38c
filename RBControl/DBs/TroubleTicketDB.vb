Imports Npgsql

Namespace DBs
    ''' <summary>
    ''' The tables of one root namespace, loaded from PostgreSQL into dsData. Table names come in as
    ''' "dbo.Ticket" (schema dbo, case-exact quoted identifiers); the key of every table is its first
    ''' column. Writes go to the server and into dsData. When the server cannot be reached, a write
    ''' is applied to dsData and kept in the offline file (see DataBaseManager.MakeOfflineChanges).
    ''' </summary>
    Partial Public Class TroubleTicketDB
        Public dsData As New DataSet
        Public Event ChangedDataSet()

        Friend Shared ReadOnly TicketTables As String() = {"State", "Ticket", "Activity", "ActivityArticle", "BillingArticle", "Dictionary", "Users", "Assignment", "Appointment", "AppointmentRelation"}
        Friend Shared ReadOnly WiWaTables As String() = {"Customer", "Customer_Employee", "Vendor", "Vendor_Employee", "Article"}
        Friend ConnectionString As String = ""
        Friend WiWaConnectionString As String = ""
        Private ReadOnly rootNameSpace As String
        Private heldConnection As NpgsqlConnection

        Friend Sub New(ns As String)
            rootNameSpace = ns
        End Sub

        Public Function getTable(name As String) As DataTable
            Return dsData.Tables(name)
        End Function

        ''' <summary>Inserts every row of t (whatever its RowState); returns the last new ID (also put into the row), its temporary negative key when kept offline, 0 on failure.</summary>
        Public Function WriteTable(t As DataTable, dbTable As String) As Integer
            Return writeTableHoldConn(t, dbTable, False, Nothing)
        End Function

        ''' <summary>As WriteTable; with holdConnection the connection stays open for the next write (conn: callers pass Nothing, unused).</summary>
        Public Function writeTableHoldConn(t As DataTable, dbTable As String, holdConnection As Boolean, conn As Object) As Integer
            Return execute("Write", t, dbTable, holdConnection, False)
        End Function

        ''' <summary>Updates the rows by primary key; True when all were updated (or kept offline).</summary>
        Public Function UpdateTable(t As DataTable, dbTable As String) As Boolean
            Return execute("Update", t, dbTable, False, False) <> 0
        End Function

        ''' <summary>Deletes the rows by primary key (a Deleted row by its original key); True when all were deleted (or kept offline).</summary>
        Public Function DeleteTable(t As DataTable, dbTable As String) As Boolean
            Return execute("Delete", t, dbTable, False, False) <> 0
        End Function

        ''' <summary>The state of a group with the lowest GroupOrder (initial True) or the highest (initial False: closed/done); 0 if none.</summary>
        Public Function getStateID(group As String, initial As Boolean) As Integer
            Dim states = From r As DataRow In getTable("State").Rows
                         Where CStr(r("StateGroup")) = group
                         Order By CInt(r("GroupOrder"))
                         Select CInt(r("StateID"))
            If Not states.Any() Then Return 0
            Return If(initial, states.First(), states.Last())
        End Function

        ''' <summary>The newest stored ticket of the customer that is not closed; 0 for none.</summary>
        Public Function GetOpenTickets(customerID As Integer) As Integer
            Dim rows As DataRow() = getTable("Ticket").Select($"CustomerID = {customerID} AND StateID <> {getStateID("Ticket", False)} AND TicketID > 0", "TicketID DESC")
            Return If(rows.Length > 0, CInt(rows(0)("TicketID")), 0)
        End Function

        ''' <summary>The customer (with the contact, if a contact's number matched) for a phone number; Nothing when none.</summary>
        Public Function SelectCustomerFromTelNumber(number As String) As DataRow
            Return selectFromTelNumber("Customer", "CustomerID", "Customer_Employee", {"Phone", "Phone2", "Mobile"}, number)
        End Function

        ''' <summary>The vendor (with the contact, if a contact's number matched) for a phone number; Nothing when none.</summary>
        Public Function SelectSupplierFromTelNumber(number As String) As DataRow
            Return selectFromTelNumber("Vendor", "VendorID", "Vendor_Employee", {"Phone"}, number)
        End Function

        ''' <summary>
        ''' A view over a copy of the rows of t that have an Assignment row for t's table: for user
        ''' value, for any user when value is "", and with unassigned True the rows that have none at all.
        ''' </summary>
        Public Function createRelationFilteredView(t As DataTable, column As String, value As Object, unassigned As Boolean) As DataView
            Dim anyUser As Boolean = value Is Nothing OrElse value.ToString() = ""
            Dim assigned As New HashSet(Of Integer)(
                From a As DataRow In getTable("Assignment").Rows
                Where CStr(a("TableName")) = t.TableName AndAlso (unassigned OrElse anyUser OrElse Equals(a(column), CInt(value)))
                Select CInt(a("ObjectID")))
            Dim result As DataTable = t.Clone()
            For Each r As DataRow In t.Rows
                If r.RowState <> DataRowState.Deleted AndAlso assigned.Contains(CInt(r(0))) <> unassigned Then result.ImportRow(r)
            Next
            Return New DataView(result)
        End Function

        Private Function selectFromTelNumber(company As String, key As String, employees As String, phones As String(), number As String) As DataRow
            Dim digits As String = CallerLookup.onlyDigits(number)
            If digits = "" Then Return Nothing
            Dim contactPhones As String = String.Join(", ", From p In phones Select "regexp_replace(e.""" & p & """, '\D', '', 'g')")
            Dim sql As String = $"SELECT c.""Name1"", c.""Name2"", e.""Title"" AS ""Anrede"", e.""Name"" AS ""Vorname"", e.""SurName"" AS ""Name"" " &
                $"FROM dbo.""{company}"" c LEFT JOIN dbo.""{employees}"" e ON e.""ReferencedID"" = c.""{key}"" " &
                $"AND @n IN ({contactPhones}) " &
                $"WHERE e.""ReferencedID"" IS NOT NULL OR regexp_replace(c.""Phone"", '\D', '', 'g') = @n " &
                $"ORDER BY e.""ReferencedID"" IS NULL LIMIT 1"
            Dim conn As NpgsqlConnection = connect(WiWaConnectionString)
            If conn Is Nothing Then Return Nothing
            Try
                Using cmd As New NpgsqlCommand(sql, conn), da As New NpgsqlDataAdapter(cmd)
                    cmd.Parameters.AddWithValue("n", digits)
                    Dim result As New DataTable
                    da.Fill(result)
                    Return If(result.Rows.Count > 0, result.Rows(0), Nothing)
                End Using
            Catch ex As Exception
                LogManager.logError(ex, "Telefonnummer " & number & " konnte nicht gesucht werden.", True)
                Return Nothing
            Finally
                conn.Dispose()
            End Try
        End Function

#Region "Server access"
        Private Shared Function tableOf(dbTable As String) As String
            Return dbTable.Substring(dbTable.IndexOf(".") + 1)
        End Function

        Private Function connectionFor(table As String) As String
            Return If(WiWaTables.Contains(table), WiWaConnectionString, ConnectionString)
        End Function

        ''' <summary>An open connection, or Nothing (and the offline event) when the server cannot be reached.</summary>
        Private Function connect(cs As String) As NpgsqlConnection
            Try
                Dim conn As New NpgsqlConnection(cs)
                conn.Open()
                DataBaseManager.reportConnection(cs, True)
                Return conn
            Catch ex As Exception
                LogManager.logError(ex, "Datenbank nicht erreichbar.", True)
                DataBaseManager.reportConnection(cs, False)
                Return Nothing
            End Try
        End Function

        ''' <summary>Fills dsData (all tables, or only the named one) from the server; False when it cannot be reached.</summary>
        Friend Function loadTables(only As String) As Boolean
            For Each group In {TicketTables, WiWaTables}
                Dim names = group.Where(Function(n) only Is Nothing OrElse n.Equals(only, StringComparison.OrdinalIgnoreCase)).ToList()
                If names.Count = 0 Then Continue For
                Dim conn As NpgsqlConnection = connect(connectionFor(names(0)))
                If conn Is Nothing Then Return False
                Using conn
                    For Each name In names
                        Using da As New NpgsqlDataAdapter($"SELECT * FROM dbo.""{name}"" ORDER BY 1", conn)
                            Dim tbl As DataTable = getTable(name)
                            If tbl Is Nothing Then
                                tbl = dsData.Tables.Add(name)
                                da.Fill(tbl)
                                Dim key As DataColumn = tbl.Columns(0)
                                tbl.PrimaryKey = {key}
                                key.AutoIncrement = True
                                key.AutoIncrementSeed = -1
                                key.AutoIncrementStep = -1
                            Else
                                tbl.Clear()
                                da.Fill(tbl)
                            End If
                        End Using
                    Next
                End Using
            Next
            For Each rel In {"Customer", "Vendor"}
                If dsData.Relations(rel & "_Employee") Is Nothing AndAlso getTable(rel) IsNot Nothing AndAlso getTable(rel & "_Employee") IsNot Nothing Then
                    dsData.Relations.Add(rel & "_Employee", getTable(rel).Columns(0), getTable(rel & "_Employee").Columns("ReferencedID"), False)
                End If
            Next
            Return True
        End Function

        Friend Sub raiseChangedDataSet()
            RaiseEvent ChangedDataSet()
        End Sub

        ''' <summary>
        ''' Writes, updates or deletes the rows of t on the server and in dsData. Returns the last new
        ''' ID (Write) or 1 (Update, Delete) on success, 0 on failure; when the server cannot be reached
        ''' the change is applied to dsData and kept offline (see keepOffline), and a replay gives -1.
        ''' </summary>
        Friend Function execute(op As String, t As DataTable, dbTable As String, hold As Boolean, replay As Boolean) As Integer
            Dim table As String = tableOf(dbTable)
            Dim conn As NpgsqlConnection = heldConnection
            heldConnection = Nothing
            If conn Is Nothing OrElse conn.State <> ConnectionState.Open Then conn = connect(connectionFor(table))
            If conn Is Nothing Then
                If Not replay Then Return keepOffline(op, t, dbTable)
                Return -1
            End If
            Dim result As Integer = 0
            Try
                Dim key As String = keyOf(t, table)
                For Each r As DataRow In t.Rows
                    If op = "Delete" Then
                        Dim id As Object = If(r.RowState = DataRowState.Deleted, r(key, DataRowVersion.Original), r(key))
                        result = command(conn, $"DELETE FROM dbo.""{table}"" WHERE ""{key}"" = @p0", {id}).ExecuteNonQuery()
                        If result = 1 Then storeRow(table, id, Nothing)
                    ElseIf r.RowState <> DataRowState.Deleted Then
                        Dim cols = (From c As DataColumn In t.Columns Where c.ColumnName <> key AndAlso (op = "Update" OrElse Not IsDBNull(r(c)))).ToList()
                        Dim values As New List(Of Object)(From c In cols Select r(c))
                        If op = "Update" Then
                            values.Add(r(key))
                            Dim sets As String = String.Join(", ", From i In Enumerable.Range(0, cols.Count) Select $"""{cols(i).ColumnName}"" = @p{i}")
                            result = command(conn, $"UPDATE dbo.""{table}"" SET {sets} WHERE ""{key}"" = @p{cols.Count}", values.ToArray()).ExecuteNonQuery()
                            If result = 1 Then storeRow(table, r(key), cols.ToDictionary(Function(c) c.ColumnName, Function(c) r(c)))
                        Else
                            Dim names As String = String.Join(", ", From c In cols Select """" & c.ColumnName & """")
                            Dim params As String = String.Join(", ", From i In Enumerable.Range(0, cols.Count) Select "@p" & i)
                            Dim stored As New Dictionary(Of String, Object)
                            Using rd As NpgsqlDataReader = command(conn, $"INSERT INTO dbo.""{table}"" ({names}) VALUES ({params}) RETURNING *", values.ToArray()).ExecuteReader()
                                rd.Read()
                                For i As Integer = 0 To rd.FieldCount - 1
                                    stored(rd.GetName(i)) = rd.GetValue(i)
                                Next
                            End Using
                            result = CInt(stored(key))
                            ' A kept offline row, or a caller's pending (Added) row of dsData with the
                            ' same temporary key, becomes the stored row; otherwise the row is added.
                            Dim pending As DataRow = getTable(table)?.Rows.Find(r(key))
                            If replay OrElse (pending IsNot Nothing AndAlso pending.RowState = DataRowState.Added) Then
                                storeRow(table, r(key), stored)
                            Else
                                storeRow(table, result, stored)
                            End If
                            ' The caller's own row gets what the server stored (the new key, the defaults).
                            If r.Table IsNot getTable(table) Then
                                For Each c As DataColumn In t.Columns
                                    If stored.ContainsKey(c.ColumnName) Then r(c) = stored(c.ColumnName)
                                Next
                            End If
                        End If
                    End If
                    If result <= 0 Then Exit For
                Next
                If result > 0 Then RaiseEvent ChangedDataSet()
            Catch ex As Exception
                LogManager.logError(ex, $"{op} {dbTable} fehlgeschlagen.", True)
                result = 0
            Finally
                If hold Then heldConnection = conn Else conn.Dispose()
            End Try
            Return result
        End Function

        Private Function keyOf(t As DataTable, table As String) As String
            Return If(getTable(table)?.PrimaryKey(0).ColumnName, t.Columns(0).ColumnName)
        End Function

        ''' <summary>
        ''' Applies a change that cannot reach the server to dsData (a written row gets a temporary
        ''' negative key there and in t, unless it is, or copies, a pending row of dsData) and keeps
        ''' it, with those keys, in the offline file. Returns the last temporary key (Write), else -1.
        ''' </summary>
        Private Function keepOffline(op As String, t As DataTable, dbTable As String) As Integer
            Dim table As String = tableOf(dbTable)
            Dim key As String = keyOf(t, table)
            Dim kept As DataTable = t.Clone()
            kept.TableName = table
            Dim result As Integer = -1
            For Each r As DataRow In t.Rows
                Dim version As DataRowVersion = If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                If op <> "Delete" AndAlso r.RowState = DataRowState.Deleted Then Continue For
                Dim copy As DataRow = kept.Rows.Add((From c As DataColumn In t.Columns Select r(c, version)).ToArray())
                Dim values = (From c As DataColumn In t.Columns Where c.ColumnName <> key).ToDictionary(Function(c) c.ColumnName, Function(c) r(c, version))
                If op = "Delete" Then
                    storeRow(table, copy(key), Nothing)
                ElseIf op = "Update" Then
                    storeRow(table, copy(key), values)
                ElseIf getTable(table) IsNot Nothing Then
                    Dim pending As DataRow = getTable(table).Rows.Find(r(key))
                    If r.Table IsNot getTable(table) AndAlso (pending Is Nothing OrElse pending.RowState <> DataRowState.Added) Then r(key) = getTable(table).NewRow()(key)
                    values(key) = r(key)
                    storeRow(table, r(key), values)
                    copy(key) = r(key)
                    result = CInt(r(key))
                End If
            Next
            DataBaseManager.keepChange(rootNameSpace, op, dbTable, kept)
            RaiseEvent ChangedDataSet()
            Return result
        End Function

        Private Shared Function command(conn As NpgsqlConnection, sql As String, values As Object()) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Puts values into the dsData row with key id (the row gets the key in values), adds a row
        ''' when there is none, or removes the row when values is Nothing.
        ''' </summary>
        Private Sub storeRow(table As String, id As Object, values As Dictionary(Of String, Object))
            Dim tbl As DataTable = getTable(table)
            If tbl Is Nothing Then Return
            Dim row As DataRow = tbl.Rows.Find(id)
            If values Is Nothing Then
                If row IsNot Nothing Then tbl.Rows.Remove(row)
                Return
            End If
            If row Is Nothing Then row = tbl.NewRow()
            For Each v In values
                If tbl.Columns.Contains(v.Key) Then row(v.Key) = v.Value
            Next
            If row.RowState = DataRowState.Detached Then tbl.Rows.Add(row)
            row.AcceptChanges()
        End Sub
#End Region
    End Class
End Namespace
