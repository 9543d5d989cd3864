// Stand-in for the DTA service framework's GWSDTAService.ContractorService: the base of an adapter
// to an access-control contractor. The service calls the public operations; each runs the adapter's
// *_Implementation. It also hands out the service's error information and sets confirmations on the
// local ticket items.
using System;
using System.Collections.Generic;
using GDta.GDTAPersist;
using LorvaNor;
using TicketItem = GDta.GDTAPersist.TicketItem;
using TicketOrderItem = GDta.GDTAPersist.TicketOrderItem;
using ConsumptionIdentifier = GDta.GDTAPersist.ConsumptionIdentifier;

namespace GWSDTAService
{
    public abstract partial class ContractorService
    {
        protected ContractorService(Session session)
        {
            Session = session;
        }

        public Session Session { get; private set; }

        public IdentificationError[] BlockIdentifications(string requestId, BlockIdentificationCallItem[] blockIdentificationCallItems)
        {
            return BlockIdentifications_Implementation(requestId, blockIdentificationCallItems);
        }

        public PermissionError[] BlockPermissions(string requestId, BlockPermissionCallItem[] blockPermissionCallItems)
        {
            return BlockPermissions_Implementation(requestId, blockPermissionCallItems);
        }

        /// <summary>Books the order items and stores them, with what was set on them, in the database.</summary>
        public void BookTicketOrderItems(string requestId, string orderId, string sellerId, IEnumerable<TicketOrderItem> orderItems)
        {
            BookTicketOrderItems_Implementation(requestId, orderId, sellerId, orderItems);
            foreach (TicketOrderItem orderItem in orderItems)
            {
                Session.Database.SaveOrderItem(orderItem);
            }
        }

        public CancelationError[] CancelTicketOrderItem(string requestId, TicketOrderItem ticketOrderItem)
        {
            return CancelTicketOrderItem_Implementation(requestId, ticketOrderItem);
        }

        public AccessLocationItem[] CheckOnlineStatus(string requestId)
        {
            return CheckOnlineStatus_Implementation(requestId);
        }

        public ConsumptionItem[] CheckIdentifiersConsumptionStatus(string requestId, List<ConsumptionIdentifier> identifiers)
        {
            return CheckIdentifiersConsumptionStatus_Implementation(requestId, identifiers);
        }

        public Permission GetPermission(string requestId, string permissionSerialNumber)
        {
            return GetPermission_Implementation(requestId, permissionSerialNumber);
        }

        public Permission[] GetPermissions(string requestId, Identification identification, DateTime startDate, bool startDateSpecified, DateTime endDate, bool endDateSpecified, bool onlyValidOnes)
        {
            return GetPermissions_Implementation(requestId, identification, startDate, startDateSpecified, endDate, endDateSpecified, onlyValidOnes);
        }

        public IdentificationError[] UnblockIdentifications(string requestId, Identification[] identifications)
        {
            return UnblockIdentifications_Implementation(requestId, identifications);
        }

        public PermissionError[] UnblockPermissions(string requestId, string[] permissionSerialNumbers)
        {
            return UnblockPermissions_Implementation(requestId, permissionSerialNumbers);
        }

        protected abstract IdentificationError[] BlockIdentifications_Implementation(string requestId, BlockIdentificationCallItem[] blockIdentificationCallItems);

        protected abstract PermissionError[] BlockPermissions_Implementation(string requestId, BlockPermissionCallItem[] blockPermissionCallItems);

        protected abstract void BookTicketOrderItems_Implementation(string requestId, string orderId, string sellerId, IEnumerable<TicketOrderItem> orderItems);

        protected abstract CancelationError[] CancelTicketOrderItem_Implementation(string requestId, TicketOrderItem ticketOrderItem);

        protected abstract AccessLocationItem[] CheckOnlineStatus_Implementation(string requestId);

        protected abstract ConsumptionItem[] CheckIdentifiersConsumptionStatus_Implementation(string requestId, List<ConsumptionIdentifier> identifiers);

        protected abstract Permission GetPermission_Implementation(string requestId, string permissionSerialNumber);

        protected abstract Permission[] GetPermissions_Implementation(string requestId, Identification identification, DateTime startDate, bool startDateSpecified, DateTime endDate, bool endDateSpecified, bool onlyValidOnes);

        protected abstract IdentificationError[] UnblockIdentifications_Implementation(string requestId, Identification[] identifications);

        protected abstract PermissionError[] UnblockPermissions_Implementation(string requestId, string[] permissionSerialNumbers);

        /// <summary>The service's error information for a code; only Okay (NoFault) is successful.</summary>
        public ErrorInformation GetErrorInfo(ErrorCodeEnum errorCode)
        {
            string message;
            switch (errorCode)
            {
                case ErrorCodeEnum.Okay:
                    message = "OK";
                    break;
                case ErrorCodeEnum.OrderValidation:
                    message = "Order validation failed";
                    break;
                case ErrorCodeEnum.ConfigurationErrorPublishGroupAndPartnerCompanyCode:
                    message = "Configuration error: published ticket and partner company code";
                    break;
                case ErrorCodeEnum.PermissionNumberUnknown:
                    message = "Permission number unknown";
                    break;
                default:
                    message = "Not supported by the contractor";
                    break;
            }
            return new ErrorInformation { ErrorMessage = message, SuccessfulFlag = errorCode == ErrorCodeEnum.Okay };
        }

        /// <summary>Confirms every ticket item of the order item with the same information.</summary>
        public void SetConfirmations(TicketOrderItem orderItem, ErrorInformation errorInformation)
        {
            foreach (TicketItem ticketItem in orderItem.TicketItems)
            {
                SetConfirmation(ticketItem, errorInformation);
            }
        }

        public void SetConfirmation(TicketItem ticketItem, ErrorInformation errorInformation)
        {
            ticketItem.Confirmation = errorInformation;
        }

        /// <summary>Takes the contractor's confirmation and its reservation number.</summary>
        public void SetConfirmation(TicketItem ticketItem, TicketItemConfirmation confirmation)
        {
            ticketItem.Confirmation = confirmation.OrderError;
            ticketItem.ACReservationNumber = confirmation.ReservationNumber;
        }
    }
}
