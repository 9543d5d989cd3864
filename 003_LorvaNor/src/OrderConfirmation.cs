/*
 * Shapes the confirmation of an order. OrderConfirmation holds an array of item confirmations,
 * each either an OrderItemConfirmation with an item id and its error information, or a
 * TicketOrderItemConfirmation listing TicketItemConfirmations. The abstract base has no members;
 * its XmlInclude attributes let XmlSerializer mix both subclasses in one array and tell them apart
 * by xsi:type. Each ticket confirmation pairs a ticket item id and a reservation number with its
 * own ErrorInformation.
 */
using System.Xml.Serialization;


namespace LorvaNor
{
    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class OrderConfirmation
    {
        /// <summary>
        /// Declared as the abstract base, so each entry must be one of the two included subclasses
        /// to serialize.
        /// </summary>
        public AbstractOrderItemConfirmation[] OrderItemConfirmations { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(OrderItemConfirmation))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TicketOrderItemConfirmation))]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public abstract class AbstractOrderItemConfirmation
    {
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class OrderItemConfirmation : AbstractOrderItemConfirmation
    {
        public string OrderItemID { get; set; }

        public ErrorInformation OrderError { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class TicketOrderItemConfirmation : AbstractOrderItemConfirmation
    {
        public TicketItemConfirmation[] TicketItemConfirmations { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class TicketItemConfirmation
    {
        public string TicketItemID { get; set; }

        public string ReservationNumber { get; set; }

        public ErrorInformation OrderError { get; set; }
    }
}
