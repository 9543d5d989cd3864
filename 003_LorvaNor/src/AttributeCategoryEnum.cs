namespace LorvaNor
{
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/common")]
    public enum AttributeCategoryEnum {
        
        Any,
        
        Pricing,
        
        Permission,
        
        SalesChannel,
        
        None,
    }
}
