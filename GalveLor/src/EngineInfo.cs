/*
 * Holds plain snapshots of an engine and of a clock. EngineInfo.CopyFrom fills an existing
 * EngineInfo from an IxnoNor and reports whether it succeeded. ClockInfo is only a set of public
 * fields with no behaviour.
 */
using System;
using System.ServiceProcess;
using System.Configuration.Install;
using System.Timers;
using System.Xml.Serialization;

using GALVEFEN.AEEngine;
using GALVEFEN.AEClocks;

namespace GalveLor
{
    public class EngineInfo
    {
        /// <summary>
        /// Returns false instead of throwing if reading any engine member fails, such as a null
        /// Configuration. Members assigned before the failure stay set, so a false result can leave
        /// info partly filled.
        /// </summary>
        public static bool CopyFrom(IxnoNor eng, EngineInfo info)
        {
            try
            {
                info.Name = eng.EngineName;
                info.ConfigTypeName = eng.Configuration.EngineConfigType;
                info.Details = eng.Details;
                info.EngineID = eng.EngineID.ToString();
                info.State = eng.EngineState;
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public string Name { get; set; }        
        public string EngineID { get; set; }       
        public EngineStateType State { get; set; }
        public EngineConfigType ConfigTypeName { get; set; }
        public string Details { get; set; }
    }


    public class ClockInfo
    {
        public string Name;
        public string ClockID;
        public string EngineID;

        public ClockModelType ClockModel;
        
        public ClockStatus Status;
        public string ClockMessage;
        public string TaskMessage;
        public string SequenceMessage;
        public string ErrorMessage;
    }
}
