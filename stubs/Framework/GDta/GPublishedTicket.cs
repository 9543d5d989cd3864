// Stand-in for the DTA framework's GDta.GPublishedTicket: a ticket that a partner contract's catalog sells,
// read from the till's data file (GData/TillData.cs):
//   [PublishedTicket <catalog company> <partner company> <partner> <contract company> <contract>
//                    <ticket company> <ticket> <usage> <price group company> <price group>]
//     ProductID, PriceCategoryID, ConsumerCategoryID, IsControlled (1/0)
using GBasic;
using GData;

namespace GDta
{
    public partial class GPublishedTicket
    {
        public GBString ProductID { get; } = new GBString();
        public GBString PriceCategoryID { get; } = new GBString();
        public GBString ConsumerCategoryID { get; } = new GBString();
        public GBBoolean IsControlled { get; } = new GBBoolean();

        public bool Find(GBString catalogCompanyCode, GBString partnerCompanyCode, GBString partnerCode, GBString contractCompanyCode,
                         GBString contractCode, GBString ticketCompanyCode, GBString ticketCode, short usage,
                         GBString priceGroupCompanyCode, GBString priceGroupCode)
        {
            string[] v = TillData.Read(TillData.Section("PublishedTicket", catalogCompanyCode.Value, partnerCompanyCode.Value, partnerCode.Value,
                contractCompanyCode.Value, contractCode.Value, ticketCompanyCode.Value, ticketCode.Value, usage,
                priceGroupCompanyCode.Value, priceGroupCode.Value), "ProductID", "PriceCategoryID", "ConsumerCategoryID", "IsControlled");
            if (v == null) return false;
            ProductID.Value = v[0];
            PriceCategoryID.Value = v[1];
            ConsumerCategoryID.Value = v[2];
            IsControlled.Value = TillData.Flag(v[3]);
            return true;
        }
    }
}
