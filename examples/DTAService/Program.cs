// Plays the DTA service: reads the configs, the database's content and the call's arguments from an
// input file, starts the HS2 and NAC application components with them, then calls the operations
// named on the command line on the 370 or the NAC ContractorService, and prints what comes back.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using System.Xml.Serialization;
using ContractorServer;
using GDta;
using GDta.GDeclaration;
using GDta.GDTAPersist;
using GWSDTAService;
using LorvaNor;
using ConsumptionIdentifier = GDta.GDTAPersist.ConsumptionIdentifier;
using TicketItem = GDta.GDTAPersist.TicketItem;
using TicketOrderItem = GDta.GDTAPersist.TicketOrderItem;

namespace DTAService
{
    public static class Program
    {
        /// <summary>
        /// Printed on standard error for any bad argument list; Main then returns 2.
        /// </summary>
        private const string Usage =
            "usage: DTAService <input.xml> [--url <contractor service url>] [370|nac <operation>...]\n" +
            "operations: book cancel block-identifications unblock-identifications block-permissions\n" +
            "            unblock-permissions online consumption permission permissions";

        public static int Main(string[] args)
        {
            // Works on a copy so that the --url pair can be removed, leaving the input file, the
            // part and the operations at index 0, index 1 and index 2 onward. For the arguments
            // in.xml --url U 370 book, rest becomes in.xml 370 book.
            List<string> rest = args.ToList();
            string url = null;
            int at = rest.IndexOf("--url");
            // A trailing --url with no value stays in rest, where it fails the part check at index
            // 1 or later runs as an unknown operation.
            if (at >= 0 && at + 1 < rest.Count)
            {
                url = rest[at + 1];
                rest.RemoveRange(at, 2);
            }
            // Only the input file is required; with it alone, the components start and the
            // counters and log print, but no operation runs.
            if (rest.Count == 0 || !File.Exists(rest[0]) || (rest.Count > 1 && rest[1] != "370" && rest[1] != "nac"))
            {
                Console.Error.WriteLine(Usage);
                return 2;
            }

            // Configs, partners and stored order items all come from direct children of the root
            // element.
            XElement input = XDocument.Load(rest[0]).Root;
            List<Config> configs = ReadConfigs(input);
            Database db = new Database();
            db.Partners.AddRange(input.Elements("Partner").Select(ReadPartner));
            foreach (XElement orderItem in input.Elements("OrderItem"))
            {
                // Stored items go into the database before either component starts.
                db.SaveOrderItem(ReadOrderItem(orderItem));
            }
            Logger log = new Logger();

            // application start
            GWSDTAServiceHS2.ApplicationComponent.GetInstance().Start(configs, db, log);
            // Both components start on the same configs, database and logger objects before any
            // operation runs.
            GWSDTAServiceNAC.ApplicationComponent.GetInstance().Start(configs, db, log);
            foreach (GPartner partner in db.Partners)
            {
                // Builds one counter key per partner from its cash desk company code and cash desk
                // code; for codes X and 1 it looks up HS2-SerialNumber-X-1, and nothing prints
                // when that counter is missing.
                GCounter counter = db.RetrieveCounter("HS2-SerialNumber-" + partner.CashDeskCompanyCode.Value + "-" + partner.CashDeskCode.Value);
                if (counter != null)
                {
                    Console.WriteLine("counter {0} = {1}", counter.Key, counter.CValue);
                }
            }

            int failures = 0;
            // Operations start at index 2; with only a part given, nothing is called and failures
            // stays 0.
            if (rest.Count > 2)
            {
                ContractorServiceServer server = null;
                // A local ContractorServiceServer starts only for part 370 without --url, and its
                // Url then becomes the url for the configs.
                if (url == null && rest[1] == "370")
                {
                    // the contractor stand-in, with the credentials of the first web cash desk
                    WebCashDesk370 desk = configs.OfType<Config370>().SelectMany(c => c.WebCashDesks).FirstOrDefault();
                    server = new ContractorServiceServer(0, desk?.UserName, desk?.Password);
                    server.Start();
                    url = server.Url;
                    Console.WriteLine("contractor stand-in at " + url);
                }
                // Only configs without their own Url get this one; for nac without --url the url
                // is still null, so they get null.
                foreach (Config config in configs.Where(c => string.IsNullOrEmpty(c.Url)))
                {
                    config.Url = url;
                }

                // A using statement accepts a null resource, so nothing is disposed for nac or
                // with --url; a started server is disposed after every operation has run.
                using (server)
                {
                    // Run reads attributes from both Call and Catalog without a null check, so the
                    // input must contain both elements.
                    failures = Run(rest[1], rest.Skip(2), input.Element("Call"), input.Element("Catalog"), configs, db, log);
                }
            }

            Console.WriteLine("log:");
            log.Lines.ForEach(line => Console.WriteLine("  " + line));
            // Exit code 0 when every operation succeeded and 1 otherwise; usage errors returned 2
            // earlier.
            return failures == 0 ? 0 : 1;
        }

