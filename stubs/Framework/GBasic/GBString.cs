// Stand-in for the framework's GBasic.GBString: a string value wrapper.
namespace GBasic
{
    public partial class GBString
    {
        public GBString() { Value = ""; }
        public GBString(string value) { Value = value ?? ""; }

        public string Value { get; set; }

        /// <summary>Splits Value at the first <paramref name="separator"/>; without one, all goes to <paramref name="first"/>.</summary>
        public void Separate(string separator, ref string first, ref string second)
        {
            int at = Value.IndexOf(separator, System.StringComparison.Ordinal);
            if (at < 0) { first = Value; second = ""; return; }
            first = Value.Substring(0, at);
            second = Value.Substring(at + separator.Length);
        }
    }
}
