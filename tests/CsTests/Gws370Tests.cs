using System;
using System.Collections.Generic;
using System.Linq;
using GDta.GDeclaration;
using GWSDTAService;
using LorvaNor;
using Xunit;
using ConsumptionIdentifier = GDta.GDTAPersist.ConsumptionIdentifier;

namespace CsTests
{
    /// <summary>The 370 adapter as the DTA service calls it, against the contractor stand-in.</summary>
    public class Gws370Tests
    {
        /// <summary>
        /// The local serial number, whose third field names desk 05.
        /// </summary>
        private const string Serial = "2026-0-05-000101";
        /// <summary>
        /// The serial the contractor is expected to hold for Serial on a domain 11 ticket: the
        /// second field 0 becomes 11 and the desk field 05 becomes 5.
        /// </summary>
        private const string ACSerial = "2026-11-5-000101";

        /// <summary>
        /// The partner sits at desk 05 and NORTH is domain 11, so the expected seller is "Desk
        /// 11-05". The expected order id joins company, contract, domain and order id.
        /// </summary>
        [Fact]
        public void BookTicketOrderItems_ConfirmsTheTicketItemsFromTheContractor()
        {
            using (var s = new Gws370Fixture())
            {
                var item = Gws370Fixture.Item("1", "NORTH", Serial, "4711");
                s.Book(item);

                Assert.True(item.TicketItems[0].Confirmation.SuccessfulFlag);
                Assert.False(string.IsNullOrEmpty(item.TicketItems[0].ACReservationNumber));
                var order = s.Booked.Single();
                Assert.Equal("WEB1-C1-11-O-100", order.Order.Id);
                Assert.Equal("Desk 11-05", order.Seller.TicketSellerName);
            }
        }

        /// <summary>
        /// The first cancel returns no errors. Repeating it yields exactly one error, whose text
        /// says the item is already cancelled.
        /// </summary>
        [Fact]
        public void CancelTicketOrderItem_CancelsAtTheContractorOnce()
        {
            using (var s = new Gws370Fixture())
            {
                var item = Gws370Fixture.Item("1", "NORTH", Serial, "4711");
                s.Book(item);

                Assert.Empty(s.Service.CancelTicketOrderItem("R-2", item));
                var again = s.Service.CancelTicketOrderItem("R-3", item);
                Assert.Contains("already cancelled", Assert.Single(again).ErrorMessage);
            }
        }

        /// <summary>
        /// status re-queries on every call, so each assertion sees the state left by the step just
        /// before it. Blocking by permission and by barcode "4711", the one booked, both show as
        /// Blocked, and each unblock restores CurrentlyValid.
        /// </summary>
        [Fact]
        public void BlockAndUnblock_IdentificationsAndPermissions()
        {
            using (var s = new Gws370Fixture())
            {
                var item = Gws370Fixture.Item("1", "NORTH", Serial, "4711");
                s.Book(item);
                var consumption = new List<ConsumptionIdentifier> { new ConsumptionIdentifier { TicketItemId = "T1", PermissionSerialNumber = Serial } };
                Func<PermissionStatusEnum> status = () => s.Service.CheckIdentifiersConsumptionStatus("R", consumption).Single().Status;

                Assert.Empty(s.Service.BlockPermissions("R-2", new[] { new BlockPermissionCallItem { PermissionSerialNumber = Serial } }));
                Assert.Equal(PermissionStatusEnum.Blocked, status());
                Assert.Empty(s.Service.UnblockPermissions("R-3", new[] { Serial }));
                Assert.Equal(PermissionStatusEnum.CurrentlyValid, status());
                Assert.Empty(s.Service.BlockIdentifications("R-4", new[] { new BlockIdentificationCallItem { Identification = Gws370Fixture.Barcode("4711") } }));
                Assert.Equal(PermissionStatusEnum.Blocked, status());
                Assert.Empty(s.Service.UnblockIdentifications("R-5", new Identification[] { Gws370Fixture.Barcode("4711") }));
                Assert.Equal(PermissionStatusEnum.CurrentlyValid, status());
            }
        }