        private static int Run(string part, IEnumerable<string> operations, XElement call, XElement catalog,
            List<Config> configs, Database db, Logger log)
        {
            // One Session serves every operation, so they all share the same database, logger and
            // catalog. The partner is the first whose Code matches the call's Partner attribute,
            // or null when none does.
            Session session = new Session
            {
                Partner = db.Partners.FirstOrDefault(p => p.Code.Value == (string)call.Attribute("Partner")),
                Catalog = new Catalog
                {
                    PublishType = Enum<EPublishType>(catalog.Attribute("PublishType")),
                    PartnerCompanyCode = (string)catalog.Attribute("PartnerCompanyCode"),
                    ContractCompanyCode = (string)catalog.Attribute("ContractCompanyCode"),
                    ContractCode = (string)catalog.Attribute("ContractCode"),
                    PublishedTickets = catalog.Elements("PublishedTicket").Select(ReadPublishedTicket).ToList()
                },
                Database = db,
                Logger = log,
                Flow = new Flow()
            };
            ApplicationProxy appProxy = new ApplicationProxy { Configs = configs };
            // Part 370 picks the 370 contractor service and anything else the NAC one; Main has
            // already limited part to these two values.
            GWSDTAService.ContractorService service = part == "370"
                ? (GWSDTAService.ContractorService)new GWSDTAService370.ContractorService(session, appProxy)
                : new GWSDTAServiceNAC.ContractorService(session, appProxy);

            // Without a RequestId attribute, every operation sends request-1.
            string requestId = (string)call.Attribute("RequestId") ?? "request-1";
            string permission = (string)call.Attribute("Permission");
            // The call's own order items, read like the stored ones, feed book and consumption;
            // they are not saved to the database here.
            List<TicketOrderItem> orderItems = call.Elements("OrderItem").Select(ReadOrderItem).ToList();
            int failures = 0;
            foreach (string operation in operations)
            {
                Console.WriteLine("== {0} {1}", part, operation);
                try
                {
                    object result;
                    switch (operation)
                    {
                        case "book":
                            // BookTicketOrderItems returns nothing here, so its outcome shows only
                            // in the confirmations printed after the loop.
                            service.BookTicketOrderItems(requestId, (string)call.Attribute("OrderId"), (string)call.Attribute("SellerId"), orderItems);
                            result = null;
                            break;
                        case "cancel":
                            // Single throws unless exactly one stored ticket order item has the
                            // Cancel id; the exception is caught below and counted as a failure.
                            result = service.CancelTicketOrderItem(requestId, db.OrderItems.OfType<TicketOrderItem>()
                                .Single(o => o.Id == (string)call.Attribute("Cancel")));
                            break;
                        case "block-identifications":
                            // Block and unblock build their identification from the call's own
                            // attributes, not from any order item.
                            result = service.BlockIdentifications(requestId, new[] { new BlockIdentificationCallItem { Identification = ReadIdentification(call) } });
                            break;
                        case "unblock-identifications":
                            result = service.UnblockIdentifications(requestId, new[] { ReadIdentification(call) });
                            break;
                        case "block-permissions":
                            result = service.BlockPermissions(requestId, new[] { new BlockPermissionCallItem { PermissionSerialNumber = permission } });
                            break;
                        case "unblock-permissions":
                            result = service.UnblockPermissions(requestId, new[] { permission });
                            break;
                        case "online":
                            result = service.CheckOnlineStatus(requestId);
                            break;
                        case "consumption":
                            // Each ticket item of the call's order items becomes one identifier;
                            // two order items with two tickets each send four identifiers.
                            result = service.CheckIdentifiersConsumptionStatus(requestId, orderItems
                                .SelectMany(o => o.TicketItems)
                                .Select(t => new ConsumptionIdentifier
                                {
                                    TicketItemId = t.Id,
                                    ReservationId = t.ReservationNumber,
                                    ACReservationId = t.ACReservationNumber,
                                    PermissionSerialNumber = t.PermissionSerialNumber
                                }).ToList());
                            break;
                        case "permission":
                            result = service.GetPermission(requestId, permission);
                            break;
                        case "permissions":
                            // OnlyValidOnes is false when the attribute is absent.
                            result = service.GetPermissions(requestId, ReadIdentification(call),
                                DateTime.MinValue, false, DateTime.MinValue, false, (bool?)call.Attribute("OnlyValidOnes") ?? false);
                            break;
                        default:
                            Console.WriteLine("unknown operation");
                            failures++;
                            // continue skips Print, so an unknown name counts one failure and the
                            // loop goes on with the next operation.
                            continue;
                    }
                    Print(result);
                }
                catch (Exception ex)
                {
                    // An exception ends only the current operation; the remaining ones still run
                    // and each failure adds one.
                    Console.WriteLine("error: " + ex.Message);
                    failures++;
                }
            }

            Console.WriteLine("confirmations:");
            // Read after all operations from the stored ticket order items, so it shows the
            // confirmation each stored ticket holds at the end.
            foreach (TicketItem ticketItem in db.OrderItems.OfType<TicketOrderItem>().SelectMany(o => o.TicketItems))
            {
                ErrorInformation confirmation = ticketItem.Confirmation;
                // A null confirmation reads as not confirmed, and otherwise SuccessfulFlag picks
                // ok or rejected with the message; the reservation and access-control permission
                // parts appear only when non-empty.
                Console.WriteLine("  {0}: {1}{2}{3}", ticketItem.Id,
                    confirmation == null ? "not confirmed" : confirmation.SuccessfulFlag ? "ok" : "rejected: " + confirmation.ErrorMessage,
                    string.IsNullOrEmpty(ticketItem.ACReservationNumber) ? "" : ", reservation " + ticketItem.ACReservationNumber,
                    string.IsNullOrEmpty(ticketItem.ACPermissionSerialNumber) ? "" : ", access-control permission " + ticketItem.ACPermissionSerialNumber);
            }
            return failures;
        }

