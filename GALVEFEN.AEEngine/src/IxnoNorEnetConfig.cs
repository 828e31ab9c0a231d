/*
 * Holds the settings of an Ethernet engine, adding a listen port and a discoverable flag to the
 * base engine config as data-contract members. Reading and writing call the base class first and
 * only read or write the listen port in the registry when the base call returned zero or more;
 * this code never stores Discoverable in the registry.
 */
using System;
using System.Runtime.Serialization;
using System.Data.SQLite;
using NLog;
using AEIntDef;
using Microsoft.Win32;

namespace GALVEFEN.AEEngine
{
    /// <summary>
    /// Configuration of an Ethernet engine
    /// </summary>
    [DataContract]
    public class IxnoNorEnetConfig : IxnoNorConfig, IAEEngineEnetConfig
    {
        public const int AE_DEFAULT_PORT = 2500;  // IxnoNor listen port
        private const string engineTypeName = "Ethernet";

        #region member vars

        protected int               m_listenPort;
        protected bool              m_bDiscoverable;
        #endregion

        #region constructors
        public IxnoNorEnetConfig()
            : base()
        {
            m_listenPort = AE_DEFAULT_PORT;
            m_bDiscoverable = true;
        }

        public IxnoNorEnetConfig(string name) 
            : base(name)
        {
        }

        public IxnoNorEnetConfig(string name, int port) 
            : base(name)
        {
            // The port is stored directly, so this constructor keeps a port of zero or less that
            // the ListenPort setter would refuse.
            m_listenPort = port;
        }

        protected override void SetDefaults()
        {
            // A name that is already set, such as one passed to a constructor, is kept; only a
            // null or empty name becomes Ethernet.
            if (String.IsNullOrEmpty(EngineName))
            {
                EngineName = engineTypeName;
            }
            base.SetDefaults();

            // These run after the base defaults, so the Ethernet type, port 2500 and discoverable
            // flag win over anything the base sets.
            EngineConfigType = EngineConfigType.Ethernet;
            m_listenPort = AE_DEFAULT_PORT;
            m_bDiscoverable = true;
        }
        #endregion //constructors

        #region properties
        [DataMember]
        public int ListenPort
        {
            get { return m_listenPort; }
            set
            {
                // A zero or negative port is dropped silently, leaving both the old port and
                // IsModified unchanged.
                if (value > 0)
                {
                    m_listenPort        = value;
                    this.IsModified     = true;
                }
            }
        }

        [DataMember]
        public bool Discoverable
        {
            get { return m_bDiscoverable; }
            // IsModified is set even when the new value equals the old one.
            set { m_bDiscoverable = value; IsModified = true; }
        }
        #endregion properties
 
        public override int ReadSettings()
        {
            int iRet;
            string path = EngineRegistryPath;
            iRet = base.ReadSettings();
            if (iRet >= 0)
            {
                // A stored type other than Ethernet gives -1 even after a successful base read; a
                // missing ListenPort value falls back to 2500.
                switch (EngineConfigType)
                {
                    case EngineConfigType.Ethernet:
                        m_listenPort = (int)Registry.GetValue(path, "ListenPort", AE_DEFAULT_PORT);
                        iRet = 1;
                        break;
                    default:
                        iRet = -1;
                        break;
                }
            }
            return iRet;
        }

        public override int WriteSettings()
        {
            try
            {
                int iRet;
                string path = EngineRegistryPath;
                // The port is written only when the base settings were stored (result 0 or above);
                // otherwise the base result is returned.
                iRet = base.WriteSettings();
                if (iRet >= 0)
                {
                    Registry.SetValue(path, "ListenPort", ListenPort, RegistryValueKind.DWord);
                }
                // Any success from the base becomes 1, so the base's own positive codes are not
                // passed on; a thrown exception gives -1.
                return (iRet >= 0) ? 1 : iRet;
            }
            catch (Exception)
            {
                return -1;
            }
        }

    }
}
