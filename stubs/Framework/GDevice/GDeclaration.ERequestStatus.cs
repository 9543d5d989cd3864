// Stand-in for the till's GDevice.GDeclaration.ERequestStatus: what a printer driver reports for a request.
// GDeclaration is a namespace, as in GBasic, so that files importing both can name GDeclaration.X.
namespace GDevice.GDeclaration
{
    public enum ERequestStatus
    {
        EStatusInProcess,
        ESuccess,
        EStatusInError,
        EFailed,
        EWrongTicketCode,
        EDataCarrierInvalid,
        ETicketAlreadyCanceled,
        EReplyNOK
    }
}
