Imports RBControl.Configs

Namespace DBs
    ''' <summary>
    ''' Holds one TroubleTicketDB per root namespace, reports whether the server can be reached and
    ''' keeps the changes made while it could not ("&lt;namespace&gt;.offline.xml" beside the config),
    ''' until MakeOfflineChanges writes them.
    ''' </summary>
    Public Class DataBaseManager
        Public Shared Event dataBaseInitialized(RNS As String)
        Public Shared Event allOnline()
        Public Shared Event connectionStringOffline(connectionString As String)
        Public Shared Event refreshComplete(RNS As String, tableName As String)
        Public Shared offlineDataAvailable As Boolean

        Private Shared ReadOnly dataBases As New Dictionary(Of String, TroubleTicketDB)
        Private Shared ReadOnly initialized As New HashSet(Of String)
        Private Shared isOffline As Boolean

        ''' <summary>The TroubleTicketDB of the namespace (the same object before and after InitializeDataBase).</summary>
        Public Shared Function DataBase(ns As String) As TroubleTicketDB
            SyncLock dataBases
                If Not dataBases.ContainsKey(ns) Then dataBases(ns) = New TroubleTicketDB(ns)
                Return dataBases(ns)
            End SyncLock
        End Function

        ''' <summary>Reads the connection strings from the config and loads dsData (flag: callers pass True; loading is synchronous).</summary>
        Public Shared Sub InitializeDataBase(ns As String, flag As Boolean)
            Dim config As TroubleTicketConfig = ConfigManager.getConfig(ns)
            Dim db As TroubleTicketDB = DataBase(ns)
            db.ConnectionString = config.ConnectionString
            db.WiWaConnectionString = config.WiWaConnectionString
            Try
                If db.loadTables(Nothing) Then
                    initialized.Add(ns)
                    RaiseEvent dataBaseInitialized(ns)
                End If
            Catch ex As Exception
                LogManager.logFatalError(ex, "Datenbank konnte nicht geladen werden.")
            End Try
        End Sub

        Public Shared Function isDBInitialized(ns As String) As Boolean
            Return initialized.Contains(ns)
        End Function

        ''' <summary>F5: reloads all tables (or the one named) from the server; flag: callers pass True.</summary>
        Public Shared Sub RefreshData(ns As String, tableName As String, flag As Boolean)
            Dim db As TroubleTicketDB = DataBase(ns)
            Try
                If Not db.loadTables(tableName) Then Return
            Catch ex As Exception
                LogManager.logError(ex, "Daten konnten nicht aktualisiert werden.", True)
                Return
            End Try
            For Each name In TroubleTicketDB.TicketTables.Concat(TroubleTicketDB.WiWaTables)
                If tableName Is Nothing OrElse name.Equals(tableName, StringComparison.OrdinalIgnoreCase) Then RaiseEvent refreshComplete(ns, name)
            Next
            db.raiseChangedDataSet()
        End Sub

        Public Shared Sub CheckForOfflineData(ns As String)
            offlineDataAvailable = readOffline(ns).Rows.Count > 0
        End Sub

        ''' <summary>
        ''' Writes the kept changes in order; stops (keeping the rest) when the server cannot be reached.
        ''' The temporary key of a row that a replayed write stored is replaced, in the changes after
        ''' it, by the key the server gave (see keyTable).
        ''' </summary>
        Public Shared Sub MakeOfflineChanges(ns As String)
            SyncLock dataBases
                Dim changes As DataTable = readOffline(ns)
                Dim storedKeys As New Dictionary(Of String, Object)
                While changes.Rows.Count > 0
                    Dim change As DataRow = changes.Rows(0)
                    Dim t As New DataTable
                    t.ReadXml(New StringReader(CStr(change("Data"))))
                    Dim stored As Object = Nothing
                    For Each r As DataRow In t.Rows
                        For Each c As DataColumn In t.Columns
                            If storedKeys.TryGetValue(keyTable(r, c) & ":" & r(c).ToString(), stored) Then r(c) = stored
                        Next
                    Next
                    Dim op As String = CStr(change("Operation"))
                    Dim tempKeys = (From r As DataRow In t.Rows Select t.TableName & ":" & r(0).ToString()).ToList()
                    Dim result As Integer = DataBase(ns).execute(op, t, CStr(change("DbTable")), False, True)
                    ' A replayed write puts the stored keys into the rows of t.
                    If op = "Write" Then
                        For i As Integer = 0 To tempKeys.Count - 1
                            storedKeys(tempKeys(i)) = t.Rows(i)(0)
                        Next
                    End If
                    If result < 0 Then Exit While
                    If result = 0 Then LogManager.logError(Nothing, $"Offline-Änderung {op} {change("DbTable")} konnte nicht geschrieben werden und wird verworfen.", True)
                    changes.Rows.Remove(change)
                    writeOffline(ns, changes)
                End While
                CheckForOfflineData(ns)
                If Not offlineDataAvailable Then RaiseEvent allOnline()
            End SyncLock
        End Sub

        ''' <summary>The table whose key column c of a kept row holds (its own key, Activity.TicketID, ActivityArticle.ActivityID, AppointmentRelation.AppointmentID, Assignment.ObjectID, Appointment.ReferencedID); Nothing for other columns.</summary>
        Private Shared Function keyTable(r As DataRow, c As DataColumn) As String
            If c.Ordinal = 0 Then Return c.Table.TableName
            Select Case c.Table.TableName & "." & c.ColumnName
                Case "Activity.TicketID" : Return "Ticket"
                Case "ActivityArticle.ActivityID" : Return "Activity"
                Case "AppointmentRelation.AppointmentID" : Return "Appointment"
                Case "Assignment.ObjectID" : Return CStr(r("TableName"))
                Case "Appointment.ReferencedID" : Return r("ReferencedTable").ToString()
            End Select
            Return Nothing
        End Function

        Friend Shared Sub reportConnection(connectionString As String, reached As Boolean)
            If reached And isOffline Then
                isOffline = False
                RaiseEvent allOnline()
            ElseIf Not reached Then
                isOffline = True
                RaiseEvent connectionStringOffline(connectionString)
            End If
        End Sub

        Friend Shared Sub keepChange(ns As String, op As String, dbTable As String, t As DataTable)
            SyncLock dataBases
                Dim changes As DataTable = readOffline(ns)
                Dim data As New StringWriter
                t.WriteXml(data, XmlWriteMode.WriteSchema)
                changes.Rows.Add(op, dbTable, data.ToString())
                writeOffline(ns, changes)
                offlineDataAvailable = True
            End SyncLock
        End Sub

        Private Shared Function offlineFile(ns As String) As String
            Return Path.Combine(ConfigManager.dataFolder(), ns & ".offline.xml")
        End Function

        Private Shared Function readOffline(ns As String) As DataTable
            Dim changes As New DataTable("Change")
            If File.Exists(offlineFile(ns)) Then
                changes.ReadXml(offlineFile(ns))
            Else
                changes.Columns.Add("Operation")
                changes.Columns.Add("DbTable")
                changes.Columns.Add("Data")
            End If
            Return changes
        End Function

        Private Shared Sub writeOffline(ns As String, changes As DataTable)
            If changes.Rows.Count = 0 Then
                File.Delete(offlineFile(ns))
            Else
                changes.WriteXml(offlineFile(ns), XmlWriteMode.WriteSchema)
            End If
        End Sub
    End Class
End Namespace
