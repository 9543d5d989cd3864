// Stand-in for the framework's GBasic.GBasicFile: a file that is checked and deleted.
using System;
using System.IO;
using GBasic.GDeclaration;

namespace GBasic
{
    public partial class GBasicFile
    {
        public string Path { get; set; }

        public bool IsAccessible()
        {
            return !string.IsNullOrEmpty(Path) && File.Exists(GBasicGlobal.NativePath(Path));
        }

        public bool Delete()
        {
            try
            {
                File.Delete(GBasicGlobal.NativePath(Path));
                return true;
            }
            catch (Exception ex)
            {
                GBGlobal.GB.SetError(ex.Message, EErrorLevel.EError, "GBasicFile", "Delete", Path);
                return false;
            }
        }
    }
}