        /// <summary>
        /// Results come back in input order. T9's serial was never booked, so it reads Unknown
        /// instead of failing the call.
        /// </summary>
        [Fact]
        public void CheckOnlineStatusAndConsumptionStatus()
        {
            using (var s = new Gws370Fixture())
            {
                Assert.True(s.Service.CheckOnlineStatus("R-1").Single().IsOnline);

                s.Book(Gws370Fixture.Item("1", "NORTH", Serial, "4711"));
                var items = s.Service.CheckIdentifiersConsumptionStatus("R-2", new List<ConsumptionIdentifier>
                {
                    new ConsumptionIdentifier { TicketItemId = "T1", PermissionSerialNumber = Serial },
                    new ConsumptionIdentifier { TicketItemId = "T9", PermissionSerialNumber = "2026-0-05-000999" }
                });
                Assert.Equal(new[] { PermissionStatusEnum.CurrentlyValid, PermissionStatusEnum.Unknown }, items.Select(i => i.Status).ToArray());
            }
        }

        /// <summary>
        /// The validity category is taken from the catalog's published ticket. GetPermission is
        /// asked with the local serial but answers with the contractor's serial, and a serial that
        /// was never booked gives null.
        /// </summary>
        [Fact]
        public void GetPermissionAndGetPermissions_TakeTheValidityCategoryFromThePublishedTicket()
        {
            using (var s = new Gws370Fixture())
            {
                s.Book(Gws370Fixture.Item("1", "NORTH", Serial, "4711"));

                var permission = s.Service.GetPermission("R-2", Serial);
                Assert.Equal(ACSerial, permission.SerialNumber);
                Assert.Equal("1DAY", permission.ValidityCategoryId);
                Assert.Equal("1DAY", s.Service.GetPermissions("R-3", Gws370Fixture.Barcode("4711"), DateTime.MinValue, false, DateTime.MinValue, false, true).Single().ValidityCategoryId);
                Assert.Null(s.Service.GetPermission("R-4", "2026-0-05-000999"));
            }
        }

        // --- the rules the operations rest on ---

        [Fact]
        public void OrderItemsOfTwoDomainsAreBookedAsTwoOrders()
        {
            using (var s = new Gws370Fixture())
            {
                // NORTH and SOUTH are domains 11 and 12. One Book call is therefore expected to
                // produce one order per domain, each holding a single item, and to confirm both.
                var north = Gws370Fixture.Item("1", "NORTH", Serial, "4711");
                var south = Gws370Fixture.Item("2", "SOUTH", "2026-0-05-000102", "4712");
                s.Book(north, south);

                Assert.Equal(new[] { "WEB1-C1-11-O-100", "WEB1-C1-12-O-100" }, s.Booked.Select(o => o.Order.Id).OrderBy(id => id));
                Assert.All(s.Booked, o => Assert.Single(o.Order.OrderItems));
                Assert.True(north.TicketItems[0].Confirmation.SuccessfulFlag && south.TicketItems[0].Confirmation.SuccessfulFlag);
            }
        }

        /// <summary>
        /// Four items that never reach the contractor. An unknown published ticket fails
        /// validation, an uncontrolled one succeeds locally, a null consumer is a configuration
        /// error, and an item without identification succeeds locally.
        /// </summary>
        [Fact]
        public void UnknownUncontrolledOrInvalidPublishedTicketsAreSettledLocally()
        {
            using (var s = new Gws370Fixture())
            {
                var unknown = Gws370Fixture.Item("1", "NOPE", Serial, "4711");
                var parking = Gws370Fixture.Item("2", "PARKING", Serial, "4712");
                var broken = Gws370Fixture.Item("3", "BROKEN", Serial, "4713");
                var noIdentification = Gws370Fixture.Item("4", "NORTH", Serial);
                s.Book(unknown, parking, broken, noIdentification);

                Assert.Empty(s.Booked);
                Assert.Equal("Order validation failed", unknown.TicketItems[0].Confirmation.ErrorMessage);
                Assert.True(parking.TicketItems[0].Confirmation.SuccessfulFlag);
                Assert.StartsWith("Configuration error", broken.TicketItems[0].Confirmation.ErrorMessage);
                Assert.True(noIdentification.TicketItems[0].Confirmation.SuccessfulFlag);

                // Cancelling the item that failed on configuration is still answered with one
                // unsuccessful entry, for T3.
                var rejected = Assert.Single(s.Service.CancelTicketOrderItem("R-2", broken));
                Assert.Equal("T3", rejected.TicketItemId);
                Assert.False(rejected.SuccessfulFlag);
            }
        }

