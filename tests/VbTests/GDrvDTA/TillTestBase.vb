Imports System.Windows.Forms
Imports ContractorServer

' GB is one object for the whole process (GBasic.GBGlobal.GB): test classes that set its paths must not run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the till for GDrvDTA's tests: a till folder in a temp directory with the driver's own files (the saved
''' choices of printer 7 added to LocalIni\GDrvDTA.ini) and the sample till data of examples/Till, GB's paths set to
''' it, and the contractor stand-in on a free loopback port, recording its bookings and cancellations in the till data.
''' </summary>
Public MustInherit Class TillTestBase
  Implements IDisposable

  Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "till-" & Guid.NewGuid().ToString("N"))
  Protected ReadOnly Server As New ContractorServiceServer(0, "till", "secret")
  Protected ReadOnly DataFile As String = Path.Combine(Folder, "TillData.ini")
  Protected ReadOnly SeasonIni As String = Path.Combine(Folder, "LocalIni", "2026", "GDrvDTA.ini")

  Protected Sub New()
    Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
    Dim repo As String = bin
    Do Until File.Exists(Path.Combine(repo, "examples", "Till", "TillData.ini"))
      repo = Path.GetDirectoryName(repo.TrimEnd(Path.DirectorySeparatorChar))
    Loop
    Directory.CreateDirectory(Path.Combine(Folder, "LocalIni"))
    File.Copy(Path.Combine(repo, "examples", "Till", "TillData.ini"), DataFile)
    File.Copy(Path.Combine(bin, "GDrvDTA.msg"), Path.Combine(Folder, "GDrvDTA.msg"))
    File.WriteAllText(Path.Combine(Folder, "LocalIni", "GDrvDTA.ini"), File.ReadAllText(Path.Combine(bin, "LocalIni", "GDrvDTA.ini")) &
      "[Printer7]" & vbLf & "Partner_CompanyCode=1" & vbLf & "Partner_Code=HOTEL" & vbLf & "Contract_CompanyCode=1" & vbLf &
      "Contract_Code=WINTER" & vbLf & "DataCarrierInfoCode=CARD" & vbLf & "DataCarrierInfoCompanyCode=1" & vbLf)
    GBasic.GBGlobal.GB.GLocalPath = Folder
    GBasic.GBGlobal.GB.G7Path = Folder
    GBasic.GBGlobal.GB.ActiveSeasonCode = "2026"
    TillRecorder.Attach(Server, DataFile)
    Server.Start()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Server.Stop()
    GBasic.GBGlobal.GB.ActiveSeasonCode = ""
    Directory.Delete(Folder, True)
  End Sub

  ''' <summary>A driver after Init with this Param (default: printer 7 at the stand-in).</summary>
  Protected Function NewDriver(Optional param As String = Nothing) As GDrvDTA.GGDrvDTA
    Dim driver As New GDrvDTA.GGDrvDTA(New GDevice.GPrinter With {.Param = If(param, "URL,1,{7}," & Server.Url), .LocalPrinterCode = 7})
    Dim errorMsg As String = ""
    Assert.True(driver.Init(False, errorMsg))
    Return driver
  End Function

  ''' <summary>A driver after Init and GetStatus, as the till uses it for a sale.</summary>
  Protected Function ReadyDriver() As GDrvDTA.GGDrvDTA
    Dim driver As GDrvDTA.GGDrvDTA = NewDriver()
    Assert.Equal(GDevice.GDeclaration.ERequestStatus.ESuccess, driver.GetStatus())
    Return driver
  End Function

  ''' <summary>A day pass (main) with the car park linked, on the data carrier given as the CARD more-info.</summary>
  Protected Shared Function Sale(Optional dataCarrier As String = "12-50001234-4", Optional duplicate As Boolean = False) As GDevice.GRequest
    Dim request As New GDevice.GRequest With {.IsDuplicate = duplicate, .GetControlNumber = 123}
    request.CompanyCode.Value = "1"
    request.PriceGroupCode.Value = "AD"
    request.TicketCode.Value = "DAY"
    request.CashDeskCode.Value = "007"
    request.RTicketsCodes.Add(New GDevice.GRTicketCode With {.TicketCode = "DAY"})
    request.RTicketsCodes.Add(New GDevice.GRTicketCode With {.TicketCode = "PARKING"})
    If dataCarrier IsNot Nothing Then request.RMoreInfos.Add(New GDevice.GRMoreInfo With {.CompanyCode = "1", .Code = "CARD", .Value = dataCarrier})
    Return request
  End Function

  ''' <summary>A cancel request whose OITID more-info names the order item.</summary>
  Protected Shared Function Cancellation(orderItemId As String) As GDevice.GRequest
    Dim request As New GDevice.GRequest
    request.RMoreInfos.Add(New GDevice.GRMoreInfo With {.CompanyCode = "1", .Code = "OITID", .Value = orderItemId})
    Return request
  End Function

  ''' <summary>Runs ConfigureAndTest; once the dialog shows, the user's part runs, then the dialog closes if still open.</summary>
  Protected Shared Sub Configure(driver As GDrvDTA.GGDrvDTA, allowConfig As Boolean, user As Action(Of Form))
    Dim timer As New Timer With {.Interval = 200}
    AddHandler timer.Tick,
      Sub()
        timer.Stop()
        Dim form As Form = Application.OpenForms(0)
        Try
          user(form)
        Finally
          If form.Visible Then form.Close()
        End Try
      End Sub
    timer.Start()
    driver.ConfigureAndTest(allowConfig)
  End Sub

  ''' <summary>Clicks the button and returns the text of the message box that it shows, which is then closed.</summary>
  Protected Shared Function MessageOf(button As Button) As String
    Dim text As String = Nothing
    Dim timer As New Timer With {.Interval = 200}
    AddHandler timer.Tick,
      Sub()
        timer.Stop()
        Dim box As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        ' Mono's message box keeps its text in a private field.
        text = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
        box.Close()
      End Sub
    timer.Start()
    button.PerformClick()
    Return text
  End Function

  ''' <summary>A key of the till data or of the driver's ini file ("" if absent).</summary>
  Protected Shared Function ReadIni(file As String, section As String, key As String) As String
    Dim config As New GBasic.GConfig
    Dim value As String = ""
    config.Init(file)
    config.ReadString(section, key, "", value, False)
    Return value
  End Function
End Class
