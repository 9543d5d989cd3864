/*
 * Implements the NAC contractor service by overriding the base class's per-operation
 * implementation hooks with fixed responses. Block and unblock calls answer each item with a
 * ContractorNotSupport error. Bookings confirm each order item with NoFault, and cancellations
 * report no errors. The online check reports the session partner's company code as online, and
 * consumption checks mark every identifier as currently valid. Permission lookups trace the
 * unsupported message and return null. Error details always come from the inherited GetErrorInfo.
 */
using GDta.GDTAPersist;
using GWSDTAService;
using LorvaNor;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

namespace GWSDTAServiceNAC
{
    public class ContractorService : GWSDTAService.ContractorService
    {
        /// <summary>
        /// Only the session reaches the base class; the proxy argument is not stored.
        /// </summary>
        public ContractorService(Session session, IApplicationProxy proxy)
            : base(session)
        {
        }

        protected override IdentificationError[] BlockIdentifications_Implementation(string requestId, BlockIdentificationCallItem[] identifications)
        {
            var result = new List<IdentificationError>();
            foreach (var identificationCallItem in identifications)
            {
                // Produces one error per input item, keyed by its identification, so the result
                // matches the input in length and order; an empty input yields an empty array.
                result.Add(new IdentificationError(identificationCallItem.Identification, GetErrorInfo(ErrorCodeEnum.ContractorNotSupport)));
            }
            return result.ToArray();
        }

        protected override PermissionError[] BlockPermissions_Implementation(string requestId, BlockPermissionCallItem[] blockPermissionCallItems)
        {
            var result = new List<PermissionError>();
            foreach (var blockPermissionCallItem in blockPermissionCallItems)
            {
                result.Add(new PermissionError(blockPermissionCallItem.PermissionSerialNumber, GetErrorInfo(ErrorCodeEnum.ContractorNotSupport)));
            }
            return result.ToArray();
        }

        protected override void BookTicketOrderItems_Implementation(string requestId, string orderId, string sellerId, IEnumerable<TicketOrderItem> orderItems)
        {
            foreach (var ticketOrderItem in orderItems)
            {
                // The method returns nothing, so each item's NoFault outcome is recorded only
                // through the inherited SetConfirmations call.
                SetConfirmations(ticketOrderItem, GetErrorInfo(ErrorCodeEnum.NoFault));
            }
        }

        protected override CancelationError[] CancelTicketOrderItem_Implementation(string requestId, TicketOrderItem ticketOrderItem)
        {
            // An empty array reports that the item had no cancellation errors.
            return new CancelationError[0];
        }
        protected override AccessLocationItem[] CheckOnlineStatus_Implementation(string requestId)
        {
            var result = new List<AccessLocationItem>();
            // Always a single location, built from the partner's company code and flagged true.
            result.Add(new AccessLocationItem(Session.Partner.CompanyCode.Value, true));
            return result.ToArray();
        }

        /// <summary>
        /// Provides the consumption state for a given payload identifier list
        /// </summary>
        /// <param name="requestId">The id of this call. To enable auditing.</param>
        /// <param name="identifiers">Identifiers for consumption of a product</param>
        /// <returns>A list of entities explaining if each payload is consumed.</returns>
        protected override ConsumptionItem[] CheckIdentifiersConsumptionStatus_Implementation(string requestId, List<ConsumptionIdentifier> identifiers)
        {
            List<ConsumptionItem> consumptionItemTypeList = new List<ConsumptionItem>();

            foreach (ConsumptionIdentifier consumptionIdentifier in identifiers)
            {
                // Each identifier becomes one item carrying its ticket item id and reservation id
                // with status CurrentlyValid; for example, two identifiers give two CurrentlyValid
                // items in the same order.
                consumptionItemTypeList.Add(new ConsumptionItem(consumptionIdentifier.TicketItemId, consumptionIdentifier.ReservationId, PermissionStatusEnum.CurrentlyValid));
            }

            return consumptionItemTypeList.ToArray();
        }

        protected override Permission GetPermission_Implementation(string requestId, string permissionSerialNumber)
        {
            // The unsupported message is only traced at Detailed level, and the caller receives
            // null rather than an error object.
            Session.Logger.Trace(LogLevel.Detailed, GetErrorInfo(ErrorCodeEnum.ContractorNotSupport).ErrorMessage);
            return null;
        }

        protected override Permission[] GetPermissions_Implementation(string requestId, Identification identification, DateTime startDate, bool startDateSpecified, DateTime endDate, bool endDateSpecified, bool onlyValidOnes)
        {
            Session.Logger.Trace(LogLevel.Detailed, GetErrorInfo(ErrorCodeEnum.ContractorNotSupport).ErrorMessage);
            // Returns null, not an empty array, so callers must handle a missing result.
            return null;
        }

        protected override IdentificationError[] UnblockIdentifications_Implementation(string requestId, Identification[] identifications)
        {
            var result = new List<IdentificationError>();
            foreach (var identification in identifications)
            {
                // Mirrors the blocking case: each identification gets its own ContractorNotSupport
                // error, in input order.
                result.Add(new IdentificationError(identification, GetErrorInfo(ErrorCodeEnum.ContractorNotSupport)));
            }
            return result.ToArray();
        }

        protected override PermissionError[] UnblockPermissions_Implementation(string requestId, string[] permissionSerialNumbers)
        {
            var result = new List<PermissionError>();
            foreach (var permissionSerialNumber in permissionSerialNumbers)
            {
                // Keyed by serial number, one ContractorNotSupport error for each entry in the
                // input.
                result.Add(new PermissionError(permissionSerialNumber, GetErrorInfo(ErrorCodeEnum.ContractorNotSupport)));
            }
            return result.ToArray();
        }
    }
}
