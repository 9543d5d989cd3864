// Stand-in for the contractor web service: what the server books, cancels and blocks. It keeps
// every ticket item it booked in memory and answers each operation from that.
using System;
using System.Collections.Generic;
using System.Linq;
using LorvaNor;

namespace ContractorServer
{
    public partial class ContractorServiceServer
    {
        private sealed class BookedTicket
        {
            public string TicketItemId;
            public string ReservationNumber;
            public string PermissionSerialNumber;
            public string[] IdentificationKeys;
            public DateTime ValidFrom;
            public PermissionStatusEnum Status;
        }

        private readonly HashSet<string> orderIds = new HashSet<string>();
        private readonly Dictionary<string, BookedTicket> tickets = new Dictionary<string, BookedTicket>();
        private int lastReservation;

        /// <summary>Raised after each order of a BookOrders call, booked or refused, with what was sent and what was answered.</summary>
        public event Action<OrderInformation, OrderConfirmation> Booked;

        /// <summary>Raised for each ticket item that a CancelTicketItems call cancels: its ticket order item id and ticket item id.</summary>
        public event Action<string, string> Cancelled;

        private static ErrorInformation Success()
        {
            return new ErrorInformation { SuccessfulFlag = true, ErrorMessage = string.Empty };
        }

        private static ErrorInformation Failure(string format, params object[] args)
        {
            return new ErrorInformation { SuccessfulFlag = false, ErrorMessage = string.Format(format, args) };
        }

        private static string IdentificationKey(Identification identification)
        {
            DataCarrierDescriptor dataCarrier = identification as DataCarrierDescriptor;
            if (dataCarrier != null)
            {
                return "DC:" + dataCarrier.ChipId + "-" + dataCarrier.SerialNumber;
            }
            BarcodeIdentification barcode = identification as BarcodeIdentification;
            return barcode != null ? "BC:" + barcode.Identificator : null;
        }

        private IEnumerable<BookedTicket> TicketsOf(Identification identification)
        {
            string key = IdentificationKey(identification);
            return tickets.Values.Where(t => key != null && t.IdentificationKeys.Contains(key)).ToList();
        }

        /// <summary>The order items and, after each, its child order items, at any depth.</summary>
        internal static IEnumerable<OrderItem> Flatten(OrderItem[] orderItems)
        {
            foreach (OrderItem orderItem in orderItems ?? new OrderItem[0])
            {
                yield return orderItem;
                foreach (OrderItem child in Flatten(orderItem.OrderItems))
                {
                    yield return child;
                }
            }
        }

        private string GetVersion()
        {
            return typeof(ContractorServiceServer).Assembly.GetName().Version.ToString();
        }

        private AccessLocationItem[] CheckOnlineStatus()
        {
            return new[] { new AccessLocationItem(string.Format("127.0.0.1:{0}", Port), true) };
        }

        private OrderConfirmation[] BookOrders(OrderInformation[] orderInformations)
        {
            List<OrderConfirmation> result = new List<OrderConfirmation>();
            foreach (OrderInformation orderInformation in orderInformations ?? new OrderInformation[0])
            {
                Order order = orderInformation.Order ?? new Order();
                ErrorInformation orderError = null;
                if (string.IsNullOrEmpty(order.Id))
                {
                    orderError = Failure("The order has no id.");
                }
                else if (!orderIds.Add(order.Id))
                {
                    orderError = Failure("Order {0} is already booked.", order.Id);
                }

                List<AbstractOrderItemConfirmation> confirmations = new List<AbstractOrderItemConfirmation>();
                foreach (OrderItem orderItem in Flatten(order.OrderItems))
                {
                    TicketOrderItem ticketOrderItem = orderItem as TicketOrderItem;
                    if (ticketOrderItem == null)
                    {
                        confirmations.Add(new OrderItemConfirmation { OrderItemID = orderItem.Id, OrderError = orderError ?? Success() });
                        continue;
                    }
                    confirmations.Add(new TicketOrderItemConfirmation
                    {
                        TicketItemConfirmations = (ticketOrderItem.TicketItems ?? new TicketItem[0])
                            .Select(ticketItem => BookTicket(ticketOrderItem, ticketItem, orderError))
                            .ToArray()
                    });
                }

                OrderConfirmation confirmation = new OrderConfirmation { OrderItemConfirmations = confirmations.ToArray() };
                result.Add(confirmation);
                Booked?.Invoke(orderInformation, confirmation);
            }
            return result.ToArray();
        }

