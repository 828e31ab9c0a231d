using System;

namespace GALVEFEN.AEClocks
{
    /// <summary>
    /// Class definition for the clock process input task arguments
    /// The arguments hold a wait time
    /// </summary>
    public class ClockProcessInputTaskArgs : ClockTaskArgs
    {
        protected int m_waitTime;

        public ClockProcessInputTaskArgs()
            : base()
        {
            m_waitTime = 0;
        }

        public int WaitTime
        {
            get
            {
                return (m_waitTime);
            }
            set
            {
                m_waitTime = value;
            }
        }

        /// <summary>
        /// Always returns true without reading cmdArgs, so WaitTime keeps its current value (0
        /// unless set in code).
        /// </summary>
        public override bool ParseTaskArguments(string cmdArgs)
        {
            try
            {

                return true;
            }
            catch(Exception)
            {
                return false;
            }

        }
    }
}
