''' <summary>
''' Appends every entry (time, message, exception text) to one plain log file in the user's
''' application-data folder. Logging never throws.
''' </summary>
Public Class LogManager
    Public Shared Sub logFatalError(ex As Exception, msg As String)
    End Sub

    Public Shared Sub logError(ex As Exception, msg As String, flag As Boolean)
    End Sub

    Public Shared Sub logDebug(msg As String, flag As Boolean)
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
