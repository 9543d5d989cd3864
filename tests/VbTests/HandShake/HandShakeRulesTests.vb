Imports System.Net
Imports System.Net.Sockets
Imports GHandShake

''' <summary>The rules that the handshake jobs rest on (NeedToSend: see EveryAddMethodMakesTheRequestToSend): what counts as an error answer, transport failures, Save and Load, the serial-number-only mode.</summary>
<Collection("HandShake")>
Public Class HandShakeRulesTests
  Inherits HandShakeTestBase

  <Fact>
  Public Sub UnknownTicket_ToleratedOnAnInquiry_ErrorForAWhitelistRecord()
    ' "12-0099999999" was never stored, so the server does not know this ticket.
    Dim inquiry = PermissionsRequest("12-0099999999").Send(SocketConfig(), 5000)
    Assert.Equal(GResponseView.StatusEnum.Success, inquiry.Status)
    ' On an inquiry the unknown-ticket error shows in ErrorsOnly, yet Status stays Success and
    ' GBError stays Nothing.
    Assert.Equal(GGlobal.EACHS2ErrorNumber.EACHS2ENEUnknownTicket, inquiry.HSHAnswer.ErrorsOnly.Single().Number)
    Assert.Null(inquiry.GBError)

    ' Deleting the whitelist record of the same unknown ticket turns the answer into
    ' ErrorsInResponse, with GBError 20017 at warning level.
    Dim delete = WhitelistRequest("12-0099999999", GGlobal.EACHS2Action.EACHS2ADelete).Send(SocketConfig(), 5000)
    Assert.Equal(GResponseView.StatusEnum.ErrorsInResponse, delete.Status)
    Assert.Equal(20017, delete.GBError.Number)
    Assert.Equal(GBasic.GDeclaration.EErrorLevel.ELWarning, delete.GBError.Level)
    ' The error echoes the whitelist record, whose UTID carries the key "3" for this serial.
    Assert.Equal("12-0099999999-3", delete.HSHAnswer.Errors.Single().GetFirstWhitelistRecord().UTID)
  End Sub

  <Fact>
  Public Sub WarningInAnswer_LeavesTheRequestSuccessful()
    Dim request As New GRequest(1, 2)
    request.AddTSProperty(GGlobal.EACHS2Action.EACHS2AInsert, "Counter", "3", "Lift")
    ' The first insert of counter 3 answers with no errors at all.
    Assert.Empty(request.Send(SocketConfig(), 5000).HSHAnswer.Errors)

    ' Sending the same insert again makes the server report that the property exists.
    Dim again = request.Send(SocketConfig(), 5000)

    Assert.Equal(GResponseView.StatusEnum.Success, again.Status)
    ' A warning alone keeps the status at Success.
    Assert.Equal(GGlobal.EACHS2ErrorNumber.EACHS2ENWAlreadyExistingProperty, again.HSHAnswer.Errors.Single().Number)
  End Sub

  <Fact>
  Public Sub Socket_AnswerLongerThanTheReceiveBufferIsReadWhole()
    ' 1500 UPIDs make a permissions answer larger than the receive buffer.
    Dim upids = Enumerable.Range(1, 1500).Select(Function(i) "5-7-" & i).ToArray()
    WhitelistRequest("12-0050001234", GGlobal.EACHS2Action.EACHS2AInsert, upids).Send(SocketConfig(), 5000)

    Dim found = PermissionsRequest("12-0050001234").Send(SocketConfig(), 5000)

    Assert.True(found.StrResponse.Length * 2 > 65536) ' UTF-16 bytes: over twice the 32 KB receive buffer, which grows
    ' All 1500 UPIDs come back in order, so the answer was not cut at the buffer size.
    Assert.Equal(upids, UpidsOf(found.HSHAnswer.GetFirstInquiry().GetFirstTicket()))
  End Sub

  <Fact>
  Public Sub ServerThatCannotBeReached_TransmissionError()
    ' Binding to port 0 picks a free port. Stopping the listener leaves nothing listening there.
    Dim listener As New TcpListener(IPAddress.Loopback, 0)
    listener.Start()
    Dim closedPort = CType(listener.LocalEndpoint, IPEndPoint).Port
    listener.Stop()

    Dim response = PermissionsRequest("12-0050001234").Send(SocketConfig(closedPort), 1000)

    Assert.Equal(GResponseView.StatusEnum.TransmissionError, response.Status)
    Assert.Equal(GBasic.GDeclaration.EErrorLevel.Major, response.GBError.Level)
    ' IsAlive reports the same TransmissionError for the closed port.
    Assert.Equal(GResponseView.StatusEnum.TransmissionError, GGlobal.IsAlive("127.0.0.1", closedPort).Status)
  End Sub

  <Fact>
  Public Sub Folder_TimeoutOrMissingFolder_TransmissionError()
    ' No server watches this folder, so no answer file ever appears.
    Dim unwatched = Path.Combine(Folder, "unwatched")
    Directory.CreateDirectory(unwatched)

    ' A 1 ms timeout expires before any answer; both sends come in quick succession.
    Dim timedOut = PermissionsRequest("12-0050001234").Send(FolderConfig(unwatched), 1)
    Dim sameSecond = PermissionsRequest("12-0050001234").Send(FolderConfig(unwatched), 1)

    Assert.Equal(GResponseView.StatusEnum.TransmissionError, timedOut.Status)
    Assert.Equal(GResponseView.StatusEnum.TransmissionError, sameSecond.Status)
    ' Two Import--*.txt files remain, one per send. The second did not overwrite the first, and
    ' timed-out request files stay in the folder.
    Assert.Equal(2, Directory.GetFiles(unwatched, "Import--*.txt").Length)
    ' A folder that does not exist also gives TransmissionError, this time with GBError set.
    Dim missing = PermissionsRequest("12-0050001234").Send(FolderConfig(Path.Combine(Folder, "missing")), 200)
    Assert.Equal(GResponseView.StatusEnum.TransmissionError, missing.Status)
    Assert.NotNull(missing.GBError)
  End Sub

  <Fact>
  Public Sub SaveAndLoad_KeepWhatWasAdded()
    Dim request = WhitelistRequest("12-0050001234", GGlobal.EACHS2Action.EACHS2AInsert, "5-7-123")
    request.AddInquiryTransactions(GGlobal.EACHS2Coding.EACHS2CNoCoding, "U1", GGlobal.EACHS2InquiryOption.EACHS2IOSuppressGate,
                                   New GBasic.GBDate(#2026-12-01 08:00:00#), New GBasic.GBDate(#2026-12-02 18:00:00#), "5-7-123")
    request.AddInquiryPermissionsMultiDC(GGlobal.EACHS2Coding.EACHS2CNoCoding, "U3", GGlobal.EACHS2InquiryOption.EACHS2IOAll, GGlobal.EACHS2InquiryPermissionStatus.Valid)
    request.AddTSProperty(GGlobal.EACHS2Action.EACHS2AUpdate, "Product", "DAY", "Day ticket")
    Dim block As New GBlackListRecord With {.Action = GGlobal.EACHS2Action.EACHS2AInsert, .BlockingType = GGlobal.EACHS2BlockingType.EACHS2BTPermissionBlocking}
    block.SetCodingAndUTID(GGlobal.EACHS2Coding.EACHS2CNoCoding, "U2")
    block.AddPermission(New GPermission With {.UPId = "5-7-124"})
    request.AddBlacklistRecord(block)
    Dim first = Path.Combine(Folder, "first.xml"), second = Path.Combine(Folder, "second.xml")

    ' Save, Load and Save again must yield identical text, so Load keeps everything that was
    ' added.
    Assert.True(request.Save(first))
    Assert.True(GRequest.Load(first).Save(second))

    Assert.Equal(File.ReadAllText(first), File.ReadAllText(second))
    ' The To date of the transactions inquiry survives the round trip.
    Assert.Contains("To=""2026-12-02T18:00:00""", File.ReadAllText(second))
    ' Loading a file that does not exist returns Nothing.
    Assert.Null(GRequest.Load(Path.Combine(Folder, "none.xml")))
  End Sub

  <Fact>
  Public Sub SerialNumberOnlyMode_NoCodingAndBareSerialNumbers()
    ' The mode is shared by GGlobal, so Finally switches it off again for the other tests.
    GGlobal.SetModeSerialNumberOnly(True)
    Try
      ' In this mode no coding is derived and the UTID is the bare ten-digit serial, without the
      ' "12-" prefix or the key.
      Assert.Equal(GGlobal.EACHS2Coding.EACHS2CNoCoding, GGlobal.MakeCoding("12-0050001234"))
      Assert.Equal("0050001234", GGlobal.MakeUTID("12-0050001234"))
      Assert.Equal("778899", GGlobal.MakeUTID(GDevice.GDeclaration.EChipType.GCHIP_CARD_KEY, "778899"))
      Assert.Equal("0050001234", GGlobal.MakeUTIDBarCode(5, 1234))
      ' MakeSerialNumberBarCode returns an already bare serial unchanged.
      Assert.Equal("0050001234", GGlobal.MakeSerialNumberBarCode("0050001234"))
    Finally
      GGlobal.SetModeSerialNumberOnly(False)
    End Try
  End Sub

End Class
