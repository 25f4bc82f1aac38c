Imports RBControl
Imports RBControl.Configs

Public Class ConfigTests
    <Fact>
    Public Sub DefaultConfigThenSaveAndReload()
        IO.File.Delete(IO.Path.Combine(TestDatabase.ConfigFolder(), "TroubleTicketSystem.config.xml"))
        Dim raised As String = Nothing
        Dim handler As ConfigManager.defaultConfigLoadedEventHandler = Sub(ns) raised = ns
        AddHandler ConfigManager.defaultConfigLoaded, handler
        Try
            Dim c As TroubleTicketConfig = ConfigManager.getConfig("TroubleTicketSystem")
            Assert.Equal("TroubleTicketSystem", raised)
            Assert.True(ConfigManager.isDefaultConfig("TroubleTicketSystem"))
            Assert.Equal("", c.ConnectionString & c.WiWaConnectionString)
            Assert.False(c.CTIAvailable)

            c.ConnectionString = "Host=db1"
            c.CTIAvailable = True
            c.frmCTIPosition = New Drawing.Point(10, 20)
            ConfigManager.saveConfig(c)
            raised = Nothing
            Dim reloaded As TroubleTicketConfig = ConfigManager.getConfig("TroubleTicketSystem")
            Assert.Null(raised)
            Assert.False(ConfigManager.isDefaultConfig("TroubleTicketSystem"))
            Assert.Equal("Host=db1", reloaded.ConnectionString)
            Assert.True(reloaded.CTIAvailable)
            Assert.Equal(20, reloaded.frmCTIPosition.Y)
        Finally
            RemoveHandler ConfigManager.defaultConfigLoaded, handler
        End Try
    End Sub

    <Fact>
    Public Sub LogEntriesAreAppendedWithExceptionText()
        Dim folder As String = TestDatabase.ConfigFolder()
        LogManager.logFatalError(New InvalidOperationException("kaputt"), "Fatal-Test")
        LogManager.logError(Nothing, "Fehler-Test", True)
        Logger.LogWriter.logError("Logger-Test", True)
        Dim log As String = IO.File.ReadAllText(IO.Path.Combine(folder, "TroubleTicketSystem.log"))
        Assert.Matches("FATAL Fatal-Test\r?\nSystem.InvalidOperationException: kaputt", log)
        Assert.Contains("ERROR Fehler-Test", log)
        Assert.Contains("ERROR Logger-Test", log)
    End Sub
End Class
