/*
 * Tests the HS2 and NAC application components' Start checks and the NAC contractor adapter. The
 * HS2 tests run Start against a database of three partners, two of them in company HS2CO, and read
 * back the per-partner serial-number counters and the log. The NAC tests check when Start logs,
 * and that the NAC adapter confirms bookings locally but answers the block and unblock calls with
 * one "Not supported" error per item.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GDta;
using GDta.GDeclaration;
using GDta.GDTAPersist;
using GWSDTAService;
using LorvaNor;
using Xunit;
using ConsumptionIdentifier = GDta.GDTAPersist.ConsumptionIdentifier;
using TicketOrderItem = GDta.GDTAPersist.TicketOrderItem;

namespace CsTests
{
    /// <summary>The HS2 and NAC application components and the NAC adapter.</summary>
    public class Hs2NacTests
    {
        /// <summary>
        /// Each entry is "company-desk"; both company codes take the part before the dash, and the
        /// cash desk takes the part after it.
        /// </summary>
        private static Database DatabaseWithPartners()
        {
            var db = new Database();
            foreach (var partner in new[] { "HS2CO-01", "HS2CO-02", "OTHER-03" })
            {
                var p = new GPartner();
                p.CompanyCode.Value = p.CashDeskCompanyCode.Value = partner.Split('-')[0];
                p.CashDeskCode.Value = partner.Split('-')[1];
                db.Partners.Add(p);
            }
            return db;
        }

        [Fact]
        public void Hs2Start_ChecksTheConfigAndCreatesEachPartnersCounter()
        {
            var db = DatabaseWithPartners();
            // This counter exists before Start with value 5, so the test can show that Start
            // leaves existing counters untouched.
            db.AddNewCounter(new GCounter("HS2-SerialNumber-HS2CO-02", 5), true);
            var log = new Logger();

            // GetInstance returns the component that Start runs on, which both HS2 tests use.
            GWSDTAServiceHS2.ApplicationComponent.GetInstance().Start(
                new Config[] { new ConfigHS2 { CompanyCode = "HS2CO", PortNumber = 4100, HostName = "gate", IssuerId = 7, ReceiverId = 8 } }, db, log);

            // Counter names join company and desk. Only HS2CO's two partners get one: desk 01
            // starts at 0, desk 02 keeps 5, and OTHER gets none.
            Assert.Equal(0, db.RetrieveCounter("HS2-SerialNumber-HS2CO-01").CValue);
            Assert.Equal(5, db.RetrieveCounter("HS2-SerialNumber-HS2CO-02").CValue);
            Assert.Null(db.RetrieveCounter("HS2-SerialNumber-OTHER-03"));
            // A valid config produces exactly one log line, the INFO initialization message.
            Assert.EndsWith("INFO Application_Start: [HS2] System initialized", Assert.Single(log.Lines));
        }

        [Fact]
        public void Hs2Start_LogsEachInvalidFieldAndStillCreatesTheCounters()
        {
            var db = DatabaseWithPartners();
            var log = new Logger();

            // The Config370 shares the company code but is expected to add no log lines. Only the
            // empty ConfigHS2 is checked.
            GWSDTAServiceHS2.ApplicationComponent.GetInstance().Start(
                new Config[] { new Config370 { CompanyCode = "HS2CO" }, new ConfigHS2 { CompanyCode = "HS2CO" } }, db, log);

            // Every log line must contain the Invalid marker, since index [1] throws otherwise.
            // The word after the marker names the field, so the lines must report exactly these
            // four fields, in this order.
            Assert.Equal(
                new[] { "PortNumber", "HostName", "IssuerId", "ReceiverId" },
                log.Lines.Select(l => l.Split(new[] { "ERROR Application_Start: [HS2] Invalid " }, StringSplitOptions.None)[1].Split(' ')[0]));
            // Invalid fields are logged, and the counters are still created for both HS2CO
            // partners.
            Assert.NotNull(db.RetrieveCounter("HS2-SerialNumber-HS2CO-01"));
            Assert.NotNull(db.RetrieveCounter("HS2-SerialNumber-HS2CO-02"));
        }

        [Fact]
        public void NacStart_LogsOnlyWithANacConfig()
        {
            var log = new Logger();
            var nac = GWSDTAServiceNAC.ApplicationComponent.GetInstance();

            nac.Start(new Config[] { new ConfigHS2 { CompanyCode = "HS2CO" } }, new Database(), log);
            Assert.Empty(log.Lines);
            // The same instance and log are reused, so Single shows that the earlier HS2-only
            // Start logged nothing and this NAC config logged once.
            nac.Start(new[] { new Config { ACType = EControlType.NAC, CompanyCode = "NACCO" } }, new Database(), log);
            Assert.EndsWith("NormalWithProperties Application_Start: [NAC] System initialized", Assert.Single(log.Lines));
        }

        /// <summary>
        /// Builds a NAC adapter for a partner of company NACCO, with an empty catalog and a proxy
        /// holding no config.
        /// </summary>
        private static GWSDTAServiceNAC.ContractorService NacService(Logger log)
        {
            var partner = new GPartner();
            partner.CompanyCode.Value = "NACCO";
            var session = new Session { Partner = partner, Catalog = new Catalog(), Database = new Database(), Logger = log, Flow = new Flow() };
            return new GWSDTAServiceNAC.ContractorService(session, new ApplicationProxy());
        }

        [Fact]
        public void NacContractorService_ConfirmsBookingsAndReportsTicketsValid()
        {
            var log = new Logger();
            var service = NacService(log);
            var item = new TicketOrderItem { Id = "1", TicketItems = { new GDta.GDTAPersist.TicketItem { Id = "T1" } } };

            service.BookTicketOrderItems("R-1", "O-1", "S-1", new[] { item });
            Assert.True(item.TicketItems[0].Confirmation.SuccessfulFlag);
            Assert.Empty(service.CancelTicketOrderItem("R-2", item));
            // The one reported access location takes the partner's company code as its id.
            var location = service.CheckOnlineStatus("R-3").Single();
            Assert.Equal("NACCO", location.AccessLocationId);
            Assert.True(location.IsOnline);
            // The status echoes the reservation id it was given and reports the ticket
            // CurrentlyValid.
            var consumption = service.CheckIdentifiersConsumptionStatus("R-4",
                new List<ConsumptionIdentifier> { new ConsumptionIdentifier { TicketItemId = "T1", ReservationId = "RES-1" } }).Single();
            Assert.Equal("RES-1", consumption.ReservationId);
            Assert.Equal(PermissionStatusEnum.CurrentlyValid, consumption.Status);
            // Both permission lookups return null. Across all these calls, the test expects
            // exactly two detailed "Not supported" log lines.
            Assert.Null(service.GetPermission("R-5", "1-2-03-4"));
            Assert.Null(service.GetPermissions("R-6", null, DateTime.MinValue, false, DateTime.MinValue, false, true));
            Assert.Equal(2, log.Lines.Count(l => l.Contains("Detailed Not supported by the contractor")));
        }

        [Fact]
        public void NacContractorService_AnswersOneNotSupportedErrorPerItem()
        {
            var service = NacService(new Logger());
            var a = new LorvaNor.BarcodeIdentification("A", BarcodeSymbologyEnum.Code128A);
            var b = new LorvaNor.BarcodeIdentification("B", BarcodeSymbologyEnum.Code128A);

            // Each input item gets its own error, in input order, carrying back the identification
            // it was given.
            var blocked = service.BlockIdentifications("R-1", new[] { new BlockIdentificationCallItem { Identification = a }, new BlockIdentificationCallItem { Identification = b } });
            Assert.Equal(new Identification[] { a, b }, blocked.Select(e => e.Identification));
            Assert.Equal(new Identification[] { b }, service.UnblockIdentifications("R-2", new Identification[] { b }).Select(e => e.Identification));
            // Serial-number errors are collected from blocking and unblocking into one list, in
            // call order. Every error in both lists must carry the same "Not supported" message.
            var permissions = service.BlockPermissions("R-3", new[] { new BlockPermissionCallItem { PermissionSerialNumber = "P1" }, new BlockPermissionCallItem { PermissionSerialNumber = "P2" } })
                .Concat(service.UnblockPermissions("R-4", new[] { "P3" })).ToList();
            Assert.Equal(new[] { "P1", "P2", "P3" }, permissions.Select(e => e.PermissionSerialNumber));
            Assert.All(permissions.Select(e => e.ErrorInformation).Concat(blocked.Select(e => e.ErrorInformation)),
                e => Assert.Equal("Not supported by the contractor", e.ErrorMessage));
        }
    }
}
