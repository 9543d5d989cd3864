// Stand-in for the framework's GBasic.GBBoolean: the Boolean value wrapper of the till's records.
namespace GBasic
{
    public partial class GBBoolean
    {
        public bool Value { get; set; }
    }
}
