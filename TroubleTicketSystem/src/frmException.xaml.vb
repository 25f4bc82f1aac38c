Imports System.ComponentModel
Imports System.Windows

Public Class frmException
    Dim strError As String
    Public Sub New(ByVal sError As String)
        InitializeComponent()
        strError = sError
    End Sub

    Private Sub btnSendError_Click(sender As Object, e As RoutedEventArgs) Handles btnSendError.Click
        My.Computer.Clipboard.SetText(strError)
        ' Opens the default mailto handler with the error (encoded for the link) as the body; the
        ' clipboard holds the same text.
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(String.Format("mailto:support@helpdesk.example?subject=Fehler im Tickensystem aufgetreten&body={0}", Uri.EscapeDataString(strError))))
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Every way of closing, by either button or the title bar, ends the whole application.
    ''' </summary>
    Private Sub ExceptionWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Application.Current.Shutdown()
    End Sub
End Class
