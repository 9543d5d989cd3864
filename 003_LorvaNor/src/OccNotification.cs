namespace LorvaNor
{
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/contractor")]
    public class OccNotification {
        private string ticketItemIdField;
        
        private string sourceSystemField;
        
        private string permissionHandleField;
        
        private string poolNumberField;
        
        private bool activeField;
        
        private System.DateTime validFromField;
        
        private System.DateTime validToField;
        
        private string dataCarrierSerialNumberField;
        
        private string mediaIDHexField;
        
        private string codingInformationField;
        
        private string codingFixDataField;
        
        private string codingVarDataField;
        
        public string TicketItemId {
            get {
                return this.ticketItemIdField;
            }
            set {
                this.ticketItemIdField = value;
            }
        }
        
        public string SourceSystem {
            get {
                return this.sourceSystemField;
            }
            set {
                this.sourceSystemField = value;
            }
        }
        
        public string PermissionHandle {
            get {
                return this.permissionHandleField;
            }
            set {
                this.permissionHandleField = value;
            }
        }
        
        public string PoolNumber {
            get {
                return this.poolNumberField;
            }
            set {
                this.poolNumberField = value;
            }
        }
        
        public bool Active {
            get {
                return this.activeField;
            }
            set {
                this.activeField = value;
            }
        }
        
        public System.DateTime ValidFrom {
            get {
                return this.validFromField;
            }
            set {
                this.validFromField = value;
            }
        }
        
        public System.DateTime ValidTo {
            get {
                return this.validToField;
            }
            set {
                this.validToField = value;
            }
        }
        
        public string DataCarrierSerialNumber {
            get {
                return this.dataCarrierSerialNumberField;
            }
            set {
                this.dataCarrierSerialNumberField = value;
            }
        }
        
        public string MediaIDHex {
            get {
                return this.mediaIDHexField;
            }
            set {
                this.mediaIDHexField = value;
            }
        }
        
        public string CodingInformation {
            get {
                return this.codingInformationField;
            }
            set {
                this.codingInformationField = value;
            }
        }
        
        public string CodingFixData {
            get {
                return this.codingFixDataField;
            }
            set {
                this.codingFixDataField = value;
            }
        }
        
        public string CodingVarData {
            get {
                return this.codingVarDataField;
            }
            set {
                this.codingVarDataField = value;
            }
        }
    }
}
