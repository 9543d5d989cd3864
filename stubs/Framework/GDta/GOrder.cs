// Stand-in for the DTA framework's GDta.GOrder: an order that the DTA database holds.
using GBasic;

namespace GDta
{
    public partial class GOrder
    {
        public GBString Id { get; } = new GBString();
    }
}
