// Stand-in for the till's GDevice.GDevGlobal and its GDev object: the device library's global state.
namespace GDevice
{
    public partial class GDevGlobal
    {
        private static readonly GDeviceGlobal Shared = new GDeviceGlobal();

        /// <summary>One object for the whole program, whichever GDevGlobal instance names it.</summary>
        public GDeviceGlobal GDev { get { return Shared; } }
    }

    public partial class GDeviceGlobal
    {
        /// <summary>The device library needs the basic library's local folder.</summary>
        public bool Init() { return GBasic.GBGlobal.GB.Init(true); }
    }
}