        /// <summary>
        /// Item without a barcode sets IsBookingWithoutIdentification to true, so it is reset here
        /// before a data carrier is attached. The Luhn number is expected back as a short.
        /// </summary>
        [Fact]
        public void BookingSendsTheDataCarrierAndMovesOnlyTheContractorsBinaryAttributes()
        {
            using (var s = new Gws370Fixture())
            {
                var item = Gws370Fixture.Item("1", "NORTH", Serial);
                var ticketItem = item.TicketItems[0];
                ticketItem.IsBookingWithoutIdentification = false;
                ticketItem.Identification = new GDta.GDTAPersist.DataCarrierDescriptor { ChipId = 12, SerialNumber = 3456, LuhnNumber = 7 };
                var other = new GDta.GDTAPersist.BinaryAttribute { Key = "photo", AttributeTypeId = "Photo", Value = new byte[] { 1 } };
                ticketItem.Attributes.Add(other);
                ticketItem.Attributes.Add(new GDta.GDTAPersist.BinaryAttribute { Key = "comp", AttributeTypeId = "AxessComp_Binary_Type", Value = new byte[] { 2, 3 }, MimeType = "application/octet-stream" });
                s.Book(item);

                var sent = s.Booked.Single().Order.EnumerateTickets().Single();
                var carrier = Assert.IsType<LorvaNor.DataCarrierDescriptor>(Assert.Single(sent.Identifications));
                Assert.Equal(new object[] { 12, 3456, (short)7 }, new object[] { carrier.ChipId, carrier.SerialNumber, carrier.LuhnNumber });
                // Of the two attributes, only the one of the contractor's binary type is sent,
                // with its key, mime type and bytes.
                var attribute = Assert.Single(sent.Attributes);
                Assert.Equal(new object[] { "comp", "application/octet-stream" }, new object[] { attribute.Key, attribute.Value.Mimetype });
                Assert.Equal(new byte[] { 2, 3 }, attribute.Value.Value);
                // The sent attribute is removed from the ticket item, and the photo attribute
                // stays as the very same object.
                Assert.Same(other, Assert.Single(ticketItem.Attributes));
            }
        }

        /// <summary>
        /// Under Group publishing, the permission's desk (05) must equal the Web partner's desk
        /// (07). The booking throws before anything is sent and records the mismatch in the flow.
        /// </summary>
        [Fact]
        public void WebPartnerWhoseCashDeskDoesNotMatchThePermissionIsRejectedUnderGroupPublishing()
        {
            using (var s = new Gws370Fixture(EPartnerType.Web, "07"))
            {
                var ex = Assert.Throws<Exception>(() => s.Book(Gws370Fixture.Item("1", "NORTH", Serial, "4711")));

                Assert.Equal("Permission cashdesk (05) does not match partner cashdesk (07)", ex.Message);
                Assert.Empty(s.Booked);
                Assert.Contains(s.Flow.Entries, e => e.Contains("to vendor") && e.Contains("does not match"));

                // With publishing set to None, the same booking goes through, and the seller
                // follows the partner's desk 07 in domain 11.
                s.Session.Catalog.PublishType = EPublishType.None;
                s.Book(Gws370Fixture.Item("2", "NORTH", Serial, "4711"));
                Assert.Equal("Desk 11-07", s.Booked.Single().Seller.TicketSellerName);
            }
        }

        /// <summary>
        /// The partner's cash desk is empty, so the desk must come from the permissions. Per the
        /// data rows, the domain 12 order's seller is desk 06 for a Reseller and desk 05 for a
        /// Customer.
        /// </summary>
        [Theory]
        [InlineData(EPartnerType.Reseller, "Desk 12-06")]
        [InlineData(EPartnerType.Customer, "Desk 12-05")]
        public void ResellerTakesTheSellerOfTheCashDeskItBooksAt(EPartnerType partnerType, string seller)
        {
            using (var s = new Gws370Fixture(partnerType, ""))
            {
                // the call's first permission names desk 05, the second domain's names desk 06
                s.Book(Gws370Fixture.Item("1", "NORTH", Serial, "4711"), Gws370Fixture.Item("2", "SOUTH", "2026-0-06-000102", "4712"));

                Assert.Equal(seller, s.Booked.Single(o => o.Order.Id.Contains("-12-")).Seller.TicketSellerName);
            }
        }

