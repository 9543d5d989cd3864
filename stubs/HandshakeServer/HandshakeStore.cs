// Stand-in for the access-control server's handshake interface (data side): keeps the whitelist and
// blacklist records and the TS properties that TSData requests send, and answers their inquiries with an
// HSHData document (Header, Inquiry answers, Error entries). Written with System.Xml only.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;

namespace HandshakeServer
{
    internal sealed class HandshakeStore
    {
        private const int InvalidXmlRecord = 10004, InvalidCoding = 20009, InvalidBlockingType = 20010,
            InvalidBlockingReason = 20011, UnknownTicket = 20017, NonExistingProperty = 30000, AlreadyExistingProperty = 30001;

        private readonly object _lock = new object();
        private readonly Dictionary<string, XmlElement> _whitelist = new Dictionary<string, XmlElement>();
        private readonly Dictionary<string, XmlElement> _blacklist = new Dictionary<string, XmlElement>();
        private readonly Dictionary<string, XmlElement> _properties = new Dictionary<string, XmlElement>(); // "Type|ID"
        private readonly XmlDocument _kept = new XmlDocument();

        /// <summary>Takes a TSData text, applies its records and properties, answers its inquiries.</summary>
        public string Answer(string tsData)
        {
            var answer = new XmlDocument();
            XmlElement root = answer.CreateElement("HSHData");
            answer.AppendChild(root);
            var request = new XmlDocument();
            try { request.LoadXml(tsData); }
            catch (XmlException ex)
            {
                root.AppendChild(Header(answer, null));
                root.AppendChild(Error(answer, "S", InvalidXmlRecord, ex.Message, null));
                return Text(answer);
            }
            XmlElement ts = request.DocumentElement;
            root.AppendChild(Header(answer, ts));
            var errors = new List<XmlElement>();
            lock (_lock)
            {
                foreach (XmlElement e in ts.ChildNodes.OfType<XmlElement>())
                {
                    switch (e.Name)
                    {
                        case "TSProperty": Property(e, answer, errors); break;
                        case "WhitelistRecord": Whitelist(e, answer, errors); break;
                        case "BlacklistRecord": Blacklist(e, answer, errors); break;
                        case "Inquiry": Inquiry(e, answer, root, errors); break;
                    }
                }
            }
            foreach (XmlElement error in errors) root.AppendChild(error);
            return Text(answer);
        }

        private static XmlElement Header(XmlDocument doc, XmlElement ts)
        {
            XmlElement header = doc.CreateElement("Header");
            Func<string, string> from = name => ts == null ? "" : Child(ts["Header"], name);
            Add(header, "Version", from("Version") == "" ? "HSHIF25" : from("Version"));
            Add(header, "Issuer", from("Receiver") == "" ? "0" : from("Receiver"));
            Add(header, "Receiver", from("Issuer") == "" ? "0" : from("Issuer"));
            if (from("ID") != "") Add(header, "ID", from("ID"));
            return header;
        }

        /// <summary>Insert of an existing (Type, ID) gives warning 30001, update or delete of a missing one 30000.</summary>
        private void Property(XmlElement p, XmlDocument doc, List<XmlElement> errors)
        {
            string key = p.GetAttribute("Type") + "|" + Child(p, "ID");
            bool exists = _properties.ContainsKey(key);
            string action = Child(p, "Action");
            if (action == "I" && exists) { errors.Add(Error(doc, "W", AlreadyExistingProperty, "Already existing property", p)); return; }
            if ((action == "U" || action == "D") && !exists) { errors.Add(Error(doc, "W", NonExistingProperty, "Non existing property", p)); return; }
            if (action == "D") _properties.Remove(key);
            else _properties[key] = Keep(p);
        }

        /// <summary>Insert stores (or replaces) the record; update or delete of an unknown UTID is error 20017.</summary>
        private void Whitelist(XmlElement w, XmlDocument doc, List<XmlElement> errors)
        {
            string utid = Child(w, "UTID");
            int coding;
            if (!int.TryParse(Child(w, "Coding"), out coding)) { errors.Add(Error(doc, "E", InvalidCoding, "Invalid coding", w)); return; }
            string action = Child(w, "Action");
            if ((action == "U" || action == "D") && !_whitelist.ContainsKey(utid)) { errors.Add(Error(doc, "E", UnknownTicket, "Unknown ticket", w)); return; }
            if (action == "D") _whitelist.Remove(utid);
            else _whitelist[utid] = Keep(w);
        }

