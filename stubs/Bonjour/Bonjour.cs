// Stand-in for the Bonjour SDK COM interop (namespace Bonjour, Interop.Bonjour.dll), which is
// Windows-only. Only the members 008 ZConfigService calls. Nothing is sent onto the network:
// Register answers through the event manager (ServiceRegistered with the full service name).
namespace Bonjour
{
    using System;

    public enum DNSSDFlags { }
    public enum DNSSDError { }
    public enum DNSSDRRType { }
    public enum DNSSDRRClass { }

    public delegate void OperationFailedHandler(DNSSDService service, DNSSDError error);
    public delegate void ServiceRegisteredHandler(DNSSDService service, DNSSDFlags flags, string fullName, string regType, string domain);

    public class DNSSDEventManager
    {
        public event OperationFailedHandler OperationFailed;
        public event ServiceRegisteredHandler ServiceRegistered;

        internal void RaiseServiceRegistered(DNSSDService service, DNSSDFlags flags, string fullName, string regType, string domain)
        {
            ServiceRegistered?.Invoke(service, flags, fullName, regType, domain);
        }
    }

    public class TXTRecord
    {
        private readonly System.Collections.Generic.Dictionary<string, object> m_values = new System.Collections.Generic.Dictionary<string, object>();

        public void SetValue(string key, object value)
        {
            m_values[key] = value;
        }
    }

    public class DNSSDService
    {
        private bool m_stopped;

        /// <summary>
        /// Here Register raises ServiceRegistered at once, before it returns, and announces
        /// nothing. The real Bonjour SDK hands the registration to its daemon and reports through
        /// the event manager later.
        /// </summary>
        public DNSSDService Register(DNSSDFlags flags, uint ifIndex, string name, string regType, string domain, string host, ushort port, TXTRecord record, DNSSDEventManager eventManager)
        {
            string dom = string.IsNullOrEmpty(domain) ? "local." : domain;
            DNSSDService reg = new DNSSDService();
            if (eventManager != null)
            {
                eventManager.RaiseServiceRegistered(reg, flags, name + "." + regType + "." + dom, regType, dom);
            }
            return reg;
        }

        public void Stop()
        {
            m_stopped = true;
        }
    }
}
