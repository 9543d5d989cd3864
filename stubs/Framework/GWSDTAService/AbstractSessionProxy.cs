// Stand-in for the DTA service framework's GWSDTAService.AbstractSessionProxy: an adapter's view of
// its session's configs and catalog.
using System.Linq;
using GDta.GDTAPersist;

namespace GWSDTAService
{
    public abstract partial class AbstractSessionProxy
    {
        protected Session _session;
        protected IApplicationProxy _appProxy;

        protected AbstractSessionProxy(Session session, IApplicationProxy appProxy)
        {
            _session = session;
            _appProxy = appProxy;
        }

        public Config GetConfig(string companyCode)
        {
            return _appProxy.GetConfig(companyCode);
        }

        /// <summary>The catalog's published ticket of the order item, or null.</summary>
        public PublishedTicket GetPublishedTicket(TicketOrderItem orderItem)
        {
            return orderItem == null ? null
                : _session.Catalog.PublishedTickets.FirstOrDefault(p => p.Id == orderItem.PublishedTicketId);
        }
    }
}
