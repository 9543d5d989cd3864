Imports ContractorServer
Imports LorvaNor

''' <summary>
''' LorvaNor.ContractorService against the contractor service stand-in, started on a free loopback
''' port for each test, called as the till's driver and the 370 adapter call it.
''' </summary>
Public Class ContractorServiceTests
  Implements IDisposable

  Private ReadOnly Server As New ContractorServiceServer(0, "user", "secret")

  Public Sub New()
    Server.Start()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Server.Stop()
  End Sub

  Private Function Client(Optional password As String = "secret") As ContractorService
    Dim service As New ContractorService
    service.Url = Server.Url
    service.AuthenticationHeaderValue = New AuthenticationHeader With {.ContractorId = "5", .ClientId = "client", .UserName = "user", .Password = password}
    Return service
  End Function

  ''' <summary>One order whose main ticket order item holds one ticket item on the data carrier 1234-5678.</summary>
  Private Shared Function Order(orderId As String, ticketItemId As String, permission As String, withDataCarrier As Boolean) As OrderInformation
    Dim ticketItem As New TicketItem With {.Id = ticketItemId, .PermissionSerialNumber = permission}
    If withDataCarrier Then ticketItem.Identifications = {New DataCarrierDescriptor(1234, 5678, 9)}
    Dim orderItem As New TicketOrderItem With {.Id = "oi-" & ticketItemId, .OrderType = OrderTypeCode.Ticket, .Quantity = 1,
      .UnitPrice = New Money(0, CurrencyCodeEnum.CHF), .ValidFrom = Today, .ValidFromSpecified = True, .TicketItems = {ticketItem},
      .OrderItems = New OrderItem() {}}
    Return New OrderInformation With {.Seller = New Seller With {.TicketSellerId = "-"},
      .Order = New Order With {.Id = orderId, .Date = Now, .OrderItems = {orderItem}}}
  End Function

  Private Shared Function TicketConfirmation(confirmations() As OrderConfirmation) As TicketItemConfirmation
    Return DirectCast(confirmations(0).OrderItemConfirmations(0), TicketOrderItemConfirmation).TicketItemConfirmations(0)
  End Function

  <Fact>
  Public Sub BookingOnDataCarrierThenCancellation_SecondCancellationFails()
    Dim service = Client()
    Dim booked = TicketConfirmation(service.BookOrders({Order("o1", "t1", Nothing, True)}))
    Assert.True(booked.OrderError.SuccessfulFlag)
    Assert.Equal("t1", booked.TicketItemID)

    Dim identifier As New TicketItemIdentifier With {.TicketOrderItemID = "oi-t1", .CancelationPrice = New Money(0, CurrencyCodeEnum.CHF),
      .TicketItems = {New TicketIdentifier("t1", booked.ReservationNumber)}}
    Assert.Empty(service.CancelTicketItems({identifier}))

    Dim again = service.CancelTicketItems({identifier})
    Assert.Equal("t1", Assert.Single(again).TicketItemId)
    Assert.False(again(0).SuccessfulFlag)
    Assert.Contains("already cancelled", CType(again(0), ErrorInformation).ErrorMessage)
  End Sub

  <Fact>
  Public Sub WrongPasswordInHeader_IsRefusedWithSoapFault()
    Dim ex = Assert.ThrowsAny(Of System.Web.Services.Protocols.SoapException)(Sub() Client("wrong").GetVersion())
    Assert.Contains("Authentication failed", ex.Message)
  End Sub

  <Fact>
  Public Sub BlockThenUnblockOfBookedPermission()
    Dim service = Client()
    Dim dataCarrier As New DataCarrierDescriptor(1234, 5678, 9)
    service.BookOrders({Order("o4", "t4", "1234-5-7-123", True)})

    Assert.Empty(service.BlockPermissions({New BlockPermissionCallItem With {.PermissionSerialNumber = "1234-5-7-123"}}))
    Assert.Equal(PermissionStatusEnum.Blocked, service.GetPermission("1234-5-7-123").Status)
    Assert.Empty(service.GetPermissions(dataCarrier, Date.MinValue, False, Date.MinValue, False, True))

    Assert.Empty(service.UnblockPermissions({"1234-5-7-123"}))
    Assert.Equal(PermissionStatusEnum.CurrentlyValid, service.GetPermission("1234-5-7-123").Status)
    Assert.Equal("1234-5-7-123", Assert.Single(service.GetPermissions(dataCarrier, Date.MinValue, False, Date.MinValue, False, True)).SerialNumber)

    Dim unknown = service.BlockPermissions({New BlockPermissionCallItem With {.PermissionSerialNumber = "9-9-9-9"}})
    Assert.Equal("9-9-9-9", Assert.Single(unknown).PermissionSerialNumber)
    Assert.False(unknown(0).ErrorInformation.SuccessfulFlag)
  End Sub
End Class
