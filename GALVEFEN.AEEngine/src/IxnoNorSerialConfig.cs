/*
 * Extends the engine configuration for serial lines with modem script and auto-answer directories
 * and default port settings. Each override runs the base step and adds its own part. SetDefaults
 * names an unnamed engine "Serial" before the base defaults are built. CreateDirectories adds the
 * modem and auto-answer folders after the base folders, and ReadSettings and WriteSettings handle
 * the two extra paths in the same registry key once the base call has succeeded. Because the base
 * constructor calls the virtual SetDefaults, these defaults are in place before either constructor
 * body here runs.
 */
using System;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using GALVEFEN.AEComm;
using Microsoft.Win32;
using GALVEFEN.AEUtil;
using System.IO;
using System.IO.Ports;

namespace GALVEFEN.AEEngine
{
    [DataContract]
    public class IxnoNorSerialConfig : IxnoNorConfig,IAEEngineSerialConfig
    {
        ////////////////////////////////////////////
        // serial port specifics
        private const string DfltModemScriptDirName = "ModemScripts";
        /// <summary>
        /// The same text serves as both the default folder name and the registry value name for the
        /// modem script path.
        /// </summary>
        private const string ModemScriptDirRegName = "ModemScripts";
        private const string DfltAutoAnsDirName = "AutoAns";
        private const string AutoAnsDirRegName = "AutoAnsDir";

        ///////////////////////////////////////////////
        // serial port defaults
        // these should be edited as private data members
        // so they are serialized autmatically.
        //

        protected string m_modemScriptPath;
        protected string m_autoAnsPath;
        /// <summary>
        /// Port defaults; the modem init, auto-answer, RTS and DTR settings are not data members,
        /// so after deserialization they hold the values from SetDefaults.
        /// </summary>
        private SerialBaud m_baudRateDefault;
        private int m_defaultDataBits;
        private StopBits m_defaultStopBits;
        private Parity m_defaultParity;
        private Handshake m_defaultHandshake;
        private string m_defaultModemInit;
        private bool m_defaultAutoAns;
        private bool m_bScanforClocks;
        private bool m_defaultRTSEnable;
        private bool m_defaultDTREnable;
        private bool m_bAutoDataPoll;

        /// <summary>
        /// Default constructor.
        /// youy must derive a datacontract object from this class an add yor own default serialization
        /// and deserialization objects if you decide to use custom attributes for serialization.
        /// </summary>
        public IxnoNorSerialConfig()
            : base()
        {
        }

        /// <summary>
        /// Constructor based on the configuration name.  
        /// </summary>
        /// <param name="name"></param>
        public IxnoNorSerialConfig(string name) : base(name)
        {
        }

        protected override void SetDefaults()
        {
            // The name must exist before base.SetDefaults so that the base can build its directory
            // paths from it.
            if (string.IsNullOrEmpty(EngineName)) EngineName = "Serial";
            base.SetDefaults();

            // These setters raise IsModified after base.SetDefaults cleared it, so a new serial
            // config reports IsReady false until ReadSettings clears the flag.
            this.EngineConfigType = EngineConfigType.Serial;
            // For EngineName "Serial" this is <appdir>\Serial\ModemScripts, and AutoAns sits
            // beside it.
            this.ModemScriptPath = Path.Combine(this.EnginePath, DfltModemScriptDirName);
            this.AutoAnsPath = Path.Combine(this.EnginePath, DfltAutoAnsDirName);
            m_baudRateDefault = SerialBaud.BPS_57600;

            m_defaultDataBits = 7;
            m_defaultStopBits = StopBits.Two;
            m_defaultParity = Parity.Odd;
            m_defaultHandshake = System.IO.Ports.Handshake.None;
            m_defaultModemInit = "";
            m_defaultAutoAns = false;
            // defaults for GALVEFEN-XXXX communications interface
            m_defaultRTSEnable = true;
            m_defaultDTREnable = true;
            m_bAutoDataPoll = true;   // don't want to auto poll for sites with multiple clocks per line
            m_bScanforClocks = true;    // true if not unmanned, but should it be default true?

        }

