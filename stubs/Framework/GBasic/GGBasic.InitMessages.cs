// Stand-in for the framework's GBasic.GGBasic.MessageForInit and its EInitMessages (the start-up error texts).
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
}
