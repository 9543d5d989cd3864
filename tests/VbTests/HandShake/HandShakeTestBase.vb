Imports GHandShake
Imports HandshakeServer

''' <summary>
''' The handshake stand-in on a free loopback port with its exchange folder in a temp folder, and
''' configurations for both transports. The HandShake tests share GGlobal's shared settings, so
''' they run one after the other in one collection.
''' </summary>
Public MustInherit Class HandShakeTestBase
  Implements IDisposable

  Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "hs-" & Guid.NewGuid().ToString("N"))
  Protected ReadOnly Server As New HandshakeStandIn(0, Folder)

  Public Overridable Sub Dispose() Implements IDisposable.Dispose
    Server.Dispose()
    Directory.Delete(Folder, True)
  End Sub

  Protected Function SocketConfig(Optional port As Integer = -1) As GConfig
    Dim config As New GConfig With {.HS2TransmitType = GGlobal.EACHS2TransmitType.EACHS2TTSocket, .HS2ServerPort = If(port = -1, Server.Port, port),
      .HS2IssuerID = 1, .HS2ReceiverID = 2}
    config.HS2ServerName.Value = "127.0.0.1"
    Return config
  End Function

  Protected Function FolderConfig(Optional dir As String = Nothing) As GConfig
    Dim config As New GConfig With {.HS2TransmitType = GGlobal.EACHS2TransmitType.EACHS2TTDirectory, .HS2IssuerID = 1, .HS2ReceiverID = 2}
    config.HS2Directory.Value = If(dir, Folder)
    Return config
  End Function

  ''' <summary>A request inserting the whitelist record of serialNumberFull ("chip-serial") with these UPIDs.</summary>
  Protected Shared Function WhitelistRequest(serialNumberFull As String, action As GGlobal.EACHS2Action, ParamArray upids() As String) As GRequest
    Dim record As New GWhiteListRecord With {.Action = action}
    record.SetCodingAndUTID(serialNumberFull)
    For Each upid In upids
      record.AddPermission(New GPermission With {.UPId = upid})
    Next
    Dim request As New GRequest(1, 2)
    request.AddWhitelistRecord(record)
    Return request
  End Function

  Protected Shared Function PermissionsRequest(serialNumberFull As String) As GRequest
    Dim request As New GRequest(1, 2)
    request.AddInquiryPermissions(GGlobal.MakeCoding(serialNumberFull), GGlobal.MakeUTID(serialNumberFull))
    Return request
  End Function

  Protected Shared Function UpidsOf(ticket As GTicket) As String()
    Dim upids As New List(Of String)
    Dim permission = ticket.GetFirstPermission()
    While permission IsNot Nothing
      upids.Add(permission.UPId)
      permission = ticket.GetNextPermission()
    End While
    Return upids.ToArray()
  End Function

End Class
