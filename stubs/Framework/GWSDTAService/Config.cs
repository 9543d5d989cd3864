// Stand-in for the DTA service framework's configs: the company's access-control config, the 370
// config with its web cash desks, the HS2 config, and the host's IApplicationProxy that hands them out.
using System.Collections.Generic;
using System.Linq;
using GDta.GDeclaration;

namespace GWSDTAService
{
    public partial class Config
    {
        public EControlType ACType { get; set; }
        public string CompanyCode { get; set; }
        /// <summary>The access-control contractor service's URL.</summary>
        public string Url { get; set; }
    }

    public partial class Config370 : Config
    {
        public Config370() { ACType = EControlType.AC_GWS30; }

        public List<WebCashDesk370> WebCashDesks { get; set; } = new List<WebCashDesk370>();
    }

    /// <summary>A cash desk of a company at one 370 contractor (domain), with its credentials.</summary>
    public partial class WebCashDesk370
    {
        public string CompanyCode { get; set; }
        public int ContractorId { get; set; }
        public string TicketSellerId { get; set; }
        public string TicketSellerName { get; set; }
        public string PointOfSaleName { get; set; }
        public string ClientID { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
    }

    public partial class ConfigHS2 : Config
    {
        public ConfigHS2() { ACType = EControlType.GWS_DTA_RECEIVE_NTC_HS2; }

        public int PortNumber { get; set; }
        public string HostName { get; set; }
        public int IssuerId { get; set; }
        public int ReceiverId { get; set; }
    }

    /// <summary>The host's proxy: the first config of the asked company.</summary>
    public partial class ApplicationProxy : IApplicationProxy
    {
        public List<Config> Configs { get; set; } = new List<Config>();

        public Config GetConfig(string companyCode)
        {
            return Configs.FirstOrDefault(c => c.CompanyCode == companyCode);
        }
    }
}
