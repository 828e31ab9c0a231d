/*
 * Declares the delegate and enums shared by the clock classes; the controller and sequences store
 * and compare these values. Several enums add names that reuse an existing value, so both names
 * are the same value and cannot be told apart in a comparison or switch.
 */
namespace GALVEFEN.AEClocks
{
    public delegate int WriteClockDataDelegate( AEClock clock, ClockUCSDataRecord dr, string url);

    public enum ClockModelType
    {
        UNKNOWN = 0,
        PRODIGY = 1,
        MAXIMUS =  2,
        MAXIMUSCOLOR =3,
        OPTIMUS = 4,
        FALCON = 5,
        OEM = 6,
        EAGLE = 7,
        PEOPLEPOINT = 8,
    }

    public enum ClockConnectMode
    {
        CLOCK = 0,
        HOST = 1,
    }

    /// <summary>
    /// A run moves through STARTING and RUNNING, with PAUSED while paused, then STOPPING, and back
    /// to STOPPED.
    /// </summary>
    public enum  ClockTaskCtrlStatus
    { 
        TASK_CTRL_STOPPED   = 0,
        TASK_CTRL_STARTING  = 1,
        TASK_CTRL_RUNNING   = 2,
        TASK_CTRL_PAUSED    = 3,
        TASK_CTRL_STOPPING  = 4,
        TASK_CTRL_NONE      = TASK_CTRL_STOPPED,    // idle: no sequence running
        COMPLETED           = TASK_CTRL_STOPPING,   // the report that closes a finished sequence
    }
    public enum ClockStatusEventType
    {
        STATUSUPDATE            = 0,
        TASKUPDATE              = 1, 
        INFORMATION             = 2,
        SEQUENCE_STATUS         = TASKUPDATE,   // task updates carry the active sequence's status
    }

    public enum ClockSequencesStatus
    {
        TASK_SEQUENCE_SUCCESS   = 0,
        TASK_SEQUENCE_ERROR     = 1,
        TASK_SEQUENCE_CANCELED  = 2,
        TASK_SEQUENCE_RUNNING   = 3,
        TASK_SEQUENCE_NOTRUN    = 4,
        /// <summary>
        /// COMPLETED and STOPPED are the success and canceled values under other names, so a
        /// STOPPED result never triggers a retry.
        /// </summary>
        COMPLETED               = TASK_SEQUENCE_SUCCESS,
        STOPPED                 = TASK_SEQUENCE_CANCELED,
    }
  
    public enum ClockTaskSequeceType
    {
        NONE                    = 0,
        SCRIPTFILE              = 1,
        USER                    = 2,
        ENGINE                  = 3,
        /// <summary>
        /// Each alias equals one of the three base types; INFO and IDLE both equal ENGINE.
        /// </summary>
        SCRIPT                  = SCRIPTFILE,
        DIRECTCMD               = USER,
        INFO                    = ENGINE,
        IDLE                    = ENGINE,
    }
 
    public enum ClockTaskStatus
    {
        TASK_UNKNOWN    = 0,
        TASK_NOTRUN     = 1,
        TASK_RUNNING    = 2,
        TASK_PAUSED     = 3,
        TASK_WAITING    = 4,
        TASK_COMPLETE   = 5,
    }

    /// <summary>
    /// Only TASK_SUCCESS lets the controller move to the next task. TASK_CANCELED ends the sequence
    /// as cancelled, and any other value ends it as an error.
    /// </summary>
    public enum ClockTaskResult
    {
        TASK_UNKNOWN            = 0,
        TASK_SUCCESS            = 1,
        TASK_FAIL               = 2,
        TASK_CANCELED           = 3,
    }

}
