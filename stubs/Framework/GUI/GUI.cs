// Stand-in for the till's GUI library: GUIGlobal and its GU object, with the translator of the till's
// global texts (English) and the field check that marks a label of an invalid field.
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using GUI.GDeclaration;

namespace GUI.GDeclaration
{
    public enum EGGUIDglobalMessages
    {
        EcmdOK,
        EcmdCancel
    }
}

namespace GUI
{
    public partial class GUIGlobal
    {
        private static readonly GGUI Shared = new GGUI();

        /// <summary>One object for the whole program, whichever GUIGlobal instance names it.</summary>
        public GGUI GU { get { return Shared; } }
    }

    public partial class GGUI
    {
        public GTranslator Translator { get; private set; }

        public bool Init()
        {
            Translator = new GTranslator();
            return true;
        }

        /// <summary>Shows the label red when the field is not valid; returns valid.</summary>
        public bool IsFieldValid(bool valid, Label label)
        {
            label.ForeColor = valid ? SystemColors.ControlText : Color.Red;
            return valid;
        }
    }

    public partial class GTranslator
    {
        private readonly Dictionary<EGGUIDglobalMessages, string> _texts = new Dictionary<EGGUIDglobalMessages, string>
        {
            { EGGUIDglobalMessages.EcmdOK, "OK" },
            { EGGUIDglobalMessages.EcmdCancel, "Cancel" }
        };

        public string GetGlobalMessage(EGGUIDglobalMessages message) { return _texts[message]; }
    }
}
