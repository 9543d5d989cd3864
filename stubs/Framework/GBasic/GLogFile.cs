// Stand-in for the framework's GBasic.GLogFile: appends lines to a log file (a relative name lies under GB.GLocalPath).
using System;
using System.IO;

namespace GBasic
{
    public partial class GLogFile
    {
        private StreamWriter _writer;

        public bool Init(string path)
        {
            CloseLog();
            try
            {
                _writer = new StreamWriter(GBGlobal.GB.ConcatDirectoryFile(GBGlobal.GB.GLocalPath, path), true);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Writes text on a line, after the date and time if withDate; flush writes it through at once.</summary>
        public void Log(string text, bool withDate, bool flush)
        {
            if (_writer == null) return;
            _writer.WriteLine(withDate ? DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff ") + text : text);
            if (flush) _writer.Flush();
        }

        public void CloseLog()
        {
            if (_writer != null) _writer.Dispose();
            _writer = null;
        }
    }
}
