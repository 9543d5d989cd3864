// Stand-in for the DTA service framework's session: the calling partner, its catalog, the database,
// the logger and the flow trace (the payloads exchanged with the booker and the vendor).
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using GDta;
using GDta.GDeclaration;
using GDta.GDTAPersist;

namespace GWSDTAService
{
    public partial class Session
    {
        public GPartner Partner { get; set; }
        public Catalog Catalog { get; set; }
        public Database Database { get; set; }
        public ILogger Logger { get; set; }
        public Flow Flow { get; set; }
    }

    /// <summary>The partner's catalog: how it is published, its contract and its published tickets.</summary>
    public partial class Catalog
    {
        public EPublishType PublishType { get; set; }
        public string PartnerCompanyCode { get; set; }
        public string ContractCompanyCode { get; set; }
        public string ContractCode { get; set; }
        public List<PublishedTicket> PublishedTickets { get; set; } = new List<PublishedTicket>();
    }

    /// <summary>Keeps each line in Lines.</summary>
    public partial class Logger : ILogger
    {
        public List<string> Lines { get; } = new List<string>();

        public void Trace(LogLevel level, string message)
        {
            lock (Lines)
            {
                Lines.Add($"{DateTime.Now:HH:mm:ss.fff} {level} {message}");
            }
        }

        public void Trace(LogLevel level, MessageBuilder message)
        {
            Trace(level, message.ToString());
        }
    }

    /// <summary>
    /// The flow trace: each payload sent to or received from the booker (the access-control
    /// contractor) or the vendor, as XML where it serializes, kept in Entries.
    /// </summary>
    public partial class Flow
    {
        public List<string> Entries { get; } = new List<string>();

        public void TraceToBookerFlow(string requestId, object payload)
        {
            Trace(requestId, "to booker", payload);
        }

        public void TraceToBookerFlow(string requestId, string key, object payload)
        {
            Trace(requestId, "to booker " + key, payload);
        }

        public void TraceFromBookerFlow(string requestId, object payload)
        {
            Trace(requestId, "from booker", payload);
        }

        public void TraceFromBookerFlow(string requestId, string key, object payload)
        {
            Trace(requestId, "from booker " + key, payload);
        }

        public void TraceToVendorFlow(string requestId, string payload)
        {
            Trace(requestId, "to vendor", payload);
        }

        private void Trace(string requestId, string direction, object payload)
        {
            lock (Entries)
            {
                Entries.Add($"{DateTime.Now:HH:mm:ss.fff} [{requestId}] {direction}: {Serialize(payload)}");
            }
        }

        private static string Serialize(object payload)
        {
            if (payload == null || payload is string)
            {
                return (string)payload ?? "(null)";
            }

            try
            {
                var writer = new StringWriter();
                new XmlSerializer(payload.GetType()).Serialize(writer, payload);
                return writer.ToString();
            }
            catch (InvalidOperationException)
            {
                return payload.ToString();
            }
        }
    }
}
