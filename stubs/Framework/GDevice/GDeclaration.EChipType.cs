// Stand-in for the framework's GDevice.GDeclaration.EChipType: the kinds of data carrier (chip or bar code)
// a ticket is on. Its number is the "chip" part of a serial number (see GGDevice.cs).
// GDeclaration is a namespace here, as in GBasic, so that files importing both can name GDeclaration.X.
namespace GDevice.GDeclaration
{
    public enum EChipType
    {
        GCHIP_UNKNOWN = 0,
        GCHIP_CARD_KEY = 1,
        GCHIP_SwatchAccess = 2,
        GCHIP_GemC = 3,
        GCHIP_ISO = 4,
        GCHIP_DESFireEv2_SingleLayer = 5,
        GCHIP_DESFireEv2_DualLayer = 6,
        G_ECO_CARD = 7,
        G_TICKET = 8,
        RF_Flexspace = 9,
        GCHIP_BarCodeInvisibleInterleaved2Of5 = 12
    }
}
