using System;
using System.Threading;
using System.Diagnostics;
using System.Runtime.InteropServices;
using GALVEFEN.AEEngine;
using GALVEFEN.AEClocks;
using System.ServiceModel;
using System.ServiceProcess;
using System.Windows.Forms;
using NLog;


namespace GalveLor
{
    /// <summary>
    /// Entry point that runs the engines either under the Service Control Manager or, with a
    /// "-Debug" argument, as a console process driven from the keyboard.
    /// </summary>
    static class Program
    {
        /// <summary>
        /// Gives the debug run a console window of its own, because a service executable is not
        /// started with one.
        /// </summary>
        [DllImport("kernel32.dll")]
        static extern bool AllocConsole();

        [DllImport("kernel32.dll")]
        static extern bool AttachConsole(int pid);

        /// <summary>
        /// Detaches the console allocated for the debug run before the process exits.
        /// </summary>
        [DllImport("kernel32.dll")]
        static extern bool FreeConsole();


        private static GalveLor AEEService = null;

        /// <summary>
        /// Lazily creates the single GalveLor shared by both run modes, so the debug path
        /// and ServiceBase.Run work on the same instance.
        /// </summary>
        public static GalveLor GetGalveLor()
        {
            if (AEEService == null)
            {
                AEEService = new GalveLor();
            }
            return AEEService;
        }

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Process.GetCurrentProcess().EnableRaisingEvents = true;  // In the case the service is a .Net 2.0 exe

            // Any argument at all selects console mode; only "-Debug" (compared
            // case-insensitively) goes on to run the engines, and anything else just prints an
            // error.
            if (args != null && args.Length > 0)
            {
                AllocConsole();
                try
                {
                    // The WCF host is opened before any engine loads, so remote clients can
                    // connect while the engines are still starting.
                    ServiceHost aeEService = new ServiceHost(typeof(GalveLorImpl));
                    if (string.Compare(args[0], "-Debug", true) == 0)
                    {
                        aeEService.Open();

                        // load the service configuration file - this is done in the GalveLor on_start
                        // event that is called by the ServiceBase.Run method;
                        // however we are not actually running the service by ServiceBase.Run to allow debugging
                        // of the actual service executable on our development machines.
                        //
                        // the basic arrangement of the c# ServiceBase class structure is that upon calling Run 
                        // (which looks for the service executable name and starts the service), the OnStart event
                        // is called which we handle by calling the local Start function which attempts to start all
                        // engines, connect to all clocks and then start our windows 'containment' service.
                        GalveLorConfig aeeServiceCfg = new GalveLorConfig();
                        GalveLor ae = GetGalveLor();
                        // Load must run before NotifyMgr is checked and before IxnoNor.Engines
                        // is walked, because here nothing else fills them in the way OnStart does
                        // when run as a service.
                        ae.Load();
                        
                        // A null NotifyMgr means notifications are off, so every later use of it
                        // is guarded.
                        if (ae.NotifyMgr != null)
                        {
                            ae.NotifyMgr.Start();
                            System.Console.WriteLine("Notifications enabled");
                        }
                        else
                        {
                            System.Console.WriteLine("Notifications disabled");
                        }

                        foreach (IxnoNor aee in IxnoNor.Engines)
                        {
                            if (aee.Configuration.EngineEnabled)
                            {
                                // Engines are registered with the notification manager before they
                                // start, so start events can reach it.
                                if (ae.NotifyMgr != null)
                                {
                                    ae.NotifyMgr.AddEngine(aee);
                                }

                                // One engine failing to start is reported and skipped, and the
                                // rest are still started.
                                if (aee.Start() == false)
                                {
                                    string msg = String.Format("Unable to start engine {0}:{1}",
                                         aee.EngineName, aee.LastErrorMessage);
                                    System.Console.WriteLine(msg);
                                }
                                else
                                {
                                    System.Console.WriteLine("Terminal engine {0} started", aee.EngineName);
                               }
                            }
                        }

                        // finally, start a windows service containment thread
                        ae.StartServiceWatcher();

                        // We need to retreive all system events and preform a Post to the Windows message queue.
                        // So we need to create the form from a non-form thread. 
                        Thread messagePumpThread = new Thread(new ThreadStart(ae.RunSystemEventsForm));
                        // The system events form runs on its own thread because the main thread is
                        // held blocked by ReadKey.
                        messagePumpThread.Start();

                        System.Console.WriteLine("IxnoNor Process Started. Press any key to end.");
                        System.Console.ReadKey();

                        // when ending, go through and shut down all enabled engines
                        foreach (IxnoNor aee in IxnoNor.Engines)
                        {
                            // Only enabled engines were started, so only those are shut down.
                            if (aee.Configuration.EngineEnabled)
                            {
                                aee.Shutdown();
                            }
                        }

                        // Configurations are saved after every engine has shut down.
                        ae.SaveEngineConfigurations();

                        ae.StopSystemEventsForm();

                        if (ae.NotifyMgr != null)
                        {
                            // Notifications are stopped before the engines are removed from the
                            // manager.
                            ae.NotifyMgr.Stop();
                            ae.NotifyMgr.RemoveAll();
                        }

                        aeEService.Close();
                    }
                    else
                    {
                        System.Console.WriteLine("Invalid command line. Press any key to end.");
                        System.Console.ReadKey();
                    }
                }
                catch (Exception e)
                {
                    System.Console.WriteLine("Error: " + e.Message);
                    System.Console.WriteLine("Press any key to end.");
                    System.Console.ReadKey();
                }
                // This runs after the catch as well, so the console is freed on both normal and
                // failed exits.
                FreeConsole();
            }
            else
            {
                // let's open our WCF contained service:
                // log a fatal error if we cannot start the service.
                    try
                    {
                        ServiceHost aeEService = new ServiceHost(typeof(GalveLorImpl));
                        // If the host fails to open, ServiceBase.Run is never reached and the only
                        // trace is the fatal log entry.
                        aeEService.Open();

                        // start all our managed engines and windows service containment 
                        ServiceBase[] ServicesToRun = new ServiceBase[] { GetGalveLor() };
                        // Blocks until the service stops, and only then is the WCF host closed.
                        ServiceBase.Run(ServicesToRun);
                        aeEService.Close();
                    }
                    catch (Exception e)
                    {
                        GalveLor.GLogger.Log(LogLevel.Fatal, e, "GalveLor Main", null);
                    }
            }
        }
    }


}
