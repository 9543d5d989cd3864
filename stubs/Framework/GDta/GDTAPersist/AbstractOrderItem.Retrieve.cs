// Stand-in for the DTA framework's GDta.GDTAPersist.AbstractOrderItem.Retrieve: the DTA database's record of a
// booked ticket order item, which the contractor stand-in (stubs/ContractorServer/TillRecorder.cs) writes into
// the till's data file (GData/TillData.cs):
//   [OrderItem <order item id>]   OrderId, TicketItems = ticket item ids,
//                                 Reservation.<ticket item id>, IsCanceled.<ticket item id> (1/0)
using GData;

namespace GDta.GDTAPersist
{
    public abstract partial class AbstractOrderItem
    {
        /// <summary>The order item with its ticket items, or null. (The data file holds the order items of the one
        /// contractor that the stand-in server plays, and they have no child order items: partner and depth narrow nothing.)</summary>
        public static AbstractOrderItem Retrieve(GPartner partner, string id, PersistenceDepthEnum depth)
        {
            string section = TillData.Section("OrderItem", id);
            string[] v = TillData.Read(section, "OrderId", "TicketItems");
            if (v == null) return null;
            var item = new TicketOrderItem { Id = id };
            foreach (string ticketItemId in TillData.List(v[1]))
            {
                string[] t = TillData.Read(section, "Reservation." + ticketItemId, "IsCanceled." + ticketItemId);
                item.TicketItems.Add(new TicketItem { Id = ticketItemId, ReservationNumber = t == null ? "" : t[0], IsCanceled = t != null && TillData.Flag(t[1]) });
            }
            return item;
        }
    }
}
