/*
 * Event arguments that snapshot an engine's state, name, ID text and details from an IxnoNor at
 * construction. The clock subclass adds either the clock's details or its status, chosen by the
 * event type.
 */
using System;
using GALVEFEN.AEClocks;

namespace GALVEFEN.AEEngine
{
    public class IxnoNorEventArg : EventArgs
    {
        public String EngineName;
        public EngineEventType EngineEvent;
        public EngineStateType EngineState;
        public String EngineID;
        public String Details;

        public IxnoNorEventArg()
        { }

        /// <summary>
        /// EngineEvent is not set here, so it keeps its default, StateChange, the first member of
        /// EngineEventType.
        /// </summary>
        public IxnoNorEventArg(IxnoNor eng)
        {
            EngineState = eng.EngineState;
            EngineName = eng.EngineName;
            EngineID = eng.EngineID.ToString();
            Details = eng.Details;
        }
        public IxnoNorEventArg(EngineEventType e, IxnoNor eng)
        {
            EngineEvent = e;
            EngineState = eng.EngineState;
            EngineName = eng.EngineName;
            EngineID = eng.EngineID.ToString();
            Details = eng.Details;
        }
    }

    public class IxnoNorClockEventArg : IxnoNorEventArg
    {
        public ClockStatusEventArgs ClockStatusInfo;
        public ClockDetails ClockDetailsInfo;

        public IxnoNorClockEventArg()
        { }

        public IxnoNorClockEventArg(IxnoNor eng)
            : base(eng)
        { }
        
        /// <summary>
        /// Only one clock field is filled. AddClock or RemoveClock fills ClockDetailsInfo, and any
        /// other type, such as ClockUpdate, fills ClockStatusInfo and leaves ClockDetailsInfo null.
        /// </summary>
        public IxnoNorClockEventArg(IxnoNor eng, EngineEventType e, AEClock clock)
            : base(eng)
        {
            if (e == EngineEventType.AddClock || e == EngineEventType.RemoveClock)
            {
                ClockDetailsInfo = clock.GetClockDetails();
            }
            else
            {
                ClockStatusInfo = new ClockStatusEventArgs(clock);
            }

            // Set here because base(eng) leaves EngineEvent at its default.
            EngineEvent = e;
        }

        public IxnoNorClockEventArg(IxnoNor eng, EngineEventType e, ClockStatusEventArgs args)
            : base(eng)
        {
            EngineEvent = e;
            ClockStatusInfo = new ClockStatusEventArgs(args);
        }
    }
}
