Imports GBasic

''' <summary>
''' Where and how a GRequest is sent: by socket to HS2ServerName:HS2ServerPort, or as files in the
''' exchange folder HS2Directory; HS2IssuerID and HS2ReceiverID go into the request's header.
''' </summary>
Public Class GConfig

    Public Property HS2TransmitType As GGlobal.EACHS2TransmitType = GGlobal.EACHS2TransmitType.EACHS2TTSocket

    Public Property HS2Directory As New GBString

    Public Property HS2ServerName As New GBString

    Public Property HS2ServerPort As Integer

    Public Property HS2IssuerID As Integer

    Public Property HS2ReceiverID As Integer

End Class
