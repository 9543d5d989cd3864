// Stand-in for the DTA framework's GDta.GDTAPersist.GCounter: a named counter kept in the database.
namespace GDta.GDTAPersist
{
    public partial class GCounter
    {
        public GCounter(string key, int value)
        {
            Key = key;
            CValue = value;
        }

        public string Key { get; private set; }
        public int CValue { get; set; }
    }
}