        private TicketItemConfirmation BookTicket(TicketOrderItem ticketOrderItem, TicketItem ticketItem, ErrorInformation orderError)
        {
            TicketItemConfirmation confirmation = new TicketItemConfirmation { TicketItemID = ticketItem.Id };
            string[] keys = (ticketItem.Identifications ?? new Identification[0])
                .Select(IdentificationKey).Where(k => k != null).ToArray();
            if (orderError != null)
            {
                confirmation.OrderError = orderError;
            }
            else if (string.IsNullOrEmpty(ticketItem.Id) || tickets.ContainsKey(ticketItem.Id))
            {
                confirmation.OrderError = Failure("Ticket item '{0}' has no id or is already booked.", ticketItem.Id);
            }
            else if (keys.Length == 0 && !ticketItem.IsBookingWithoutDatacarrier)
            {
                confirmation.OrderError = Failure("Ticket item {0} has no identification and is not booked without data carrier.", ticketItem.Id);
            }
            else
            {
                lastReservation++;
                confirmation.ReservationNumber = lastReservation.ToString("D8");
                confirmation.OrderError = Success();
                tickets[ticketItem.Id] = new BookedTicket
                {
                    TicketItemId = ticketItem.Id,
                    ReservationNumber = confirmation.ReservationNumber,
                    PermissionSerialNumber = string.IsNullOrEmpty(ticketItem.PermissionSerialNumber)
                        ? confirmation.ReservationNumber
                        : ticketItem.PermissionSerialNumber,
                    IdentificationKeys = keys,
                    ValidFrom = ticketOrderItem.ValidFromSpecified ? ticketOrderItem.ValidFrom : DateTime.Today,
                    Status = PermissionStatusEnum.CurrentlyValid
                };
            }
            return confirmation;
        }

        private CancelationError[] CancelTicketItems(TicketItemIdentifier[] ticketItemIdentifiers)
        {
            List<CancelationError> errors = new List<CancelationError>();
            foreach (TicketItemIdentifier identifier in ticketItemIdentifiers ?? new TicketItemIdentifier[0])
            {
                foreach (TicketIdentifier ticketIdentifier in identifier.TicketItems ?? new TicketIdentifier[0])
                {
                    BookedTicket ticket;
                    if (!tickets.TryGetValue(ticketIdentifier.TicketItemId ?? string.Empty, out ticket)
                        || (!string.IsNullOrEmpty(ticketIdentifier.ReservationNumber) && ticketIdentifier.ReservationNumber != ticket.ReservationNumber))
                    {
                        errors.Add(new CancelationError(ticketIdentifier.TicketItemId, ticketIdentifier.ReservationNumber,
                            Failure("Ticket item {0} with reservation {1} is unknown.", ticketIdentifier.TicketItemId, ticketIdentifier.ReservationNumber)));
                    }
                    else if (ticket.Status == PermissionStatusEnum.Canceled)
                    {
                        errors.Add(new CancelationError(ticketIdentifier.TicketItemId, ticketIdentifier.ReservationNumber,
                            Failure("Ticket item {0} is already cancelled.", ticketIdentifier.TicketItemId)));
                    }
                    else
                    {
                        ticket.Status = PermissionStatusEnum.Canceled;
                        Cancelled?.Invoke(identifier.TicketOrderItemID, ticket.TicketItemId);
                    }
                }
            }
            return errors.ToArray();
        }

        /// <summary>Blocks or unblocks tickets; the message names what was not found or is cancelled.</summary>
        private string SetStatus(IEnumerable<BookedTicket> found, PermissionStatusEnum status, string what)
        {
            List<BookedTicket> list = found.ToList();
            if (list.Count == 0)
            {
                return string.Format("{0} is unknown.", what);
            }
            if (list.All(t => t.Status == PermissionStatusEnum.Canceled))
            {
                return string.Format("{0} is cancelled.", what);
            }
            list.Where(t => t.Status != PermissionStatusEnum.Canceled).ToList().ForEach(t => t.Status = status);
            return null;
        }

