// Stand-in for the till's GData library: GDGlobal and its GD object, the company, price group, ticket and
// contract-customer records, more-info cards and GDataProxy, read from the till's data file (TillData.cs):
//   [Company <code>]                 Label, MoreInfos = more-info codes (comma-separated)
//   [MoreInfo <company> <code>]      Label
//   [PriceGroup <company> <code>]    Label
//   [ContractCustomer <company> <code>] Label
//   [Ticket <company> <code> <usage>] Label, Printable (1/0), ValidityDateType, PriceGroups = "<company>/<code>" list
using System.Collections.Generic;
using GBasic;

namespace GData
{
    public partial class GDGlobal
    {
        private static readonly GGData Shared = new GGData();

        /// <summary>One object for the whole program, whichever GDGlobal instance names it.</summary>
        public GGData GD { get { return Shared; } }
    }

    public partial class GGData
    {
        public bool Init() { return TillData.Available("GGData"); }

        public bool FindCompany(GBString code, GCompany company)
        {
            string[] v = TillData.Read(TillData.Section("Company", code.Value), "Label");
            if (v == null) return false;
            company.Code.Value = code.Value;
            return true;
        }

        /// <summary>Loads the ticket (company, code, usage) if it is sold in the price group.</summary>
        public bool FindTicketWithoutKeyInPG(GBString pgCompanyCode, GBString pgCode, GBString companyCode, GBString code, short usage, GTicket ticket)
        {
            string[] v = TillData.Read(TillData.Section("Ticket", companyCode.Value, code.Value, usage), "Label", "Printable", "ValidityDateType", "PriceGroups");
            if (v == null || System.Array.IndexOf(TillData.List(v[3]), pgCompanyCode.Value + "/" + pgCode.Value) < 0) return false;
            ticket.CompanyCode.Value = companyCode.Value;
            ticket.Code.Value = code.Value;
            ticket.Printable.Value = TillData.Flag(v[1]);
            int type;
            int.TryParse(v[2], out type);
            ticket.ValidityDateType = type;
            return true;
        }
    }

    public partial class GCompany
    {
        public GBString Code { get; } = new GBString();
    }

    public static partial class GMoreInfo
    {
        /// <summary>The company's more-info cards: code, company code as suffix, label. (The flag is the till's
        /// option to add an empty item; 001 passes False, which is all this stand-in does.)</summary>
        public static GItemList MakeItemList(GCompany company, bool withEmptyItem)
        {
            var list = new GItemList(false, false);
            foreach (string code in TillData.ReadList(TillData.Section("Company", company.Code.Value), "MoreInfos"))
            {
                string[] mi = TillData.Read(TillData.Section("MoreInfo", company.Code.Value, code), "Label");
                list.Add(new GItem(code, company.Code.Value, mi == null ? "" : mi[0]));
            }
            return list;
        }
    }

    public partial class GTicket
    {
        public GBString CompanyCode { get; } = new GBString();
        public GBString Code { get; } = new GBString();
        public GBBoolean Printable { get; } = new GBBoolean();
        public int ValidityDateType { get; set; }
        public GBDate ValidityDate { get; set; } = new GBDate();
    }

    public partial class GPriceGroup
    {
        public GBString CompanyCode { get; } = new GBString();
        public GBString Code { get; } = new GBString();
    }

    public partial class GContractCustomer
    {
    }

    public static partial class GDataProxy
    {
        /// <summary>The price group, or null if the data holds none.</summary>
        public static GPriceGroup GetPriceGroup(GBString companyCode, GBString code)
        {
            if (TillData.Read(TillData.Section("PriceGroup", companyCode.Value, code.Value), "Label") == null) return null;
            var pg = new GPriceGroup();
            pg.CompanyCode.Value = companyCode.Value;
            pg.Code.Value = code.Value;
            return pg;
        }

        /// <summary>The contract customer, or null if the data holds none.</summary>
        public static GContractCustomer GetContractCustomer(GBString companyCode, GBString code)
        {
            if (TillData.Read(TillData.Section("ContractCustomer", companyCode.Value, code.Value), "Label") == null) return null;
            return new GContractCustomer();
        }
    }
}
