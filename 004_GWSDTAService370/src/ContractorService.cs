/*
 * Adapts the base contractor service to a remote "370" access-control web service. Each overridden
 * _Implementation method looks up a WebCashDesk370 through Proxy and builds an authenticated
 * LorvaNor client with CreateWebReference. It then traces the request and the answer through
 * Session.Flow and logs how long the remote call took. Permission serial numbers are translated
 * between local numbers and access-control (AC) numbers through Session.Database before sending
 * and after receiving. Booking groups controlled ticket items by the domain read from published
 * ticket properties (WPropertySet) and sends one order per domain through BookOrder370. The
 * confirmations are then mapped back onto the caller's items by id.
 */
#region using directives

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

using GDta.GDeclaration;
using GDta.GDTAPersist;

using LorvaNor;
using GWSDTAService;

using TicketOrderItem = GDta.GDTAPersist.TicketOrderItem;
using TicketItem = GDta.GDTAPersist.TicketItem;
using ConsumptionIdentifier = GDta.GDTAPersist.ConsumptionIdentifier;

#endregion

namespace GWSDTAService370
{
    /// <summary>
    /// Overrides only the _Implementation hooks of the base service, so the base class decides when
    /// each one runs.
    /// </summary>
    public class ContractorService : GWSDTAService.ContractorService
    {
        /// <summary>
        /// Proxy is set once here and is the source of every cash desk, configuration and published
        /// ticket lookup below.
        /// </summary>
        public ContractorService(Session session, IApplicationProxy proxy)
            : base(session)
        {
            Proxy = new SessionProxy(session, proxy);
        }

        internal SessionProxy Proxy
        {
            get; private set;
        }

        /// <summary>
        /// Builds a fresh client for every remote call. The URL comes from the configuration of the
        /// cash desk's company code. The authentication header carries that cash desk's contractor
        /// id (as a string), client id, user name and password.
        /// </summary>
        internal LorvaNor.ContractorService CreateWebReference(WebCashDesk370 webCashDesk)
        {
            LorvaNor.ContractorService webReference = new LorvaNor.ContractorService();
            webReference.Url = Proxy.GetConfig(webCashDesk.CompanyCode).Url;
            webReference.AuthenticationHeaderValue =
                new AuthenticationHeader
                {
                    ContractorId = webCashDesk.ContractorId.ToString(),
                    ClientId = webCashDesk.ClientID,
                    UserName = webCashDesk.UserName,
                    Password = webCashDesk.Password
                }
                ;
            return webReference;
        }

        /// <summary>
        /// Sends the call items to the server unchanged, using the cash desk named by the session
        /// partner's company code and cash desk code.
        /// </summary>
        protected override IdentificationError[] BlockIdentifications_Implementation(
            string requestId,
            BlockIdentificationCallItem[] blockIdentificationCallItems)
        {
            WebCashDesk370 webCashDesk = Proxy.GetWebCashDesk(Session.Partner.CompanyCode.Value, Session.Partner.CashDeskCode.Value);
            LorvaNor.ContractorService webReference = CreateWebReference(webCashDesk);

            Session.Flow.TraceToBookerFlow(requestId, blockIdentificationCallItems);

            Stopwatch stopwatch = Stopwatch.StartNew();
            IdentificationError[] result = webReference.BlockIdentifications(blockIdentificationCallItems);
            Session.Logger.Trace(LogLevel.Hint, new MessageBuilder("Got answer from 370 server").AppendElapsed(stopwatch));

            Session.Flow.TraceFromBookerFlow(requestId, result);

            return result;
        }