        private static void Print(object result)
        {
            // A null result, as after book, prints none, and an empty array prints empty instead
            // of an empty XML element.
            if (result == null || (result as Array)?.Length == 0)
            {
                Console.WriteLine(result == null ? "result: none" : "result: empty");
                return;
            }
            StringWriter text = new StringWriter();
            // The serializer is built from the runtime type, since result is only known as object.
            new XmlSerializer(result.GetType()).Serialize(text, result);
            // printed without the namespaces, for reading
            XElement xml = XElement.Parse(text.ToString());
            // Each element's name loses its namespace and namespace declarations are dropped; an
            // xsi:type attribute, for example, becomes a plain type attribute.
            foreach (XElement element in xml.DescendantsAndSelf())
            {
                element.Name = element.Name.LocalName;
                // ToList builds the new attributes before ReplaceAttributes removes the old ones
                // they are read from.
                element.ReplaceAttributes(element.Attributes().Where(a => !a.IsNamespaceDeclaration)
                    .Select(a => new XAttribute(a.Name.LocalName, a.Value)).ToList());
            }
            Console.WriteLine("result:");
            Console.WriteLine(xml);
        }

        private static List<Config> ReadConfigs(XElement input)
        {
            List<Config> configs = new List<Config>();
            // The element name picks the config kind; any other child, such as Partner or Call,
            // falls through the switch and is skipped.
            foreach (XElement element in input.Elements())
            {
                string companyCode = (string)element.Attribute("CompanyCode");
                switch (element.Name.LocalName)
                {
                    case "Config370":
                        configs.Add(new Config370
                        {
                            CompanyCode = companyCode,
                            Url = (string)element.Attribute("Url"),
                            WebCashDesks = element.Elements("WebCashDesk").Select(desk => new WebCashDesk370
                            {
                                CompanyCode = (string)desk.Attribute("CompanyCode") ?? companyCode,
                                ContractorId = (int)desk.Attribute("ContractorId"),
                                TicketSellerId = (string)desk.Attribute("TicketSellerId"),
                                TicketSellerName = (string)desk.Attribute("TicketSellerName"),
                                PointOfSaleName = (string)desk.Attribute("PointOfSaleName"),
                                ClientID = (string)desk.Attribute("ClientID"),
                                UserName = (string)desk.Attribute("UserName"),
                                Password = (string)desk.Attribute("Password")
                            }).ToList()
                        });
                        break;
                    case "ConfigHS2":
                        configs.Add(new ConfigHS2
                        {
                            CompanyCode = companyCode,
                            PortNumber = (int?)element.Attribute("PortNumber") ?? 0,
                            HostName = (string)element.Attribute("HostName"),
                            IssuerId = (int?)element.Attribute("IssuerId") ?? 0,
                            ReceiverId = (int?)element.Attribute("ReceiverId") ?? 0
                        });
                        break;
                    case "ConfigNAC":
                        // A NAC config gets only its control type and company code; its Url is
                        // filled in Main when operations run.
                        configs.Add(new Config { ACType = EControlType.NAC, CompanyCode = companyCode });
                        break;
                }
            }
            return configs;
        }

