/*
 * Models an order. OrderInformation pairs a Seller with an Order, whose OrderItems may nest
 * further OrderItems to any depth. TicketOrderItem, which OrderItem's XmlInclude lets
 * XmlSerializer use in place of an OrderItem, adds validity and the TicketItems that carry
 * identifications, a permission serial number and attributes. Order.EnumerateTickets walks this
 * tree lazily and yields the ticket items in document order, skipping null arrays and null
 * entries.
 */
using System.Collections.Generic;
using System.Xml.Serialization;


namespace LorvaNor
{
    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class OrderInformation
    {
        public Seller Seller { get; set; }

        public Order Order { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class Order
    {
        public string Id { get; set; }

        public System.DateTime Date { get; set; }

        public string PaymentTransactionCode { get; set; }

        public string VoucherNumber { get; set; }

        public OrderItem[] OrderItems { get; set; }

        /// <summary>
        /// Every ticket item of the order's items and, depth first, of their child order items.
        /// </summary>
        public IEnumerable<TicketItem> EnumerateTickets()
        {
            // The array is fixed when this is called, but the walk runs only while the result is
            // enumerated, so changes inside the arrays before then are seen.
            return EnumerateTickets(OrderItems);
        }

        /// <summary>
        /// Recurses once per nesting level. For items A (ticket t1, child B with ticket t2) and C
        /// (ticket t3), it yields t1, t2, t3, since each item's own tickets come before those of
        /// its children.
        /// </summary>
        private static IEnumerable<TicketItem> EnumerateTickets(OrderItem[] orderItems)
        {
            // A null array ends this level quietly, so an order or item without children yields
            // nothing instead of throwing.
            if (orderItems == null)
            {
                yield break;
            }
            foreach (OrderItem orderItem in orderItems)
            {
                // A plain OrderItem has no tickets of its own, but its children are still visited
                // below.
                TicketOrderItem ticketOrderItem = orderItem as TicketOrderItem;
                if (ticketOrderItem != null && ticketOrderItem.TicketItems != null)
                {
                    foreach (TicketItem ticketItem in ticketOrderItem.TicketItems)
                    {
                        yield return ticketItem;
                    }
                }
                // A null entry in the array is skipped; the as-cast above has already given null
                // for it.
                if (orderItem != null)
                {
                    foreach (TicketItem ticketItem in EnumerateTickets(orderItem.OrderItems))
                    {
                        yield return ticketItem;
                    }
                }
            }
        }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class Seller
    {
        public Seller()
        {
        }

        public Seller(string ticketSellerId, string ticketSellerName, string pointOfSaleName)
        {
            TicketSellerId = ticketSellerId;
            TicketSellerName = ticketSellerName;
            PointOfSaleName = pointOfSaleName;
        }

        public string TicketSellerId { get; set; }

        public string TicketSellerName { get; set; }

        public string PointOfSaleName { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TicketOrderItem))]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class OrderItem
    {
        public string Id { get; set; }

        public string ProductId { get; set; }

        public string ConsumerCategoryId { get; set; }

        public string PriceCategoryId { get; set; }

        public OrderTypeCode OrderType { get; set; }

        public Money UnitPrice { get; set; }

        public int Quantity { get; set; }

        public OrderItem[] OrderItems { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class TicketOrderItem : OrderItem
    {
        public bool IsDepotTicket { get; set; }

        public System.DateTime ValidFrom { get; set; }

        /// <summary>
        /// XmlIgnore keeps this flag out of the XML. XmlSerializer still uses the Specified name
        /// pattern to decide whether ValidFrom is written, and sets the flag true when ValidFrom is
        /// read.
        /// </summary>
        [XmlIgnore]
        public bool ValidFromSpecified { get; set; }

        public TicketItem[] TicketItems { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class TicketItem
    {
        public string Id { get; set; }

        public Identification[] Identifications { get; set; }

        public bool IsBookingWithoutDatacarrier { get; set; }

        public string PermissionSerialNumber { get; set; }

        public Attribute[] Attributes { get; set; }
    }

    [System.Serializable]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public enum OrderTypeCode
    {
        Ticket,
    }
}
