// Stand-in for the till's GDevice.GRequest: one print request (a sale) with its ticket codes and
// more-infos, as the till hands it to a printer driver and records what the driver sets.
using System.Collections.Generic;
using GBasic;
using GDevice.GDeclaration;

namespace GDevice
{
    public partial class GRequest
    {
        public GBString CompanyCode { get; set; } = new GBString();
        public GBString PriceGroupCode { get; set; } = new GBString();
        /// <summary>The main ticket code; the other ticket codes are linked to it.</summary>
        public GBString TicketCode { get; set; } = new GBString();
        public GBString CashDeskCode { get; set; } = new GBString();
        public GBString ContractCustomerCode { get; set; } = new GBString();
        public GBDate StartValidityDate { get; set; }
        public bool IsDuplicate { get; set; }
        public int GetControlNumber { get; set; }
        public List<GRTicketCode> RTicketsCodes { get; } = new List<GRTicketCode>();
        public List<GRMoreInfo> RMoreInfos { get; } = new List<GRMoreInfo>();

        public ERequestStatus Status { get; set; }
        public string StatusText { get; set; } = "";
        public int NumberOfPrinted { get; set; }
        public GBString SerialNumber { get; set; } = new GBString();
        /// <summary>Each status the till recorded through UpdateInProcess, in order.</summary>
        public List<ERequestStatus> SavedStatuses { get; } = new List<ERequestStatus>();

        /// <summary>The till records the request's current status.</summary>
        public void UpdateInProcess() { SavedStatuses.Add(Status); }

        /// <summary>The request's more-info of that company and code, or null.</summary>
        public GRMoreInfo FindMoreInfo(string companyCode, string code)
        {
            return RMoreInfos.Find(m => m.CompanyCode == companyCode && m.Code == code);
        }
    }

    public partial class GRTicketCode
    {
        public string TicketCode { get; set; } = "";
        public int DomainNumber { get; set; }
        public string PermissionUPID { get; set; } = "";
        public string PermissionSerialNumber { get; set; } = "";
        public string OrderItemId { get; set; } = "";
    }

    public partial class GRMoreInfo
    {
        public string CompanyCode { get; set; } = "";
        public string Code { get; set; } = "";
        public string Value { get; set; } = "";
    }
}
