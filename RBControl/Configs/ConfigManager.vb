Imports System.Xml.Serialization

Namespace Configs
    ''' <summary>
    ''' One config per root namespace, kept as the XML file "&lt;namespace&gt;.config.xml" in the
    ''' folder TroubleTicketSystem of the user's application-data folder (under Mono:
    ''' $XDG_CONFIG_HOME or ~/.config). Without a file a default config is handed out.
    ''' </summary>
    Public Class ConfigManager
        Public Shared Event defaultConfigLoaded(RootNameSpace As String)
        Private Shared ReadOnly serializer As New XmlSerializer(GetType(TroubleTicketConfig))

        ''' <summary>The folder of the config, log and offline files; created when missing.</summary>
        Friend Shared Function dataFolder() As String
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TroubleTicketSystem")
            Directory.CreateDirectory(folder)
            Return folder
        End Function

        Private Shared Function configFile(ns As String) As String
            Return Path.Combine(dataFolder(), ns & ".config.xml")
        End Function

        ''' <summary>Reads the saved config; without one (or when it cannot be read) a default config.</summary>
        Public Shared Function getConfig(ns As String) As TroubleTicketConfig
            If File.Exists(configFile(ns)) Then
                Try
                    Using s As Stream = File.OpenRead(configFile(ns))
                        Return CType(serializer.Deserialize(s), TroubleTicketConfig)
                    End Using
                Catch ex As Exception
                    LogManager.logError(ex, "Konfiguration konnte nicht gelesen werden: " & configFile(ns), True)
                End Try
            End If
            RaiseEvent defaultConfigLoaded(ns)
            Return New TroubleTicketConfig
        End Function

        Public Shared Function isDefaultConfig(ns As String) As Boolean
            Return Not File.Exists(configFile(ns))
        End Function

        Public Shared Sub saveConfig(c As TroubleTicketConfig)
            Using s As Stream = File.Create(configFile(TroubleTicketConfig.RootNameSpace))
                serializer.Serialize(s, c)
            End Using
        End Sub
    End Class
End Namespace