        private static GPartner ReadPartner(XElement element)
        {
            // A missing Type gives the enum's default through Enum<T>.
            GPartner partner = new GPartner { Type = Enum<EPartnerType>(element.Attribute("Type")) };
            // Missing attributes become empty strings, never null, so counter keys and partner
            // matching compare against empty text.
            partner.Code.Value = (string)element.Attribute("Code") ?? "";
            partner.CompanyCode.Value = (string)element.Attribute("CompanyCode") ?? "";
            partner.Label.Value = (string)element.Attribute("Label") ?? "";
            partner.CashDeskCompanyCode.Value = (string)element.Attribute("CashDeskCompanyCode") ?? "";
            partner.CashDeskCode.Value = (string)element.Attribute("CashDeskCode") ?? "";
            return partner;
        }

        private static PublishedTicket ReadPublishedTicket(XElement element)
        {
            // IsControlled defaults to false, and each Property child becomes one key and value
            // pair in document order.
            return new PublishedTicket
            {
                Id = (string)element.Attribute("Id"),
                IsControlled = (bool?)element.Attribute("IsControlled") ?? false,
                ValidityCategoryId = (string)element.Attribute("ValidityCategoryId"),
                Properties = element.Elements("Property")
                    .Select(p => new PublishedProperty { Key = (string)p.Attribute("Key"), Value = (string)p.Attribute("Value") })
                    .ToList()
            };
        }

        private static TicketOrderItem ReadOrderItem(XElement element)
        {
            // Read as nullable so that ValidFromSpecified can tell an absent date from one equal
            // to DateTime.MinValue.
            DateTime? validFrom = (DateTime?)element.Attribute("ValidFrom");
            return new TicketOrderItem
            {
                Id = (string)element.Attribute("Id"),
                PublishedTicketId = (string)element.Attribute("PublishedTicket"),
                TicketPrice = (decimal?)element.Attribute("TicketPrice") ?? 0m,
                OrderType = OrderTypeCode.Ticket,
                ValidFrom = validFrom ?? DateTime.MinValue,
                ValidFromSpecified = validFrom.HasValue,
                IsDepotTicket = (bool?)element.Attribute("IsDepotTicket") ?? false,
                TicketItems = element.Elements("TicketItem").Select(t => new TicketItem
                {
                    Id = (string)t.Attribute("Id"),
                    PermissionSerialNumber = (string)t.Attribute("PermissionSerialNumber"),
                    ACPermissionSerialNumber = (string)t.Attribute("ACPermissionSerialNumber"),
                    ReservationNumber = (string)t.Attribute("ReservationNumber"),
                    ACReservationNumber = (string)t.Attribute("ACReservationNumber"),
                    IsBookingWithoutIdentification = (bool?)t.Attribute("WithoutIdentification") ?? false,
                    Identification = t.Attribute("Barcode") != null
                        ? new GDta.GDTAPersist.BarcodeIdentification { Identificator = (string)t.Attribute("Barcode") }
                        : t.Attribute("ChipId") != null
                            ? new GDta.GDTAPersist.DataCarrierDescriptor
                            {
                                ChipId = (int)t.Attribute("ChipId"),
                                SerialNumber = (int)t.Attribute("SerialNumber"),
                                LuhnNumber = (short)(int)t.Attribute("LuhnNumber")
                            }
                            : (AbstractIdentification)null
                }).ToList()
            };
        }

        /// <summary>The call's identification as the 370 adapter sends it: a Code128A barcode or a data carrier.</summary>
        private static Identification ReadIdentification(XElement call)
        {
            // A call without Barcode must carry ChipId, SerialNumber and LuhnNumber, or the int
            // casts throw and Run counts the operation as failed.
            if (call.Attribute("Barcode") != null)
            {
                return new LorvaNor.BarcodeIdentification((string)call.Attribute("Barcode"), BarcodeSymbologyEnum.Code128A);
            }
            return new LorvaNor.DataCarrierDescriptor((int)call.Attribute("ChipId"), (int)call.Attribute("SerialNumber"),
                (short)(int)call.Attribute("LuhnNumber"));
        }

        private static T Enum<T>(XAttribute attribute) where T : struct
        {
            // Parsing ignores case, so a value written as abc or ABC maps to the same member. An
            // unknown name throws, while a missing attribute gives default(T), the member with
            // value 0.
            return attribute == null ? default(T) : (T)System.Enum.Parse(typeof(T), attribute.Value, true);
        }
    }
}
