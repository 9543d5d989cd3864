using System;
using System.Collections.Generic;
using ContractorServer;
using GDta;
using GDta.GDeclaration;
using GDta.GDTAPersist;
using GWSDTAService;
using LorvaNor;
using TicketItem = GDta.GDTAPersist.TicketItem;
using TicketOrderItem = GDta.GDTAPersist.TicketOrderItem;

namespace CsTests
{
    /// <summary>
    /// The DTA service's side of a 370 call: the contractor stand-in on a free port, company WEB1's
    /// 370 config (desks 05 of domains 11 and 12, 06 and 07), a session of a partner at cash desk 05
    /// (or the one given) and a catalog whose published tickets are NORTH (domain 11), SOUTH (domain
    /// 12), PARKING (not controlled) and BROKEN (no consumer).
    /// </summary>
    internal sealed class Gws370Fixture : IDisposable
    {
        public readonly ContractorServiceServer Server = new ContractorServiceServer(0, "dta", "secret");
        public readonly List<OrderInformation> Booked = new List<OrderInformation>();
        public readonly Config370 Config;
        public readonly Session Session;
        public readonly Logger Log = new Logger();
        public readonly Flow Flow = new Flow();
        public readonly GWSDTAService370.ContractorService Service;

        public Gws370Fixture(EPartnerType partnerType = EPartnerType.Web, string cashDesk = "05")
        {
            Server.Booked += (order, confirmation) => Booked.Add(order);
            Server.Start();
            Config = new Config370 { CompanyCode = "WEB1", Url = Server.Url };
            // Each entry is split as "domain-desk": "12-06" gives ContractorId 12 and
            // TicketSellerId "06", and the seller name becomes "Desk 12-06". Tests identify the
            // chosen seller by that name.
            foreach (var desk in new[] { "11-05", "12-05", "12-06", "11-07" })
            {
                Config.WebCashDesks.Add(new WebCashDesk370
                {
                    CompanyCode = "WEB1",
                    ContractorId = int.Parse(desk.Substring(0, 2)),
                    TicketSellerId = desk.Substring(3),
                    TicketSellerName = "Desk " + desk,
                    PointOfSaleName = "Internet",
                    ClientID = "client-" + desk,
                    UserName = "dta",
                    Password = "secret"
                });
            }

            // The cash desk comes from the constructor, with "05" as the default. Tests pass "07",
            // "09" or "" to steer which configured desk, if any, matches.
            var partner = new GPartner { Type = partnerType };
            partner.Code.Value = "P1";
            partner.CompanyCode.Value = "WEB1";
            partner.CashDeskCompanyCode.Value = "WEB1";
            partner.CashDeskCode.Value = cashDesk;
            // PublishType Group is what makes the cash-desk check apply to Web partners. PARKING
            // gets no properties and is not marked controlled, while BROKEN has a null consumer.
            Session = new Session
            {
                Partner = partner,
                Catalog = new Catalog
                {
                    PublishType = EPublishType.Group,
                    PartnerCompanyCode = "WEB1",
                    ContractCompanyCode = "WEB1",
                    ContractCode = "C1",
                    PublishedTickets =
                    {
                        Ticket("NORTH", "11", "ADULT"),
                        Ticket("SOUTH", "12", "CHILD"),
                        Ticket("BROKEN", "11", null),
                        new PublishedTicket { Id = "PARKING" }
                    }
                },
                Database = new Database(),
                Logger = Log,
                Flow = Flow
            };
            // The proxy carries this one config, so Config changes made later by a test are seen
            // by the service.
            Service = new GWSDTAService370.ContractorService(Session, new ApplicationProxy { Configs = { Config } });
        }

        /// <summary>
        /// Makes a controlled ticket of validity category "1DAY" with the three 370 properties.
        /// Tests expect GetPermission to report this category.
        /// </summary>
        private static PublishedTicket Ticket(string id, string domain, string consumer)
        {
            return new PublishedTicket
            {
                Id = id,
                IsControlled = true,
                ValidityCategoryId = "1DAY",
                Properties =
                {
                    new PublishedProperty { Key = "370-Domain", Value = domain },
                    new PublishedProperty { Key = "370-Consumer", Value = consumer },
                    new PublishedProperty { Key = "370-Validity", Value = "DAY" }
                }
            };
        }

        /// <summary>An order item with one ticket item "T" + id, identified by a barcode (or none).</summary>
        public static TicketOrderItem Item(string id, string publishedTicket, string serialNumber, string barcode = null)
        {
            // Every item costs 10 and has exactly one ticket item.
            return new TicketOrderItem
            {
                Id = id,
                PublishedTicketId = publishedTicket,
                TicketPrice = 10m,
                TicketItems =
                {
                    new TicketItem
                    {
                        // The ticket item id is "T" plus the order item id, so Item("3", ...)
                        // yields "T3", the id that tests look up. Without a barcode,
                        // IsBookingWithoutIdentification is true and Identification is null.
                        Id = "T" + id,
                        PermissionSerialNumber = serialNumber,
                        IsBookingWithoutIdentification = barcode == null,
                        Identification = barcode == null ? null : new GDta.GDTAPersist.BarcodeIdentification { Identificator = barcode }
                    }
                }
            };
        }

        /// <summary>
        /// Each call uses the fixed order id "O-100", so every order booked through one fixture
        /// gets an id ending in "-O-100".
        /// </summary>
        public void Book(params TicketOrderItem[] orderItems)
        {
            Service.BookTicketOrderItems("R-1", "O-100", "S-1", orderItems);
        }

        /// <summary>
        /// Builds the contractor-side barcode type, as opposed to the persist-side identification
        /// that Item attaches when booking. It is used for block, unblock and GetPermissions
        /// lookups.
        /// </summary>
        public static LorvaNor.BarcodeIdentification Barcode(string code)
        {
            return new LorvaNor.BarcodeIdentification(code, BarcodeSymbologyEnum.Code128A);
        }

        public void Dispose()
        {
            Server.Dispose();
        }
    }
}
