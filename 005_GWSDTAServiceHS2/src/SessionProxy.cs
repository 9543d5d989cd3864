/*
 * Defines an internal session proxy that adds no behaviour of its own and hands the session and
 * application proxy to AbstractSessionProxy.
 */
using GDta;
using GDevice;
using GWSDTAService;
using LorvaNor;
using GBasic;
using System.Runtime.Remoting.Messaging;

namespace GWSDTAServiceHS2
{
    internal class SessionProxy : AbstractSessionProxy
    {
        public SessionProxy(Session session, IApplicationProxy appProxy) : base(session, appProxy)
        {
            // do nothing
        }
    }
}
