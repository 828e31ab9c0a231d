/*
 * Registers a DNS-SD service through the Bonjour API and unregisters it again. DoRegister creates
 * the event manager and hooks its callbacks before registering. It also stores the instance name
 * under EngineName in the TXT record, and keeps the returned handle. DoUnregister stops that
 * handle and clears every reference, so DoRegister can run again.
 */
namespace GALVEFEN.AEZConfig
{
    using System;
    using System.Windows.Forms;
    using Bonjour;

    /// <summary>Message loop of the zero config thread; Bonjour callbacks arrive through it.</summary>
    public class ZConfigApplicationContext : ApplicationContext
    {
    }

    /// <summary>What ZeroConfigThread registers.</summary>
    public class ZConfigServiceParms
    {
        public string ServiceName { get; set; }
        public string InstanceName { get; set; }
        public string ServiceType { get; set; }
        public int PortNumber { get; set; }
    }

    public partial class ZConfigService
    {
        private bool DoRegister(ZConfigServiceParms parms)
        {
            try
            {
                this.m_EventManager = new DNSSDEventManager();
                this.m_EventManager.ServiceRegistered += this.ServiceRegistered;
                this.m_EventManager.OperationFailed += this.OperationFailed;
                TXTRecord txt = new TXTRecord();
                txt.SetValue("EngineName", parms.InstanceName);
                this.m_DNSSDservice = new DNSSDService();
                // A true result only means the request was submitted; ServiceRegistered or
                // OperationFailed arrives later on the event manager.
                this.m_PrimaryDNSSDService = this.m_DNSSDservice.Register(0, 0, parms.ServiceName, parms.ServiceType, null, null, (ushort)parms.PortNumber, txt, this.m_EventManager);
                return true;
            }
            catch (Exception ex)
            {
                this.LastErrorMessage = ex.Message;
                Console.WriteLine(ex.Message);
                this.m_DNSSDservice = null;
            }
            return false;
        }

        private void DoUnregister()
        {
            if (this.m_PrimaryDNSSDService != null)
            {
                // Stop is called only when a handle exists, but the fields are cleared either way,
                // so calling DoUnregister twice does no harm.
                this.m_PrimaryDNSSDService.Stop();
            }
            this.m_PrimaryDNSSDService = null;
            this.m_DNSSDservice = null;
            this.m_EventManager = null;
            this.m_registeredSvcName = null;
        }
    }
}
