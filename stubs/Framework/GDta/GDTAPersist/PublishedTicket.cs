// Stand-in for the DTA framework's GDta.GDTAPersist.PublishedTicket: a catalog's published ticket
// with its properties (the 370 adapter reads "370-Domain", "370-Consumer" and "370-Validity").
using System.Collections.Generic;

namespace GDta.GDTAPersist
{
    public partial class PublishedTicket
    {
        public string Id { get; set; }
        public bool IsControlled { get; set; }
        public string ValidityCategoryId { get; set; }
        public List<PublishedProperty> Properties { get; set; } = new List<PublishedProperty>();
    }

    public partial class PublishedProperty
    {
        public string Key { get; set; }
        public string Value { get; set; }
    }
}
