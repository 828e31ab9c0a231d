/*
 * Event data that pairs an AEClock with one ClockUCSDataRecord. The parameterless constructor
 * leaves both null, and the other stores the references it is given.
 */
using System;


namespace GALVEFEN.AEClocks
{
    public class ClockDataRecordEventArgs : EventArgs
    {
        public AEClock                      Clock;
        public ClockUCSDataRecord           DataRecord;

        public ClockDataRecordEventArgs()
        {
        }

        public ClockDataRecordEventArgs(AEClock clk, ClockUCSDataRecord dataRec)
        {
            this.Clock      = clk;
            this.DataRecord = dataRec;
        }
    }
}
