// Stand-in for the framework's GBasic.GMMessage: a program's message file, an INI file with one section per
// message domain and one "number=text" line per message, e.g. "[0]" then "3=Connection OK".
namespace GBasic
{
    public partial class GMMessage
    {
        private readonly GConfig _file = new GConfig();

        /// <summary>Loads the message file; False if it is missing.</summary>
        public bool Init(string path) { return _file.Init(path); }

        /// <summary>The message's text; "" if the file has none.</summary>
        public string FindMessage(int domain, int id)
        {
            string text = "";
            _file.ReadString(domain.ToString(), id.ToString(), "", ref text, false);
            return text;
        }
    }
}