        /// <summary>
        /// base.Initialize reaches this class's CreateDirectories through virtual dispatch, so the
        /// result also covers the modem and auto-answer folders.
        /// </summary>
        public override bool Initialize()
        {
            try
            {
                if (base.Initialize()) m_bReady = true;
                else m_bReady = false;
                return m_bReady;
            }
            catch (Exception)
            {
                m_bReady = false;
                return m_bReady;
            }
        }

        protected override bool CreateDirectories()
        {
            //
            // Create needed directories if they don't exist.
            //
            // Directories are created in the order you would tend to use them.
            // Ultimately you should still check to see if they are created in your code, because
            // the user can delete these direcoties from the configuration screen...
            //
            // general approach is to store a working script in proper directory,
            // problem scripts are moved to the problem directory.

            try
            {
                // Computed before the base call; a null EngineName throws here and the catch
                // returns false.
                string appdir = System.IO.Path.Combine(IxnoNor.ATSAEAppDir, EngineName);
                // The serial folders are created only when all base folders exist; otherwise false
                // is returned and nothing below runs.
                if (base.CreateDirectories())
                {
                    if (string.IsNullOrEmpty(ModemScriptPath))
                    {
                        ModemScriptPath = Path.Combine(appdir, DfltModemScriptDirName);
                        IsModified = true;
                    }
                    if (!Directory.Exists(ModemScriptPath)) Directory.CreateDirectory(ModemScriptPath);
                    // ModemProblemPath is derived from ModemScriptPath, so it is checked only
                    // after that path has been filled.
                    if (!Directory.Exists(this.ModemProblemPath)) Directory.CreateDirectory(ModemProblemPath);
                    if (string.IsNullOrEmpty(AutoAnsPath))
                    {
                        AutoAnsPath = Path.Combine(appdir, DfltAutoAnsDirName);
                        IsModified = true;
                    }
                    if (!Directory.Exists(AutoAnsPath)) Directory.CreateDirectory(AutoAnsPath);
                    // Likewise, AutoAnsProblemPath needs AutoAnsPath to be set first, or
                    // Path.Combine throws.
                    if (!Directory.Exists(AutoAnsProblemPath)) Directory.CreateDirectory(AutoAnsProblemPath);
                    return true;
                }
                return false;
            }
            catch (Exception)
            {
                m_bReady = false;
                return false;
            }
        }
        /// <summary>
        /// Not a data member, so its value after deserialization comes from SetDefaults or a later
        /// ReadSettings.
        /// </summary>
        public string AutoAnsPath { get { return m_autoAnsPath; }
            set { m_autoAnsPath = value;
                IsModified = true;
            }
        }

        /// <summary>
        /// Has no null guard: throws while AutoAnsPath is null.
        /// </summary>
        public string AutoAnsProblemPath { get { return Path.Combine(this.AutoAnsPath, "Problem"); } }

        [DataMember]
        public string ModemScriptPath { get { return m_modemScriptPath; }
            set
            {
                m_modemScriptPath = value;
                IsModified = true;
                // the path doesn't exist, it will be created.
            }
        }
        /// <summary>
        /// Has no null guard: throws while ModemScriptPath is null.
        /// </summary>
        public string ModemProblemPath { get { return Path.Combine(ModemScriptPath, "Problem"); } }

        // serial specific items
        [DataMember]
        public SerialBaud DefaultBaudRate { get { return this.m_baudRateDefault; }
            set { m_baudRateDefault = value;
                IsModified = true;
            }
        }
        [DataMember]
        public int DefaultDataBits { get { return m_defaultDataBits; }
            set { m_defaultDataBits = value;
                IsModified = true;
            }
        }
        [DataMember]
        public StopBits DefaultStopBits { get { return m_defaultStopBits; }
            set { m_defaultStopBits = value;
                IsModified = true;
            
            }
        }
        [DataMember]
        public Parity DefaultParity { get { return m_defaultParity; }
            set { m_defaultParity = value;
                IsModified = true;
            }
        }
        [DataMember]
        public Handshake DefaultHandShake
        {
            get { return m_defaultHandshake; }
            set
            {
                m_defaultHandshake = value;
                IsModified = true;
            }
        }

