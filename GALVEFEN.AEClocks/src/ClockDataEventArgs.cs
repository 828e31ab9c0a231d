/*
 * Extends the channel data event arguments with clock ID, clock name and engine ID strings, and
 * marks them for data-contract serialization.
 */
using GALVEFEN.AEComm;   // required for CommChannel & EventArgs
using System.Runtime.Serialization;

namespace GALVEFEN.AEClocks
{
    [DataContract]
    public class ClockDataEventArgs : CommChanDataEventArgs
    {
 
        [DataMember]
        public string       ClockID;
        [DataMember]
        public string       ClockName;
        [DataMember]
        public string       EngineID;

        public ClockDataEventArgs()
        {
        }

        public ClockDataEventArgs(CommChanDataEventArgs src)
        {
            // IsOutput and a payload are taken only when src has a non-empty payload. ClockID,
            // ClockName and EngineID are never taken from src and stay null.
            if (src.DataBytes != null && src.DataBytes.Length > 0)
            {
                // A new array is filled by CopyTo, so this instance does not share src's buffer.
                this.DataBytes = new byte[src.DataBytes.Length];
                this.IsOutput = src.IsOutput;
                src.DataBytes.CopyTo(this.DataBytes, 0);
            }
        }
    }
}