        /// <summary>BlockingType 0 (data carrier) or 1 (permissions), BlockingReason 0-5; delete unblocks.</summary>
        private void Blacklist(XmlElement b, XmlDocument doc, List<XmlElement> errors)
        {
            string utid = Child(b, "UTID");
            int type, reason;
            if (!int.TryParse(Child(b, "BlockingType"), out type) || type < 0 || type > 1) { errors.Add(Error(doc, "E", InvalidBlockingType, "Invalid blocking type", b)); return; }
            if (!int.TryParse(Child(b, "BlockingReason"), out reason) || reason < 0 || reason > 5) { errors.Add(Error(doc, "E", InvalidBlockingReason, "Invalid blocking reason", b)); return; }
            if (!_whitelist.ContainsKey(utid) || (Child(b, "Action") == "D" && !_blacklist.ContainsKey(utid)))
            { errors.Add(Error(doc, "E", UnknownTicket, "Unknown ticket", b)); return; }
            if (Child(b, "Action") == "D") _blacklist.Remove(utid);
            else _blacklist[utid] = Keep(b);
        }

        /// <summary>
        /// Counter: one user counter per kept TS property of Type "Counter". Any other type: the kept ticket with
        /// its permissions (only the UPIDs asked for, if any); TicketUsage adds TicketUsed 0. Unknown UTID: error 20017.
        /// </summary>
        private void Inquiry(XmlElement q, XmlDocument doc, XmlElement root, List<XmlElement> errors)
        {
            string type = q.GetAttribute("Type");
            XmlElement answer = doc.CreateElement("Inquiry");
            answer.SetAttribute("Type", type);
            if (type == "Counter")
            {
                foreach (XmlElement p in _properties.Values.Where(p => p.GetAttribute("Type") == "Counter"))
                {
                    XmlElement counter = doc.CreateElement("Counter");
                    counter.SetAttribute("Id", Child(p, "ID"));
                    counter.SetAttribute("Name", Child(p, "Name") == "" ? Child(p, "ID") : Child(p, "Name"));
                    counter.SetAttribute("Type", "1");
                    Add(counter, "Entries", "0");
                    Add(counter, "Exits", "0");
                    Add(counter, "Locked", "0");
                    answer.AppendChild(counter);
                }
                root.AppendChild(answer);
                return;
            }
            string utid = Child(q, "UTID");
            XmlElement record;
            if (!_whitelist.TryGetValue(utid, out record))
            {
                errors.Add(Error(doc, "E", UnknownTicket, "Unknown ticket " + utid, null));
                return;
            }
            Add(answer, "UTID", utid);
            Add(answer, "Coding", Child(record, "Coding"));
            XmlElement blocked;
            _blacklist.TryGetValue(utid, out blocked);
            bool carrierBlocked = blocked != null && Child(blocked, "BlockingType") == "0";
            var blockedUpids = new HashSet<string>(blocked == null ? new string[0] :
                blocked.ChildNodes.OfType<XmlElement>().Where(e => e.Name == "Permission").Select(e => Child(e, "UPID")));
            var asked = new HashSet<string>(q.ChildNodes.OfType<XmlElement>()
                .Where(e => e.Name == "Permission" && Child(e, "UPID") != "$DTA$").Select(e => Child(e, "UPID")));

            XmlElement ticket = doc.CreateElement("Ticket");
            ticket.SetAttribute("Blocked", carrierBlocked ? "Yes" : "No");
            Add(ticket, "UTID", utid);
            Add(ticket, "Coding", Child(record, "Coding"));
            foreach (XmlElement kept in record.ChildNodes.OfType<XmlElement>().Where(e => e.Name == "Permission"))
            {
                string upid = Child(kept, "UPID");
                if (asked.Count > 0 && !asked.Contains(upid)) continue;
                XmlElement permission = (XmlElement)doc.ImportNode(kept, true);
                if (carrierBlocked || blockedUpids.Contains(upid)) permission.SetAttribute("Blocked", "Yes");
                if (type == "TicketUsage" && permission["TicketUsed"] == null) Add(permission, "TicketUsed", "0");
                ticket.AppendChild(permission);
            }
            if (Child(record, "NumberOfUPID") != "") Add(ticket, "NumberOfUPID", Child(record, "NumberOfUPID"));
            answer.AppendChild(ticket);
            root.AppendChild(answer);
        }

        private static XmlElement Error(XmlDocument doc, string type, int number, string description, XmlElement echo)
        {
            XmlElement error = doc.CreateElement("Error");
            error.SetAttribute("Type", type);
            Add(error, "Number", number.ToString());
            Add(error, "Description", description);
            if (echo != null) error.AppendChild(doc.ImportNode(echo, true));
            return error;
        }

        private XmlElement Keep(XmlElement e) { return (XmlElement)_kept.ImportNode(e, true); }

        private static string Child(XmlElement parent, string name)
        {
            XmlElement child = parent == null ? null : parent[name];
            return child == null ? "" : child.InnerText.Trim();
        }

        private static void Add(XmlElement parent, string name, string value)
        {
            XmlElement child = parent.OwnerDocument.CreateElement(name);
            child.InnerText = value;
            parent.AppendChild(child);
        }

        private static string Text(XmlDocument doc)
        {
            var sb = new StringBuilder();
            using (var writer = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true, Indent = true }))
                doc.Save(writer);
            return sb.ToString();
        }
    }
}
