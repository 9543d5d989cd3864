// Stand-in for the till's GDevice.GPrinterDriver: the base class of a ticket-printer driver; the till
// creates a driver with its GPrinter and calls these members.
using GDevice.GDeclaration;

namespace GDevice
{
    public abstract partial class GPrinterDriver
    {
        protected GPrinterDriver(GPrinter printer) { Printer = printer; }

        public GPrinter Printer { get; private set; }

        public abstract bool Init(bool batchMode, ref string errorMsg);
        public abstract ERequestStatus Edit(GRequest request, ref string stringToPrint);
        public abstract ERequestStatus Cancel(GRequest request);
        public abstract ERequestStatus GetStatus();
        public abstract bool ConfigureAndTest(bool allowConfig);
        public abstract void DeleteConfig();
        public virtual void Dispose() { }
    }
}
