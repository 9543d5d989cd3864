Imports GHS2Dec.GBasicGBGlobal_definst
Imports GBasic
Imports IO = System.IO

Public Class GGHandShake
    Private Shared InitOK As Boolean

    Public Shared Function Init() As Boolean
        ' Once set, later calls return True without reading the settings again, even if the first
        ' GB.Init returned False.
        If InitOK Then Return True


        Dim bRet As Boolean
        bRet = GB.Init(True)

        Dim iniConfig As New GBasic.GConfig
        ' The settings file lies under GB.GLocalPath, in LocalIni.
        iniConfig.Init(IO.Path.Combine(GB.GLocalPath, "LocalIni\GHandshake.ini"))
        iniConfig.ReadLong("Param", "SocketSendTimeOut", 2000, GGlobal.SocketSendTimeOut)
        iniConfig.ReadLong("Param", "SocketReadTimeOut", 20000, GGlobal.SocketReadTimeOut)
        iniConfig.ReadBoolean("Param", "LogSocketTime", False, GGlobal.bLogSocketTime)

        InitOK = True
        Init = bRet
    End Function
End Class
