/*
 * Publishes a DNS-SD service through Bonjour on a dedicated STA thread and removes it on request.
 * Publish checks that the Bonjour Windows service is running, then starts one worker thread
 * carrying the parameters. The worker registers, runs a message loop on an application context
 * until that loop is exited, then unregisters. UnPublish ends the loop by exiting the context, and
 * Dispose and the finalizer both route to UnPublish once. Failures are not thrown to callers; they
 * are recorded in LastErrorMessage and written to the console.
 */
namespace GALVEFEN.AEZConfig
{
    using System;
    using System.Runtime.CompilerServices;
    using System.ServiceProcess;
    using System.Threading;
    using System.Windows.Forms;
    using Bonjour;

    public partial class ZConfigService : IDisposable
    {
        private DNSSDEventManager m_EventManager = null;
        /// <summary>
        /// ZeroConfigThread registers only while this is null; otherwise the worker ends at once
        /// without registering.
        /// </summary>
        private DNSSDService m_DNSSDservice = null;
        private DNSSDService m_PrimaryDNSSDService;
        /// <summary>
        /// Non-null while a publish is active, so Publish refuses a second start; UnPublish clears
        /// it so a later Publish can start a fresh thread.
        /// </summary>
        private Thread m_zconfigThread;
        /// <summary>
        /// Set by the worker just before its message loop starts. If UnPublish runs before then,
        /// there is nothing to exit and the loop keeps running.
        /// </summary>
        private ZConfigApplicationContext m_zconfigAppContext;
        /// <summary>
        /// Holds the full name from the last ServiceRegistered, and ServiceLost resets it to null.
        /// </summary>
        private string m_registeredSvcName = null;
        private bool disposed = false;

        public ZConfigService()
        {
        }

        ~ZConfigService()
        {
            // The flag is ignored by Dispose(bool), so finalization also calls UnPublish.
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // Set before UnPublish so repeated Dispose calls do nothing.
                this.disposed = true;
                this.UnPublish();
            }
        }

        private bool IsBonjourReady()
        {
            try
            {
                // A missing Windows service of this name makes the status check throw, which is
                // reported as not running.
                ServiceController controller = new ServiceController("Bonjour Service");
                if (controller.Status == ServiceControllerStatus.Running)
                {
                    return true;
                }
                // Waits up to 15 seconds. A timeout throws, so the catch below reports the service
                // as not running and returns false.
                controller.WaitForStatus(ServiceControllerStatus.Running, new TimeSpan(0, 0, 15));
                return true;
            }
            catch (Exception ex)
            {
                this.LastErrorMessage = "Zeroconfig (Bonjour) service is not running";
                Console.WriteLine(ex.Message);
            }
            return false;
        }

        private void OperationFailed(DNSSDService sref, DNSSDError error)
        {
            Console.WriteLine("Zero Config Operation Failed: error code: " + error);
        }

        public void QueryAnswered(DNSSDService service, DNSSDFlags flags, uint ifIndex, string fullName, DNSSDRRType rrtype, DNSSDRRClass rrclass, object rdata, uint ttl)
        {
        }

        private void ServiceFound(DNSSDService sref, DNSSDFlags flags, uint ifIndex, string serviceName, string regType, string domain)
        {
        }

        private void ServiceLost(DNSSDService sref, DNSSDFlags flags, uint ifIndex, string serviceName, string regType, string domain)
        {
            Console.WriteLine("Service " + serviceName + " has been lost. ");
            this.m_registeredSvcName = null;
        }

        private void ServiceRegistered(DNSSDService sref, DNSSDFlags flags, string fullName, string serviceType, string domain)
        {
            Console.WriteLine("Service " + fullName + " has been added. ");
            Console.WriteLine("Service Type = " + serviceType + " domain = " + domain);
            this.m_registeredSvcName = fullName;
        }

        private void ServiceResolved(DNSSDService sref, DNSSDFlags flags, uint ifIndex, string fullName, string hostName, ushort port, TXTRecord txtRecord)
        {
        }

        public bool Publish(string svcName, string engName, string svcType, string domain, int port)
        {
            try
            {
                // Cleared first so a message from an earlier call does not survive a success.
                this.LastErrorMessage = "";
                if (!this.IsBonjourReady())
                {
                    throw new Exception("Error publishing " + svcName + " service. Zero config (Bonjour) service not running.");
                }
                if (this.m_zconfigThread == null)
                {
                    this.m_zconfigThread = new Thread(new ParameterizedThreadStart(this.ZeroConfigThread));
                    // The worker hosts a Windows Forms message loop, which needs a single-threaded
                    // apartment.
                    this.m_zconfigThread.SetApartmentState(ApartmentState.STA);
                    this.m_zconfigThread.Name = "Zero Config Thread";
                    ZConfigServiceParms parms = new ZConfigServiceParms();
                    parms.ServiceName = svcName;
                    parms.InstanceName = engName;
                    parms.ServiceType = svcType;
                    parms.PortNumber = port;
                    this.m_zconfigThread.Start(parms);
                    // Returns once the thread starts, before registration is done. A later
                    // registration failure shows only in LastErrorMessage.
                    return true;
                }
                throw new Exception("Error publishing " + svcName + " service. Service already running.");
            }
            catch (Exception exception)
            {
                this.LastErrorMessage = exception.Message;
                Console.WriteLine(this.LastErrorMessage);
            }
            return false;
        }

        public void UnPublish()
        {
            try
            {
                Console.WriteLine("UnPublish called");
                this.LastErrorMessage = "";
                if (this.m_zconfigAppContext != null)
                {
                    // The field is copied and nulled before ExitThread, so the context is exited
                    // at most once.
                    ZConfigApplicationContext appContext = this.m_zconfigAppContext;
                    this.m_zconfigAppContext = null;
                    appContext.ExitThread();
                }
                // Cleared without waiting for the worker to finish, so a new Publish can start
                // another thread.
                this.m_zconfigThread = null;
            }
            catch (Exception exception)
            {
                this.m_zconfigThread = null;
                this.LastErrorMessage = exception.Message;
                Console.WriteLine(this.LastErrorMessage);
            }
        }

        private void ZeroConfigThread(object o)
        {
            if (this.m_DNSSDservice == null)
            {
                ZConfigServiceParms parms = o as ZConfigServiceParms;
                if (this.DoRegister(parms))
                {
                    this.m_zconfigAppContext = new ZConfigApplicationContext();
                    // Blocks this thread until ExitThread is called on the context.
                    Application.Run(this.m_zconfigAppContext);
                    // Runs only after the loop has ended, so unregistration happens on the same
                    // thread as registration.
                    this.DoUnregister();
                    this.m_zconfigAppContext = null;
                }
                else
                {
                    this.LastErrorMessage = "Unable to register zeroconfig service ";
                }
            }
        }

        /// <summary>
        /// An empty string after a call means no error was recorded by that call.
        /// </summary>
        public string LastErrorMessage { get; set; }
    }
}
