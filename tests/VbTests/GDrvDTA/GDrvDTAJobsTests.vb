Imports System.Windows.Forms
Imports GDevice.GDeclaration

''' <summary>GGDrvDTA as the till calls it, against the contractor stand-in.</summary>
Public Class GDrvDTAJobsTests
  Inherits TillTestBase

  <Fact>
  Public Sub InitCopiesTheIniIntoTheSeasonParsesParamAndLoadsThePrinterSection()
    ' NewDriver passes Param "URL,1,{7},<server url>" with LocalPrinterCode 7 and asserts that
    ' Init returns True. GB's season code is "2026", so the ini under LocalIni is expected at
    ' SeasonIni.
    Dim driver = NewDriver()
    Assert.True(File.Exists(SeasonIni))
    ' PrinterId 7 comes from the "{7}" field of Param, UserCompanyCode "1" from the second field
    ' and the service URL from the last.
    Assert.Equal(7.0, driver.DriverParam.PrinterId)
    Assert.Equal("1", driver.DriverParam.UserCompanyCode.Value)
    Assert.Equal(Server.Url, driver.DriverParam.ContractorServiceURL.Value)
    ' Partner_Code and DataCarrierInfoCode are the [Printer7] lines that the base constructor
    ' appended to LocalIni\GDrvDTA.ini.
    Assert.Equal("HOTEL", driver.DriverParam.Partner_Code.Value)
    Assert.Equal("CARD", driver.DriverParam.DataCarrierInfoCode.Value)
    ' The season's copy is made once: a later Init keeps it as the driver left it.
    driver.DeleteConfig()
    ' The new driver reads an empty Partner_Code, so its Init did not copy the ini over the season
    ' copy that DeleteConfig had changed.
    Assert.Equal("", NewDriver().DriverParam.Partner_Code.Value)
  End Sub

  <Fact>
  Public Sub GetStatusProbesTheServiceWithThePartnerContractsCredentials()
    ' The rules tests show a wrong Password in the till data's PartnerContract section turning
    ' this into EReplyNOK.
    Assert.Equal(ERequestStatus.ESuccess, NewDriver().GetStatus())
  End Sub

  <Fact>
  Public Sub EditBooksTheMainAndTheLinkedTicketOnOneDataCarrier()
    Dim request = Sale()
    ' ReadyDriver has already run GetStatus. Sale puts the data carrier "12-50001234-4" in the
    ' CARD more-info and lists two ticket codes, DAY and PARKING.
    Assert.Equal(ERequestStatus.ESuccess, ReadyDriver().Edit(request, ""))
    ' Both ticket codes go on one data carrier, so the request counts a single print.
    Assert.Equal(1, request.NumberOfPrinted)
    Assert.Equal("EStatusInProcess ESuccess", String.Join(" ", request.SavedStatuses))
    ' The serial number is the CARD value without its final "-4" part.
    Assert.Equal("12-50001234", request.SerialNumber.Value)
    Assert.Equal("5_7_123", request.RTicketsCodes(0).PermissionUPID)
    Assert.Equal(4, request.RTicketsCodes(1).DomainNumber)
    ' TillRecorder writes an "OrderItem <id>" section into the till data for each booked order
    ' item, so each code's TicketItems key must be filled.
    For Each code In request.RTicketsCodes
      Assert.NotEqual("", ReadIni(DataFile, "OrderItem " & code.OrderItemId, "TicketItems"))
    Next
  End Sub

  <Fact>
  Public Sub CancelCancelsTheTicketItemOfTheOrderItem()
    Dim driver = ReadyDriver()
    Dim sold = Sale()
    driver.Edit(sold, "")
    ' The driver finds the booking through the OITID more-info that Cancellation adds.
    Dim request = Cancellation(sold.RTicketsCodes(0).OrderItemId)
    Assert.Equal(ERequestStatus.ESuccess, driver.Cancel(request))
    Assert.Equal(1, request.NumberOfPrinted)
  End Sub

  <Fact>
  Public Sub TheDialogShowsTheSavedChoicesListsWhatTheDataHoldsGetsStatusAndSavesWithOK()
    Dim seen As New List(Of String)
    Configure(NewDriver(), True,
      Sub(form)
        ' The three combos hold the partner, the contract and the data-carrier more-info,
        ' preselected from the saved [Printer7] choices.
        For Each name In {"cmbPartner", "cmbContract", "cmbMICard"}
          Dim combo = CType(form.Controls(name), GXComboBox.GComboBox)
          ' Each entry records item count, selected suffix and selected code. "cmbMICard 2 1/CARD"
          ' means the till data offers two more-infos and CARD is selected.
          seen.Add(name & " " & combo.Items.Count & " " & combo.GetSelectedSuffix() & "/" & combo.GetSelectedCode())
        Next
        seen.Add(MessageOf(CType(form.Controls("cmdGetStatus"), Button)))
        ' OITID is chosen before OK, so OK must store it as DataCarrierInfoCode in the season
        ' ini's Printer7 section.
        CType(form.Controls("cmbMICard"), GXComboBox.GComboBox).SelectItemByCodeAndSuffix("OITID", "1")
        CType(form.Controls("cmdOK"), Button).PerformClick()
      End Sub)
    Assert.Equal({"cmbPartner 1 1/HOTEL", "cmbContract 1 1/WINTER", "cmbMICard 2 1/CARD", "The contractor service answers."}, seen)
    Assert.Equal("OITID", ReadIni(SeasonIni, "Printer7", "DataCarrierInfoCode"))
  End Sub

  <Fact>
  Public Sub DeleteConfigRemovesThePrinterSection()
    NewDriver().DeleteConfig()
    ' The Printer7 keys are gone while the Database section's Message key stays, so DeleteConfig
    ' removes only the printer section.
    Assert.Equal("", ReadIni(SeasonIni, "Printer7", "Partner_Code"))
    Assert.Equal("GDrvDTA.msg", ReadIni(SeasonIni, "Database", "Message"))
  End Sub
End Class
