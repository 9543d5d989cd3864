// Stand-in for the framework's GBasic.GItem: one item of a list (code, suffix, label).
namespace GBasic
{
    public partial class GItem
    {
        public GItem() { Code = ""; Suffix = ""; Label = ""; }
        public GItem(string code, string suffix, string label) { Code = code; Suffix = suffix; Label = label; }

        public string Code { get; set; }
        /// <summary>The company code that goes with the code.</summary>
        public string Suffix { get; set; }
        public string Label { get; set; }
    }
}
