/*
 * A hidden, minimized form whose lifetime bounds a subscription to the system power-mode event:
 * Load attaches the handler and FormClosing detaches it. On suspend, every engine in
 * IxnoNor.Engines is shut down. On resume, only engines that are enabled in configuration and
 * still off are started again.
 */
using System.Windows.Forms;
using Microsoft.Win32;
using GALVEFEN.AEEngine;

namespace GalveLor
{
    public partial class SystemEventsForm : Form
    {
        public SystemEventsForm()
        {
            InitializeComponent();
        }

        public void PowerModeChangedEventHandler(object sender, PowerModeChangedEventArgs e)
        {
            try
            {
                if (e.Mode == PowerModes.Suspend)
                {
                    foreach (IxnoNor ae in IxnoNor.Engines)
                    {
                        ae.Shutdown();
                    }
                }

                if (e.Mode == PowerModes.Resume)
                {
                    foreach (IxnoNor ae in IxnoNor.Engines)
                    {
                        // Skipping engines disabled in configuration keeps a suspend and resume
                        // cycle from starting engines meant to stay off.
                        if ((ae.Configuration.EngineEnabled == true) && (ae.EngineState == EngineStateType.STATE_OFF))
                        {
                            ae.Start();
                        }
                    }
                }
            }
            catch (System.Exception)
            {
            }
        }

        private void SystemEventsForm_Load(object sender, System.EventArgs e)
        {
            // Setup system event handler
            SystemEvents.PowerModeChanged += new PowerModeChangedEventHandler(PowerModeChangedEventHandler);
        }

        /// <summary>
        /// SystemEvents is static, so a handler left attached would keep this form reachable after
        /// it closes.
        /// </summary>
        private void SystemEventsForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Remove system event handler
            SystemEvents.PowerModeChanged -= new PowerModeChangedEventHandler(PowerModeChangedEventHandler);
        }
    }
}
