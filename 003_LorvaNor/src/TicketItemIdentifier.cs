/*
 * Describes cancellation. TicketItemIdentifier names a ticket order item with a cancellation
 * price, a seller and an array of TicketIdentifiers, each holding a ticket item id, a reservation
 * number and a cancellation date. CancelationError extends ErrorInformation with the ticket item
 * id and reservation number it concerns, so it can stand wherever error information is declared.
 */
using System.Xml.Serialization;


namespace LorvaNor
{
    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class TicketItemIdentifier
    {
        public string TicketOrderItemID { get; set; }

        public Money CancelationPrice { get; set; }

        public TicketIdentifier[] TicketItems { get; set; }

        public Seller Seller { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class TicketIdentifier
    {
        public TicketIdentifier()
        {
        }

        public TicketIdentifier(string ticketItemId, string reservationNumber)
        {
            TicketItemId = ticketItemId;
            ReservationNumber = reservationNumber;
        }

        public string TicketItemId { get; set; }

        public string ReservationNumber { get; set; }

        /// <summary>
        /// The two-argument constructor leaves this unset, so it stays DateTime.MinValue unless
        /// assigned.
        /// </summary>
        public System.DateTime CancellationDate { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class CancelationError : ErrorInformation
    {
        public CancelationError()
        {
        }

        public CancelationError(string ticketItemId, string reservationNumber, ErrorInformation errorInformation)
        {
            TicketItemId = ticketItemId;
            ReservationNumber = reservationNumber;
            // Copies the message and flag instead of keeping the object. With null error
            // information both keep their defaults: a null message and false.
            if (errorInformation != null)
            {
                ErrorMessage = errorInformation.ErrorMessage;
                SuccessfulFlag = errorInformation.SuccessfulFlag;
            }
        }

        public string TicketItemId { get; set; }

        public string ReservationNumber { get; set; }
    }
}
