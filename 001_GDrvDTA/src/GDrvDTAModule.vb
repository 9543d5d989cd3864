' Implements a printer driver that, instead of printing, books ticket orders with a remote
' contractor web service and cancels them. Edit turns a device request into a main temporary
' ticket with linked tickets, using price group, contract customer, data carrier and
' published-ticket lookups. It builds a single order from that tree and sends it through
' BookOrders. Cancel resolves a stored order item from the request and sends CancelTicketItems.
' Init must run first to set up the shared subsystems, the INI file, the message file and the
' driver parameters. GetStatus then loads the partner contract and partner and rebuilds the
' service client with their credentials, which booking and cancelling rely on.
Imports GSDControl
Imports LorvaNor
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
''' <summary>
''' Holds one shared instance of each subsystem's global object plus the message holder;
''' GGDrvDTA.Init initialises them in sequence and the driver reaches them through these fields.
''' </summary>
Module GGlobal
  Friend GBasicGBGlobal_definst As New GBasic.GBGlobal
  Friend GDeviceGDevGlobal_definst As New GDevice.GDevGlobal
  Friend GSDControlGSDGlobal_definst As New GSDControl.GSDGlobal
  Friend GUIGUIGlobal_definst As New GUI.GUIGlobal
  Friend GDataGDGlobal_definst As New GData.GDGlobal
  ''' <summary>
  ''' Loaded in Init from the message file named under Database/Message in the driver INI; it stays
  ''' uninitialised if an earlier Init step fails.
  ''' </summary>
  Friend MMessage As New GBasic.GMMessage
  Friend Enum EDrvDTADomain
    EfrmConfigureAndTest
  End Enum
