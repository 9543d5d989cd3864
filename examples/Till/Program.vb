' Plays the till for the ticket-printer driver GDrvDTA: sets GB's paths to the till folder, creates the
' printer with the Param given and the driver, calls Init, then runs one job and prints what comes back.
'   Till.exe <till folder> <Param> status
'   Till.exe <till folder> <Param> book <request file>
'   Till.exe <till folder> <Param> cancel <order item id>
'   Till.exe <till folder> <Param> configure <allowConfig True|False> [ok|cancel]
'   Till.exe <till folder> <Param> delete
' The till folder holds the till's data (TillData.ini, its [Till] Season is the active season), the
' driver's LocalIni\GDrvDTA.ini and its message file. With ok or cancel, configure plays the user after a
' second (for a run without one): it prints what the dialog shows, with ok picks the first item of each list
' that has no choice yet, and presses that button.
Module Program

  Function Main(args() As String) As Integer
    If args.Length < 3 Then
      Console.WriteLine("usage: Till.exe <till folder> <Param> status|book <request>|cancel <order item id>|configure <allowConfig> [ok|cancel]|delete")
      Return 2
    End If
    Dim folder As String = Path.GetFullPath(args(0))
    Dim tillData As New GBasic.GConfig
    Dim season As String = ""
    tillData.Init(Path.Combine(folder, "TillData.ini"))
    tillData.ReadString("Till", "Season", "", season, False)
    GBasic.GBGlobal.GB.GLocalPath = folder
    GBasic.GBGlobal.GB.G7Path = folder
    GBasic.GBGlobal.GB.ActiveSeasonCode = season

    Dim printer As New GDevice.GPrinter With {.Param = args(1), .LocalPrinterCode = 1}
    Dim driver As New GDrvDTA.GGDrvDTA(printer)
    Dim errorMsg As String = ""
    Dim ok As Boolean = driver.Init(False, errorMsg)
    Console.WriteLine("Init: " & ok)
    If Not ok Then
      Console.WriteLine("  " & GBasic.GBGlobal.GB.Error.ToString())
      Return 1
    End If
    Select Case args(2).ToLowerInvariant()
      Case "status"
        Console.WriteLine("GetStatus: " & driver.GetStatus().ToString())
      Case "book"
        Console.WriteLine("GetStatus: " & driver.GetStatus().ToString())
        Dim request As GDevice.GRequest = ReadRequest(args(3))
        Dim toPrint As String = ""
        Console.WriteLine("Edit: " & driver.Edit(request, toPrint).ToString())
        PrintRequest(request)
        For Each code As GDevice.GRTicketCode In request.RTicketsCodes
          If code.TicketCode = request.TicketCode.Value Then Console.WriteLine("order item id: " & code.OrderItemId)
        Next
      Case "cancel"
        Console.WriteLine("GetStatus: " & driver.GetStatus().ToString())
        Dim request As New GDevice.GRequest
        request.RMoreInfos.Add(New GDevice.GRMoreInfo With {.CompanyCode = driver.DriverParam.DataCarrierInfoCompanyCode.Value, .Code = "OITID", .Value = args(3)})
        Console.WriteLine("Cancel: " & driver.Cancel(request).ToString())
        PrintRequest(request)
      Case "configure"
        If args.Length > 4 Then PressLater(args(4))
        Console.WriteLine("ConfigureAndTest: " & driver.ConfigureAndTest(CBool(args(3))))
        PrintIni(season)
      Case "delete"
        driver.DeleteConfig()
        Console.WriteLine("DeleteConfig done")
        PrintIni(season)
    End Select
    Return 0
  End Function

  ''' <summary>The request file: [Request] Company, PriceGroup, TicketCode (main), LinkedTicketCodes (comma-separated),
  ''' DataCarrierCompany, DataCarrierCode, DataCarrier (the more-info's value), CashDesk, ContractCustomer,
  ''' StartDate (yyyy-MM-dd, or none), ControlNumber, Duplicate (True/False).</summary>
  Private Function ReadRequest(file As String) As GDevice.GRequest
    Dim ini As New GBasic.GConfig
    ini.Init(Path.GetFullPath(file))
    Dim v(11) As String
    Dim keys() As String = {"Company", "PriceGroup", "TicketCode", "LinkedTicketCodes", "DataCarrierCompany", "DataCarrierCode",
                            "DataCarrier", "CashDesk", "ContractCustomer", "StartDate", "ControlNumber", "Duplicate"}
    For i As Integer = 0 To keys.Length - 1
      ini.ReadString("Request", keys(i), "", v(i), False)
    Next
    Dim request As New GDevice.GRequest
    request.CompanyCode.Value = v(0)
    request.PriceGroupCode.Value = v(1)
    request.TicketCode.Value = v(2)
    request.RTicketsCodes.Add(New GDevice.GRTicketCode With {.TicketCode = v(2)})
    For Each linked As String In v(3).Split(","c)
      If linked.Trim() <> "" Then request.RTicketsCodes.Add(New GDevice.GRTicketCode With {.TicketCode = linked.Trim()})
    Next
    request.RMoreInfos.Add(New GDevice.GRMoreInfo With {.CompanyCode = v(4), .Code = v(5), .Value = v(6)})
    request.CashDeskCode.Value = v(7)
    request.ContractCustomerCode.Value = v(8)
    If v(9) <> "" Then request.StartValidityDate = New GBasic.GBDate(Date.ParseExact(v(9), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
    request.GetControlNumber = CInt(Val(v(10)))
    request.IsDuplicate = v(11) <> "" AndAlso CBool(v(11))
    Return request
  End Function

  Private Sub PrintRequest(request As GDevice.GRequest)
    Console.WriteLine("  Status: " & request.Status.ToString() & ", StatusText: """ & request.StatusText & """, NumberOfPrinted: " & request.NumberOfPrinted)
    Console.WriteLine("  saved statuses: " & String.Join(", ", request.SavedStatuses))
    If request.SerialNumber.Value <> "" Then Console.WriteLine("  SerialNumber: " & request.SerialNumber.Value)
    For Each code As GDevice.GRTicketCode In request.RTicketsCodes
      Console.WriteLine("  ticket code " & code.TicketCode & ": OrderItemId " & code.OrderItemId & ", DomainNumber " & code.DomainNumber &
                        ", PermissionUPID " & code.PermissionUPID & ", PermissionSerialNumber " & code.PermissionSerialNumber)
    Next
  End Sub

  ''' <summary>The driver's ini file as the driver left it.</summary>
  Private Sub PrintIni(season As String)
    Dim ini As String = Path.Combine(GBasic.GBGlobal.GB.GLocalPath, "LocalIni", season, "GDrvDTA.ini")
    Console.WriteLine("--- " & ini)
    Console.Write(File.ReadAllText(ini))
  End Sub

  ''' <summary>After a second, prints what the dialog shows, picks (for ok) and presses its OK or Cancel button.</summary>
  Private Sub PressLater(button As String)
    Dim timer As New Timer With {.Interval = 1000}
    AddHandler timer.Tick,
      Sub()
        timer.Stop()
        For Each form As Form In Application.OpenForms
          Console.WriteLine("dialog """ & form.Text & """")
          For Each control As Control In form.Controls
            Dim combo As GXComboBox.GComboBox = TryCast(control, GXComboBox.GComboBox)
            If combo IsNot Nothing Then
              Console.WriteLine("  " & combo.Name & ": " & String.Join(" | ", combo.Items.Cast(Of Object)()) & "; selected: " & combo.GetSelectedSuffix() & "/" & combo.GetSelectedCode() & ", enabled " & combo.Enabled)
            End If
          Next
          If button.ToLowerInvariant() = "ok" Then
            ' The scripted user picks the first item where nothing is chosen yet.
            For Each comboName As String In {"cmbPartner", "cmbContract", "cmbMICard"}
              Dim combo As GXComboBox.GComboBox = CType(form.Controls(comboName), GXComboBox.GComboBox)
              If combo.SelectedIndex = -1 AndAlso combo.Items.Count > 0 AndAlso combo.Enabled Then
                combo.SelectedIndex = 0
                Console.WriteLine("  choosing " & combo.Name & " " & combo.GetSelectedSuffix() & "/" & combo.GetSelectedCode())
              End If
            Next
          End If
          Dim name As String = If(button.ToLowerInvariant() = "ok", "cmdOK", "cmdCancel")
          Dim target As Button = CType(form.Controls(name), Button)
          Console.WriteLine("  pressing " & target.Text & " (enabled " & target.Enabled & ")")
          target.PerformClick()
          If form.Visible Then form.Close()
          Exit For
        Next
      End Sub
    timer.Start()
  End Sub

End Module
