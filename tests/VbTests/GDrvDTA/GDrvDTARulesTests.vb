Imports System.Windows.Forms
Imports GDevice.GDeclaration

''' <summary>The rules, branches and error paths that GDrvDTA's jobs rest on.</summary>
Public Class GDrvDTARulesTests
  Inherits TillTestBase

  <Fact>
  Public Sub ParamWithoutAnIdUsesPrinter0AndABadParamFailsWithAnError()
    ' A Param without the "{id}" field gives PrinterId 0. No printer section matches, so
    ' Partner_Code stays empty.
    Dim driver = NewDriver("URL,1," & Server.Url)
    Assert.Equal(0.0, driver.DriverParam.PrinterId)
    Assert.Equal(Server.Url, driver.DriverParam.ContractorServiceURL.Value)
    Assert.Equal("", driver.DriverParam.Partner_Code.Value)

    ' No user company, or a first field other than URL.
    For Each param In {"URL,," & Server.Url, "WEB,1," & Server.Url}
      ' The driver is built and initialised directly because NewDriver asserts that Init succeeds.
      Dim bad As New GDrvDTA.GGDrvDTA(New GDevice.GPrinter With {.Param = param})
      Assert.False(bad.Init(False, ""))
      ' The error goes to the process-wide GB object, which is why the base disables parallel test
      ' runs.
      Assert.Equal("Invalid driver parameters", GBasic.GBGlobal.GB.Error.Message)
    Next
  End Sub

  <Fact>
  Public Sub InitFailsWithAnErrorWhenTheMessageFileIsMissing()
    ' Removes the message file that the base constructor copied into the till folder.
    File.Delete(Path.Combine(Folder, "GDrvDTA.msg"))
    Assert.False(New GDrvDTA.GGDrvDTA(New GDevice.GPrinter With {.Param = "URL,1," & Server.Url}).Init(False, ""))
    ' Only the end of the error text is checked: it names the driver.
    Assert.EndsWith(" GDrvDTA", GBasic.GBGlobal.GB.Error.Message)
  End Sub

  <Theory>
  <InlineData(Nothing, ERequestStatus.EWrongTicketCode)>
  <InlineData("12-50001234-5", ERequestStatus.EDataCarrierInvalid)>
  Public Sub AMissingOrInvalidDataCarrierBooksNothing(dataCarrier As String, expected As ERequestStatus)
    ' With Nothing, Sale adds no CARD more-info and Edit answers EWrongTicketCode. "12-50001234-5"
    ' differs from the good carrier only in its last part and gives EDataCarrierInvalid.
    Dim request = Sale(dataCarrier)
    Assert.Equal(expected, ReadyDriver().Edit(request, ""))
    Assert.Equal(0, request.NumberOfPrinted)
    ' TillRecorder writes "[OrderItem " sections only for bookings. Their absence at a line start
    ' shows the server booked nothing.
    Assert.DoesNotContain(vbLf & "[OrderItem ", File.ReadAllText(DataFile))
  End Sub

  <Fact>
  Public Sub ADuplicateSucceedsWithoutCallingTheService()
    Dim request = Sale(duplicate:=True)
    Assert.Equal(ERequestStatus.ESuccess, ReadyDriver().Edit(request, ""))
    ' A duplicate still gets its serial number from the carrier, though no booking is recorded.
    Assert.Equal("12-50001234", request.SerialNumber.Value)
    Assert.DoesNotContain(vbLf & "[OrderItem ", File.ReadAllText(DataFile))
  End Sub

  <Fact>
  Public Sub ATicketItemTheServerRefusesGivesStatusInError()
    ' The handler changes the server's confirmation before it is returned: the first ticket item
    ' of the second order item gets a failed OrderError.
    AddHandler Server.Booked,
      Sub(information, confirmation)
        DirectCast(confirmation.OrderItemConfirmations(1), LorvaNor.TicketOrderItemConfirmation).TicketItemConfirmations(0).OrderError =
          New LorvaNor.ErrorInformation With {.SuccessfulFlag = False, .ErrorMessage = "refused"}
      End Sub
    Dim request = Sale()
    Assert.Equal(ERequestStatus.EStatusInError, ReadyDriver().Edit(request, ""))
    ' One refused ticket item is enough to print nothing, even though the other order item was
    ' confirmed.
    Assert.Equal(0, request.NumberOfPrinted)
  End Sub

  <Fact>
  Public Sub ACancelWithoutOrderItemSucceedsWithoutCallingTheService()
    Dim driver = ReadyDriver()
    ' The server is stopped first, so ESuccess shows that a cancel without an OITID more-info
    ' reaches no service.
    Server.Stop()
    Assert.Equal(ERequestStatus.ESuccess, driver.Cancel(New GDevice.GRequest))
  End Sub

  <Fact>
  Public Sub AnUnknownOrderItemIsAWrongTicketCode()
    Assert.Equal(ERequestStatus.EWrongTicketCode, ReadyDriver().Cancel(Cancellation("no-such-item")))
  End Sub

  <Fact>
  Public Sub ASecondCancelFindsTheTicketItemCancelledInTheData()
    Dim driver = ReadyDriver()
    Dim sold = Sale()
    driver.Edit(sold, "")
    ' The first cancel marks the ticket item cancelled in the till data. The second reads that
    ' mark and answers ETicketAlreadyCanceled.
    Assert.Equal(ERequestStatus.ESuccess, driver.Cancel(Cancellation(sold.RTicketsCodes(0).OrderItemId)))
    Assert.Equal(ERequestStatus.ETicketAlreadyCanceled, driver.Cancel(Cancellation(sold.RTicketsCodes(0).OrderItemId)))
  End Sub

  <Fact>
  Public Sub ACancelTheServerRefusesGivesStatusInErrorWithItsFirstErrorText()
    Dim driver = ReadyDriver()
    Dim sold = Sale()
    driver.Edit(sold, "")
    Server.Stop()
    ' The restarted stand-in no longer knows the booking that the till's data still holds.
    Using restarted As New ContractorServer.ContractorServiceServer(Server.Port, "till", "secret")
      restarted.Start()
      Dim request = Cancellation(sold.RTicketsCodes(0).OrderItemId)
      Assert.Equal(ERequestStatus.EStatusInError, driver.Cancel(request))
      ' StatusText carries the server's first error text, which here ends in "is unknown.".
      Assert.EndsWith("is unknown.", request.StatusText)
    End Using
  End Sub

  <Fact>
  Public Sub GetStatusIsReplyNOKForAWrongPasswordOrAPartnerContractMissingFromTheTillData()
    Dim data As New GBasic.GConfig
    data.Init(DataFile)
    ' The section name joins company 1, partner HOTEL, company 1 and contract WINTER, the choices
    ' saved for printer 7. Only its Password is overwritten.
    data.WriteSection("PartnerContract 1 HOTEL 1 WINTER", 1, {"Password"}, {"wrong"})
    Assert.Equal(ERequestStatus.EReplyNOK, NewDriver().GetStatus())

    ' Without the saved partner contract, the service at the probe's port is not called.
    data.DeleteSection("PartnerContract 1 HOTEL 1 WINTER")
    ' A listener on a free port would register any connection attempt. Pending stays False below,
    ' so EReplyNOK came without connecting.
    Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    probe.Start()
    Try
      Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
      Assert.Equal(ERequestStatus.EReplyNOK, NewDriver("URL,1,{7},http://127.0.0.1:" & port & "/contractorservice").GetStatus())
      Assert.False(probe.Pending())
    Finally
      probe.Stop()
    End Try
  End Sub

  <Fact>
  Public Sub WithoutAllowConfigTheDialogShowsTheChoicesButCannotChangeThemAndCancelCloses()
    Dim seen As New List(Of Object)
    Configure(NewDriver(), False,
      Sub(form)
        ' The order of seen is the Enabled flags of the three combos, OK and GetStatus, then the
        ' contract code, then the form's visibility after Cancel.
        For Each name In {"cmbPartner", "cmbContract", "cmbMICard", "cmdOK", "cmdGetStatus"}
          seen.Add(form.Controls(name).Enabled)
        Next
        seen.Add(CType(form.Controls("cmbContract"), GXComboBox.GComboBox).GetSelectedCode())
        CType(form.Controls("cmdCancel"), Button).PerformClick()
        seen.Add(form.Visible)
      End Sub)
    ' Without allowConfig only GetStatus stays enabled, the contract still shows WINTER, and
    ' Cancel hides the dialog.
    Assert.Equal(New Object() {False, False, False, False, True, "WINTER", False}, seen)
  End Sub

  <Fact>
  Public Sub DriverParamSavesLoadsAndDeletesItsPrinterSection()
    Dim file = Path.Combine(Folder, "param.ini")
    Dim config As New GBasic.GConfig
    config.Init(file)
    ' With PrinterId 3 the values go to the section "Printer3", as the Delete check below reads
    ' it.
    Dim saved As New GDrvDTA.GDriverParam(config) With {.PrinterId = 3}
    saved.Partner_CompanyCode.Value = "1"
    saved.Partner_Code.Value = "HOTEL"
    saved.DataCarrierInfoCode.Value = "CARD"
    saved.Save()
    ' The second Save overwrites Partner_Code in the same section.
    saved.Partner_Code.Value = "OTHER"
    saved.Save()

    config.Init(file)
    Dim loaded As New GDrvDTA.GDriverParam(config) With {.PrinterId = 3}
    ' Contract_Code was never saved, so Load leaves the value set before it, "KEPT", as it was.
    loaded.Contract_Code.Value = "KEPT"
    loaded.Load()
    Assert.Equal("OTHER", loaded.Partner_Code.Value)
    Assert.Equal("CARD", loaded.DataCarrierInfoCode.Value)
    Assert.Equal("KEPT", loaded.Contract_Code.Value)

    loaded.Delete()
    Assert.Equal("", ReadIni(file, "Printer3", "Partner_Code"))
  End Sub
End Class
