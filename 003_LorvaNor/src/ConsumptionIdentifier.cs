/*
 * Holds two consumption types that XmlSerializer reads and writes. ConsumptionIdentifier carries a
 * ticket item id, a reservation id and a permission serial number. ConsumptionItem carries a
 * ticket item id and a reservation id with a PermissionStatusEnum status. XmlSerializer needs the
 * parameterless constructors, and the other constructors set every property at once.
 */
using System.Xml.Serialization;


namespace LorvaNor
{
    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class ConsumptionIdentifier
    {
        public ConsumptionIdentifier()
        {
        }

        public ConsumptionIdentifier(string ticketItemId, string reservationId, string permissionSerialNumber)
        {
            TicketItemId = ticketItemId;
            ReservationId = reservationId;
            PermissionSerialNumber = permissionSerialNumber;
        }

        public string TicketItemId { get; set; }

        public string ReservationId { get; set; }

        public string PermissionSerialNumber { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class ConsumptionItem
    {
        public ConsumptionItem()
        {
        }

        public ConsumptionItem(string ticketItemId, string reservationId, PermissionStatusEnum status)
        {
            TicketItemId = ticketItemId;
            ReservationId = reservationId;
            Status = status;
        }

        public string TicketItemId { get; set; }

        public string ReservationId { get; set; }

        /// <summary>
        /// A value type, so an item built without a status holds CurrentlyValid, the enum's first
        /// member, rather than null.
        /// </summary>
        public PermissionStatusEnum Status { get; set; }
    }
}
