// Stand-in for the outside OCA controller library (Oca.Occ.Proxies.Agents.Events, .Managers.Events,
// Oca.Occ.ControlClasses.Agents): the stream network agent base, and the bases of
// the event handlers through which the OMNEO agent, media clock and firmware manager notifications of Ixdalin.Omneo arrive.
using System;

namespace Oca.Occ.Proxies.Agents.Events
{
    /// <summary>Receives the notifications of an agent.</summary>
    public partial class OcaAgentEventHandler : IDisposable
    {
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }

    /// <summary>Receives the notifications of a media clock.</summary>
    public partial class OcaMediaClockEventHandler : IDisposable
    {
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}

namespace Oca.Occ.Proxies.Managers.Events
{
    /// <summary>Receives the notifications of a firmware manager.</summary>
    public partial class OcaFirmwareManagerEventHandler : IDisposable
    {
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}

namespace Oca.Occ.ControlClasses.Agents
{
    /// <summary>Base of the stream network agents (the OMNEO stream network bridge of Ixdalin.Omneo).</summary>
    public partial class OcaStreamNetwork : OcaAgent
    {
        protected OcaStreamNetwork() { }
    }
}
