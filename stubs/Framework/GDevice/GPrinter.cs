// Stand-in for the till's GDevice.GPrinter: the till's record of one printer and its driver parameter.
namespace GDevice
{
    public partial class GPrinter
    {
        /// <summary>The driver's parameter string, as the till's printer record holds it.</summary>
        public string Param { get; set; } = "";
        public int LocalPrinterCode { get; set; }
    }
}
