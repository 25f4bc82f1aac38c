Imports System.Windows
Imports RBControl

Public Class frmSplash
    ''' <summary>
    ''' Runs once the splash is drawn: the main window is created (it loads config and data) and
    ''' shown, then the splash closes. Closing frmMain ends the application, as "Beenden" does.
    ''' </summary>
    Private Sub frmSplash_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Try
            Dim fMain As New frmMain
            AddHandler fMain.Closed, Sub() My.Application.Shutdown()
            fMain.Show()
        Catch ex As Exception
            LogManager.logFatalError(ex, "Fehler beim Starten des Hauptfensters: ")
        End Try
        Me.Close()
    End Sub
End Class
