// Stand-in for the DTA framework's GDta.GPartnerContract: a partner's contract with the contractor service's
// credentials, read from the till's data file (GData/TillData.cs):
//   [PartnerContract <partner company> <partner> <contract company> <contract>]
//     Login, Password, ClientID, DepotAllowed (1/0)
using GBasic;
using GData;

namespace GDta
{
    public partial class GPartnerContract
    {
        public GBString Partner_CompanyCode { get; } = new GBString();
        public GBString Contract_CompanyCode { get; } = new GBString();
        public GBString Contract_Code { get; } = new GBString();
        public GBString ClientID { get; } = new GBString();
        public GBString Login { get; } = new GBString();
        public GBString Password { get; } = new GBString();
        public GBBoolean DepotAllowed { get; } = new GBBoolean();

        public bool Find(GBString partnerCompanyCode, GBString partnerCode, GBString contractCompanyCode, GBString contractCode)
        {
            string[] v = TillData.Read(TillData.Section("PartnerContract", partnerCompanyCode.Value, partnerCode.Value,
                contractCompanyCode.Value, contractCode.Value), "Login", "Password", "ClientID", "DepotAllowed");
            if (v == null) return false;
            Partner_CompanyCode.Value = partnerCompanyCode.Value;
            Contract_CompanyCode.Value = contractCompanyCode.Value;
            Contract_Code.Value = contractCode.Value;
            Login.Value = v[0];
            Password.Value = v[1];
            ClientID.Value = v[2];
            DepotAllowed.Value = TillData.Flag(v[3]);
            return true;
        }
    }
}
