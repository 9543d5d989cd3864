/*
 * Models how a ticket is identified. The abstract Identification has two concrete forms: a data
 * carrier described by chip id, serial number and Luhn number, and a barcode with its symbology.
 * The XmlInclude attributes on the base let XmlSerializer write and read either subclass wherever
 * an Identification is declared, marked by an xsi:type attribute. IdentificationError pairs an
 * identification with its ErrorInformation, and BlockIdentificationCallItem wraps one
 * identification for a block call.
 */
using System.Xml.Serialization;


namespace LorvaNor
{
    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DataCarrierDescriptor))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(BarcodeIdentification))]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/datacarrier")]
    public abstract class Identification
    {
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/datacarrier")]
    public class DataCarrierDescriptor : Identification
    {
        public DataCarrierDescriptor()
        {
        }

        /// <summary>
        /// Stores the arguments unchanged; Program builds one from a call's ChipId, SerialNumber
        /// and LuhnNumber attributes.
        /// </summary>
        public DataCarrierDescriptor(int chipId, int serialNumber, short luhnNumber)
        {
            ChipId = chipId;
            SerialNumber = serialNumber;
            LuhnNumber = luhnNumber;
        }

        public int ChipId { get; set; }

        public int SerialNumber { get; set; }

        /// <summary>
        /// Kept as a short; callers that read the number as an int narrow it with a cast before it
        /// gets here.
        /// </summary>
        public short LuhnNumber { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/datacarrier")]
    public class BarcodeIdentification : Identification
    {
        public BarcodeIdentification()
        {
        }

        public BarcodeIdentification(string identificator, BarcodeSymbologyEnum symbology)
        {
            Identificator = identificator;
            Symbology = symbology;
        }

        public string Identificator { get; set; }

        public BarcodeSymbologyEnum Symbology { get; set; }
    }

    [System.Serializable]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/datacarrier")]
    public enum BarcodeSymbologyEnum
    {
        /// <summary>
        /// The only symbology defined, so a BarcodeIdentification built without one also has
        /// Code128A.
        /// </summary>
        Code128A,
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/datacarrier")]
    public class IdentificationError
    {
        public IdentificationError()
        {
        }

        public IdentificationError(Identification identification, ErrorInformation errorInformation)
        {
            Identification = identification;
            ErrorInformation = errorInformation;
        }

        public Identification Identification { get; set; }

        public ErrorInformation ErrorInformation { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/datacarrier")]
    public class BlockIdentificationCallItem
    {
        /// <summary>
        /// Declared as the abstract base, so the XML marks the actual subclass with xsi:type; it is
        /// null unless set.
        /// </summary>
        public Identification Identification { get; set; }
    }
}
