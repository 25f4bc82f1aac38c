''' <summary>
''' Appends every entry (time, kind, message, exception text) to one plain log file,
''' TroubleTicketSystem.log in the user's application-data folder (see ConfigManager). Logging
''' never throws: a fatal error is logged and the program goes on.
''' The Boolean flags of the callers are always True; every entry is written.
''' </summary>
Public Class LogManager
    Private Shared ReadOnly fileLock As New Object

    Public Shared Sub logFatalError(ex As Exception, msg As String)
        write("FATAL", msg, ex)
    End Sub

    Public Shared Sub logError(ex As Exception, msg As String, flag As Boolean)
        write("ERROR", msg, ex)
    End Sub

    Public Shared Sub logDebug(msg As String, flag As Boolean)
        write("DEBUG", msg, Nothing)
    End Sub

    Friend Shared Function logFile() As String
        Return Path.Combine(Configs.ConfigManager.dataFolder(), "TroubleTicketSystem.log")
    End Function

    Private Shared Sub write(kind As String, msg As String, ex As Exception)
        Try
            Dim line As String = $"{Now:yyyy-MM-dd HH:mm:ss} {kind} {msg}"
            If ex IsNot Nothing Then line &= Environment.NewLine & ex.ToString()
            SyncLock fileLock
                File.AppendAllText(logFile(), line & Environment.NewLine)
            End SyncLock
        Catch
        End Try
    End Sub
End Class

''' <summary>The instance form of LogManager used by frmCTI and ActivityWindow.</summary>
Public Class Logger
    Public Shared LogWriter As New Logger

    Public Sub logFatalError(msg As String)
        LogManager.logFatalError(Nothing, msg)
    End Sub

    Public Sub logError(msg As String, flag As Boolean)
        LogManager.logError(Nothing, msg, flag)
    End Sub
End Class
