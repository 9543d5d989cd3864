Imports GHandShake

''' <summary>002_GHandShake as a host calls it, against the handshake stand-in.</summary>
<Collection("HandShake")>
Public Class HandShakeJobsTests
  Inherits HandShakeTestBase

  <Fact>
  Public Sub InitReadsTheParamSectionUnderGLocalPath()
    ' GB is shared by the whole process. GLocalPath is saved here and restored in Finally so later
    ' tests see the original path.
    Dim localPath = GBasic.GBGlobal.GB.GLocalPath
    Try
      Directory.CreateDirectory(Path.Combine(Folder, "LocalIni"))
      ' Init reads the [Param] section of LocalIni\GHandshake.ini under GB.GLocalPath.
      File.WriteAllLines(Path.Combine(Folder, "LocalIni", "GHandshake.ini"),
                         {"[Param]", "SocketSendTimeOut=1500", "SocketReadTimeOut=3000", "LogSocketTime=1"})
      GBasic.GBGlobal.GB.GLocalPath = Folder

      ' Init is shared and stores what it reads in GGlobal's shared fields, checked next.
      Assert.True(GGHandShake.Init())

      Assert.Equal(1500, GGlobal.SocketSendTimeOut)
      Assert.Equal(3000, GGlobal.SocketReadTimeOut)
      Assert.True(GGlobal.bLogSocketTime)
    Finally
      GBasic.GBGlobal.GB.GLocalPath = localPath
      ' Puts back 2000, 20000 and False so later tests in the HandShake collection do not inherit
      ' 1500, 3000 and True.
      GGlobal.SocketSendTimeOut = 2000
      GGlobal.SocketReadTimeOut = 20000
      GGlobal.bLogSocketTime = False
    End Try
  End Sub

  <Fact>
  Public Sub EveryAddMethodMakesTheRequestToSend()
    Dim request As New GRequest(1, 2)
    ' A new request holds nothing, so it has nothing to send.
    Assert.False(request.NeedToSend())

    ' The seven AddInquiry calls from here on each add one Inquiry element; the check on the saved
    ' XML counts them.
    request.AddInquiryPermissions(GGlobal.EACHS2Coding.EACHS2CNoCoding, "U1")
    request.AddInquiryPermissionsMultiDC(GGlobal.EACHS2Coding.EACHS2CNoCoding, "U1", GGlobal.EACHS2InquiryOption.EACHS2IOSuppressRawData, GGlobal.EACHS2InquiryPermissionStatus.Valid)
    request.AddInquiryTicketUsage(GGlobal.EACHS2Coding.EACHS2CNoCoding, "U1")
    request.AddInquiryPermissionUsage(GGlobal.EACHS2Coding.EACHS2CNoCoding, "U1", "P1")
    request.AddInquiryCredit(GGlobal.EACHS2InquiryType.EACHS2ITPoints, GGlobal.EACHS2Coding.EACHS2CNoCoding, "U1", "P1")
    request.AddInquiryCounter(GGlobal.EACHS2InquiryOption.EACHS2IOUserCounter)
    ' The option argument is left out, From is midnight of 2026-12-01 and To is Nothing. The saved
    ' XML writes From as "2026-12-01T00:00:00".
    request.AddInquiryTransactions(GGlobal.EACHS2Coding.EACHS2CNoCoding, "U1", , New GBasic.GBDate(#2026-12-01#), Nothing, "P1")
    request.AddTSProperty(GGlobal.EACHS2Action.EACHS2AInsert, "Counter", "3", "Lift")
    request.AddWhitelistRecord(New GWhiteListRecord)
    request.AddBlacklistRecord(New GBlackListRecord)

    Assert.True(request.NeedToSend())
    ' ToString reports only the TSProperty count, here 1, despite the inquiries and list records
    ' added.
    Assert.Equal("TSProperty count=1", request.ToString())
    Dim file = Path.Combine(Folder, "request.xml")
    Assert.True(request.Save(file))
    Dim text = IO.File.ReadAllText(file)
    ' Splitting on "<Inquiry " yields one more piece than there are matches, hence the -1.
    Assert.Equal(7, text.Split({"<Inquiry "}, StringSplitOptions.None).Length - 1)
    Assert.Contains("Option=""1""", text)
    Assert.Contains("From=""2026-12-01T00:00:00""", text)
    ' MultiDC="true" comes from AddInquiryPermissionsMultiDC.
    Assert.Contains("MultiDC=""true""", text)
    Assert.Contains("<BlacklistRecord>", text)
    ' Load reads the saved file back into a request instead of returning Nothing.
    Assert.NotNull(GRequest.Load(file))
  End Sub

  <Fact>
  Public Sub SocketStoresAWhitelistRecordAndFindsItsPermissions()
    Dim stored = WhitelistRequest("12-0050001234", GGlobal.EACHS2Action.EACHS2AInsert, "5-7-123", "5-7-124").Send(SocketConfig(), 5000)
    Assert.Equal(GResponseView.StatusEnum.Success, stored.Status)
    ' StrSend holds the XML that was sent. SetCodingAndUTID turned "12-0050001234" into the UTID
    ' "12-0050001234-4".
    Assert.Contains("<UTID>12-0050001234-4</UTID>", stored.StrSend)

    Dim found = PermissionsRequest("12-0050001234").Send(SocketConfig(), 5000)

    Assert.Equal(GResponseView.StatusEnum.Success, found.Status)
    ' The "12-" prefix gives the invisible interleaved 2-of-5 bar code coding, as the coding test
    ' also checks.
    Dim ticket = found.HSHAnswer.GetInquiry(GGlobal.EACHS2InquiryType.EACHS2ITPermissions).GetFirstTicket()
    Assert.Equal("12-0050001234-4", ticket.UTID)
    Assert.Equal(GGlobal.EACHS2Coding.EACHS2CBarCodeInvisibleInterleaved2Of5, ticket.Coding)
    ' UpidsOf walks the ticket's permissions in answer order, so both UPIDs come back in the order
    ' they were inserted.
    Assert.Equal({"5-7-123", "5-7-124"}, UpidsOf(ticket))
    Assert.Equal(DataCarrierStatusEnum.NotBlocked, ticket.DataCarrierStatus)

    ' A blacklist insert for the same carrier (lost ticket) makes the next permissions inquiry
    ' report Blocked.
    Dim block As New GBlackListRecord With {.Action = GGlobal.EACHS2Action.EACHS2AInsert, .BlockingReason = GGlobal.EACHS2BlockingReason.EACHS2BRTicketWasLost}
    block.SetCodingAndUTID("12-0050001234")
    Dim blocking As New GRequest(1, 2)
    blocking.AddBlacklistRecord(block)
    Assert.Equal(GResponseView.StatusEnum.Success, blocking.Send(SocketConfig(), 5000).Status)
    found = PermissionsRequest("12-0050001234").Send(SocketConfig(), 5000)
    Assert.Equal(DataCarrierStatusEnum.Blocked, found.HSHAnswer.GetFirstInquiry().GetFirstTicket().DataCarrierStatus)
  End Sub

  <Fact>
  Public Sub FolderExchangesFilesAndDeletesThem()
    ' The folder transport exchanges files through Folder, the directory the server watches.
    Dim stored = WhitelistRequest("12-0050001234", GGlobal.EACHS2Action.EACHS2AInsert, "5-7-123").Send(FolderConfig(), 5000)
    Assert.Equal(GResponseView.StatusEnum.Success, stored.Status)

    Dim usage As New GRequest(1, 2)
    usage.AddInquiryTicketUsage(GGlobal.MakeCoding("12-0050001234"), GGlobal.MakeUTID("12-0050001234"))
    Dim found = usage.Send(FolderConfig(), 5000)

    Assert.Equal(GResponseView.StatusEnum.Success, found.Status)
    Dim permission = found.HSHAnswer.GetInquiry(GGlobal.EACHS2InquiryType.EACHS2ITTicketUsage).GetFirstTicket().GetFirstPermission()
    Assert.Equal("5-7-123", permission.UPId)
    ' No usage has been recorded for the new permission, so it reads as unused.
    Assert.False(permission.PermissionUsed)
    ' After both exchanges no file remains in Folder: request and answer files are removed.
    Assert.Empty(Directory.GetFiles(Folder))
  End Sub

  <Fact>
  Public Sub IsAliveAndTestProbeTheServer()
    ' IsAlive probes a host and port directly, without a GConfig.
    Assert.Equal(GResponseView.StatusEnum.Success, GGlobal.IsAlive("127.0.0.1", Server.Port).Status)
#Disable Warning BC40000
    Dim tested = GRequest.Test(SocketConfig())
#Enable Warning BC40000
    Assert.Equal(GResponseView.StatusEnum.Success, tested.Status)
    ' The answer's header names issuer "2", the receiver ID that SocketConfig sets.
    Assert.Equal("2", tested.HSHAnswer.Header.Issuer)
  End Sub

  <Fact>
  Public Sub CodingsAndUTIDsCarryChipTypeAndLuhnKey()
    ' "12-" gives bar-code coding, a DESFire chip type gives KeycardIsoCombiLegic, and an unknown
    ' prefix such as "x-" gives no coding.
    Assert.Equal(GGlobal.EACHS2Coding.EACHS2CBarCodeInvisibleInterleaved2Of5, GGlobal.MakeCoding("12-0050001234"))
    Assert.Equal(GGlobal.EACHS2Coding.KeycardIsoCombiLegic, GGlobal.MakeCoding(GDevice.GDeclaration.EChipType.GCHIP_DESFireEv2_SingleLayer))
    Assert.Equal(GGlobal.EACHS2Coding.EACHS2CNoCoding, GGlobal.MakeCoding("x-1"))
    ' Company 5 and number 1234 give the ten digits "0050001234"; MakeUTIDBarCode wraps them as
    ' "12-…-4".
    Assert.Equal("0050001234", GGlobal.MakeSerialNumberBarCode(5, 1234))
    Assert.Equal("12-0050001234-4", GGlobal.MakeUTIDBarCode(5, 1234))
    Assert.Equal("12-0050001234-4", GGlobal.MakeUTID("12-0050001234"))
    ' For a card-key chip type the UTID is "1-", the serial, then the key "3".
    Assert.Equal("1-778899-3", GGlobal.MakeUTID(GDevice.GDeclaration.EChipType.GCHIP_CARD_KEY, "778899"))
    ' From a full UTID, MakeSerialNumberBarCode strips the prefix and the key back to the ten
    ' digits.
    Assert.Equal("0050001234", GGlobal.MakeSerialNumberBarCode("12-0050001234-4"))
    Assert.Equal("Update", GGlobal.EACHS2ActionToString(GGlobal.EACHS2Action.EACHS2AUpdate))
    ' EACHS2ActionToString gives the bare action word, "None" included.
    Assert.Equal("None", GGlobal.EACHS2ActionToString(GGlobal.EACHS2Action.EACHS2ANone))
  End Sub

  ''' <summary>
  ''' One answer holds a permissions inquiry with all its parts, a counter inquiry and a warning
  ''' error carrying a TSProperty.
  ''' </summary>
  Private Const Answer As String =
    "<HSHData><Header><Version>HSHIF25</Version><Issuer>2</Issuer><Receiver>1</Receiver><ID>7</ID></Header>" &
    "<Inquiry Type=""Permissions""><UTID>U1</UTID><Coding>1</Coding><Ticket Blocked=""No""><UTID>U1</UTID><Coding>1</Coding>" &
    "<Permission Blocked=""Yes""><UPID>5-7-123</UPID><TSProperty Type=""Product""><ID>DAY</ID></TSProperty>" &
    "<TSProperty Type=""Price_Group""><ID>ADULT</ID></TSProperty><TSProperty Type=""B2B_Customer""><ID>_NONE_</ID></TSProperty>" &
    "<TSProperty Type=""VALIDITY"" From=""2026-12-01T08:00:00"" To=""2026-12-02T17:00:00"" />" &
    "<TicketUsed>1</TicketUsed><LastDate>2026-12-01T09:30:00</LastDate>" &
    "<Transaction TransactionId=""41"" Date=""2026-12-01T09:30:00"" Status=""0"" Validated=""1"" Releases=""2"" CurrentValue=""3"">" &
    "<Venue Name=""North"" Entry=""1"" Exit=""0"" FE=""1"" FDE=""1"" /><Area Name=""A1"" /><Gate Name=""G2"" /><Checkpoint Name=""C3"" /></Transaction>" &
    "<Points Purchased=""10"" Used=""4"" /><Days Purchased=""5"" Used=""1"" /><Time Purchased=""120"" /><InquiryError No=""7"" Text=""late"" />" &
    "</Permission></Ticket></Inquiry>" &
    "<Inquiry Type=""Counter""><Counter Id=""3"" Name=""Lift"" Type=""1""><Location Id=""9"" Name=""Base"" Type=""Venue"" />" &
    "<Entries>12</Entries><Exits>4</Exits><Locked>1</Locked></Counter></Inquiry>" &
    "<Error Type=""W""><Number>30001</Number><Description>Already existing property</Description><TSProperty Type=""Counter""><ID>3</ID></TSProperty></Error>" &
    "</HSHData>"

  <Fact>
  Public Sub AnAnswerIsReadWithEverythingItHolds()
    Dim node As New GBasic.GBXMLNode
    ' The XML string is first parsed into a GBXMLNode, then converted into GHSHData.
    Assert.True(node.ConvertFromXMLString(Answer))
    Dim data As New GHSHData
    Assert.True(data.ConvertFromXMLNode(node))

    Assert.Equal(7, data.Header.Id)
    Dim permission = data.GetInquiry(GGlobal.EACHS2InquiryType.EACHS2ITPermissions).GetFirstTicket().GetFirstPermission()
    Assert.True(permission.IsBlocked)
    ' Ticket and price group codes are the IDs of the Product and Price_Group TSProperties.
    Assert.Equal("DAY", permission.GetG7TicketCode())
    Assert.Equal("ADULT", permission.GetG7PriceGroupCode())
    Dim customer As String = Nothing
    ' The B2B_Customer ID "_NONE_" still returns True, but with an empty customer code.
    Assert.True(permission.GetG7ContractCustomerCode(customer))
    Assert.Equal("", customer)
    Dim validFrom, validTo As Date
    Assert.True(permission.GetG7Validity(validFrom, validTo))
    ' Validity comes from the From and To attributes of the VALIDITY TSProperty.
    Assert.Equal(#2026-12-02 17:00:00#, validTo)
    ' 123 appears in the answer only as the last part of the UPID "5-7-123".
    Assert.Equal(123, permission.GetG7TicketId())
    Assert.Equal("7", permission.GetG7CashDeskCode())
    ' TicketUsed 1 reads as PermissionUsed True, and LastDate is taken as given.
    Assert.True(permission.PermissionUsed)
    Assert.Equal(#2026-12-01 09:30:00#, permission.LastDate.Value)
    Dim transaction = permission.GetFirstTransaction()
    Assert.Equal({"North", "A1", "G2", "C3"}, {transaction.Venue.Name, transaction.Area.Name, transaction.Gate.Name, transaction.Checkpoint.Name})
    Assert.Equal(3, transaction.CurrentValue)
    ' A Used that the answer leaves out stays unset (-1).
    Assert.Equal({4, 5, -1, 7}, {permission.Points.Used, permission.Days.Purchased, permission.Time.Used, permission.InquiryError.No})

    Dim counter = data.GetCounters().Single()
    Assert.Equal({"Lift", "Base"}, {counter.Name, counter.Location.Name})
    ' Locked 1 reads as True.
    Assert.True(counter.Locked)
    Assert.Equal(12, counter.Entries)

    ' Error Type "W" number 30001 maps to the already-existing-property warning. ErrorsOnly is
    ' empty because it leaves out such warnings.
    Assert.Equal(GGlobal.EACHS2ErrorNumber.EACHS2ENWAlreadyExistingProperty, data.Errors.Single().Number)
    Assert.Equal("3", data.Errors.Single().GetFirstTSProperty().Id)
    Assert.Empty(data.ErrorsOnly)

    ' Written back with an empty Receiver, the answer reads again with its counters.
    data.Header.Receiver = ""
    Dim again As New GHSHData
    ' ConvertToXMLNode writes the data out again and ConvertFromXMLNode reads it back in one step.
    Assert.True(again.ConvertFromXMLNode(data.ConvertToXMLNode()))
    Assert.Equal(12, again.GetCounters().Single().Entries)
  End Sub

End Class