        private PermissionError[] SetPermissions(IEnumerable<string> serialNumbers, PermissionStatusEnum status)
        {
            List<PermissionError> errors = new List<PermissionError>();
            foreach (string serialNumber in serialNumbers)
            {
                string message = SetStatus(tickets.Values.Where(t => t.PermissionSerialNumber == serialNumber),
                    status, "Permission " + serialNumber);
                if (message != null)
                {
                    errors.Add(new PermissionError(serialNumber, Failure(message)));
                }
            }
            return errors.ToArray();
        }

        private PermissionError[] BlockPermissions(BlockPermissionCallItem[] blockPermissionCallItems)
        {
            return SetPermissions((blockPermissionCallItems ?? new BlockPermissionCallItem[0]).Select(i => i.PermissionSerialNumber),
                PermissionStatusEnum.Blocked);
        }

        private PermissionError[] UnblockPermissions(string[] permissionSerialNumbers)
        {
            return SetPermissions(permissionSerialNumbers ?? new string[0], PermissionStatusEnum.CurrentlyValid);
        }

        private IdentificationError[] SetIdentifications(IEnumerable<Identification> identifications, PermissionStatusEnum status)
        {
            List<IdentificationError> errors = new List<IdentificationError>();
            foreach (Identification identification in identifications)
            {
                string message = SetStatus(TicketsOf(identification), status, "Identification " + IdentificationKey(identification));
                if (message != null)
                {
                    errors.Add(new IdentificationError(identification, Failure(message)));
                }
            }
            return errors.ToArray();
        }

        private IdentificationError[] BlockIdentifications(BlockIdentificationCallItem[] blockIdentificationCallItems)
        {
            return SetIdentifications((blockIdentificationCallItems ?? new BlockIdentificationCallItem[0]).Select(i => i.Identification),
                PermissionStatusEnum.Blocked);
        }

        private IdentificationError[] UnblockIdentifications(Identification[] identifications)
        {
            return SetIdentifications(identifications ?? new Identification[0], PermissionStatusEnum.CurrentlyValid);
        }

        private ConsumptionItem[] CheckOrderConsumptionStatus(ConsumptionIdentifier[] consumptionIdentifiers)
        {
            return (consumptionIdentifiers ?? new ConsumptionIdentifier[0]).Select(identifier =>
            {
                BookedTicket ticket = tickets.Values.FirstOrDefault(t => t.TicketItemId == identifier.TicketItemId)
                    ?? tickets.Values.FirstOrDefault(t => !string.IsNullOrEmpty(identifier.PermissionSerialNumber)
                                                          && t.PermissionSerialNumber == identifier.PermissionSerialNumber);
                return new ConsumptionItem(identifier.TicketItemId, identifier.ReservationId,
                    ticket != null ? ticket.Status : PermissionStatusEnum.Unknown);
            }).ToArray();
        }

        private static Permission ToPermission(BookedTicket ticket)
        {
            return new Permission { SerialNumber = ticket.PermissionSerialNumber, Status = ticket.Status };
        }

        private Permission GetPermission(string permissionSerialNumber)
        {
            BookedTicket ticket = tickets.Values.FirstOrDefault(t => t.PermissionSerialNumber == permissionSerialNumber);
            return ticket != null ? ToPermission(ticket) : null;
        }

        private Permission[] GetPermissions(Identification identification, DateTime startDate, bool startDateSpecified,
            DateTime endDate, bool endDateSpecified, bool onlyValidOnes)
        {
            return TicketsOf(identification)
                .Where(t => (!startDateSpecified || t.ValidFrom >= startDate) && (!endDateSpecified || t.ValidFrom <= endDate))
                .Where(t => !onlyValidOnes || t.Status == PermissionStatusEnum.CurrentlyValid)
                .Select(ToPermission)
                .ToArray();
        }
    }
}
