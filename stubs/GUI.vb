' Stand-in for the host's library GUI: the translator of global messages and the printer.
Namespace GUI

    Public Class GUIGlobal
        Private Shared ReadOnly Shared_GU As New GGUI
        Public ReadOnly Property GU As GGUI
            Get
                Return Shared_GU
            End Get
        End Property
    End Class

    Public Class GDeclaration
        ''' <summary>Numbers of the host's global messages (domain 0 of GMCore.txt).</summary>
        Public Enum EGGUIDglobalMessages
            MOk = 1
            MCancel = 2
        End Enum
    End Class

    Public Class GTranslator
        Public Const GlobalDomain As Integer = 0

        Public Function GetGlobalMessage(ByVal Message As GDeclaration.EGGUIDglobalMessages) As String
            Dim core As New GBasic.GMMessage
            core.Load(GBasic.GGBasic.LocalPath(New GBasic.GBGlobal().GB.G7Path & "\Message\GMCore.txt"))
            Return core.FindMessage(GlobalDomain, Message)
        End Function
    End Class

    Public Class GGUI
        Public ReadOnly Property Translator As New GTranslator

        ''' <summary>The printer: appends the text to the print file named in Host.ini.</summary>
        Public Shared Sub PrintText(ByVal Text As String, ByVal PrintFont As Drawing.Font, ByVal Printer As Object, ByVal Preview As Boolean)
            IO.File.AppendAllText(GBasic.GGBasic.LocalPath(New GBasic.GBGlobal().GB.GPath & "\" & HostSettings.Read("Print", "File", "print.txt")), Text & Environment.NewLine)
        End Sub
    End Class

    ''' <summary>The host's own settings, stubs/ini/Host.ini beside the built assemblies.</summary>
    Friend Class HostSettings
        Friend Shared Function Load() As GBasic.GConfig
            Dim config As New GBasic.GConfig
            config.Init(New GBasic.GBGlobal().GB.GPath & "\ini\Host.ini")
            Return config
        End Function

        Friend Shared Function Read(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
            Return Load().ReadString(Section, Key, DefaultValue)
        End Function
    End Class
End Namespace
