// Stand-in for the DTA framework's GDta.GOrderItem: an order item that the DTA database holds.
namespace GDta
{
    public partial class GOrderItem
    {
    }
}
