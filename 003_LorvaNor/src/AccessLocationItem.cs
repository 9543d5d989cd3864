/*
 * Carries one access location's identifier and whether it is online, as an XML-serializable type;
 * the parameterless constructor lets XmlSerializer create it, and the other sets both properties
 * at once.
 */
using System.Xml.Serialization;


namespace LorvaNor
{
    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/contractor")]
    public class AccessLocationItem
    {
        public AccessLocationItem()
        {
        }

        public AccessLocationItem(string accessLocationId, bool isOnline)
        {
            AccessLocationId = accessLocationId;
            IsOnline = isOnline;
        }

        public string AccessLocationId { get; set; }

        public bool IsOnline { get; set; }
    }
}
