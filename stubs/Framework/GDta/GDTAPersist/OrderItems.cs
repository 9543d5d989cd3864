// Stand-in for the DTA framework's GDta.GDTAPersist order items: the persisted ticket order items,
// their ticket items and what the DTA service sets on them.
using System;
using System.Collections.Generic;
using LorvaNor;

namespace GDta.GDTAPersist
{
    public enum PersistenceDepthEnum
    {
        LoadOrderItems,
        PersistableOnly
    }

    public abstract partial class AbstractOrderItem
    {
        public string Id { get; set; }
    }

    public partial class TicketOrderItem : AbstractOrderItem
    {
        public List<TicketItem> TicketItems { get; set; } = new List<TicketItem>();
        public decimal TicketPrice { get; set; }
        public OrderTypeCode OrderType { get; set; }
        public DateTime ValidFrom { get; set; }
        public bool ValidFromSpecified { get; set; }
        public bool IsDepotTicket { get; set; }

        /// <summary>The catalog's published ticket that this item sells.</summary>
        public string PublishedTicketId { get; set; }
    }

    public partial class TicketItem
    {
        public string Id { get; set; }
        public bool IsBookingWithoutIdentification { get; set; }
        public string PermissionSerialNumber { get; set; }
        public string ACPermissionSerialNumber { get; set; }
        public AbstractIdentification Identification { get; set; }
        public List<AbstractAttribute> Attributes { get; set; } = new List<AbstractAttribute>();
        public string ReservationNumber { get; set; }
        public string ACReservationNumber { get; set; }
        public bool IsCanceled { get; set; }

        /// <summary>What the service confirmed for this ticket item (null until confirmed).</summary>
        public ErrorInformation Confirmation { get; set; }
    }

    public partial class ConsumptionIdentifier
    {
        public string TicketItemId { get; set; }
        public string ReservationId { get; set; }
        public string ACReservationId { get; set; }
        public string PermissionSerialNumber { get; set; }
    }

    public abstract partial class AbstractIdentification
    {
    }

    public partial class BarcodeIdentification : AbstractIdentification
    {
        public string Identificator { get; set; }
    }

    public partial class DataCarrierDescriptor : AbstractIdentification
    {
        public int ChipId { get; set; }
        public int SerialNumber { get; set; }
        public short LuhnNumber { get; set; }
    }

    public abstract partial class AbstractAttribute
    {
        public string Key { get; set; }
    }

    public partial class BinaryAttribute : AbstractAttribute
    {
        public string AttributeTypeId { get; set; }
        public byte[] Value { get; set; }
        public string MimeType { get; set; }
    }
}
