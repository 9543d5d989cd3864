// Stand-in for the DTA database's record of what the till books and cancels: with --till-data FILE (the till's data
// file, stubs/Framework/GData/TillData.cs), each ticket order item that the server books is written there, with its
// booked ticket items and their reservation numbers, where GDta.GDTAPersist.AbstractOrderItem.Retrieve finds it, and
// each of those ticket items that the server cancels is marked cancelled:
//   [OrderItem <id>]   OrderId, TicketItems = ids, Reservation.<id>, IsCanceled.<id> = 0 (1 once cancelled)
using System.Collections.Generic;
using System.Linq;
using LorvaNor;

namespace ContractorServer
{
    public static class TillRecorder
    {
        public static void Attach(ContractorServiceServer server, string tillDataFile)
        {
            server.Booked += (information, confirmation) => Record(tillDataFile, information, confirmation);
            server.Cancelled += (orderItemId, ticketItemId) => MarkCancelled(tillDataFile, orderItemId, ticketItemId);
        }

        private static void MarkCancelled(string tillDataFile, string orderItemId, string ticketItemId)
        {
            var data = new GBasic.GConfig();
            string reservation = "";
            if (data.Init(tillDataFile) && data.ReadString("OrderItem " + orderItemId, "Reservation." + ticketItemId, "", ref reservation, false))
                data.WriteSection("OrderItem " + orderItemId, 1, new[] { "IsCanceled." + ticketItemId }, new[] { "1" });
        }

        private static void Record(string tillDataFile, OrderInformation information, OrderConfirmation confirmation)
        {
            var booked = (confirmation.OrderItemConfirmations ?? new AbstractOrderItemConfirmation[0])
                .OfType<TicketOrderItemConfirmation>().SelectMany(c => c.TicketItemConfirmations ?? new TicketItemConfirmation[0])
                .Where(c => c.OrderError != null && c.OrderError.SuccessfulFlag).ToDictionary(c => c.TicketItemID);
            var data = new GBasic.GConfig();
            data.Init(tillDataFile);
            foreach (TicketOrderItem item in ContractorServiceServer.Flatten(information.Order.OrderItems).OfType<TicketOrderItem>())
            {
                var ticketItems = (item.TicketItems ?? new TicketItem[0]).Where(t => booked.ContainsKey(t.Id)).ToList();
                if (ticketItems.Count == 0) continue;
                var keys = new List<string> { "OrderId", "TicketItems" };
                var values = new List<string> { information.Order.Id, string.Join(",", ticketItems.Select(t => t.Id)) };
                foreach (TicketItem t in ticketItems)
                {
                    keys.Add("Reservation." + t.Id); values.Add(booked[t.Id].ReservationNumber);
                    keys.Add("IsCanceled." + t.Id); values.Add("0");
                }
                data.WriteSection("OrderItem " + item.Id, keys.Count, keys.ToArray(), values.ToArray());
            }
        }
    }
}
