/*
 * Watches the GalveLor Windows service and starts it again when its process ends with a non-zero
 * exit code. Main first uses a named mutex so that only one watcher runs. It then checks that the
 * service is running, finds the service's process by name and waits on it in one-minute slices.
 * When the process ends, the Exited handler stores its exit code in a shared static field,
 * ServiceRestartNeeded reads that field together with the service status, and StartGalveLor starts
 * the service and writes an Application event log entry. After a restart the outer loop looks up
 * the new process and waits again.
 */
using System;
using System.Threading;
using System.ServiceProcess;
using System.Diagnostics;

namespace GalveLorWatcher
{
    class Program
    {
        static String m_programMutexName = "GalveLorWatcher";
        /// <summary>
        /// Used both as the service name for ServiceController and as the process name for
        /// Process.GetProcessesByName, so the service's process must carry this same name.
        /// </summary>
        static String m_serviceName = "GalveLor";
        static ManualResetEvent m_EndEvent = new ManualResetEvent(false);        
        /// <summary>
        /// Written by ServiceProcess_Exited and read by ServiceRestartNeeded; only a non-zero value
        /// allows a restart.
        /// </summary>
        static int GalveLor_ExitCode = 0;

 
        static void Main(string[] args)
        {
            Mutex m = null;            
            System.Diagnostics.Process p = null;
            bool isMonitoring = false;

            // Check if one instance of the program already running
            try
            {
                // OpenExisting succeeds only when the mutex already exists, meaning another
                // watcher is running; otherwise it throws, and the catch creates the mutex.
                Mutex.OpenExisting(m_programMutexName);
                Console.WriteLine("GalveLorWatcher program already running");
                return;
            }
            catch (WaitHandleCannotBeOpenedException)
            {                
                // Passing true makes this process own the mutex until it is closed in the finally
                // block.
                m = new Mutex(true, m_programMutexName);
            }

            // Check if the GalveLor is running. Exit if not.            
            try
            {
                bool isServiceRunning = false;
                ServiceController sc = new ServiceController(m_serviceName);
                // Any status other than Running, such as StartPending or Stopped, counts as not
                // running and ends the program.
                if (sc.Status == ServiceControllerStatus.Running)
                {
                    isServiceRunning = true;
                }                
                sc.Close();

                if (isServiceRunning == false)
                {
                    Console.WriteLine("GalveLor not running. Exiting...");
                    return;
                }
            }
            catch (Exception e)
            {
                // Errors while reading the service status are printed and end the program.
                Console.WriteLine(e.Message);
                return;
            }

            // Monitor the service and exit if the service terminated with 0 exit code            
            try
            {
                while (true)
                {
                    isMonitoring = false;                    
                    // Looked up again on every pass of the outer loop, because after a restart the
                    // service runs in a new process.
                    p = GetServiceProcess();
                    if (p == null)
                    {
                        Console.WriteLine("Error: Cannot obtain handle to GalveLor process. Exiting...");
                        return;
                    }
                     
                    // EnableRaisingEvents must be true for Exited to fire, and the handler is what
                    // records the exit code.
                    p.EnableRaisingEvents = true;
                    p.Exited += new EventHandler(ServiceProcess_Exited);
                    isMonitoring = true;
                    while (isMonitoring)
                    {
                        // Waits at most 60,000 ms, or one minute; on a timeout WaitForExit returns
                        // false and the inner loop simply waits again.
                        if (p.WaitForExit(60000))
                        {
                            isMonitoring = false; // stop monitoring since process terminated                             

                            // With no restart needed (service not Stopped, or exit code zero) the
                            // watcher ends; otherwise it restarts the service and the outer loop
                            // picks up the new process.
                            if (ServiceRestartNeeded(p))
                            {
                                StartGalveLor();
                            }
                            else
                            {                                
                                return;
                            }
                        }                        
                    }                    
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
            finally
            {
                // Closing the mutex lets a later watcher instance start.
                m.Close();
                m.Dispose();
            }            
        }


        /// <summary>
        /// Gets the GalveLor process object if any. Otherwise, returns null.
        /// </summary>
        /// <returns></returns>
        static Process GetServiceProcess()
        {
            Process p = null;

            try
            {
                Process[] proc = Process.GetProcessesByName(m_serviceName);
                if (proc == null || proc.Length == 0)                
                {                    
                    return null;
                }            
                // If several processes share the name, only the first one returned is watched.
                p = proc[0];
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return null;
            }

            return p;
        }


        static void ServiceProcess_Exited(object sender, EventArgs e)
        {            
            Process p = sender as Process;
            
            if (p != null)
            {
                // ExitCode can be read here because the Exited event is raised after the process
                // has ended.
                GalveLor_ExitCode = p.ExitCode;                
            }
            else
                GalveLor_ExitCode = 0;
        }



        /// <summary>
        /// Starts the IxnoNor service if stopped. Returns False if already started! 
        /// </summary>
        /// <returns></returns>
        static bool StartGalveLor()
        {            
            ServiceController sc = null;
            bool isServiceStarted = false;

            try
            {
                sc = new ServiceController(m_serviceName);
                // Only a Stopped service is started; with any other status isServiceStarted stays
                // false.
                if (sc.Status == ServiceControllerStatus.Stopped)
                {
                    // start the service if stopped                    
                    try
                    {
                        sc.Start();                        
                        // Waits up to one minute for Running; a timeout throws and is caught
                        // below, so no event is logged and false is returned.
                        sc.WaitForStatus(ServiceControllerStatus.Running, new TimeSpan(0, 1, 0));

                        string eventMsg = "GalveLorWatcher detected the GalveLor terminated. GalveLor restarted at " + DateTime.Now;

                        // log application event
                        using (EventLog eventLog = new EventLog("Application"))
                        {
                            eventLog.Source = "GalveLorWatcher";
                            // The restart is logged under the GalveLorWatcher source as an Error
                            // entry in the Application log.
                            eventLog.WriteEntry(eventMsg, System.Diagnostics.EventLogEntryType.Error);
                        }

                        isServiceStarted = true;
                    }
                    catch (Exception e)
                    {
                        Console.WriteLine(e.Message);
                    }
                    
                }

                sc.Close();
                return isServiceStarted;
            }
            catch (Exception e)
            {                    
                Console.WriteLine(e.Message);                
                return false;
            }            
        }




        /// <summary>
        /// Returns true if the IxnoNor service is stopped and the monitored process did not exit with a zero exit code.
        /// </summary>
        /// <param name="p"></param>
        /// <returns></returns>
        static bool ServiceRestartNeeded(Process p)
        {            
            ServiceController sc = null;
            bool restartService = false;

            try
            {
                sc = new ServiceController(m_serviceName);

                // Both conditions must hold: for example, a Stopped service with exit code 1 gives
                // true, while Stopped with code 0, or still Running with any code, gives false.
                if (sc.Status == ServiceControllerStatus.Stopped)
                {                                        
                    if (GalveLor_ExitCode != 0) 
                    {
                        restartService = true;
                    }
                }

                sc.Close();
                return restartService;
            }
            catch (ArgumentException e)
            {                
                // An ArgumentException is reported as the service not being openable or not
                // installed, and no restart is made.
                Console.WriteLine(e.Message);
                Console.WriteLine("Error: Could not open GalveLor or service not installed.");
                return false;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);     
                return false;
            }            
        }
    }
}
