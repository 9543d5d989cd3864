' Sets up the handshake library once per process. It calls GB.Init(True), then reads the socket
' send and read timeouts and a socket-time logging flag from LocalIni\GHandshake.ini under
' GB.GLocalPath into shared GGlobal fields.
Imports GHS2Dec.GBasicGBGlobal_definst
Imports GBasic
Imports IO = System.IO

Public Class GGHandShake
    Private Shared InitOK As Boolean

    Public Shared Function Init() As Boolean
        ' Once a call has succeeded, later calls return True without reading the settings again.
        If InitOK Then Return True


        Dim bRet As Boolean
        ' Only this result decides the return value. The settings below are read whatever it is.
        bRet = GB.Init(True)

        Dim iniConfig As New GBasic.GConfig
        iniConfig.Init(IO.Path.Combine(GB.GLocalPath, "LocalIni\GHandshake.ini"))
        iniConfig.ReadLong("Param", "SocketSendTimeOut", 2000, GGlobal.SocketSendTimeOut)
        iniConfig.ReadLong("Param", "SocketReadTimeOut", 20000, GGlobal.SocketReadTimeOut)
        iniConfig.ReadBoolean("Param", "LogSocketTime", False, GGlobal.bLogSocketTime)

        ' A failed GB.Init leaves InitOK False, so the next call tries again.
        InitOK = bRet
        Init = bRet
    End Function
End Class
