/*
 * Carries the line settings for an RS232 channel: port name, baud, data bits, stop bits, parity,
 * handshake, modem fields and line control flags. Stop bits and parity are stored as the integer
 * values of the System.IO.Ports enums, and handshake as the enum member's name. Each setter that
 * validates rejects bad input silently by keeping the previous value, so a caller can only tell a
 * rejected value from an accepted one by reading it back.
 */
using System;
using System.IO.Ports;

using System.Reflection;


namespace GALVEFEN.AEComm
{
    public class CAECommChanSerialArgs : CAECommChanBaseArgs
    {
        protected string m_phoneNumber;
        protected SerialBaud m_baudRate;
        protected int m_dataBits;
        protected int m_stopBits;
        protected int m_parity;
        protected string m_handShake;
        protected string m_modemInitStr;
        protected bool m_dtrEnable;
        protected bool m_rtsEnable;
        protected bool m_autoAnswer;

        /// <summary>
        /// The defaults are COM1 at 57600 baud, 7 data bits, two stop bits, odd parity, no
        /// handshake, DTR and RTS on and auto answer off. Both constructors that take no source run
        /// this first, so an argument that is rejected later falls back to these values.
        /// </summary>
        private void Initialize()
        {
            m_deviceName = "COM1";
            m_baudRate = SerialBaud._57600;
            m_dataBits = 7;
            m_stopBits = (int) System.IO.Ports.StopBits.Two;
            m_parity = (int) System.IO.Ports.Parity.Odd;
            m_handShake = "None";
            m_modemInitStr = "";
            m_dtrEnable = true;
            m_rtsEnable = true;
            m_autoAnswer = false;
            m_commType = CommType.RS232;
        }

        public CAECommChanSerialArgs()
        {
            Initialize();
        }
        // convenience construtor
        //
        public CAECommChanSerialArgs( string devName, SerialBaud baud = SerialBaud._57600,
                                       int databits = 7, int stopbits = (int) System.IO.Ports.StopBits.Two, int parity = (int) System.IO.Ports.Parity.Odd )
        {
            // Settings go through the validating setters, so a rejected argument leaves the
            // default in place. For example, a devName naming a port that is not present keeps
            // COM1, and databits 9 keeps 7.
            Initialize();
            DeviceName = devName;
            BaudRate = baud;
            DataBits = databits;
            StopBits = stopbits;
            Parity = parity;
        }

        public CAECommChanSerialArgs( CAECommChanSerialArgs src )
        {
            // This copy takes every setting from the source, including the modem init string
            // and CommType.
            m_baudRate = src.m_baudRate;
            m_modemInitStr = src.m_modemInitStr;
            m_commType = src.m_commType;
            m_dataBits = src.m_dataBits;
            m_deviceName = src.m_deviceName;
            m_handShake = src.m_handShake;
            m_parity = src.m_parity;
            m_phoneNumber = src.m_phoneNumber;
            m_rdTimeOut = src.m_rdTimeOut;
            m_wrtTimeOut = src.m_wrtTimeOut;
            m_stopBits = src.m_stopBits;
            m_dtrEnable = src.m_dtrEnable;
            m_rtsEnable = src.m_rtsEnable;
            m_autoAnswer = src.m_autoAnswer;
        }

        public override string DeviceName
        {
            get
            {
                return m_deviceName;
            }
            set
            {
                try
                {
                    // The name is accepted only if it matches, ignoring case, a port the system
                    // reports at this moment. Otherwise, or if the port list cannot be read, the
                    // old name stays.
                    string[] portNames = SerialPort.GetPortNames();
                    // check to see if the port is in the list of ones returned 
                    if (Array.FindIndex<string>(portNames, (s)=>{ return String.Equals(s, value, StringComparison.InvariantCultureIgnoreCase);} ) >= 0)
                    {
                        m_deviceName = value;
                    }
                 }
                catch (Exception )
                {
                }
            }
        }

        public string PhoneNumber
        {
            get
            {
                return m_phoneNumber;
            }
            set
            {
                m_phoneNumber = value;
            }
        }
        public string ModemInitString
        {
            get
            {
                return m_modemInitStr;
            }
            set
            {
                m_modemInitStr = value;
            }
        }
        public SerialBaud BaudRate
        {
            get
            {
                return m_baudRate;
            }
            set
            {
                m_baudRate = value;
            }
        }
        public int DataBits
        {
            get
            {
                return m_dataBits;
            }
            set
            {
                // Only 7 or 8 is accepted; 5 and 6, which SerialPort itself allows, are rejected
                // here.
                if( value < 7 || value > 8 )
                {
                    return;
                }
                m_dataBits = value;
            }
        }
        public int StopBits
        {
            get
            {
                return m_stopBits;
            }
            set
            {
                // Accepts the values of StopBits.One through StopBits.OnePointFive, which are 1, 2
                // and 3; StopBits.None (0) is rejected.
                if( value < (int) System.IO.Ports.StopBits.One || value > (int) System.IO.Ports.StopBits.OnePointFive )
                {
                    return;
                }
                m_stopBits = value;
            }
        }
        public int Parity
        {
            get
            {
                    return m_parity;
            }
            set
            {
                // Accepts None, Odd and Even (0 to 2); Mark and Space are rejected.
                if (value < (int) System.IO.Ports.Parity.None || value > (int) System.IO.Ports.Parity.Even)
                {
                    return;
                }
                m_parity = value;
            }
        }
        public string HandShake
        {
            get
            {
                return m_handShake;
            }
            set
            {
                // The value must match a Handshake member name exactly, including case, such as
                // None or RequestToSend. A numeric string is not a defined name and is rejected.
                if (Enum.IsDefined(typeof(System.IO.Ports.Handshake), value))
                {
                    m_handShake = value;
                }
            }
        }
        public bool DTREnable
        {
            get
            {
                return m_dtrEnable;
            }
            set
            {
                m_dtrEnable = value;
            }
        }
        public bool RTSEnable
        {
            get
            {
                return m_rtsEnable;
            }
            set
            {
                m_rtsEnable = value;
            }
        }
        public bool AutoAnswer
        {
            get
            {
                return m_autoAnswer;
            }
            set
            {
                m_autoAnswer = value;
            }
        }

    }    
}
