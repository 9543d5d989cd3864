// Stand-in for the framework's GBasic.GConfig: reads and writes an INI file
// ("[Section]" lines, then "Key=Value" lines; ";" starts a comment line; names compare without case).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using GBasic.GDeclaration;

namespace GBasic
{
    public partial class GConfig
    {
        private string _path;
        private readonly List<KeyValuePair<string, List<KeyValuePair<string, string>>>> _sections =
            new List<KeyValuePair<string, List<KeyValuePair<string, string>>>>();

        /// <summary>Reads the file; a missing file is an empty configuration (False, and GB.Error) that WriteSection creates.</summary>
        public bool Init(string path)
        {
            _path = GBasicGlobal.NativePath(path);
            _sections.Clear();
            if (!File.Exists(_path))
            {
                GBGlobal.GB.SetError("INI file not found", EErrorLevel.ELWarning, "GConfig", "Init", path);
                return false;
            }
            List<KeyValuePair<string, string>> current = null;
            foreach (string raw in File.ReadAllLines(_path))
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith(";")) continue;
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    current = Section(line.Substring(1, line.Length - 2).Trim(), true);
                    continue;
                }
                int eq = line.IndexOf('=');
                if (current != null && eq > 0)
                    current.Add(new KeyValuePair<string, string>(line.Substring(0, eq).Trim(), line.Substring(eq + 1).Trim()));
            }
            return true;
        }

        /// <summary>True and the key's value if it exists; else value = defaultValue, False (and GB.Error if reportMissing).</summary>
        public bool ReadString(string section, string key, string defaultValue, ref string value, bool reportMissing = true)
        {
            List<KeyValuePair<string, string>> entries = Section(section, false);
            int at = entries == null ? -1 : entries.FindIndex(e => Same(e.Key, key));
            if (at < 0)
            {
                value = defaultValue;
                if (reportMissing)
                    GBGlobal.GB.SetError("Key [" + section + "] " + key + " not found", EErrorLevel.ELWarning, "GConfig", "ReadString", _path);
                return false;
            }
            value = entries[at].Value;
            return true;
        }

        /// <summary>An integer key; a missing or non-numeric one gives defaultValue and False.</summary>
        public bool ReadLong(string section, string key, int defaultValue, ref int value)
        {
            string text = null;
            int parsed;
            if (ReadString(section, key, "", ref text, false) && int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out parsed))
            {
                value = parsed;
                return true;
            }
            value = defaultValue;
            return false;
        }

        /// <summary>A Boolean key: 1/0, True/False, Yes/No, On/Off; otherwise defaultValue and False.</summary>
        public bool ReadBoolean(string section, string key, bool defaultValue, ref bool value)
        {
            string text = null;
            if (ReadString(section, key, "", ref text, false))
            {
                switch (text.ToLowerInvariant())
                {
                    case "1": case "true": case "yes": case "on": value = true; return true;
                    case "0": case "false": case "no": case "off": value = false; return true;
                }
            }
            value = defaultValue;
            return false;
        }

        /// <summary>Sets the first count keys of the section to their values and writes the file.</summary>
        public bool WriteSection(string section, int count, string[] keys, string[] values)
        {
            List<KeyValuePair<string, string>> entries = Section(section, true);
            for (int i = 0; i < count && i < keys.Length; i++)
            {
                if (string.IsNullOrEmpty(keys[i])) continue;
                int at = entries.FindIndex(e => Same(e.Key, keys[i]));
                var entry = new KeyValuePair<string, string>(keys[i], i < values.Length ? values[i] ?? "" : "");
                if (at < 0) entries.Add(entry); else entries[at] = entry;
            }
            return Write("WriteSection");
        }

        /// <summary>Removes the section and writes the file.</summary>
        public bool DeleteSection(string section)
        {
            _sections.RemoveAll(s => Same(s.Key, section));
            return Write("DeleteSection");
        }

        private bool Write(string method)
        {
            var text = new StringBuilder();
            foreach (var s in _sections)
            {
                text.Append('[').Append(s.Key).AppendLine("]");
                foreach (var e in s.Value) text.Append(e.Key).Append('=').AppendLine(e.Value);
                text.AppendLine();
            }
            try
            {
                string dir = Path.GetDirectoryName(Path.GetFullPath(_path));
                Directory.CreateDirectory(dir);
                File.WriteAllText(_path, text.ToString());
                return true;
            }
            catch (Exception ex)
            {
                GBGlobal.GB.SetError(ex.Message, EErrorLevel.EError, "GConfig", method, _path);
                return false;
            }
        }

        private List<KeyValuePair<string, string>> Section(string name, bool create)
        {
            int at = _sections.FindIndex(s => Same(s.Key, name));
            if (at >= 0) return _sections[at].Value;
            if (!create) return null;
            var entries = new List<KeyValuePair<string, string>>();
            _sections.Add(new KeyValuePair<string, List<KeyValuePair<string, string>>>(name, entries));
            return entries;
        }

        private static bool Same(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
    }
}
