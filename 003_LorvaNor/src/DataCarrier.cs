namespace LorvaNor
{
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/datacarrier")]
    public class DataCarrier {
        private Identification identificationField;
        
        private Layer[] layerField;
        
        private ReadPositionEnum readPositionField;
        
        private ulong transactionCountField;
        
        private bool transactionCountFieldSpecified;
        
        private FlexSpaceCardFlagsEnum[] cardFlagField;
        
        private FlexSpaceStructureEnum structureField;
        
        private bool structureFieldSpecified;
        
        private FlexSpaceThermalTypeEnum thermalTypeField;
        
        private bool thermalTypeFieldSpecified;
        
        private string manufacturerField;
        
        public Identification Identification {
            get {
                return this.identificationField;
            }
            set {
                this.identificationField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("Layer")]
        public Layer[] Layer {
            get {
                return this.layerField;
            }
            set {
                this.layerField = value;
            }
        }
        
        public ReadPositionEnum ReadPosition {
            get {
                return this.readPositionField;
            }
            set {
                this.readPositionField = value;
            }
        }
        
        public ulong TransactionCount {
            get {
                return this.transactionCountField;
            }
            set {
                this.transactionCountField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TransactionCountSpecified {
            get {
                return this.transactionCountFieldSpecified;
            }
            set {
                this.transactionCountFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("CardFlag")]
        public FlexSpaceCardFlagsEnum[] CardFlag {
            get {
                return this.cardFlagField;
            }
            set {
                this.cardFlagField = value;
            }
        }
        
        public FlexSpaceStructureEnum Structure {
            get {
                return this.structureField;
            }
            set {
                this.structureField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool StructureSpecified {
            get {
                return this.structureFieldSpecified;
            }
            set {
                this.structureFieldSpecified = value;
            }
        }
        
        public FlexSpaceThermalTypeEnum ThermalType {
            get {
                return this.thermalTypeField;
            }
            set {
                this.thermalTypeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ThermalTypeSpecified {
            get {
                return this.thermalTypeFieldSpecified;
            }
            set {
                this.thermalTypeFieldSpecified = value;
            }
        }
        
        public string Manufacturer {
            get {
                return this.manufacturerField;
            }
            set {
                this.manufacturerField = value;
            }
        }
    }
}
