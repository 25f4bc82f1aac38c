Namespace Configs
    ''' <summary>The settings of the Trouble Ticket System, stored as XML by ConfigManager.</summary>
    Public Class TroubleTicketConfig
        ''' <summary>
        ''' Being Shared, XmlSerializer does not store it; saveConfig uses it to name the file,
        ''' whichever config it is given.
        ''' </summary>
        Public Shared RootNameSpace As String = "TroubleTicketSystem"

        ''' <summary>
        ''' InitializeDataBase copies this and WiWaConnectionString into the namespace's
        ''' TroubleTicketDB.
        ''' </summary>
        Public Property ConnectionString As String = ""
        Public Property WiWaConnectionString As String = ""
        Public Property logDebug As Boolean
        Public Property CTIAvailable As Boolean
        Public Property CTITimer As Integer = 30000
        Public Property CTIDeviceID As String = ""
        Public Property DefaultBillingArticleID As Integer = -1
        Public Property OwnCustomerID As Integer = 50000
        Public Property frmCTIPosition As System.Drawing.Point
        ''' <summary>
        ''' Defaults from these initializers survive deserializing a file that lacks the element.
        ''' </summary>
        Public Property frmCTISize As System.Drawing.Size = New System.Drawing.Size(550, 175)
        Public Property frmTaetigkeitPosition As System.Drawing.Point
        Public Property frmTaetigkeitSize As System.Drawing.Size = New System.Drawing.Size(800, 600)
    End Class
End Namespace
