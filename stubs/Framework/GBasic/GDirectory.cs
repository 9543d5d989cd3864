// Stand-in for the framework's GBasic.GDirectory: a folder that is checked for access.
using System.IO;
using GBasic.GDeclaration;

namespace GBasic
{
    public partial class GDirectory
    {
        public string Root { get; set; }

        /// <summary>True if Root exists; else False and GB.Error.</summary>
        public bool IsAccessible()
        {
            if (!string.IsNullOrEmpty(Root) && Directory.Exists(GBasicGlobal.NativePath(Root))) return true;
            GBGlobal.GB.SetError("Directory not accessible", EErrorLevel.EError, "GDirectory", "IsAccessible", Root);
            return false;
        }
    }
}
