Imports Npgsql
Imports RBControl.Configs
Imports RBControl.DBs

' The tests share one config folder, one DataBaseManager and one server: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Creates a fresh database on the server named by TTS_TEST_SERVER, loads the shipped
''' RBControl/Database/TroubleTicketSystem.sql into it, points the TroubleTicketSystem config (both
''' connection strings) at it and initializes DataBaseManager for "TroubleTicketSystem".
''' The config, log and offline files go to a temporary folder (XDG_CONFIG_HOME is set for this
''' test process on first use of this class), never to the user's real ones: call ConfigFolder or
''' Create before a test touches ConfigManager or LogManager.
''' </summary>
Public Class TestDatabase
    ''' <summary>The connection string of the database made by the last Create.</summary>
    Public Shared ConnectionString As String

    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Path.Combine(IO.Path.GetTempPath(), "tts-tests-" & Guid.NewGuid().ToString("N")))
    End Sub

    ''' <summary>The folder of the config, log and offline files during the tests.</summary>
    Public Shared Function ConfigFolder() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TroubleTicketSystem")
    End Function

    Public Shared Function Create() As TroubleTicketDB
        Dim name As String = "tts_" & Guid.NewGuid().ToString("N")
        Execute($"CREATE DATABASE {name}", Environment.GetEnvironmentVariable("TTS_TEST_SERVER"))
        ConnectionString = New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TTS_TEST_SERVER")) With {.Database = name}.ToString()
        Execute(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "TroubleTicketSystem.sql")))
        ConfigManager.saveConfig(New TroubleTicketConfig With {.ConnectionString = ConnectionString, .WiWaConnectionString = ConnectionString})
        DataBaseManager.InitializeDataBase("TroubleTicketSystem", True)
        Return DataBaseManager.DataBase("TroubleTicketSystem")
    End Function

    ''' <summary>Runs SQL on the test database (or the given server) and returns the first value.</summary>
    Public Shared Function Execute(sql As String, Optional server As String = Nothing) As Object
        Using conn As New NpgsqlConnection(If(server, ConnectionString)), cmd As New NpgsqlCommand(sql, conn)
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Class
