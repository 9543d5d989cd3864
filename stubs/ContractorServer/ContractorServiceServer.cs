// Stand-in for the contractor web service: a SOAP 1.1 (document/literal, wrapped) server on
// 127.0.0.1 that answers the operations of LorvaNor.ContractorService. Bodies are read and
// written with XmlSerializer over the LorvaNor types, as SoapHttpClientProtocol writes and reads
// them; the bookings themselves are kept by ContractorServiceServer.Operations.cs.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;
using LorvaNor;

namespace ContractorServer
{
    public partial class ContractorServiceServer : IDisposable
    {
        // The service's own XML namespace, the one its SOAP header type is declared in.
        public static readonly string ServiceNamespace =
            ((XmlRootAttribute)System.Attribute.GetCustomAttribute(typeof(AuthenticationHeader), typeof(XmlRootAttribute))).Namespace;
        private const string SoapNamespace = "http://schemas.xmlsoap.org/soap/envelope/";

        private sealed class Operation
        {
            public XmlSerializer Request;
            public XmlSerializer Response;
            public Func<object[], object> Handler;
        }

        private readonly Dictionary<string, Operation> operations = new Dictionary<string, Operation>();
        private readonly string user;
        private readonly string password;
        private HttpListener listener;

        /// <summary>A port of 0 takes a free loopback port.</summary>
        public ContractorServiceServer(int port, string user, string password)
        {
            Port = port == 0 ? FreePort() : port;
            this.user = user ?? string.Empty;
            this.password = password ?? string.Empty;
            DeclareOperations();
        }

        public int Port { get; private set; }

        public string Url
        {
            get { return string.Format("http://127.0.0.1:{0}/contractorservice", Port); }
        }

        public void Start()
        {
            listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", Port));
            listener.Start();
            new Thread(Listen) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            if (listener != null)
            {
                listener.Close();
                listener = null;
            }
        }

        public void Dispose()
        {
            Stop();
        }

        private static int FreePort()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        private void Declare(string name, Func<object[], object> handler, Type result, params XmlReflectionMember[] parameters)
        {
            XmlReflectionImporter importer = new XmlReflectionImporter(ServiceNamespace);
            XmlMembersMapping request = importer.ImportMembersMapping(name, ServiceNamespace, parameters, true);
            XmlMembersMapping response = importer.ImportMembersMapping(name + "Response", ServiceNamespace,
                new[] { Parameter(name + "Result", result) }, true);
            XmlSerializer[] serializers = XmlSerializer.FromMappings(new XmlMapping[] { request, response });
            operations[name] = new Operation { Request = serializers[0], Response = serializers[1], Handler = handler };
        }

        private static XmlReflectionMember Parameter(string name, Type type, bool ignored = false)
        {
            return new XmlReflectionMember
            {
                MemberName = name,
                MemberType = type,
                XmlAttributes = new XmlAttributes { XmlIgnore = ignored }
            };
        }

        private void DeclareOperations()
        {
            Declare("GetVersion", p => GetVersion(), typeof(string));
            Declare("BookOrders", p => BookOrders((OrderInformation[])p[0]), typeof(OrderConfirmation[]),
                Parameter("orderInformations", typeof(OrderInformation[])));
            Declare("CancelTicketItems", p => CancelTicketItems((TicketItemIdentifier[])p[0]), typeof(CancelationError[]),
                Parameter("ticketItemIdentifiers", typeof(TicketItemIdentifier[])));
            Declare("BlockIdentifications", p => BlockIdentifications((BlockIdentificationCallItem[])p[0]), typeof(IdentificationError[]),
                Parameter("blockIdentificationCallItems", typeof(BlockIdentificationCallItem[])));
            Declare("UnblockIdentifications", p => UnblockIdentifications((Identification[])p[0]), typeof(IdentificationError[]),
                Parameter("identifications", typeof(Identification[])));
            Declare("BlockPermissions", p => BlockPermissions((BlockPermissionCallItem[])p[0]), typeof(PermissionError[]),
                Parameter("blockPermissionCallItems", typeof(BlockPermissionCallItem[])));
            Declare("UnblockPermissions", p => UnblockPermissions((string[])p[0]), typeof(PermissionError[]),
                Parameter("permissionSerialNumbers", typeof(string[])));
            Declare("CheckOnlineStatus", p => CheckOnlineStatus(), typeof(AccessLocationItem[]));
            Declare("CheckOrderConsumptionStatus", p => CheckOrderConsumptionStatus((ConsumptionIdentifier[])p[0]), typeof(ConsumptionItem[]),
                Parameter("consumptionIdentifiers", typeof(ConsumptionIdentifier[])));
            Declare("GetPermission", p => GetPermission((string)p[0]), typeof(Permission),
                Parameter("permissionSerialNumber", typeof(string)));
            Declare("GetPermissions",
                p => GetPermissions((Identification)p[0], (DateTime)p[1], (bool)p[2], (DateTime)p[3], (bool)p[4], (bool)p[5]),
                typeof(Permission[]),
                Parameter("identification", typeof(Identification)),
                Parameter("startDate", typeof(DateTime)),
                Parameter("startDateSpecified", typeof(bool), true),
                Parameter("endDate", typeof(DateTime)),
                Parameter("endDateSpecified", typeof(bool), true),
                Parameter("onlyValidOnes", typeof(bool)));
        }

