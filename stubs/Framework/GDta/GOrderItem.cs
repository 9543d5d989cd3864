// Stand-in for the DTA framework's GDta.GOrderItem: an order item that the DTA database holds.
using GBasic;

namespace GDta
{
    public partial class GOrderItem
    {
        public GBString Id { get; } = new GBString();
    }
}