        protected override PermissionError[] BlockPermissions_Implementation(
            string requestId,
            BlockPermissionCallItem[] blockPermissionCallItems)
        {
            WebCashDesk370 webCashDesk = Proxy.GetWebCashDesk(Session.Partner.CompanyCode.Value, Session.Partner.CashDeskCode.Value);
            LorvaNor.ContractorService webReference = CreateWebReference(webCashDesk);

            // Set only when at least one serial number was actually swapped, so the reverse
            // mapping of the results below is skipped otherwise.
            bool replaced = false;
            foreach (BlockPermissionCallItem item in blockPermissionCallItems)
            {
                // Items are changed in place, so the caller's objects hold the AC numbers after
                // this method returns. A number with no stored mapping, or one already equal to
                // it, is left as it is.
                string originalSerialNumber = Session.Database.RetrieveACPermissionSerialNumber(item.PermissionSerialNumber);
                if (!string.IsNullOrEmpty(originalSerialNumber) && item.PermissionSerialNumber != originalSerialNumber)
                {
                    item.PermissionSerialNumber = originalSerialNumber;
                    replaced = true;
                }
            }

            Stopwatch stopwatch = Stopwatch.StartNew();

            Session.Flow.TraceToBookerFlow(requestId, blockPermissionCallItems);

            PermissionError[] result = webReference.BlockPermissions(blockPermissionCallItems);
            Session.Logger.Trace(LogLevel.Hint, new MessageBuilder("Got answer from 370 server").AppendElapsed(stopwatch));

            Session.Flow.TraceFromBookerFlow(requestId, result);

            // Maps each returned number back to the local one. A result whose number has no local
            // mapping keeps the number the server sent.
            if (replaced)
            {
                foreach (PermissionError perm in result)
                {
                    string acSerialNumber = Session.Database.RetrievePermissionSerialNumber(perm.PermissionSerialNumber);
                    if (!string.IsNullOrEmpty(acSerialNumber))
                    {
                        perm.PermissionSerialNumber = acSerialNumber;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Books all order items and sets a confirmation on each ticket item or order item. Nothing
        /// is returned; results are written onto the passed objects.
        /// </summary>
        protected override void BookTicketOrderItems_Implementation(
            string requestId,
            string orderId,
            string sellerId,
            IEnumerable<TicketOrderItem> orderItems)
        {
            // The first two indexes are keyed by domain and are always filled together, so every
            // key of orderInfoIndex also exists in orderItemIndex. ticketItemIndex is keyed by
            // ticket item id; a repeated id overwrites the earlier entry.
            Dictionary<int, List<LorvaNor.TicketOrderItem>> orderItemIndex = new Dictionary<int, List<LorvaNor.TicketOrderItem>>();
            Dictionary<int, OrderInformation> orderInfoIndex = new Dictionary<int, OrderInformation>();
            // -1 means "not yet found". The parser also returns -1 on failure, so parsing is
            // retried on later ticket items until one yields a number. The value is shared across
            // all order items and domains.
            int cashDeskIdFromPermission = -1;
            Dictionary<string, TicketItem> ticketItemIndex = new Dictionary<string, TicketItem>();
            foreach (TicketOrderItem orderItem in orderItems)
            {
                PublishedTicket pt = Proxy.GetPublishedTicket(orderItem);
                // Built before the null check; the WPropertySet constructor accepts null and then
                // reports IsValid false.
                WPropertySet propertySet = new WPropertySet(pt);
                // The order of checks matters: an unpublished ticket is a validation error, and an
                // uncontrolled one is confirmed Okay without a remote booking. Only a controlled
                // ticket has its properties checked.
                if (pt == null)
                {
                    SetConfirmations(orderItem, GetErrorInfo(ErrorCodeEnum.OrderValidation));
                    continue;
                }
                if (!pt.IsControlled)
                {
                    SetConfirmations(orderItem, GetErrorInfo(ErrorCodeEnum.Okay));
                    continue;
                }
                if (!propertySet.IsValid)
                {
                    SetConfirmations(orderItem, GetErrorInfo(ErrorCodeEnum.ConfigurationErrorPublishGroupAndPartnerCompanyCode));
                    continue;
                }

                List<TicketItem> ticketItems = new List<TicketItem>();
                foreach (TicketItem ticketItem in orderItem.TicketItems)
                {
                    // Items booked without identification are confirmed locally and never sent to
                    // the server.
                    if (ticketItem.IsBookingWithoutIdentification)
                    {
                        SetConfirmation(ticketItem, GetErrorInfo(ErrorCodeEnum.Okay));
                    }
                    else
                    {
                        ticketItems.Add(ticketItem);

                        // save ticket item for further adjustment (mapping ac permission)
                        ticketItemIndex[ticketItem.Id] = ticketItem;
                        if (cashDeskIdFromPermission == -1)
                        {
                            cashDeskIdFromPermission = GetCashDeskIdFromPermissionSerialNumber(
                                ticketItem.PermissionSerialNumber,
                                Session.Logger);
                        }
                    }
                }

                // Order items whose ticket items were all confirmed locally are not sent at all.
                if (ticketItems.Count > 0)
                {
                    // The order for a domain is created by the first order item seen for it. It
                    // uses whatever cash desk id had been parsed at that moment, possibly still
                    // -1.
                    if (!orderInfoIndex.ContainsKey(propertySet.Domain))
                    {
                        orderInfoIndex[propertySet.Domain] = GetNewOrderInformation(orderId, propertySet.Domain, cashDeskIdFromPermission);
                        orderItemIndex[propertySet.Domain] = new List<LorvaNor.TicketOrderItem>();
                    }

                    orderItemIndex[propertySet.Domain].Add(GetNewTicketOrderItem(orderItem, ticketItems, propertySet));
                }
            }

            // One remote booking per domain. An exception from BookOrder370 stops the loop and
            // leaves later domains unbooked.
            foreach (int domain in orderInfoIndex.Keys)
            {
                OrderInformation orderInfo = orderInfoIndex[domain];
                orderInfo.Order.OrderItems = orderItemIndex[domain].ToArray();

                // BookOrder370 rewrites the serial numbers on the order's ticket items. The next
                // statement copies those rewritten numbers onto the caller's ticket items, matched
                // by id, as their AC numbers.
                var orderItemConfirmations = BookOrder370(requestId, orderInfo, domain).OrderItemConfirmations;

                // set ac permission serial number
                orderInfo.Order.EnumerateTickets()
                    .Where(t => !string.IsNullOrEmpty(t.PermissionSerialNumber) && ticketItemIndex.ContainsKey(t.Id))
                    .ToList()
                    .ForEach(t => ticketItemIndex[t.Id].ACPermissionSerialNumber = t.PermissionSerialNumber);

                // The server confirms either per ticket item or per whole order item. Ticket item
                // ids not in the index are ignored. An order-level error is handed to
                // SetConfirmations for every local order item with that id.
                foreach (AbstractOrderItemConfirmation confirmation in orderItemConfirmations)
                {
                    TicketOrderItemConfirmation ticketOrderItemConf = confirmation as TicketOrderItemConfirmation;
                    OrderItemConfirmation orderItemConf = confirmation as OrderItemConfirmation;
                    if (ticketOrderItemConf != null)
                    {
                        foreach (TicketItemConfirmation ticketItemConf in ticketOrderItemConf.TicketItemConfirmations)
                        {
                            if (ticketItemIndex.ContainsKey(ticketItemConf.TicketItemID))
                            {
                                SetConfirmation(ticketItemIndex[ticketItemConf.TicketItemID], ticketItemConf);
                            }
                        }
                    }
                    else if (orderItemConf != null)
                    {
                        foreach (TicketOrderItem orderItem in orderItems)
                        {
                            if (orderItem.Id == orderItemConf.OrderItemID)
                            {
                                SetConfirmations(orderItem, orderItemConf.OrderError);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Expects four dash-separated parts and replaces the second with poolId and the third with
        /// cdkNum. For example, "1-2-3-4" with poolId 50 and cdkNum 7 gives "1-50-7-4". cdkNum is
        /// written without padding, so "07" becomes "7". Any other part count returns the input
        /// unchanged. A log entry is written only when the number actually changes.
        /// </summary>
        private string ChangePermissionSerialNumber(
            string originalPermissionNumber,
            int cdkNum,
            int poolId,
            ILogger logger)
        {
            string[] splitted = originalPermissionNumber.Split('-');
            if (splitted.Length == 4)
            {
                string newPerm = string.Format("{0}-{1}-{2}-{3}", splitted[0], poolId, cdkNum, splitted[3]);
                if (newPerm != originalPermissionNumber)
                {
                    logger.Trace(LogLevel.Debug, new MessageBuilder(
                        "Service: Create access control permission number",
                        string.Format("original='{0}'", originalPermissionNumber),
                        string.Format("new='{0}'", newPerm)));
                }
                return newPerm;
            }
            else
            {
                return originalPermissionNumber;
            }
        }

        /// <summary>
        /// The cash desk id comes from the first ticket in the order with a serial number. It
        /// selects the cash desk used for the call and is written into every serial number.
        /// </summary>
        private OrderConfirmation BookOrder370(string requestId, OrderInformation orderInformation, int domain)
        {
            int permissionCashDeskId = GetCashDeskId(orderInformation, Session.Logger);
            int cashDeskIdAsInt;

            // Only for web partners under group publishing, and only when the partner's cash desk
            // code parses as an integer. For example, code "5" against permission part "07" (7)
            // fails. The message then prints the permission id padded to two digits, "07".
            if (this.Session.Partner.Type == EPartnerType.Web &&
                this.Session.Catalog.PublishType == EPublishType.Group &&
                Int32.TryParse(this.Session.Partner.CashDeskCode.Value, out cashDeskIdAsInt) &&
                cashDeskIdAsInt != permissionCashDeskId)
            {
                var ex = new Exception(
                    string.Format(
                        "Permission cashdesk ({0:D2}) does not match partner cashdesk ({1})",
                        permissionCashDeskId,
                        this.Session.Partner.CashDeskCode.Value));

                // The failure is traced to the vendor flow before throwing, so no remote call is
                // made for this domain.
                Session.Flow.TraceToVendorFlow(requestId, ex.ToString());
                throw ex;
            }

            // Unlike the other calls, this cash desk is looked up by the catalog's partner company
            // code, the domain and the parsed cash desk id.
            WebCashDesk370 webCashDesk = Proxy.GetWebCashDesk(Session.Catalog.PartnerCompanyCode, domain, permissionCashDeskId);
            LorvaNor.ContractorService webReference = CreateWebReference(webCashDesk);

            // correct permission serial number with poolid and cashdeskid
            orderInformation.Order.EnumerateTickets()
                .Where(t => !string.IsNullOrEmpty(t.PermissionSerialNumber))
                .ToList()
                .ForEach(t => t.PermissionSerialNumber = ChangePermissionSerialNumber(t.PermissionSerialNumber, permissionCashDeskId, webCashDesk.ContractorId, Session.Logger));

            // For resellers, the seller set by GetNewOrderInformation is replaced with the seller
            // data of the cash desk actually used.
            if (this.Session.Partner.Type == EPartnerType.Reseller)
            {
                orderInformation.Seller = new Seller(webCashDesk.TicketSellerId, webCashDesk.TicketSellerName, webCashDesk.PointOfSaleName);
            }

            try
            {
                // Sends a one-element array and returns only the first confirmation.
                OrderInformation[] orderInformations = { orderInformation };
                Stopwatch stopwatch = Stopwatch.StartNew();
                Session.Flow.TraceToBookerFlow(requestId, domain.ToString(), orderInformation);
                OrderConfirmation[] orderConfirmations = webReference.BookOrders(orderInformations);
                Session.Logger.Trace(LogLevel.Hint, new MessageBuilder("Got answer from 370 server").AppendElapsed(stopwatch));
                Session.Flow.TraceFromBookerFlow(requestId, domain.ToString(), orderConfirmations);
                return orderConfirmations[0];
            }
            catch (Exception e)
            {
                Session.Flow.TraceFromBookerFlow(requestId, orderInformation.Order.Id, e.ToString());
                throw;
            }
        }

        /// <summary>
        /// Uses the first ticket with a non-empty serial number. If there is none, null is passed
        /// on and the result is -1.
        /// </summary>
        private int GetCashDeskId(OrderInformation orderInfo, ILogger logger)
        {
            LorvaNor.TicketItem ticketItem = orderInfo.Order.EnumerateTickets().FirstOrDefault(t => !string.IsNullOrEmpty(t.PermissionSerialNumber));
            return GetCashDeskIdFromPermissionSerialNumber(ticketItem?.PermissionSerialNumber, logger);
        }

        /// <summary>
        /// Returns the third dash-separated part as an integer, for example "1-2-07-4" gives 7. It
        /// returns -1 for a null or empty input, a part count other than four, or a non-integer
        /// third part. result is assigned before every return so the finally block logs the right
        /// outcome.
        /// </summary>
        private int GetCashDeskIdFromPermissionSerialNumber(string permissionSerialNumber, ILogger logger)
        {
            int result = 0;
            MessageBuilder message = new MessageBuilder(
                string.Format("Service: Extract cashdeskNumber from permission '{0}'", permissionSerialNumber));
            try
            {
                if (string.IsNullOrEmpty(permissionSerialNumber))
                {
                    result = -1;
                    return result;
                }

                string[] splitted = permissionSerialNumber.Split('-');
                if ((splitted == null) || (splitted.Length != 4))
                {
                    result = -1;
                    return result;
                }

                int cdkNum = -1;
                if (!int.TryParse(splitted[2], out cdkNum))
                {
                    result = -1;
                    return result;
                }

                result = cdkNum;
                return result;
            }
            finally
            {
                // A valid id can never be -1 here, because splitting on '-' leaves no minus sign
                // in the third part.
                if (result == -1)
                {
                    message.AppendFailure();
                }
                else
                {
                    message.Append("done", string.Format("result={0}", result));
                }

                logger.Trace(LogLevel.Debug, message);
            }
        }

        /// <summary>
        /// Web partners always use their own cash desk code, which int.Parse throws on if it is not
        /// numeric. Other partners use the id passed in, which may be -1 or -10 when parsing
        /// failed.
        /// </summary>
        private Seller GetSeller(int domain, int CashDeskId)
        {
            int cashdeskID;

            if (this.Session.Partner.Type == EPartnerType.Web)
            {
                cashdeskID = int.Parse(this.Session.Partner.CashDeskCode.Value);
            }
            else
            {
                cashdeskID = CashDeskId;
            }


            var webCashDesk = this.Proxy.GetWebCashDesk(this.Session.Catalog.PartnerCompanyCode, domain, cashdeskID);

            // A missing cash desk is logged as a warning and gives a null seller instead of an
            // exception.
            if (webCashDesk == null)
            {
                this.Session.Logger.Trace(LogLevel.Warning, $"No seller found (domain={domain})");
                return null;
            }

            return new Seller(webCashDesk.TicketSellerId, webCashDesk.TicketSellerName, webCashDesk.PointOfSaleName);
        }

        /// <summary>
        /// The order id has the form "{contract company code}-{contract code}-{domain}-{orderId}".
        /// For example, codes "C" and "K", domain 3 and order "99" give "C-K-3-99". The date is
        /// local time; the payment code and voucher are empty strings.
        /// </summary>
        private OrderInformation GetNewOrderInformation(string orderId, int domain, int CashDeskId)
        {
            return new OrderInformation
            {
                Seller = GetSeller(domain, CashDeskId),
                Order = new LorvaNor.Order
                {
                    Id = string.Format(
                        "{0}-{1}-{2}-{3}",
                        Session.Catalog.ContractCompanyCode,
                        Session.Catalog.ContractCode,
                        domain,
                        orderId),
                    Date = DateTime.Now,
                    PaymentTransactionCode = string.Empty,
                    VoucherNumber = string.Empty
                }
            };
        }

        /// <summary>
        /// Each local order item becomes one remote item. Quantity is fixed at 1, and the price is
        /// sent in EUR. The product id comes from the published Validity property and the consumer
        /// category from Consumer. The price category is empty.
        /// </summary>
        private LorvaNor.TicketOrderItem GetNewTicketOrderItem(TicketOrderItem ticketOrderItem, List<TicketItem> ticketItems, WPropertySet propertySet)
        {
            LorvaNor.TicketOrderItem webOrderItem = new LorvaNor.TicketOrderItem();
            webOrderItem.Id = ticketOrderItem.Id;
            webOrderItem.ProductId = propertySet.Validity;
            webOrderItem.ConsumerCategoryId = propertySet.Consumer;
            webOrderItem.PriceCategoryId = string.Empty;
            webOrderItem.Quantity = 1;
            webOrderItem.UnitPrice = new Money(ticketOrderItem.TicketPrice, CurrencyCodeEnum.EUR);
            webOrderItem.OrderType = ticketOrderItem.OrderType;
            webOrderItem.ValidFrom = ticketOrderItem.ValidFrom;
            webOrderItem.ValidFromSpecified = ticketOrderItem.ValidFromSpecified;
            webOrderItem.IsDepotTicket = ticketOrderItem.IsDepotTicket;
            webOrderItem.TicketItems = ticketItems.Select(ti => GetNewTicketItem(ti)).ToArray();
            return webOrderItem;
        }

        /// <summary>
        /// Always sends exactly one identification slot. It is null for an unsupported
        /// identification type, and then IsBookingWithoutDatacarrier is set to true.
        /// </summary>
        private LorvaNor.TicketItem GetNewTicketItem(TicketItem ticketItem)
        {
            LorvaNor.TicketItem webTicketItem = new LorvaNor.TicketItem();
            webTicketItem.Id = ticketItem.Id;
            webTicketItem.Identifications = new Identification[] { GetNewIdentification(ticketItem.Identification) };
            webTicketItem.IsBookingWithoutDatacarrier = webTicketItem.Identifications[0] == null;
            webTicketItem.PermissionSerialNumber = ticketItem.PermissionSerialNumber;

            var attributeList = new List<global::LorvaNor.Attribute>();
            // Iterates over a copy because matching attributes are removed from the local ticket
            // item inside the loop.
            AbstractAttribute[] attributesArray = ticketItem.Attributes.ToArray();
            foreach (AbstractAttribute x in attributesArray)
            {
                BinaryAttribute na = x as BinaryAttribute;
                // Only binary attributes with this exact type id are forwarded; all others stay on
                // the local item and are not sent.
                if (na == null || na.AttributeTypeId != "AxessComp_Binary_Type")
                {
                    continue;
                }

                var attribute = new LorvaNor.Attribute
                {
                    AttributeTypeId = na.AttributeTypeId,
                    Key = x.Key,
                    IsVariable = false,
                    Category = AttributeCategoryEnum.None,
                    Value = new BinaryAttributeValue
                    {
                        Value = na.Value,
                        Mimetype = na.MimeType
                    }
                };
                attributeList.Add(attribute);
                // The forwarded attribute is removed from the caller's ticket item, so after
                // booking it exists only on the remote item.
                ticketItem.Attributes.Remove(x);
            }

            // Attributes stays null on the remote item when nothing matched, rather than an empty
            // array.
            if (attributeList.Count > 0)
            {
                webTicketItem.Attributes = attributeList.ToArray();
            }

            return webTicketItem;
        }

        /// <summary>
        /// A data carrier maps to a descriptor with chip id, serial and Luhn number, and a barcode
        /// maps to Code128A. Any other type, including null, gives null.
        /// </summary>
        private Identification GetNewIdentification(AbstractIdentification identification)
        {
            GDta.GDTAPersist.DataCarrierDescriptor dtDdc = identification as GDta.GDTAPersist.DataCarrierDescriptor;
            if (dtDdc != null)
            {
                return new LorvaNor.DataCarrierDescriptor(
                    dtDdc.ChipId,
                    dtDdc.SerialNumber,
                    dtDdc.LuhnNumber);
            }
            GDta.GDTAPersist.BarcodeIdentification barcodeId = identification as GDta.GDTAPersist.BarcodeIdentification;
            if (barcodeId != null)
            {
                return new LorvaNor.BarcodeIdentification(
                    barcodeId.Identificator,
                    BarcodeSymbologyEnum.Code128A);
            }
            return null;
        }

        /// <summary>
        /// Checks as booking does, but without the IsControlled check. It sends one cancellation
        /// covering all ticket items of the order item, each with its AC reservation number and the
        /// current time.
        /// </summary>
        protected override CancelationError[] CancelTicketOrderItem_Implementation(
            string requestId,
            TicketOrderItem ticketOrderItem)
        {
            PublishedTicket pt = Proxy.GetPublishedTicket(ticketOrderItem);
            WPropertySet propertySet = new WPropertySet(pt);
            if (pt == null)
            {
                return GetRejectedCancelation(ticketOrderItem, GetErrorInfo(ErrorCodeEnum.OrderValidation));
            }
            if (!propertySet.IsValid)
            {
                return GetRejectedCancelation(ticketOrderItem, GetErrorInfo(ErrorCodeEnum.ConfigurationErrorPublishGroupAndPartnerCompanyCode));
            }

            // Unlike -1 in booking, this sentinel differs from the parser's failure value. So only
            // the first ticket item is parsed, and a failed parse (-1) is not retried.
            int cashDeskIdFromPermission = -10; // cashdeskId lies between 00 and 99
            List<TicketIdentifier> ticketIdentifiers = new List<TicketIdentifier>();
            foreach (TicketItem ticketItem in ticketOrderItem.TicketItems)
            {
                TicketIdentifier ti = new TicketIdentifier(ticketItem.Id, ticketItem.ACReservationNumber);
                ti.CancellationDate = DateTime.Now;
                ticketIdentifiers.Add(ti);

                if (cashDeskIdFromPermission == -10)
                {
                    cashDeskIdFromPermission = GetCashDeskIdFromPermissionSerialNumber(
                        ticketItem.PermissionSerialNumber,
                        Session.Logger);
                }
            }

            TicketItemIdentifier ticketItemIdentifier = new TicketItemIdentifier();
            ticketItemIdentifier.TicketOrderItemID = ticketOrderItem.Id;
            // The cancellation price is always zero EUR.
            ticketItemIdentifier.CancelationPrice = new Money(0, CurrencyCodeEnum.EUR);
            ticketItemIdentifier.TicketItems = ticketIdentifiers.ToArray();
            ticketItemIdentifier.Seller = GetSeller(propertySet.Domain, cashDeskIdFromPermission);

            WebCashDesk370 webCashDesk = Proxy.GetWebCashDesk(Session.Catalog.PartnerCompanyCode, propertySet.Domain, cashDeskIdFromPermission);
            LorvaNor.ContractorService webReference = CreateWebReference(webCashDesk);

            Stopwatch stopwatch = Stopwatch.StartNew();
            Session.Flow.TraceToBookerFlow(requestId, ticketItemIdentifier);
            CancelationError[] result = webReference.CancelTicketItems(new TicketItemIdentifier[] { ticketItemIdentifier });
            Session.Logger.Trace(LogLevel.Hint, new MessageBuilder("Got answer from 370 server").AppendElapsed(stopwatch));
            Session.Flow.TraceFromBookerFlow(requestId, result);
            return result;
        }

        /// <summary>
        /// Builds one error per ticket item, all sharing the same error information. It uses the
        /// local reservation number, not the AC one.
        /// </summary>
        private CancelationError[] GetRejectedCancelation(TicketOrderItem ticketOrderItem, ErrorInformation errInfo)
        {
            List<CancelationError> result = new List<CancelationError>();
            foreach (TicketItem ticketItem in ticketOrderItem.TicketItems)
            {
                result.Add(new CancelationError(ticketItem.Id, ticketItem.ReservationNumber, errInfo));
            }

            return result.ToArray();
        }

        /// <summary>
        /// The cash desk comes from the catalog's partner company code alone. No request is traced,
        /// only the answer.
        /// </summary>
        protected override AccessLocationItem[] CheckOnlineStatus_Implementation(
            string requestId)
        {
            WebCashDesk370 webCashDesk = Proxy.GetWebCashDesk(Session.Catalog.PartnerCompanyCode);
            LorvaNor.ContractorService webReference = CreateWebReference(webCashDesk);

            Stopwatch stopwatch = Stopwatch.StartNew();
            AccessLocationItem[] result = webReference.CheckOnlineStatus();
            Session.Logger.Trace(LogLevel.Hint, new MessageBuilder("Got answer from 370 server").AppendElapsed(stopwatch));
            Session.Flow.TraceFromBookerFlow(requestId, result);
            return result;
        }

        /// <summary>
        /// Every identifier is sent, even one with no stored AC mapping. Its AC number is then
        /// whatever the lookup returned, with no fallback to the local number. The results are
        /// returned without mapping back.
        /// </summary>
        protected override ConsumptionItem[] CheckIdentifiersConsumptionStatus_Implementation(
            string requestId,
            List<ConsumptionIdentifier> identifiers)
        {
            WebCashDesk370 webCashDesk = Proxy.GetWebCashDesk(Session.Partner.CompanyCode.Value, Session.Partner.CashDeskCode.Value);
            LorvaNor.ContractorService webReference = CreateWebReference(webCashDesk);

            var acConsumptions = new List<LorvaNor.ConsumptionIdentifier>();
            foreach (ConsumptionIdentifier ci in identifiers)
            {
                string acPermissionSerialNumber = Session.Database.RetrieveACPermissionSerialNumber(ci.PermissionSerialNumber);
                acConsumptions.Add(
                    new LorvaNor.ConsumptionIdentifier(
                        ci.TicketItemId,
                        ci.ACReservationId,
                        acPermissionSerialNumber));
            }

            Stopwatch stopwatch = Stopwatch.StartNew();

            Session.Flow.TraceToBookerFlow(requestId, acConsumptions);
            ConsumptionItem[] result = webReference.CheckOrderConsumptionStatus(acConsumptions.ToArray());
            Session.Logger.Trace(LogLevel.Hint, new MessageBuilder("Got answer from 370 server").AppendElapsed(stopwatch));
            Session.Flow.TraceFromBookerFlow(requestId, result);

            return result;
        }

        protected override Permission GetPermission_Implementation(string requestId, string permissionSerialNumber)
        {
            WebCashDesk370 webCashDesk = Proxy.GetWebCashDesk(Session.Partner.CompanyCode.Value, Session.Partner.CashDeskCode.Value);
            LorvaNor.ContractorService webReference = CreateWebReference(webCashDesk);

            // An unknown number returns null without contacting the server.
            string acPermissionSerialNumber = Session.Database.RetrieveACPermissionSerialNumber(permissionSerialNumber);
            if (string.IsNullOrEmpty(acPermissionSerialNumber))
            {
                return null;
            }

            Session.Flow.TraceToBookerFlow(requestId, acPermissionSerialNumber);

            Stopwatch stopwatch = Stopwatch.StartNew();
            Permission result = webReference.GetPermission(acPermissionSerialNumber);
            Session.Logger.Trace(LogLevel.Hint, new MessageBuilder("Got answer from 370 server").AppendElapsed(stopwatch));

            Session.Flow.TraceFromBookerFlow(requestId, result);

            // A permission that cannot be mapped back to a local ticket order item is reported as
            // null.
            if ((result != null) && (!TranslatePermissionFields(result)))
            {
                return null;
            }

            return result;
        }

        /// <summary>
        /// Maps the server's serial number to the local one and loads the order item stored for it.
        /// That item must be a TicketOrderItem with a published ticket. The permission then gets
        /// that ticket's validity category; its own serial number stays as the server sent it.
        /// Returns false, after logging an error, when any step finds nothing.
        /// </summary>
        private bool TranslatePermissionFields(Permission permission)
        {
            string acSerialNbr = Session.Database.RetrievePermissionSerialNumber(permission.SerialNumber);
            AbstractOrderItem orderItem = Session.Database.RetrieveOrderItemOfPermission(
                Session.Partner,
                acSerialNbr,
                EOperationType.SelectMedium,
                PersistenceDepthEnum.LoadOrderItems);

            if ((orderItem == null) || (!(orderItem is TicketOrderItem)))
            {
                Session.Logger.Trace(LogLevel.Error, new MessageBuilder(GetErrorInfo(ErrorCodeEnum.PermissionNumberUnknown).ErrorMessage, permission.SerialNumber));
                return false;
            }

            PublishedTicket publishedTicket = Proxy.GetPublishedTicket(orderItem as TicketOrderItem);
            if (publishedTicket == null)
            {
                Session.Logger.Trace(LogLevel.Error, GetErrorInfo(ErrorCodeEnum.OrderValidation).ErrorMessage);
                return false;
            }

            permission.ValidityCategoryId = publishedTicket.ValidityCategoryId;

            return true;
        }

        /// <summary>
        /// The identification and date filters are passed straight through. Only permissions that
        /// translate are returned. It returns null, never an empty array, when the server returns
        /// null or none of them translate.
        /// </summary>
        protected override Permission[] GetPermissions_Implementation(
            string requestId,
            Identification identification,
            DateTime startDate,
            bool startDateSpecified,
            DateTime endDate,
            bool endDateSpecified,
            bool onlyValidOnes)
        {
            WebCashDesk370 webCashDesk = Proxy.GetWebCashDesk(Session.Partner.CompanyCode.Value, Session.Partner.CashDeskCode.Value);
            LorvaNor.ContractorService webReference = CreateWebReference(webCashDesk);

            Stopwatch stopwatch = Stopwatch.StartNew();

            Permission[] result = webReference.GetPermissions(identification, startDate, startDateSpecified, endDate, endDateSpecified, onlyValidOnes);
            Session.Logger.Trace(LogLevel.Hint, new MessageBuilder("Got answer from 370 server").AppendElapsed(stopwatch));

            Session.Flow.TraceFromBookerFlow(requestId, result);

            var resultList = new List<Permission>();
            if (result != null)
            {
                foreach (Permission perm in result)
                {
                    if (TranslatePermissionFields(perm))
                    {
                        resultList.Add(perm);
                    }
                }

                if (resultList.Count > 0)
                {
                    return resultList.ToArray();
                }
            }

            return null;
        }

        /// <summary>
        /// Identifications are sent unchanged, using the partner's own cash desk.
        /// </summary>
        protected override IdentificationError[] UnblockIdentifications_Implementation(
            string requestId,
            Identification[] identifications)
        {
            WebCashDesk370 webCashDesk = Proxy.GetWebCashDesk(Session.Partner.CompanyCode.Value, Session.Partner.CashDeskCode.Value);
            LorvaNor.ContractorService webReference = CreateWebReference(webCashDesk);

            Session.Flow.TraceToBookerFlow(requestId, identifications);

            Stopwatch stopwatch = Stopwatch.StartNew();
            IdentificationError[] result = webReference.UnblockIdentifications(identifications);
            Session.Logger.Trace(LogLevel.Hint, new MessageBuilder("Got answer from 370 server").AppendElapsed(stopwatch));

            Session.Flow.TraceFromBookerFlow(requestId, result);

            return result;
        }

        /// <summary>
        /// Each number is translated to its AC number, falling back to the given number when no
        /// mapping is stored. The list keeps the input order and length. Results are mapped back to
        /// local numbers where a mapping exists.
        /// </summary>
        protected override PermissionError[] UnblockPermissions_Implementation(string requestId, string[] permissionSerialNumbers)
        {
            WebCashDesk370 webCashDesk = Proxy.GetWebCashDesk(Session.Partner.CompanyCode.Value, Session.Partner.CashDeskCode.Value);
            LorvaNor.ContractorService webReference = CreateWebReference(webCashDesk);

            var acPermissionSerialNumbers = new List<string>();
            foreach (string permissionSerialNumber in permissionSerialNumbers)
            {
                string acPermissionSerialNumber = Session.Database.RetrieveACPermissionSerialNumber(permissionSerialNumber);
                if (!string.IsNullOrEmpty(acPermissionSerialNumber))
                {
                    acPermissionSerialNumbers.Add(acPermissionSerialNumber);
                }
                else
                {
                    acPermissionSerialNumbers.Add(permissionSerialNumber);
                }
            }

            Session.Flow.TraceToBookerFlow(requestId, acPermissionSerialNumbers);

            Stopwatch stopwatch = Stopwatch.StartNew();
            PermissionError[] result = webReference.UnblockPermissions(acPermissionSerialNumbers.ToArray());
            Session.Logger.Trace(LogLevel.Hint, new MessageBuilder("Got answer from 370 server").AppendElapsed(stopwatch));

            Session.Flow.TraceFromBookerFlow(requestId, result);

            foreach (PermissionError perm in result)
            {
                string ourSerialNbr = Session.Database.RetrievePermissionSerialNumber(perm.PermissionSerialNumber);
                if (!string.IsNullOrEmpty(ourSerialNbr))
                {
                    perm.PermissionSerialNumber = ourSerialNbr;
                }
            }

            return result;
        }

        /// <summary>
        /// Reads the three "370-" properties of a published ticket. An unknown key is ignored, and
        /// a repeated key keeps its last value.
        /// </summary>
        class WPropertySet
        {
            public WPropertySet(PublishedTicket pt)
            {
                if (pt == null)
                {
                    return;
                }

                foreach (PublishedProperty pp in pt.Properties)
                {
                    switch (pp.Key)
                    {
                    case "370-Domain":
                        int domain;
                        // An unparsable domain leaves Domain at 0, which later makes IsValid
                        // false.
                        if (int.TryParse(pp.Value, out domain))
                        {
                            Domain = domain;
                        }

                        break;

                    case "370-Consumer":
                        Consumer = pp.Value;
                        break;

                    case "370-Validity":
                        Validity = pp.Value;
                        break;
                    }
                }

                // All three values are needed, for example Consumer "A", Validity "B" and Domain 2
                // is valid. A null ticket skips this line, so IsValid stays false.
                IsValid = !string.IsNullOrEmpty(Consumer) && !string.IsNullOrEmpty(Validity) && (Domain != 0);
            }

            public int Domain
            {
                get; private set;
            }

            public string Consumer
            {
                get; private set;
            }

            public string Validity
            {
                get; private set;
            }

            public bool IsValid
            {
                get; private set;
            }
        }
    }
}
