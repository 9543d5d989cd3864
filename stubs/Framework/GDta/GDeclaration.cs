// Stand-in for the DTA framework's GDta.GDeclaration: the enums of the data layer.
namespace GDta.GDeclaration
{
    /// <summary>Access-control type of a company's config.</summary>
    public enum EControlType
    {
        AC_GWS30,
        GWS_DTA_RECEIVE_NTC_HS2,
        NAC
    }

    public enum EPartnerType
    {
        Customer,
        Web,
        Reseller
    }

    /// <summary>How the catalog of a session is published.</summary>
    public enum EPublishType
    {
        None,
        Group
    }

    public enum EOperationType
    {
        SelectMedium
    }
}
