// Stand-in for the till's database: the stand-ins of GData, GSDControl, GDta and GBasic's GTicketCodeUsage
// read the till's data from the INI file G7Path\TillData.ini that the user writes (see examples/Till/TillData.ini),
// with GBasic.GConfig. Sections are named "<Kind> <key parts>", e.g. [PriceGroup 1 AD].
using System.IO;
using System.Linq;
using GBasic;
using GBasic.GDeclaration;

namespace GData
{
    internal static class TillData
    {
        internal static string FilePath { get { return GBGlobal.GB.ConcatDirectoryFile(GBGlobal.GB.G7Path, "TillData.ini"); } }

        /// <summary>True if the data file exists; else False and GB.Error.</summary>
        internal static bool Available(string className)
        {
            if (File.Exists(FilePath)) return true;
            GBGlobal.GB.SetError("Till data file not found", EErrorLevel.EError, className, "Init", FilePath);
            return false;
        }

        /// <summary>The section's values of these keys ("" if absent); null if the first key is absent.</summary>
        internal static string[] Read(string section, params string[] keys)
        {
            var config = new GConfig();
            config.Init(FilePath);
            var values = new string[keys.Length];
            for (int i = 0; i < keys.Length; i++)
            {
                string value = "";
                if (!config.ReadString(section, keys[i], "", ref value, false) && i == 0) return null;
                values[i] = value;
            }
            return values;
        }

        /// <summary>A section name: the kind, then the key parts separated by blanks.</summary>
        internal static string Section(string kind, params object[] parts) { return kind + " " + string.Join(" ", parts); }

        /// <summary>A comma-separated list, each item trimmed; "" gives none.</summary>
        internal static string[] List(string value)
        {
            return value.Length == 0 ? new string[0] : value.Split(',').Select(item => item.Trim()).ToArray();
        }

        /// <summary>The key's comma-separated list; none if the key is absent.</summary>
        internal static string[] ReadList(string section, string key)
        {
            string[] v = Read(section, key);
            return List(v == null ? "" : v[0]);
        }

        internal static bool Flag(string value) { return value == "1" || value.ToLowerInvariant() == "true"; }
    }
}
