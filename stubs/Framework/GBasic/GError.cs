// Stand-in for the framework's GBasic.GError: an error's message, level, origin and code.
using GBasic.GDeclaration;

namespace GBasic
{
    public partial class GError
    {
        public GError() { Message = ""; ClassName = ""; Method = ""; Info = ""; Details = ""; }

        public string Message { get; private set; }
        public EErrorLevel Level { get; private set; }
        public string ClassName { get; private set; }
        public string Method { get; private set; }
        public string Info { get; private set; }
        public string Details { get; private set; }
        public int Number { get; private set; }

        public void InitWithString(string message, EErrorLevel level, string className, string method,
                                   string info = "", string details = "", int number = 0, string extra = "")
        {
            Message = message ?? "";
            Level = level;
            ClassName = className ?? "";
            Method = method ?? "";
            Info = info ?? "";
            Details = details ?? "";
            Number = number;
        }

        /// <summary>"Level Number in Class.Method: Message (Info; Details)".</summary>
        public override string ToString()
        {
            string more = string.Join("; ", new[] { Info, Details }).Trim(' ', ';');
            return Level + (Number != 0 ? " " + Number : "") + " in " + ClassName + "." + Method + ": " + Message
                + (more.Length > 0 ? " (" + more + ")" : "");
        }
    }
}
