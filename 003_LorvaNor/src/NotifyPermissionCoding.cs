using System.Xml.Serialization;

namespace LorvaNor
{
    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCode("System.Xml", "4.8.9032.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/permission")]
    public class NotifyPermissionCoding
    {
        [XmlElement(IsNullable=false)]
        public System.DateTime CodingDate { get; set; }

        [XmlElement(IsNullable=false)]
        public string PermissionSerialNumber { get; set; }
        
        [XmlElement(IsNullable=false)]
        public bool CodedOnPointOfSale { get; set; }
        
        [XmlElement(IsNullable=false)]
        public string PointOfCodingId { get; set; }
        
        [XmlElement(IsNullable=false)]
        public string PointOfCodingName { get; set; }
        
        [XmlElement(IsNullable=false)]
        public string PointOfCodingResortId { get; set; }
    }
}
