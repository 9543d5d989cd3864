// Stand-in for the till's GSDControl library (access control): GSDGlobal and its GGSDC object, the
// control data of a ticket code, the data-carrier serial-number check and the access-control products,
// read from the till's data file (GData/TillData.cs):
//   [ControlData <company> <ticket code>]   DomainCode, CompanyID
//   [AccessControl]                          Name (present: an access control is active)
//   [AccessProduct <ticket company> <ticket code> <usage> <price group company> <price group>]  DepotAllowed (1/0)
using GBasic;
using GData;
using GDevice;
using GDevice.GDeclaration;

namespace GSDControl
{
    public partial class GSDGlobal
    {
        private static readonly GGSDControl Shared = new GGSDControl();

        /// <summary>One object for the whole program, whichever GSDGlobal instance names it.</summary>
        public GGSDControl GGSDC { get { return Shared; } }
    }

    public partial class GGSDControl
    {
        public bool Init() { return TillData.Available("GGSDControl"); }

        /// <summary>The control data of the ticket code in the request's company; False if there is none.</summary>
        public bool FindControlData(GRequest request, string ticketCode, ref GFindControlDataSki370Answer answer)
        {
            string[] v = TillData.Read(TillData.Section("ControlData", request.CompanyCode.Value, ticketCode), "DomainCode", "CompanyID");
            int domain, company;
            if (v == null || !int.TryParse(v[0], out domain) || !int.TryParse(v[1], out company)) return false;
            answer = new GFindControlDataSki370Answer();
            answer.ACSkiCustomerType.SDDomainCode = domain;
            answer.ACSkiDomainEmit.SDCompanyID = company;
            return true;
        }

        /// <summary>
        /// Checks a data carrier's serial number "chip-serial-key" (format in GDevice/GGDevice.cs): a known chip
        /// type, a numeric serial and the right Luhn key; gives chip, serial and key.
        /// </summary>
        public static bool CheckSerialNumber(string value, ref int chipId, ref int serialNumber, ref int luhn)
        {
            EChipType chip = EChipType.GCHIP_UNKNOWN;
            string serial = "";
            int number;
            if (!GGDevice.ExtractChipIdAndSerialNumber(value, ref chip, ref serial) || chip == EChipType.GCHIP_UNKNOWN
                || GGDevice.MakeSerialNumberWithCheckDigit(chip, serial) != value || !int.TryParse(serial, out number))
                return false;
            chipId = (int)chip;
            serialNumber = number;
            luhn = value[value.Length - 1] - '0';
            return true;
        }
    }

    public partial class GFindControlDataSki370Answer
    {
        public GACSkiCustomerType ACSkiCustomerType { get; } = new GACSkiCustomerType();
        public GACSkiDomainEmit ACSkiDomainEmit { get; } = new GACSkiDomainEmit();
    }

    public partial class GACSkiCustomerType
    {
        public int SDDomainCode { get; set; }
    }

    public partial class GACSkiDomainEmit
    {
        public int SDCompanyID { get; set; }
    }

    public partial class GAccessControl
    {
        /// <summary>The till's active access control, or null if the data names none.</summary>
        public static GAccessControl CurrentAccessControl
        {
            get { return TillData.Read("AccessControl", "Name") == null ? null : new GAccessControl(); }
        }

        /// <summary>The access-control product of the ticket, usage and price group, or null.</summary>
        public GProductView GetAccessControlProduct(GProductFilter filter)
        {
            string[] v = TillData.Read(TillData.Section("AccessProduct", filter.Ticket.CompanyCode.Value, filter.Ticket.Code.Value,
                filter.TicketUsage, filter.PriceGroup.CompanyCode.Value, filter.PriceGroup.Code.Value), "DepotAllowed");
            return v == null ? null : new GProductView { IsDepotAllowed = TillData.Flag(v[0]) };
        }
    }

    public partial class GProductFilter
    {
        public GTicket Ticket { get; set; }
        public GPriceGroup PriceGroup { get; set; }
        public short TicketUsage { get; set; }
        public GContractCustomer ContractCustomer { get; set; }
    }

    public partial class GProductView
    {
        public bool IsDepotAllowed { get; set; }
    }
}
