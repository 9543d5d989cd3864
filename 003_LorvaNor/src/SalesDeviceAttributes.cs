namespace LorvaNor
{
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/contractor")]
    public class SalesDeviceAttributes {
        private string salesChannelShortNameField;
        
        private string pointOfSaleNameField;
        
        private string entityNameField;
        
        private string entityIdField;
        
        private KeyValue[] attributesField;
        
        public string SalesChannelShortName {
            get {
                return this.salesChannelShortNameField;
            }
            set {
                this.salesChannelShortNameField = value;
            }
        }
        
        public string PointOfSaleName {
            get {
                return this.pointOfSaleNameField;
            }
            set {
                this.pointOfSaleNameField = value;
            }
        }
        
        public string EntityName {
            get {
                return this.entityNameField;
            }
            set {
                this.entityNameField = value;
            }
        }
        
        public string EntityId {
            get {
                return this.entityIdField;
            }
            set {
                this.entityIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("Attributes")]
        public KeyValue[] Attributes {
            get {
                return this.attributesField;
            }
            set {
                this.attributesField = value;
            }
        }
    }
}
