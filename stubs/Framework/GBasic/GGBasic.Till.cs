// Stand-in for the framework's GBasic.GGBasic.MessageForInit and its EInitMessages (the start-up error texts),
// and for GBasic.GBBoolean, the Boolean value wrapper of the till's records.
namespace GBasic
{
    public partial class GGBasic
    {
        public enum EInitMessages
        {
            EError,
            EErrorMessageFailed
        }

        public static string MessageForInit(EInitMessages message)
        {
            return message == EInitMessages.EError ? "Error while reading" : "Could not load the message file of";
        }
    }

    public partial class GBBoolean
    {
        public bool Value { get; set; }
    }
}
