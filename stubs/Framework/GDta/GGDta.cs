// Stand-in for the DTA framework's GDta.GGDta (shared): the data layer's start and its partner list, read
// from the till's data file (GData/TillData.cs):
//   [Partners <user company>]   List = "<company>/<code>" of each partner (comma-separated)
using System.Collections.Generic;
using GBasic;

namespace GDta
{
    public partial class GGDta
    {
        public static bool Init() { return GData.TillData.Available("GGDta"); }

        /// <summary>The partners of the user company that the data holds.</summary>
        public static List<GPartner> GetPartners(GBString companyCode)
        {
            var partners = new List<GPartner>();
            foreach (string key in GData.TillData.ReadList(GData.TillData.Section("Partners", companyCode.Value), "List"))
            {
                string[] parts = key.Split('/');
                var partner = new GPartner();
                if (parts.Length == 2 && partner.Find(new GBString(parts[0]), new GBString(parts[1]))) partners.Add(partner);
            }
            return partners;
        }
    }
}
