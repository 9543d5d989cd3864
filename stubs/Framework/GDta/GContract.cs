// Stand-in for the DTA framework's GDta.GContract, read from the till's data file (GData/TillData.cs):
//   [Contract <company> <code>]   Label
using GBasic;
using GData;

namespace GDta
{
    public partial class GContract
    {
        public GBString CompanyCode { get; } = new GBString();
        public GBString Code { get; } = new GBString();
        public GBString Label { get; } = new GBString();

        public bool Find(GBString companyCode, GBString code)
        {
            string[] v = TillData.Read(TillData.Section("Contract", companyCode.Value, code.Value), "Label");
            if (v == null) return false;
            CompanyCode.Value = companyCode.Value;
            Code.Value = code.Value;
            Label.Value = v[0];
            return true;
        }
    }
}
