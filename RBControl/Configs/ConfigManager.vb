Namespace Configs
    ''' <summary>
    ''' One config per root namespace, kept as a small XML file in the user's application-data folder.
    ''' </summary>
    Public Class ConfigManager
        Public Shared Event defaultConfigLoaded(RootNameSpace As String)

        Public Shared Function getConfig(ns As String) As TroubleTicketConfig
            Return New TroubleTicketConfig
        End Function

        Public Shared Function isDefaultConfig(ns As String) As Boolean
            Return True
        End Function

        Public Shared Sub saveConfig(c As TroubleTicketConfig)
        End Sub
    End Class
End Namespace
