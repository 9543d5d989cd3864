Namespace LorvaNor

  ''' <summary>
  ''' SOAP client of the contractor web service (document/literal, SOAP 1.1). Its default URL is
  ''' the setting LorvaNor_ContractorService_ContractorService; each call carries the
  ''' AuthenticationHeaderValue as its SOAP header.
  ''' </summary>
  <System.Diagnostics.DebuggerStepThroughAttribute(),
   System.ComponentModel.DesignerCategoryAttribute("code"),
   System.Web.Services.WebServiceBindingAttribute(Name:="ContractorServiceSoap", [Namespace]:=ContractorService.ServiceNamespace)>
  Partial Public Class ContractorService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    ''' <summary>
    ''' Each operation's SOAPAction is this namespace plus "/" plus the operation name, and its
    ''' request and response elements use this namespace. Changing it changes how every call is
    ''' identified on the wire.
    ''' </summary>
    Public Const ServiceNamespace As String = "http://www.skidata.com/contractor/dtaservice/v9_1/contractorservice"

    ''' <summary>
    ''' Each method names this field in its SoapHeaderAttribute, so whatever it holds when a call is
    ''' made is serialized as that call's SOAP header. Set it before calling any operation.
    ''' </summary>
    Public AuthenticationHeaderValue As AuthenticationHeader

    Public Sub New()
      MyBase.New()
      ' Url is taken from application settings at construction; callers can still point an
      ' instance elsewhere by setting Url afterwards.
      Me.Url = Global.My.MySettings.Default.LorvaNor_ContractorService_ContractorService
    End Sub

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/GetVersion", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetVersion() As String
      ' Invoke is given an empty parameter array because GetVersion takes no arguments. With the
      ' wrapped style the return value comes back as element 0 of the results.
      Dim results() As Object = Me.Invoke("GetVersion", New Object(-1) {})
      Return CType(results(0), String)
    End Function

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/BookOrders", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function BookOrders(ByVal orderInformations() As OrderInformation) As OrderConfirmation()
      ' The array is passed as one element of the parameter array, so it is serialized as a single
      ' parameter inside the wrapped BookOrders element, not as separate arguments.
      Dim results() As Object = Me.Invoke("BookOrders", New Object() {orderInformations})
      Return CType(results(0), OrderConfirmation())
    End Function

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/CancelTicketItems", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function CancelTicketItems(ByVal ticketItemIdentifiers() As TicketItemIdentifier) As CancelationError()
      ' Returns the cancelation errors from the response; when the response holds no such element,
      ' results(0) is Nothing and so is the returned array.
      Dim results() As Object = Me.Invoke("CancelTicketItems", New Object() {ticketItemIdentifiers})
      Return CType(results(0), CancelationError())
    End Function

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/BlockIdentifications", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function BlockIdentifications(ByVal blockIdentificationCallItems() As BlockIdentificationCallItem) As IdentificationError()
      ' Same call shape as BookOrders; the returned array carries one IdentificationError per
      ' problem reported by the service.
      Dim results() As Object = Me.Invoke("BlockIdentifications", New Object() {blockIdentificationCallItems})
      Return CType(results(0), IdentificationError())
    End Function

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/UnblockIdentifications", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function UnblockIdentifications(ByVal identifications() As Identification) As IdentificationError()
      ' UnblockIdentifications uses the same IdentificationError result type as
      ' BlockIdentifications, so callers can handle both answers alike.
      Dim results() As Object = Me.Invoke("UnblockIdentifications", New Object() {identifications})
      Return CType(results(0), IdentificationError())
    End Function

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/BlockPermissions", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function BlockPermissions(ByVal blockPermissionCallItems() As BlockPermissionCallItem) As PermissionError()
      ' Blocking is addressed by call items, while UnblockPermissions below takes only permission
      ' serial numbers as plain strings.
      Dim results() As Object = Me.Invoke("BlockPermissions", New Object() {blockPermissionCallItems})
      Return CType(results(0), PermissionError())
    End Function

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/UnblockPermissions", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function UnblockPermissions(ByVal permissionSerialNumbers() As String) As PermissionError()
      Dim results() As Object = Me.Invoke("UnblockPermissions", New Object() {permissionSerialNumbers})
      Return CType(results(0), PermissionError())
    End Function

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/CheckOnlineStatus", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function CheckOnlineStatus() As AccessLocationItem()
      ' Like GetVersion, this takes no arguments and sends an empty parameter array; the access
      ' locations come back as element 0.
      Dim results() As Object = Me.Invoke("CheckOnlineStatus", New Object(-1) {})
      Return CType(results(0), AccessLocationItem())
    End Function

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/CheckOrderConsumptionStatus", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function CheckOrderConsumptionStatus(ByVal consumptionIdentifiers() As ConsumptionIdentifier) As ConsumptionItem()
      ' The consumption identifiers go out as one wrapped array parameter, and the matching
      ' consumption items come back as element 0.
      Dim results() As Object = Me.Invoke("CheckOrderConsumptionStatus", New Object() {consumptionIdentifiers})
      Return CType(results(0), ConsumptionItem())
    End Function

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/GetPermission", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetPermission(ByVal permissionSerialNumber As String) As Permission
      ' Returns a single Permission for one serial number; a SOAP fault from the service surfaces
      ' as an exception thrown by Invoke, not as a Nothing result.
      Dim results() As Object = Me.Invoke("GetPermission", New Object() {permissionSerialNumber})
      Return CType(results(0), Permission)
    End Function

    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),
     System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/GetPermissions", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetPermissions(ByVal identification As Identification, ByVal startDate As Date, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal startDateSpecified As Boolean, ByVal endDate As Date, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal endDateSpecified As Boolean, ByVal onlyValidOnes As Boolean) As Permission()
      ' startDateSpecified and endDateSpecified are not serialized themselves. Under the
      ' XmlSerializer Specified convention, a False flag leaves the matching date out of the
      ' request, so the service receives no bound for it.
      Dim results() As Object = Me.Invoke("GetPermissions", New Object() {identification, startDate, startDateSpecified, endDate, endDateSpecified, onlyValidOnes})
      Return CType(results(0), Permission())
    End Function
  End Class
End Namespace
