// Stand-in for the framework's GBasic.GBGlobal and its GB object: the library's global state
// (local path, season, last error) and path helpers.
using System;
using System.IO;
using GBasic.GDeclaration;

namespace GBasic
{
    public partial class GBGlobal
    {
        /// <summary>Shared, so that a bare GB (with GBasic.GBGlobal imported) and an instance's .GB are the same object.</summary>
        public static GBasicGlobal GB { get; } = new GBasicGlobal();
    }

    public partial class GBasicGlobal
    {
        public GBasicGlobal()
        {
            GLocalPath = AppDomain.CurrentDomain.BaseDirectory;
            G7Path = GLocalPath;
            ActiveSeasonCode = "";
            Error = new GError();
        }

        /// <summary>Folder that holds LocalIni\ and the logs; the program's folder unless set.</summary>
        public string GLocalPath { get; set; }
        public string G7Path { get; set; }
        public string ActiveSeasonCode { get; set; }
        /// <summary>The last error that a GBasic member reported.</summary>
        public GError Error { get; set; }

        public bool Init(bool batchMode)
        {
            return Directory.Exists(NativePath(GLocalPath));
        }

        public string ConcatDirectoryFile(string directory, string file)
        {
            return Path.Combine(NativePath(directory ?? ""), NativePath(file ?? ""));
        }

        public void ErrorInitMessage(string message, string className, string method)
        {
            SetError(message, EErrorLevel.EError, className, method, "");
        }

        /// <summary>Puts a new GError into Error (earlier references keep theirs).</summary>
        internal void SetError(string message, EErrorLevel level, string className, string method, string info)
        {
            var err = new GError();
            err.InitWithString(message, level, className, method, info);
            Error = err;
        }

        /// <summary>A Windows path ("LocalIni\x.ini") as this system writes it: "\" is a directory separator.</summary>
        internal static string NativePath(string path)
        {
            return path == null ? null : path.Replace('\\', Path.DirectorySeparatorChar);
        }
    }
}