        public bool DefaultAutoAnswer { get { return m_defaultAutoAns; }
            set { m_defaultAutoAns = value;
                IsModified = true;
            }
        }
        public string DefaultModemInit { get { return m_defaultModemInit; }
            set { m_defaultModemInit = value;
                IsModified = true;
            }
        }
        public bool DefaultDTREnable { get { return m_defaultDTREnable; }
            set { m_defaultDTREnable = value;
                IsModified = true;
            }
        }
        public bool DefaultRTSEnable { get { return m_defaultRTSEnable; }
            set { m_defaultRTSEnable = value;
                IsModified = true;
            }
        }
        [DataMember]
        public bool EnableClockScan
        {
            get { return m_bScanforClocks; }
            set { m_bScanforClocks = value;
                IsModified = true;
            }
        }
        [DataMember]
        public bool AutoDataPoll
        {
            get { return m_bAutoDataPoll; }
            set
            {
                m_bAutoDataPoll = value;
                IsModified = true  ;
            }
        }
        /// <summary>
        /// NOT IN USE
        /// </summary>
        /// <param name="portname"></param>
        /// <returns></returns>
        public CAECommChanSerialArgs GetCommSetting(string portname)
        {
            string cregkey = EngineRegistryPath + "\\" + portname;
            RegistryKey econfigkey = EngineRegistryKey();
            return null;
        }

        /// <summary>
        /// The base reads first, and its -1 is returned unchanged. After a successful base read,
        /// only the Serial engine type is accepted; any other type returns -1. Unlike the base,
        /// this override has no try block, so a failing registry read here reaches the caller.
        /// </summary>
        public override int ReadSettings()
        {
            // base class should have created the basic directory tree.
            int iret;
            string regstr;
            String ERegPath = EngineRegistryPath;
            iret=base.ReadSettings();
            if (iret >= 0)
            {
                switch (this.EngineConfigType)
                {
                    // Each missing or empty value writes the current default path back into the
                    // registry, as the base does for its paths.
                    case EngineConfigType.Serial:
                        // do the modem and auto answer paths.
                        regstr = (string)Registry.GetValue(ERegPath, ModemScriptDirRegName, "");
                        if (!string.IsNullOrEmpty(regstr))
                        {
                            ModemScriptPath = regstr.TrimEnd(new char[] { '\\', ' ' });
                        }
                        else
                            Registry.SetValue(ERegPath, ModemScriptDirRegName, ModemScriptPath, RegistryValueKind.String);

                        regstr = (string)Registry.GetValue(ERegPath, AutoAnsDirRegName, "");
                        if (!string.IsNullOrEmpty(regstr))
                        {
                            AutoAnsPath = regstr.TrimEnd(new char[] { '\\', ' ' });
                        }
                        else
                            Registry.SetValue(ERegPath, AutoAnsDirRegName, AutoAnsPath, RegistryValueKind.String);
                        // The path setters raised IsModified again after the base had cleared it.
                        IsModified = false;
                        iret = 1;
                        break;
                    default:
                        return -1;
                }
              
            }

            return iret;
        }
        public override int WriteSettings()
        {

            try  // maintained to be consistant.
            {
                int iret;
                String ERegPath = EngineRegistryPath;
                // The two serial paths are written only when every base write succeeded.
                iret = base.WriteSettings();
                if (iret >= 0)
                {
                    Registry.SetValue(ERegPath, ModemScriptDirRegName, ModemScriptPath, RegistryValueKind.String);
                    Registry.SetValue(ERegPath, AutoAnsDirRegName, AutoAnsPath, RegistryValueKind.String);
                }
                else return -1;
            }
            catch (Exception )
            {
                return -1;
            }
            return 1;
        }

    }

}