End Module
Public Class GGDrvDTA
  Inherits GDevice.GPrinterDriver
  '------------------------------------------------------------------------------------------------------------------------------------------
  'Attributes
  '------------------------------------------------------------------------------------------------------------------------------------------
  Public DriverParam As GDriverParam
  ''' <summary>
  ''' Bound to DriverParam in the constructor but pointed at an INI file only in Init, so parameter
  ''' reads depend on Init having run.
  ''' </summary>
  Private Config As New GBasic.GConfig
  ''' <summary>
  ''' Replaced by a fresh, configured client in InitContractorService on each successful GetStatus;
  ''' until then this instance has no URL or credentials set by this class.
  ''' </summary>
  Private ContractorService As New ContractorService
  ''' <summary>
  ''' Filled by GetStatus; supplies the service credentials and the depot permission used in
  ''' GetTicket.
  ''' </summary>
  Private PartnerContract As New GDta.GPartnerContract
  ''' <summary>
  ''' Filled by GetStatus; used as the lookup context when retrieving stored order items for
  ''' cancellation.
  ''' </summary>
  Private Partner As New GDta.GPartner
  ''' <summary>
  ''' Carries the request status to return; EditTicket and CancelTicket catch it and return its
  ''' status, while any other exception becomes EFailed.
  ''' </summary>
  Private Class RequestExeption
    Inherits Exception
    Private _status As GDevice.GDeclaration.ERequestStatus
    Public ReadOnly Property status As GDevice.GDeclaration.ERequestStatus
      Get
        Return _status
      End Get
    End Property
    Public Sub New(status As GDevice.GDeclaration.ERequestStatus)
      _status = status
    End Sub
  End Class
  ''' <summary>
  ''' Working ticket built for each request code in GetMainTicket: the inherited ticket data found
  ''' in the price group plus the identifiers needed to build order items. Only the main ticket's
  ''' LinkedTickets is filled.
  ''' </summary>
  Private Class GTmpTicket
    Inherits GData.GTicket
    Public Usage As Short
    Public IsDepotTicket As Boolean = False
    Public ProductId As String
    Public ConsumerCategoryId As String
    Public PriceCategoryId As String
    ''' <summary>
    ''' The same descriptor is shared by every ticket of one request.
    ''' </summary>
    Public DataCarrier As DataCarrierDescriptor
    Public PublishedTicket As GDta.GPublishedTicket
    Public RTicketCode As GDevice.GRTicketCode
    ''' <summary>
    ''' Copied from the code's PermissionSerialNumber; when non-empty it becomes the TicketItem's
    ''' PermissionSerialNumber.
    ''' </summary>
    Public Upid As String
    Public LinkedTickets As New List(Of GTmpTicket)
  End Class
  '------------------------------------------------------------------------------------------------------------------------------------------
  'Constructor
  '------------------------------------------------------------------------------------------------------------------------------------------
  Public Sub New(ByVal Printer As GDevice.GPrinter)
    MyBase.New(Printer)
    ' DriverParam shares the Config instance, which Init later points at the INI file.
    DriverParam = New GDriverParam(Config)
  End Sub
  '------------------------------------------------------------------------------------------------------------------------------------------
  'Edit
  '------------------------------------------------------------------------------------------------------------------------------------------
  Public Overrides Function Edit(ByVal Request As GDevice.GRequest, ByRef StringToPrint As String) As GDevice.GDeclaration.ERequestStatus

    ' Nothing is printed; the booking itself is the driver's output, so StringToPrint is always
    ' empty.
    StringToPrint = ""
    ' The in-process status is saved before the booking and the final status after it, through the
    ' two UpdateInProcess calls.
    Request.Status = GDevice.GDeclaration.ERequestStatus.EStatusInProcess
    Request.UpdateInProcess()
    Request.Status = EditTicket(Request)
    If Request.Status = GDevice.GDeclaration.ERequestStatus.ESuccess Then
      Request.NumberOfPrinted = 1
    End If
    Request.UpdateInProcess()
    Return Request.Status
  End Function
  '------------------------------------------------------------------------------------------------------------------------------------------
  ' EditTicket
  '------------------------------------------------------------------------------------------------------------------------------------------
  Private Function EditTicket(ByVal Request As GDevice.GRequest) As GDevice.GDeclaration.ERequestStatus
    Try
      Dim bNoError As Boolean = True
      ' Built even for duplicates, so the lookups and data-carrier check still run and
      ' Request.SerialNumber and the permission numbers are still set.
      Dim TmpTicket As GTmpTicket = GetMainTicket(Request)

      ' For a duplicate, bNoError stays True and the result is ESuccess without contacting the
      ' service.
      If Not Request.IsDuplicate Then   'Appel du service seulement si ce n'est pas une duplicate
        Dim OrderInformations() As OrderInformation = GetOrderInfos(TmpTicket).ToArray()

        Dim bookResultInformations() As OrderConfirmation
        ' Only one OrderInformation is sent, so only the first confirmation is checked below.
        bookResultInformations = ContractorService.BookOrders(OrderInformations)

        ' Check of all the OrderItem and TicketItem are OK
        For Each oneOrderItemConfirmation As AbstractOrderItemConfirmation In bookResultInformations(0).OrderItemConfirmations
          If TypeOf oneOrderItemConfirmation Is OrderItemConfirmation Then
            Dim oic As OrderItemConfirmation = DirectCast(oneOrderItemConfirmation, OrderItemConfirmation)
            If Not oic.OrderError.SuccessfulFlag Then
              bNoError = False
            End If
          ElseIf TypeOf oneOrderItemConfirmation Is TicketOrderItemConfirmation Then
            Dim toic As TicketOrderItemConfirmation = DirectCast(oneOrderItemConfirmation, TicketOrderItemConfirmation)
            For Each oneTicketItemConfirmation As TicketItemConfirmation In toic.TicketItemConfirmations
              If Not oneTicketItemConfirmation.OrderError.SuccessfulFlag Then
                bNoError = False
              End If
            Next
          End If
        Next
      End If
      If bNoError Then
        Return GDevice.GDeclaration.ERequestStatus.ESuccess
      Else
        Return GDevice.GDeclaration.ERequestStatus.EStatusInError
      End If

    Catch ex As RequestExeption
      Return ex.status
    Catch ex As Exception
      Return GDevice.GDeclaration.ERequestStatus.EFailed
    End Try
  End Function
  '------------------------------------------------------------------------------------------------------------------------------------------
  ' GetOrderInfos
  '------------------------------------------------------------------------------------------------------------------------------------------
  Private Function GetOrderInfos(ByVal Ticket As GTmpTicket) As List(Of OrderInformation)
    'Seulement une demande à la fois à l'imprimante. Donc seulement un grand Ticket avec tous les petits tickets à l'intérieur
    'Un OrderInformation contient donc un OrderItem, contenant de la liste des orderItems enfant composé de seulement des TicketsOrderItem
    Dim OrderInfos As New List(Of OrderInformation)

    Dim OneOrderInfo As New OrderInformation()
    Dim SOI As Order = New Order
    Dim OneSeller As New Seller
    SOI.Date = Now 'Defini la date de la commande : Aujourd'hui
    SOI.Id = Guid.NewGuid().ToString 'Cree un nouvel Id unique
    SOI.VoucherNumber = "" 'Voucher Number du Système Tiers
    SOI.PaymentTransactionCode = ""
    OneSeller.TicketSellerID = "-" 'No de Vendeur CFF2. 3 digits en général
    OneOrderInfo.Seller = OneSeller
    OneOrderInfo.Order = SOI
    OrderInfos.Add(OneOrderInfo) 'Mise à jour de la liste


    ' The tree has two levels: the main ticket's item holds one child item per linked ticket, and
    ' the order holds only that main item. Example: codes A (main), B and C give Order.OrderItems
    ' = {A} with A.OrderItems = {B, C}.
    Dim TheMainOrderItem As OrderItem = GetOrderItem(Ticket)

    '1ere liste de OrderItems
    Dim tmpChildOrderItems As New List(Of OrderItem)
    'Au niveau des Linked tickets
    For Each LinkedTicket As GTmpTicket In Ticket.LinkedTickets
      tmpChildOrderItems.Add(GetOrderItem(LinkedTicket)) 'Ajout d'un orderItem enfant à la liste actuelle
    Next
    TheMainOrderItem.OrderItems = tmpChildOrderItems.ToArray() 'Transform la liste des TicketsOrderItems en liste de orderItems

    'Au niveau de la commande
    'Rajoute le fuckin orderItem contenant le mainTicket avec toutes les informations (enfants et parents)
    Dim tmpOrderItems As New List(Of OrderItem)
    tmpOrderItems.Add(TheMainOrderItem)
    SOI.OrderItems = tmpOrderItems.ToArray() 'ajout à un nouvel orderItem un TicketOrderItem pour former un ticket


    Return OrderInfos
  End Function

  '------------------------------------------------------------------------------------------------------------------------------------------
  ' GetOrderItem
  '------------------------------------------------------------------------------------------------------------------------------------------
  Private Function GetOrderItem(ByVal Ticket As GTmpTicket) As OrderItem
    Dim TheChildTicket As OrderItem 'Le petit Ticket qui est contenu par le grand Ticket, détient toutes le information de chacun des tickets (ainsi que le parent)
    If Not Ticket.Printable.Value And Ticket.ValidityDateType = 0 Then 'Si le ticket n'est pas imprimable et que ValidityDateType n'est pas défini
      TheChildTicket = New OrderItem() 'Un simple OrderItem
    Else
      TheChildTicket = New LorvaNor.TicketOrderItem() 'Dans le cas contraire, un TicketOrderItem
      With DirectCast(TheChildTicket, LorvaNor.TicketOrderItem)
        .IsDepotTicket = Ticket.IsDepotTicket
        ' ValidityDate.Value is read here, so GetTicket must have set ValidityDate;
        ' ValidFromSpecified makes the serializer send ValidFrom.
        .ValidFrom = Ticket.ValidityDate.Value
        .ValidFromSpecified = True
        .TicketItems = {GetTicketItem(Ticket)}
      End With
    End If
    ' The id is the GUID assigned to RTicketCode.OrderItemId in GetMainTicket.
    TheChildTicket.Id = Ticket.RTicketCode.OrderItemId 'Rajout d'un Id unique au petit ticket
    TheChildTicket.ProductId = Ticket.ProductId 'Initialise l'attribut 
    TheChildTicket.ConsumerCategoryId = Ticket.ConsumerCategoryId
    TheChildTicket.PriceCategoryId = Ticket.PriceCategoryId
    TheChildTicket.OrderType = OrderTypeCode.Ticket
    ' Every item is booked at a zero CHF unit price with quantity one, whatever the ticket type.
    TheChildTicket.UnitPrice = New Money(0, CurrencyCodeEnum.CHF)
    TheChildTicket.Quantity = 1
    Return TheChildTicket
  End Function
  ''' <summary>
  ''' For each request code with a non-empty ticket code whose control data is found, sets the
  ''' domain number and builds the permission UPID and serial number from the emitting company id,
  ''' the cash desk code and the request's control number; codes without control data are left
  ''' unchanged.
  ''' </summary>
  Private Sub SetPermissionSerialNumber(Request As GDevice.GRequest, DataCarrier As DataCarrierDescriptor)
    For Each oneRTicketCode As GDevice.GRTicketCode In Request.RTicketsCodes
      If Not oneRTicketCode.TicketCode = "" Then
        Dim DataSki370Result As GSDControl.GFindControlDataSki370Answer = Nothing
        If GSDControlGSDGlobal_definst.GGSDC.FindControlData(Request, oneRTicketCode.TicketCode, DataSki370Result) Then
          oneRTicketCode.DomainNumber = DataSki370Result.ACSkiCustomerType.SDDomainCode
          Dim TmpCashDesk As String
          Dim ProcCode As Int16
          TmpCashDesk = Request.CashDeskCode.Value
          ' A cash desk code that parses as Int16 loses its leading zeros; otherwise it is used as
          ' is. Example: ChipId "C1", company id 5, cash desk "007", control number 42 give UPID
          ' "5_7_42" and serial "C1-5-7-42".
          If (Int16.TryParse(TmpCashDesk, ProcCode)) Then
            TmpCashDesk = ProcCode.ToString
          End If
          oneRTicketCode.PermissionUPID = DataSki370Result.ACSkiDomainEmit.SDCompanyID.ToString & "_" & TmpCashDesk & "_" & Request.GetControlNumber.ToString
          oneRTicketCode.PermissionSerialNumber = DataCarrier.ChipId & "-" & DataSki370Result.ACSkiDomainEmit.SDCompanyID.ToString & "-" & TmpCashDesk & "-" & Request.GetControlNumber.ToString
        End If
      End If
    Next
  End Sub
  '------------------------------------------------------------------------------------------------------------------------------------------
  ' GetTicketItem
  '------------------------------------------------------------------------------------------------------------------------------------------
  Private Function GetTicketItem(ByVal Ticket As GTmpTicket) As TicketItem
    ' One ticket item per ticket, with a new GUID id and the request's data carrier as its only
    ' identification.
    Dim SODetailItem As New TicketItem
    With SODetailItem
      .Id = Guid.NewGuid().ToString
      .Identifications = {Ticket.DataCarrier}
      .IsBookingWithoutDatacarrier = False
      If Not String.IsNullOrEmpty(Ticket.Upid) Then
        .PermissionSerialNumber = Ticket.Upid
      End If
    End With
    Return SODetailItem
  End Function
  '------------------------------------------------------------------------------------------------------------------------------------------
  ' GetMainTicket
  '------------------------------------------------------------------------------------------------------------------------------------------
  Private Function GetMainTicket(ByVal Request As GDevice.GRequest) As GTmpTicket
    ' A missing price group, or a named contract customer that cannot be found, ends the request
    ' with EWrongTicketCode; with no customer code an empty customer object is passed on.
    Dim PriceGroup As GData.GPriceGroup = GData.GDataProxy.GetPriceGroup(Request.CompanyCode, Request.PriceGroupCode)
    If PriceGroup Is Nothing Then Throw New RequestExeption(GDevice.GDeclaration.ERequestStatus.EWrongTicketCode)
    Dim ContractCustomer As New GData.GContractCustomer
    If Request.ContractCustomerCode.Value <> "" Then
      ContractCustomer = GData.GDataProxy.GetContractCustomer(Request.CompanyCode, Request.ContractCustomerCode)
      If ContractCustomer Is Nothing Then Throw New RequestExeption(GDevice.GDeclaration.ERequestStatus.EWrongTicketCode)
    End If


    Dim DataCarrier As New DataCarrierDescriptor
    ' Must run before the serial number and permission numbers are built, since both use the
    ' ChipId it fills.
    CheckDataCarrier(Request, DataCarrier)

    Request.SerialNumber.Value = DataCarrier.ChipId & "-" & DataCarrier.SerialNumber

    SetPermissionSerialNumber(Request, DataCarrier)

    Dim MainTicket As GTmpTicket = Nothing
    ' Each request code becomes a temporary ticket with a fresh order item GUID. The code equal to
    ' Request.TicketCode becomes the main ticket and the others are attached to it, so the main
    ' code is expected to come first in RTicketsCodes.
    For Each RTicketCode As GDevice.GRTicketCode In Request.RTicketsCodes
      Dim Tmp As GTmpTicket
      Tmp = GetTicket(PriceGroup, ContractCustomer, DataCarrier, RTicketCode, Request.StartValidityDate)
      Tmp.RTicketCode = RTicketCode
      Tmp.RTicketCode.OrderItemId = Guid.NewGuid().ToString()
      ' Read after SetPermissionSerialNumber has filled it above.
      Tmp.Upid = RTicketCode.PermissionSerialNumber
      If Request.TicketCode.Value = RTicketCode.TicketCode Then
        MainTicket = Tmp
      Else
        MainTicket.LinkedTickets.Add(Tmp)
      End If
    Next

    Return MainTicket

  End Function
  '------------------------------------------------------------------------------------------------------------------------------------------
  ' GetTicket
  '------------------------------------------------------------------------------------------------------------------------------------------
  Private Function GetTicket(ByVal pg As GData.GPriceGroup, ByVal cc As GData.GContractCustomer, ByVal dcd As DataCarrierDescriptor, RTicketCode As GDevice.GRTicketCode, ByVal validityDate As GBasic.GBDate) As GTmpTicket
    Dim Ticket As New GTmpTicket
    ' The ticket is looked up under the partner company code from the driver parameters, not under
    ' the request's company code.
    Ticket.CompanyCode.Value = DriverParam.Partner_CompanyCode.Value

    ' GTicketCodeUsage splits the request's ticket code into the code and usage used by both
    ' lookups below.
    Dim TicketCodeUsage As New GBasic.GTicketCodeUsage(DriverParam.Partner_CompanyCode.Value, RTicketCode.TicketCode)
    Ticket.Code.Value = TicketCodeUsage.Code
    Ticket.Usage = TicketCodeUsage.Usage

    ' Fills the inherited ticket fields in place; a ticket absent from the price group gives
    ' EWrongTicketCode.
    If Not GDataGDGlobal_definst.GD.FindTicketWithoutKeyInPG(pg.CompanyCode, pg.Code, Ticket.CompanyCode, Ticket.Code, Ticket.Usage, DirectCast(Ticket, GData.GTicket)) Then
      Throw New RequestExeption(GDevice.GDeclaration.ERequestStatus.EWrongTicketCode)
    End If

    Dim PublishedTicket As New GDta.GPublishedTicket
    ' The ticket must also be published for this partner contract and price group; the published
    ' record supplies the product, consumer category and price category ids.
    If Not PublishedTicket.Find(DriverParam.Partner_CompanyCode, DriverParam.Partner_CompanyCode, DriverParam.Partner_Code, DriverParam.Contract_CompanyCode, DriverParam.Contract_Code, Ticket.CompanyCode, Ticket.Code, Ticket.Usage, pg.CompanyCode, pg.Code) Then
      Throw New RequestExeption(GDevice.GDeclaration.ERequestStatus.EWrongTicketCode)
    End If

    ' Depot booking needs all of these: a controlled published ticket, an active access control, a
    ' product found for this ticket, price group, usage and customer, that product allowing depot,
    ' and the partner contract allowing depot; otherwise IsDepotTicket stays False.
    If PublishedTicket.IsControlled.Value And GSDControl.GAccessControl.CurrentAccessControl IsNot Nothing Then
      Dim ProductAccessFilter As New GSDControl.GProductFilter
      ProductAccessFilter.Ticket = Ticket
      ProductAccessFilter.PriceGroup = pg
      ProductAccessFilter.TicketUsage = Ticket.Usage
      ProductAccessFilter.ContractCustomer = cc
      Dim TheProduct As GSDControl.GProductView = GSDControl.GAccessControl.CurrentAccessControl.GetAccessControlProduct(ProductAccessFilter)
      Ticket.IsDepotTicket = TheProduct IsNot Nothing AndAlso TheProduct.IsDepotAllowed AndAlso PartnerContract.DepotAllowed.Value
    End If

    ' Validity starts today unless the request carries a start validity date.
    Ticket.ValidityDate = New GBasic.GBDate(Now)
    If validityDate IsNot Nothing Then
      Ticket.ValidityDate = validityDate
    End If
    Ticket.PriceCategoryId = PublishedTicket.PriceCategoryID.Value
    Ticket.ProductId = PublishedTicket.ProductID.Value
    Ticket.ConsumerCategoryId = PublishedTicket.ConsumerCategoryID.Value
    Ticket.DataCarrier = dcd
    Ticket.PublishedTicket = PublishedTicket
    Return Ticket
  End Function

  ''' <summary>
  ''' Reads the data carrier string from the request's extra information under the configured
  ''' company code and code. A missing entry gives EWrongTicketCode and a value rejected by
  ''' CheckSerialNumber gives EDataCarrierInvalid. On success ChipId, SerialNumber and LuhnNumber
  ''' are filled.
  ''' </summary>
  Private Sub CheckDataCarrier(Request As GDevice.GRequest, ByRef DataCarrier As DataCarrierDescriptor)
    Dim RMoreInfo As GDevice.GRMoreInfo = Request.FindMoreInfo(DriverParam.DataCarrierInfoCompanyCode.Value, DriverParam.DataCarrierInfoCode.Value)
    If RMoreInfo Is Nothing Then Throw New RequestExeption(GDevice.GDeclaration.ERequestStatus.EWrongTicketCode)
    Dim Luhn As Integer
    If Not GGSDControl.CheckSerialNumber(RMoreInfo.Value, DataCarrier.ChipId, DataCarrier.SerialNumber, Luhn) Then Throw New RequestExeption(GDevice.GDeclaration.ERequestStatus.EDataCarrierInvalid)
    ' CShort throws OverflowException for a check number outside the Int16 range, which EditTicket
    ' reports as EFailed.
    DataCarrier.LuhnNumber = CShort(Luhn)
  End Sub

  ''' <summary>
  ''' True only when the partner lookup succeeds and yields an item; a new empty GOrder is passed to
  ''' receive the order data.
  ''' </summary>
  Private Function FindOrderItem(OrderItemId As String, ByRef OrderItem As GDta.GOrderItem) As Boolean
    Return Partner.GetOrderItemData(New GBasic.GBString(OrderItemId), New GDta.GOrder, OrderItem) AndAlso OrderItem IsNot Nothing
  End Function

  ''' <summary>
  ''' Follows the same status sequence as Edit, with CancelTicket doing the work.
  ''' </summary>
  Public Overrides Function Cancel(ByVal Request As GDevice.GRequest) As GDevice.GDeclaration.ERequestStatus
    Request.Status = GDevice.GDeclaration.ERequestStatus.EStatusInProcess
    Request.UpdateInProcess()
    Request.Status = CancelTicket(Request)
    If Request.Status = GDevice.GDeclaration.ERequestStatus.ESuccess Then
      Request.NumberOfPrinted = 1
    End If
    Request.UpdateInProcess()
    Return Request.Status
  End Function

  Private Function CancelTicket(Request As GDevice.GRequest) As GDevice.GDeclaration.ERequestStatus
    Try
      Dim TicketItemsIdentifiers As List(Of TicketItemIdentifier) = GetTicketItemIdentifiers(Request)
      Dim CancelationErrors() As CancelationError = Nothing
      Dim Result As Boolean = True
      ' With no identifier found the service is not called and the cancel succeeds.
      If TicketItemsIdentifiers.Count > 0 Then 'On a un cas où on veut effacer un ticket sans réellement envoyer le ticket à canceler
        CancelationErrors = ContractorService.CancelTicketItems(TicketItemsIdentifiers.ToArray())
        ' Success requires a non-null, empty error array; a null reply counts as failure and sets
        ' no status text.
        Result = CancelationErrors IsNot Nothing AndAlso CancelationErrors.Length = 0
      End If

      If Result Then
        Return GDevice.GDeclaration.ERequestStatus.ESuccess
      Else
        If CancelationErrors IsNot Nothing AndAlso CancelationErrors.Length > 0 Then Request.StatusText = CancelationErrors(0).ErrorMessage 'The first error messsage is displayed
        Return GDevice.GDeclaration.ERequestStatus.EStatusInError
      End If
    Catch ex As RequestExeption
      Return ex.status
    Catch ex As Exception
      Return GDevice.GDeclaration.ERequestStatus.EFailed
    End Try
  End Function
  Private Function GetTicketItemIdentifiers(Request As GDevice.GRequest) As List(Of TicketItemIdentifier)
    Dim Result As New List(Of TicketItemIdentifier)
    Dim RMoreInfoOIID As GDevice.GRMoreInfo
    ' The order item id is read from extra information code "OITID" under the data carrier company
    ' code; when it is absent the list stays empty.
    RMoreInfoOIID = Request.FindMoreInfo(DriverParam.DataCarrierInfoCompanyCode.Value, "OITID")

    'On va trouver le OI qu'on veut annuler
    If RMoreInfoOIID IsNot Nothing Then
      ' An id that retrieves nothing gives EWrongTicketCode; an item that is not a ticket order
      ' item yields no identifier and is skipped.
      Dim oi As GDta.GDTAPersist.AbstractOrderItem = GDta.GDTAPersist.AbstractOrderItem.Retrieve(Partner, RMoreInfoOIID.Value, GDta.GDTAPersist.PersistenceDepthEnum.PersistableOnly)
      If oi Is Nothing Then Throw New RequestExeption(GDevice.GDeclaration.ERequestStatus.EWrongTicketCode)
      Dim i As TicketItemIdentifier = GetTicketItemIdentifier(oi)
      If Not i Is Nothing Then Result.Add(i)
    End If

    Return Result
  End Function


  ' GetTicketItemIdentifier
  '--------------------------------------------------------------------------------------------------------------------
  Private Function GetTicketItemIdentifier(ByVal oi As GDta.GDTAPersist.AbstractOrderItem) As TicketItemIdentifier

    Dim Result As TicketItemIdentifier = Nothing
    ' si le OI est un TicketOI
    If TypeOf oi Is GDta.GDTAPersist.TicketOrderItem Then
      Dim toi As GDta.GDTAPersist.TicketOrderItem = DirectCast(oi, GDta.GDTAPersist.TicketOrderItem)
      Result = New TicketItemIdentifier
      ' Only the first ticket item is considered. If it is already canceled the request ends with
      ' ETicketAlreadyCanceled; otherwise it is identified by id and reservation number and
      ' canceled at a zero CHF price.
      If toi.TicketItems(0).IsCanceled Then Throw New RequestExeption(GDevice.GDeclaration.ERequestStatus.ETicketAlreadyCanceled)
      Result.CancelationPrice = New Money(0, CurrencyCodeEnum.CHF)
      Result.TicketOrderItemID = oi.Id
      Result.TicketItems = {New TicketIdentifier(toi.TicketItems(0).Id, toi.TicketItems(0).ReservationNumber)}
    End If
    Return Result
  End Function
  Public Overrides Function Init(ByVal batchMode As Boolean, ByRef errorMsg As String) As Boolean

    Dim bNoError As Boolean = True

    Dim IniFile As String
    Dim MessageIni As String = ""

    ' Each step runs only if all earlier steps succeeded, so the first failure stops the chain and
    ' False is returned.
    bNoError = GBasicGBGlobal_definst.GB.Init(True)

    If bNoError Then
      bNoError = GDeviceGDevGlobal_definst.GDev.Init()
    End If

    If bNoError Then
      bNoError = GSDControlGSDGlobal_definst.GGSDC.Init()
    End If

    If bNoError Then
      bNoError = GUIGUIGlobal_definst.GU.Init()
    End If

    If bNoError Then
      bNoError = GDataGDGlobal_definst.GD.Init()
    End If

    If bNoError Then
      bNoError = GDta.GGDta.Init
    End If

    'Config du fichier INI
    If bNoError Then
      ' With an active season, the INI lives in a season folder under LocalIni. The folder is
      ' created when missing and seeded with a copy of LocalIni\GDrvDTA.ini when it has none, and
      ' an existing season copy is not overwritten. Without a season the shared file is used
      ' directly.
      If GBasicGBGlobal_definst.GB.ActiveSeasonCode <> "" Then
        If Not IO.Directory.Exists(GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.GLocalPath, "LocalIni\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode)) Then
          MkDir(GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.GLocalPath, "LocalIni\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode))
        End If
        If Dir(GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.GLocalPath, "LocalIni\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode), "GDrvDTA.ini")) = "" Then
          FileCopy(GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.GLocalPath, "LocalIni\GDrvDTA.ini"), GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.GLocalPath, "LocalIni\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode), "GDrvDTA.ini"))
        End If
        IniFile = GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.GLocalPath, "LocalIni\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode), "GDrvDTA.ini")
      Else
        IniFile = GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.GLocalPath, "LocalIni\GDrvDTA.ini")
      End If
      Config.Init(IniFile)
    End If

    If bNoError Then
      ' The Database/Message entry names the message file, resolved against G7Path in the next
      ' step.
      bNoError = Config.ReadString("Database", "Message", "", MessageIni)
      If Not bNoError Then GBasicGBGlobal_definst.GB.ErrorInitMessage(GBasic.GGBasic.MessageForInit(GBasic.GGBasic.EInitMessages.EError) & " GDrvDTA.ini", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End If

    If bNoError Then
      bNoError = MMessage.Init(GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.G7Path, MessageIni))
      If Not bNoError Then GBasicGBGlobal_definst.GB.ErrorInitMessage(GBasic.GGBasic.MessageForInit(GBasic.GGBasic.EInitMessages.EErrorMessageFailed) & " GDrvDTA", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End If

    If bNoError Then
      ' InitParam runs last, after Config points at the INI file.
      bNoError = InitParam()
    End If

    Return bNoError

  End Function


  Public Overrides Function GetStatus() As GDevice.GDeclaration.ERequestStatus

    Dim bNoError As Boolean = True

    If bNoError Then
      ' Checks run in order and stop at the first failure, which is reported as EReplyNOK.
      bNoError = DriverParam.IsValid()
    End If

    If bNoError Then
      With DriverParam
        ' Loads the contract and partner records that booking and cancelling later depend on.
        bNoError = PartnerContract.Find(.Partner_CompanyCode, .Partner_Code, .Contract_CompanyCode, .Contract_Code)
        If bNoError Then
          bNoError = Partner.Find(.Partner_CompanyCode, .Partner_Code)
        End If
      End With
      If bNoError Then
        ' Rebuilt on each successful check so the client uses the current URL and contract
        ' credentials.
        InitContractorService()
      End If
    End If

    If bNoError Then
      Try
        ' GetVersion is a round trip to the service; any exception, whether from the network, TLS
        ' or a fault, marks the driver as not ready.
        ContractorService.GetVersion()
      Catch ex As Exception
        bNoError = False
      End Try
    End If

    If bNoError Then
      Return GDevice.GDeclaration.ERequestStatus.ESuccess
    Else
      Return GDevice.GDeclaration.ERequestStatus.EReplyNOK
    End If
  End Function
  Private Function ValidateServerCertificate(ByVal sender As Object, ByVal [certificate] As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicy As SslPolicyErrors) As Boolean
    ' Accepts a server certificate only when the default validation found no SSL policy error.
    Return sslPolicy = SslPolicyErrors.None
  End Function
  '------------------------------------------------------------------------------------------------------------------------------------------
  ' Initialise les paramétres
  '------------------------------------------------------------------------------------------------------------------------------------------
  Private Function InitParam() As Boolean

    Dim bNoError As Boolean = True

    Dim PrinterParam As New GBasic.GBString
    Dim URLArgs As String = ""
    Dim RestArgs As String = ""
    Dim PrinterDTAID As Double = 0.0

    'Vérifie qu'il y au moins 2 paramétres (user, URL) dans le printer.param
    If bNoError Then
      ' Printer.Param is expected as "URL,<user company code>,[{id},]<service URL>". Example:
      ' "URL,ABC,{12},X" gives UserCompanyCode "ABC", PrinterId 12 and service URL "X".
      PrinterParam.Value = Printer.Param.Trim
      PrinterParam.Separate(",", URLArgs, RestArgs)
      ' The first field must be "URL" (any case).
      bNoError = URLArgs.ToUpper.Trim = "URL"
    End If

    'Vérifie la validité de ces 2 paramétres
    If bNoError Then
      PrinterParam.Value = RestArgs.Trim
      ' After this second split, URLArgs holds the field that becomes UserCompanyCode and RestArgs
      ' the rest, which becomes the service URL (optionally prefixed by "{id},").
      PrinterParam.Separate(",", URLArgs, RestArgs)
      If RestArgs.IndexOf("{"c) >= 0 Then
        ' Mid is 1-based and IndexOf 0-based, so "+ 2" starts just after the brace. Example:
        ' "{12},X" gives PID "12", PrinterDTAID 12, and RestArgs "X". A non-numeric id is skipped
        ' and PrinterDTAID stays 0.
        RestArgs = Trim(Mid(RestArgs, RestArgs.IndexOf("{"c) + 2))
        Dim PID As String = Trim(Mid(RestArgs, 1, RestArgs.IndexOf("}"c)))
        If IsNumeric(PID) Then
          PrinterDTAID = CDbl(PID)
        End If
        ' If no comma follows the id, IndexOf returns -1, Mid starts at 1 and the whole remainder
        ' is kept.
        RestArgs = Trim(Mid(RestArgs, RestArgs.IndexOf(","c) + 2))
      End If
      ' RelativeOrAbsolute also accepts relative strings, so this rejects only malformed text; the
      ' user company code must also be non-empty.
      bNoError = Uri.IsWellFormedUriString(RestArgs, UriKind.RelativeOrAbsolute) And URLArgs.Length > 0
    End If

    ' Invalid parameters are logged together with the raw printer parameter, and DriverParam is
    ' left untouched.
    If Not bNoError Then
      GBasicGBGlobal_definst.GB.Error.InitWithString("Invalid driver parameters",
                                    GBasic.GDeclaration.EErrorLevel.EError,
                                    Me.GetType.Name,
                                    System.Reflection.MethodInfo.GetCurrentMethod.Name, Printer.Param)
      Return False
    End If

    ' The callback is set on ServicePointManager, so it applies to every connection in the process
    ' that uses it, not only to this driver's service.
    ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate

    With DriverParam

      .UserCompanyCode.Value = URLArgs
      .ContractorServiceURL.Value = RestArgs
      .PrinterId = PrinterDTAID

      .Load()

      Return True
    End With

  End Function

  Private Sub InitContractorService()
    ' Credentials come from the partner contract found in GetStatus, which must run first; the
    ' contractor id is the contract's partner company code.
    ContractorService = New ContractorService
    ContractorService.Url = DriverParam.ContractorServiceURL.Value
    ContractorService.AuthenticationHeaderValue = New AuthenticationHeader
    With ContractorService.AuthenticationHeaderValue
      .ClientId = PartnerContract.ClientID.Value
      .ContractorId = PartnerContract.Partner_CompanyCode.Value
      .UserName = PartnerContract.Login.Value
      .Password = PartnerContract.Password.Value
    End With
  End Sub

  Public Overrides Function ConfigureAndTest(ByVal allowConfig As Boolean) As Boolean

    ' Shows the configuration form modally with this driver attached; the result is True however
    ' the dialog closes.
    Dim frm As New frmConfigureAndTest
    frm.driver = Me
    frm.allowConfig = allowConfig
    frm.ShowDialog()
    Return True
  End Function

  Public Overrides Sub DeleteConfig()
    DriverParam.Delete()
  End Sub

  Public Overrides Sub Dispose()
  End Sub

End Class
