// Stand-in for the till's GXComboBox.GComboBox: a drop-down list of items (code, suffix, label) that the
// program selects by code and suffix; it raises Change when the selection changes.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using GBasic;

namespace GXComboBox
{
    public partial class GComboBox : ComboBox, ISupportInitialize
    {
        public GComboBox() { DropDownStyle = ComboBoxStyle.DropDownList; }

        public event EventHandler Change;

        /// <summary>Font size in points.</summary>
        public short FontSize
        {
            get { return (short)Font.Size; }
            set { Font = new Font(Font.FontFamily, value); }
        }

        public bool GEnabled { get { return Enabled; } set { Enabled = value; } }
        /// <summary>Shows "code label" when True (the code alone when False).</summary>
        public bool VisibleText { get; set; } = true;
        // Designer settings of the till's control that this stand-in keeps without using.
        public string Mask { get; set; }
        public bool Tabul { get; set; }
        public double TextProportion { get; set; }
        public bool UpperLower { get; set; }

        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>Replaces the items; nothing is selected afterwards.</summary>
        public void SetItemList(GItemList list)
        {
            Items.Clear();
            foreach (GItem item in list) Items.Add(new Entry(item, VisibleText));
            SelectedIndex = -1;
        }

        public void SelectItemByCodeAndSuffix(string code, string suffix)
        {
            for (int i = 0; i < Items.Count; i++)
            {
                GItem item = ((Entry)Items[i]).Item;
                if (item.Code == code && item.Suffix == suffix) { SelectedIndex = i; return; }
            }
        }

        public string GetSelectedCode() { return SelectedItem == null ? "" : ((Entry)SelectedItem).Item.Code; }
        public string GetSelectedSuffix() { return SelectedItem == null ? "" : ((Entry)SelectedItem).Item.Suffix; }

        protected override void OnSelectedIndexChanged(EventArgs e)
        {
            base.OnSelectedIndexChanged(e);
            Change?.Invoke(this, e);
        }

        private sealed class Entry
        {
            internal Entry(GItem item, bool withLabel) { Item = item; _text = withLabel ? item.Code + "  " + item.Label : item.Code; }
            internal readonly GItem Item;
            private readonly string _text;
            public override string ToString() { return _text; }
        }
    }
}
