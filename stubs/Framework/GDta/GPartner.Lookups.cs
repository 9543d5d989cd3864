// Stand-in for the DTA framework's GDta.GPartner, the members that the till's driver calls, read from the
// till's data file (GData/TillData.cs):
//   [Partner <company> <code>]   Label, Type (Customer, Web, Reseller), Contracts = "<company>/<code>" list
using System;
using System.Collections.Generic;
using GBasic;
using GData;

namespace GDta
{
    public partial class GPartner
    {
        public bool Find(GBString companyCode, GBString code)
        {
            string[] v = TillData.Read(TillData.Section("Partner", companyCode.Value, code.Value), "Label", "Type");
            GDeclaration.EPartnerType type;
            if (v == null || !Enum.TryParse(v[1], true, out type)) return false;
            CompanyCode.Value = companyCode.Value;
            Code.Value = code.Value;
            Label.Value = v[0];
            Type = type;
            return true;
        }

        /// <summary>The partner's contracts that the data holds a partner contract for.</summary>
        public List<GPartnerContract> GetContracts()
        {
            var contracts = new List<GPartnerContract>();
            foreach (string key in TillData.ReadList(TillData.Section("Partner", CompanyCode.Value, Code.Value), "Contracts"))
            {
                string[] parts = key.Split('/');
                var contract = new GPartnerContract();
                if (parts.Length == 2 && contract.Find(CompanyCode, Code, new GBString(parts[0]), new GBString(parts[1])))
                    contracts.Add(contract);
            }
            return contracts;
        }

        /// <summary>The order item with that id, if the data holds it (as AbstractOrderItem.Retrieve finds it).</summary>
        public bool GetOrderItemData(GBString orderItemId, GOrder order, ref GOrderItem orderItem)
        {
            if (TillData.Read(TillData.Section("OrderItem", orderItemId.Value), "OrderId") == null) return false;
            orderItem = new GOrderItem();
            return true;
        }
    }
}
