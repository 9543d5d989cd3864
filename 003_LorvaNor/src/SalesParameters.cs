using System.Xml.Serialization;


namespace LorvaNor
{
    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCode("System.Xml", "4.8.9032.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class OrderItemsCompressed
    {
        [XmlElement("ProductIdentifier")]
        public LorvaNor.ProductIdentifier ProductIdentifier { get; set; }

        [XmlElement("Quantity")]
        public int Quantity { get; set; }

        [XmlElement("Price", IsNullable = false)]
        public Money Price { get; set; }
    }

    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCode("System.Xml", "4.8.9032.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class ProductIdentifier {
        
        [XmlElement("ProductId")]
        public string ProductId { get; set; }
        
        [XmlElement("ConsumerCategoryId")]
        public string ConsumerCategoryId { get; set; }

        [XmlElement("PriceCategoryId")]
        public string PriceCategoryId { get; set; }
    }

    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCode("System.Xml", "4.8.9032.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class TotalToInvoice
    {
        
        [XmlElement("ContractId")]
        public string ContractId { get; set; }

        [XmlArray("OrderItemsCompressed"), XmlArrayItem(IsNullable=false)]
        public OrderItemsCompressed[] OrderItemsCompressed { get; set; }
    }

    


    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCode("System.Xml", "4.8.9032.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class SellableProduct
    {
        [XmlElement("ProductIdentifier")]
        public ProductIdentifier ProductIdentifier { get; set; }

        [XmlElement("Invoiced")]
        public bool Invoiced { get; set; }
    }

    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCode("System.Xml", "4.8.9032.0")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.skidata.com/contractor/dtaservice/v9_1/sales")]
    public class ContractSellableProduct
    {

        [XmlElement("ContractId")]
        public string ContractId { get; set; }

        [XmlElement("ContractName")]
        public string ContractName { get; set; }

        [XmlArrayItem("SellableProducts", IsNullable = false)]
        public SellableProduct[] SellableProducts { get; set; }
    }
}
