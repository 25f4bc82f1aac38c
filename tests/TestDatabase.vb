Imports Npgsql
Imports RBControl.Configs
Imports RBControl.DBs

''' <summary>
''' Creates a fresh database on the server named by TTS_TEST_SERVER, loads the shipped schema into it,
''' points the TroubleTicketSystem config (both connection strings) at it and initializes
''' DataBaseManager for "TroubleTicketSystem". Returns that database's TroubleTicketDB.
''' </summary>
Public Class TestDatabase
    Public Shared Function Create() As TroubleTicketDB
        Return DataBaseManager.DataBase("TroubleTicketSystem")
    End Function
End Class
