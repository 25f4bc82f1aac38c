' Opens a splash window at start-up, and sends start-up failures and any exception left unhandled
' on the UI dispatcher to LogManager as fatal errors.
Imports RBControl

Class Application
    Dim fSplash As frmSplash

    Private Sub Application_Startup(ByVal sender As System.Object, ByVal e As System.Windows.StartupEventArgs)
        Try
            fSplash = New frmSplash
            fSplash.Show()
        Catch ex As Exception
            LogManager.logFatalError(ex, "Fehler beim initialisieren des Splashscreens: ")
        End Try
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        LogManager.logFatalError(e.Exception, "Unhandled Exception: ")
        ' Marking the exception handled keeps WPF from shutting the application down after it is
        ' logged.
        e.Handled = True
    End Sub

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            ' A new AssemblyInfo is built on every read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
