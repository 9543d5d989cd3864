// Stand-in for the DTA framework's GDta.GPartner: a sales partner with its company and cash desk.
using GBasic;

namespace GDta
{
    public partial class GPartner
    {
        public GBString Code { get; set; } = new GBString();
        public GBString CompanyCode { get; set; } = new GBString();
        public GBString Label { get; set; } = new GBString();
        public GBString CashDeskCompanyCode { get; set; } = new GBString();
        public GBString CashDeskCode { get; set; } = new GBString();
        public GDeclaration.EPartnerType Type { get; set; }
    }
}