        /// <summary>
        /// Traces Serial through booking: it is sent and stored as ACSerial, and the rewrite is
        /// logged as original and new.
        /// </summary>
        [Fact]
        public void PermissionSerialNumbersAreRewrittenAndMappedBack()
        {
            using (var s = new Gws370Fixture())
            {
                var item = Gws370Fixture.Item("1", "NORTH", Serial, "4711");
                s.Book(item);
                Assert.Equal(ACSerial, s.Booked.Single().Order.EnumerateTickets().Single().PermissionSerialNumber);
                Assert.Equal(ACSerial, item.TicketItems[0].ACPermissionSerialNumber);
                Assert.Contains(s.Log.Lines, l => l.Contains("original='" + Serial + "' | new='" + ACSerial + "'"));

                // the contractor answers with its own serial number, the adapter with the local one
                s.Service.CancelTicketOrderItem("R-2", item);
                // The adapter rewrites the call item in place to the contractor's serial, but its
                // answer names the local serial again. The error text comes from the contractor
                // and so names ACSerial.
                var call = new BlockPermissionCallItem { PermissionSerialNumber = Serial };
                var blocked = Assert.Single(s.Service.BlockPermissions("R-3", new[] { call }));
                Assert.Equal(ACSerial, call.PermissionSerialNumber);
                Assert.Equal(Serial, blocked.PermissionSerialNumber);
                Assert.Contains(ACSerial + " is cancelled", blocked.ErrorInformation.ErrorMessage);
                Assert.Equal(Serial, Assert.Single(s.Service.UnblockPermissions("R-4", new[] { Serial })).PermissionSerialNumber);
            }
        }

        /// <summary>
        /// Desk 09 is not in the config, so lookup fails with the company and desk in the message
        /// and a "not found" log line.
        /// </summary>
        [Fact]
        public void MissingWebCashDeskIsNotFound()
        {
            using (var s = new Gws370Fixture(EPartnerType.Web, "09"))
            {
                var ex = Assert.Throws<Exception>(() => s.Service.UnblockPermissions("R-1", new[] { Serial }));
                Assert.StartsWith("WebCashDesk not found", ex.Message);
                Assert.Contains("WEB1-09", ex.Message);
                Assert.Contains(s.Log.Lines, l => l.Contains("ticketSellerId='09' | not found"));

                // Setting the control type to NAC does not avoid the desk lookup, because
                // CheckOnlineStatus also fails.
                s.Config.ACType = EControlType.NAC;
                ex = Assert.Throws<Exception>(() => s.Service.CheckOnlineStatus("R-2"));
                Assert.StartsWith("WebCashDesk not found", ex.Message);
            }
        }

        /// <summary>
        /// Both items share barcode "4711", so two permissions come back.
        /// </summary>
        [Fact]
        public void GetPermissionsDropsWhatItCannotTranslate()
        {
            using (var s = new Gws370Fixture())
            {
                s.Book(Gws370Fixture.Item("1", "NORTH", Serial, "4711"), Gws370Fixture.Item("2", "NORTH", "2026-0-05-000102", "4711"));
                Func<Permission[]> get = () => s.Service.GetPermissions("R", Gws370Fixture.Barcode("4711"), DateTime.MinValue, false, DateTime.MinValue, false, false);
                Assert.Equal(2, get().Length);

                // After order item "2" is removed from the local database, its permission can no
                // longer be mapped and is dropped, leaving only ACSerial.
                s.Session.Database.OrderItems.RemoveAll(o => o.Id == "2");
                Assert.Equal(ACSerial, get().Single().SerialNumber);

                // Once the catalog has no published tickets, nothing can be translated. The call
                // returns null and logs that the permission number is unknown.
                s.Session.Catalog.PublishedTickets.Clear();
                Assert.Null(get());
                Assert.Contains(s.Log.Lines, l => l.Contains("Error Permission number unknown"));
            }
        }
    }
}