        private void Listen()
        {
            HttpListener current = listener;
            while (current != null && current.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = current.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                try
                {
                    Answer(context);
                }
                catch (Exception)
                {
                    // the client went away; the next request is served as usual
                }
            }
        }

        private void Answer(HttpListenerContext context)
        {
            string fault = null;
            string faultCode = "soap:Client";
            Operation operation = null;
            object result = null;
            try
            {
                XmlDocument envelope = new XmlDocument();
                envelope.Load(context.Request.InputStream);
                XmlNamespaceManager ns = new XmlNamespaceManager(envelope.NameTable);
                ns.AddNamespace("soap", SoapNamespace);
                XmlElement body = envelope.SelectSingleNode("/soap:Envelope/soap:Body/*", ns) as XmlElement;
                if (body == null || body.NamespaceURI != ServiceNamespace || !operations.TryGetValue(body.LocalName, out operation))
                {
                    fault = "Unknown operation.";
                }
                else if (!IsAuthenticated(envelope.SelectSingleNode("/soap:Envelope/soap:Header", ns) as XmlElement))
                {
                    fault = "Authentication failed: unknown user or wrong password.";
                }
                else
                {
                    // Read from the body's own text, which declares xsi where it is used: Mono's
                    // serializer misses an unprefixed xsi:type whose xsi is declared on the envelope.
                    object[] parameters = (object[])operation.Request.Deserialize(XmlReader.Create(new StringReader(body.OuterXml)));
                    lock (this)
                    {
                        result = operation.Handler(parameters);
                    }
                }
            }
            catch (Exception ex)
            {
                fault = ex.InnerException != null ? ex.Message + " " + ex.InnerException.Message : ex.Message;
                faultCode = "soap:Server";
            }

            MemoryStream buffer = new MemoryStream();
            using (XmlWriter writer = XmlWriter.Create(buffer, new XmlWriterSettings { Encoding = new UTF8Encoding(false) }))
            {
                writer.WriteStartElement("soap", "Envelope", SoapNamespace);
                writer.WriteStartElement("soap", "Body", SoapNamespace);
                if (fault != null)
                {
                    writer.WriteStartElement("soap", "Fault", SoapNamespace);
                    writer.WriteElementString("faultcode", faultCode);
                    writer.WriteElementString("faultstring", fault);
                    writer.WriteEndElement();
                }
                else
                {
                    operation.Response.Serialize(writer, new object[] { result });
                }
                writer.WriteEndElement();
                writer.WriteEndElement();
            }
            context.Response.StatusCode = fault != null ? 500 : 200;
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = buffer.Length;
            context.Response.OutputStream.Write(buffer.GetBuffer(), 0, (int)buffer.Length);
            context.Response.Close();
        }

        /// <summary>The AuthenticationHeader must carry the user and password the server was started with.</summary>
        private bool IsAuthenticated(XmlElement header)
        {
            if (header == null)
            {
                return false;
            }
            foreach (XmlNode node in header.ChildNodes)
            {
                XmlElement authentication = node as XmlElement;
                if (authentication != null && authentication.LocalName == "AuthenticationHeader")
                {
                    return ChildText(authentication, "UserName") == user && ChildText(authentication, "Password") == password;
                }
            }
            return false;
        }

        private static string ChildText(XmlElement parent, string localName)
        {
            foreach (XmlNode node in parent.ChildNodes)
            {
                if (node is XmlElement && node.LocalName == localName)
                {
                    return node.InnerText;
                }
            }
            return null;
        }
    }
}
