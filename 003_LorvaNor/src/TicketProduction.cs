namespace LorvaNor
{
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/contractor")]
    public class TicketProduction {
        private string ticketItemIdField;
        
        private string permissionSerialNumberField;
        
        private Identification[] identificationsField;
        
        private Attribute[] ticketItemAttributesField;
        
        private Attribute[] orderItemAttributesField;
        
        private System.DateTime productionDateField;
        
        private string sellerCashDeskNumberField;
        
        private string sellerCashDeskNameField;
        
        private string sellerUserNameField;
        
        private string pointOfProductionField;
        
        private string productionUserField;
        
        public string TicketItemId {
            get {
                return this.ticketItemIdField;
            }
            set {
                this.ticketItemIdField = value;
            }
        }
        
        public string PermissionSerialNumber {
            get {
                return this.permissionSerialNumberField;
            }
            set {
                this.permissionSerialNumberField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("Identifications")]
        public Identification[] Identifications {
            get {
                return this.identificationsField;
            }
            set {
                this.identificationsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("TicketItemAttributes")]
        public Attribute[] TicketItemAttributes {
            get {
                return this.ticketItemAttributesField;
            }
            set {
                this.ticketItemAttributesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("OrderItemAttributes")]
        public Attribute[] OrderItemAttributes {
            get {
                return this.orderItemAttributesField;
            }
            set {
                this.orderItemAttributesField = value;
            }
        }
        
        public System.DateTime ProductionDate {
            get {
                return this.productionDateField;
            }
            set {
                this.productionDateField = value;
            }
        }
        
        public string SellerCashDeskNumber {
            get {
                return this.sellerCashDeskNumberField;
            }
            set {
                this.sellerCashDeskNumberField = value;
            }
        }
        
        public string SellerCashDeskName {
            get {
                return this.sellerCashDeskNameField;
            }
            set {
                this.sellerCashDeskNameField = value;
            }
        }
        
        public string SellerUserName {
            get {
                return this.sellerUserNameField;
            }
            set {
                this.sellerUserNameField = value;
            }
        }
        
        public string PointOfProduction {
            get {
                return this.pointOfProductionField;
            }
            set {
                this.pointOfProductionField = value;
            }
        }
        
        public string ProductionUser {
            get {
                return this.productionUserField;
            }
            set {
                this.productionUserField = value;
            }
        }
    }
}
