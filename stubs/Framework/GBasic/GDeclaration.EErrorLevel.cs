// Stand-in for the framework's GBasic.GDeclaration.EErrorLevel: how grave a GError is.
// GDeclaration is a namespace here, as in GDevice, so that files importing both can name GDeclaration.X.
namespace GBasic.GDeclaration
{
    public enum EErrorLevel
    {
        Major = 1,
        EError = 2,
        ELWarning = 3
    }
}
