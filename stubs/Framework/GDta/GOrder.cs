// Stand-in for the DTA framework's GDta.GOrder: an order that the DTA database holds.
namespace GDta
{
    public partial class GOrder
    {
    }
}
