/*
 * Holds the settings every communication channel shares: a device name, a channel type and read
 * and write timeouts. The timeouts are in milliseconds, because the Ethernet channel copies them
 * straight onto socket timeouts. CommType has no setter, so derived argument classes set
 * m_commType in their constructors.
 */
using System.IO.Ports;



namespace GALVEFEN.AEComm
{
    public class CAECommChanBaseArgs
    {
        protected int m_rdTimeOut;
        protected int m_wrtTimeOut;
        protected string m_deviceName;
        protected CommType m_commType;

        public CAECommChanBaseArgs()
        {
            // Both timeouts start at 10000, which the Ethernet channel applies as ten seconds.
            m_rdTimeOut = m_wrtTimeOut = 10000;
        }

        public virtual string DeviceName
        {
            get
            {
                return m_deviceName;
            }
            set
            {
                m_deviceName = value;
            }
        }
        public CommType CommType
        {
            get
            {
                return m_commType;
            }
        }
        public int ReadTimeOut
        {
            get
            {
                return m_rdTimeOut;
            }
            set
            {
                // A negative value is ignored and the previous timeout is kept; zero is accepted.
                if ( value >= 0 )
                {
                    m_rdTimeOut = value;
                 }
            }
        }
        public int WriteTimeOut
        {
            get
            {
                return m_wrtTimeOut;
            }
            set
            {
                if ( value >= 0 )
                {
                    m_wrtTimeOut = value;
                }
            }
        }


    }    
}
