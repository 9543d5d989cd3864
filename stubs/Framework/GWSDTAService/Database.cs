// Stand-in for the DTA service framework's GWSDTAService.Database: keeps the partners, the counters
// and the order items in memory; the mapping between local and access-control permission serial
// numbers is the one stored on the ticket items.
using System.Collections.Generic;
using System.Linq;
using GDta;
using GDta.GDeclaration;
using GDta.GDTAPersist;

namespace GWSDTAService
{
    public partial class Database
    {
        private readonly Dictionary<string, int> _counters = new Dictionary<string, int>();

        public List<GPartner> Partners { get; } = new List<GPartner>();

        public List<AbstractOrderItem> OrderItems { get; } = new List<AbstractOrderItem>();

        public IEnumerable<GPartner> RetrievePartners(string companyCode)
        {
            return Partners.Where(p => p.CompanyCode.Value == companyCode).ToList();
        }

        public GCounter RetrieveCounter(string key)
        {
            lock (_counters)
            {
                int value;
                return _counters.TryGetValue(key, out value) ? new GCounter(key, value) : null;
            }
        }

        /// <summary>False when a counter with that key exists.</summary>
        public bool AddNewCounter(GCounter counter, bool commit)
        {
            return StoreCounter(counter, false);
        }

        /// <summary>False when no counter with that key exists.</summary>
        public bool UpdateCounter(GCounter counter, bool commit)
        {
            return StoreCounter(counter, true);
        }

        /// <summary>Stores the order item, replacing the one with the same id.</summary>
        public void SaveOrderItem(AbstractOrderItem orderItem)
        {
            OrderItems.RemoveAll(o => o.Id == orderItem.Id);
            OrderItems.Add(orderItem);
        }

        /// <summary>The access-control serial number of a local one, or null.</summary>
        public string RetrieveACPermissionSerialNumber(string permissionSerialNumber)
        {
            return TicketItems().FirstOrDefault(t =>
                t.PermissionSerialNumber == permissionSerialNumber &&
                !string.IsNullOrEmpty(t.ACPermissionSerialNumber))?.ACPermissionSerialNumber;
        }

        /// <summary>The local serial number of an access-control one, or null.</summary>
        public string RetrievePermissionSerialNumber(string acPermissionSerialNumber)
        {
            return string.IsNullOrEmpty(acPermissionSerialNumber) ? null
                : TicketItems().FirstOrDefault(t => t.ACPermissionSerialNumber == acPermissionSerialNumber)?.PermissionSerialNumber;
        }

        /// <summary>
        /// The order item holding a ticket item with that local serial number, or null (the store holds one
        /// partner's order items, all loaded: partner, operation and depth narrow nothing).
        /// </summary>
        public AbstractOrderItem RetrieveOrderItemOfPermission(
            GPartner partner, string permissionSerialNumber, EOperationType operation, PersistenceDepthEnum depth)
        {
            return string.IsNullOrEmpty(permissionSerialNumber) ? null
                : OrderItems.OfType<TicketOrderItem>().FirstOrDefault(o =>
                    o.TicketItems.Any(t => t.PermissionSerialNumber == permissionSerialNumber));
        }

        /// <summary>Stores the counter's value if a counter with its key exists as it must (or must not).</summary>
        private bool StoreCounter(GCounter counter, bool mustExist)
        {
            lock (_counters)
            {
                if (_counters.ContainsKey(counter.Key) != mustExist)
                {
                    return false;
                }
                _counters[counter.Key] = counter.CValue;
                return true;
            }
        }

        private IEnumerable<TicketItem> TicketItems()
        {
            return OrderItems.OfType<TicketOrderItem>().SelectMany(o => o.TicketItems);
        }
    }
}
