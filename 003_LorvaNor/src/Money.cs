/*
 * Holds value types that the other contract types share. Money is an amount with a currency, and
 * ErrorInformation is a message with a success flag. An Attribute carries its value as a byte
 * array with a MIME type. ErrorInformation can be extended: its XmlInclude lets CancelationError,
 * which adds ticket and reservation ids, serialize wherever an ErrorInformation is declared.
 */
using System.Xml.Serialization;


namespace LorvaNor
{
    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/common")]
    public class Money
    {
        public Money()
        {
        }

        public Money(decimal amount, CurrencyCodeEnum currency)
        {
            Amount = amount;
            Currency = currency;
        }

        public decimal Amount { get; set; }

        /// <summary>
        /// A value type, so a Money built with the parameterless constructor has currency CHF, the
        /// first member.
        /// </summary>
        public CurrencyCodeEnum Currency { get; set; }
    }

    [System.Serializable]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/common")]
    public enum CurrencyCodeEnum
    {
        CHF,

        EUR,
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CancelationError))]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/common")]
    public class ErrorInformation
    {
        public string ErrorMessage { get; set; }

        /// <summary>
        /// A plain bool, so error information built without setting it reads as unsuccessful.
        /// </summary>
        public bool SuccessfulFlag { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/common")]
    public class Attribute
    {
        public string AttributeTypeId { get; set; }

        public string Key { get; set; }

        public bool IsVariable { get; set; }

        public AttributeCategoryEnum Category { get; set; }

        public BinaryAttributeValue Value { get; set; }
    }

    [System.Serializable]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/common")]
    public class BinaryAttributeValue
    {
        /// <summary>
        /// Written as base64 text in the XML; a null array leaves the element out.
        /// </summary>
        [XmlElement(DataType="base64Binary")]
        public byte[] Value { get; set; }

        public string Mimetype { get; set; }
    }
}
