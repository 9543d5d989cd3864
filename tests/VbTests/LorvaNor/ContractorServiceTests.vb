Imports ContractorServer
Imports LorvaNor

''' <summary>
''' LorvaNor.ContractorService, the SOAP client, against the contractor service stand-in on a free loopback port.
''' </summary>
Public Class ContractorServiceTests

  ''' <summary>
  ''' Before any request, the test checks that a new client's default Url matches the configured
  ''' setting. It then books one ticket and cancels it again.
  ''' </summary>
  <Fact>
  Public Sub UrlDefaultsToTheSettingAndABookingOnADataCarrierIsConfirmedAndCancelled()
    Dim settings = GetType(ContractorService).Assembly.GetType("My.MySettings")
    ' Default is a Shared property, so reflection reads it with Nothing as the target instance.
    Dim defaultSettings = settings.GetProperty("Default").GetValue(Nothing)
    Dim service As New ContractorService
    Assert.Equal(settings.GetProperty("LorvaNor_ContractorService_ContractorService").GetValue(defaultSettings), service.Url)

    ' Port 0 lets the operating system choose a free port, and server.Url then reports the actual
    ' address. The user name and password here must match the header set below.
    Using server As New ContractorServiceServer(0, "user", "secret")
      server.Start()
      service.Url = server.Url
      service.AuthenticationHeaderValue = New AuthenticationHeader With {.ContractorId = "5", .ClientId = "client", .UserName = "user", .Password = "secret"}
      Dim ticketItem As New TicketItem With {.Id = "t1", .Identifications = {New DataCarrierDescriptor(1234, 5678, 9)}}
      ' ValidFromSpecified must be True, or XmlSerializer omits ValidFrom from the request.
      Dim orderItem As New TicketOrderItem With {.Id = "oi1", .OrderType = OrderTypeCode.Ticket, .Quantity = 1,
        .UnitPrice = New Money(0, CurrencyCodeEnum.CHF), .ValidFrom = Today, .ValidFromSpecified = True, .TicketItems = {ticketItem},
        .OrderItems = New OrderItem() {}}
      Dim order As New OrderInformation With {.Seller = New Seller With {.TicketSellerId = "-"},
        .Order = New Order With {.Id = "o1", .Date = Now, .OrderItems = {orderItem}}}

      ' Nested Assert.Single requires exactly one order result holding exactly one item
      ' confirmation. DirectCast fails if that confirmation is not for a ticket item.
      Dim confirmation = DirectCast(Assert.Single(Assert.Single(service.BookOrders({order})).OrderItemConfirmations), TicketOrderItemConfirmation)
      Dim booked = Assert.Single(confirmation.TicketItemConfirmations)
      Assert.True(booked.OrderError.SuccessfulFlag)
      Assert.Equal("t1", booked.TicketItemID)

      ' The cancellation reuses the reservation number returned by the booking, and an empty
      ' result counts as success.
      Assert.Empty(service.CancelTicketItems({New TicketItemIdentifier With {.TicketOrderItemID = "oi1",
        .CancelationPrice = New Money(0, CurrencyCodeEnum.CHF), .TicketItems = {New TicketIdentifier("t1", booked.ReservationNumber)}}}))
    End Using
  End Sub
End Class
