Imports RBControl.Configs

''' <summary>
''' The options page of the Trouble Ticket System's config. It shows the stored values and writes
''' the edited ones back only in saveConfig.
''' </summary>
Public Class UCTroubleTicketConf
    Public Sub New()
        InitializeComponent()
        Try
            ' Without a saved config the defaults are shown, and getConfig's default-config notice is
            ' not raised again while the user is entering the first config.
            Dim config As TroubleTicketConfig = If(ConfigManager.isDefaultConfig(TroubleTicketConfig.RootNameSpace),
                New TroubleTicketConfig, ConfigManager.getConfig(TroubleTicketConfig.RootNameSpace))
            txtConnectionString.Text = config.ConnectionString
            txtWiWaConnectionString.Text = config.WiWaConnectionString
            chkCTIAvailable.IsChecked = config.CTIAvailable
            txtCTIDeviceID.Text = config.CTIDeviceID
            txtCTITimer.Text = config.CTITimer.ToString
            txtOwnCustomerID.Text = config.OwnCustomerID.ToString
            chkLogDebug.IsChecked = config.logDebug
        Catch ex As Exception
            LogManager.logError(ex, "UCTroubleTicketConf - Konfiguration konnte nicht geladen werden. ", True)
        End Try
    End Sub

    ''' <summary>
    ''' The edits go into the namespace's one config object, which the options window holds too, so
    ''' what it saved just before (the standard billing article) is kept. A number that does not parse leaves the stored value.
    ''' </summary>
    Public Sub saveConfig()
        Try
            Dim config As TroubleTicketConfig = ConfigManager.getConfig(TroubleTicketConfig.RootNameSpace)
            Dim number As Integer
            config.ConnectionString = txtConnectionString.Text.Trim
            config.WiWaConnectionString = txtWiWaConnectionString.Text.Trim
            config.CTIAvailable = chkCTIAvailable.IsChecked.GetValueOrDefault
            config.CTIDeviceID = txtCTIDeviceID.Text.Trim
            If Integer.TryParse(txtCTITimer.Text, number) AndAlso number > 0 Then config.CTITimer = number
            If Integer.TryParse(txtOwnCustomerID.Text, number) Then config.OwnCustomerID = number
            config.logDebug = chkLogDebug.IsChecked.GetValueOrDefault
            ConfigManager.saveConfig(config)
        Catch ex As Exception
            LogManager.logError(ex, "UCTroubleTicketConf - Konfiguration konnte nicht gespeichert werden. ", True)
        End Try
    End Sub
End Class
