''' <summary>
''' Holds module-wide state for the Ski370 control: library globals created once when the module
''' first loads, and the message table used for error texts. Init reads the message file path from
''' the ini file, loads it into MMessage, and records success in InitOK so later calls return at
''' once.
''' </summary>
Module GGlobal

    Private MyGSDGlobal As New GSDControl.GSDGlobal
    ''' <summary>
    ''' GGSDC and GGSD370 both come from the same GSDGlobal instance.
    ''' </summary>
    Friend GGSDC As GSDControl.GGSDControl = MyGSDGlobal.GGSDC
    Friend GGSD370 As GSDControl.GGSD370 = MyGSDGlobal.GGSD370

    Private MyGBGlobal As New GBasic.GBGlobal
    Friend GB As GBasic.GGBasic = MyGBGlobal.GB : ' Basic Library Global
    Private MyGDGlobal As New GData.GDGlobal
    Friend GD As GData.GGData = MyGDGlobal.GD : ' Data Library Global
    Private MyGUGlobal As New GUI.GUIGlobal
    Friend GU As GUI.GGUI = MyGUGlobal.GU : ' GUI Library Global

    '---------------------------------------------------------------------------------------
    'Message Domaine
    '---------------------------------------------------------------------------------------

    Public MMessage As New GBasic.GMMessage
    Public Enum MessageDomainEnum
        GPermissionSkiLimited = 1
        GPermissionSkiSections = 2
        GPermissionSkiAreaLimited = 3
        GPermissionSkiPoints = 4
        GPermissionSkiFreeTime = 5
        GPermissionSkiHour = 6
        GMPermission = 7
        SelbeRen = 8
        frmDisp = 9
    End Enum

    Public InitOK As Boolean : ' Message and Global Initialization

    Public Function Init() As Boolean

        ' A failed load leaves InitOK False, so the next call tries again.
        If InitOK Then Return True
        Dim MyConfig As New GBasic.GConfig
        MyConfig.Init(GB.GPath & "\ini\SelbeRen.ini")
        Dim MessageFile As String = Nothing
        ' The ini file is read from GB.GPath, while the message file name is joined to GB.G7Path.
        MyConfig.ReadString("Database", "Message", "Message\GMSelbeRen.mdb", MessageFile, False)
        '---------------------------
        ' INITIALIZE MESSAGE CLASS
        '---------------------------
        If Not MMessage.Init(GB.G7Path & "\" & MessageFile) Then
            GB.ErrorInitMessage(GBasic.GGBasic.MessageForInit(GBasic.GGBasic.EInitMessages.Message) & " SelbeRen", "GGlobal", "Init", "")
            Return False
        End If
        InitOK = True
        Return True

    End Function
End Module
