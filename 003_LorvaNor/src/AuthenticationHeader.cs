/*
 * Defines a SOAP header, derived from SoapHeader, that carries a contractor id, a client id, a
 * user name and a password with an operation. XmlRoot lets it serialize as an element of its own,
 * and each property stays null unless set.
 */
using System.Xml.Serialization;


namespace LorvaNor
{
    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/contractorservice")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/contractorservice", IsNullable=false)]
    public class AuthenticationHeader : System.Web.Services.Protocols.SoapHeader
    {
        public string ContractorId { get; set; }

        public string ClientId { get; set; }

        public string UserName { get; set; }

        public string Password { get; set; }
    }
}
