/*
 * Describes a clock status event: the clock's identity, status and messages, plus task and
 * sequence status. Instances are built from explicit values, copied field by field from another
 * instance, or filled from an AEClock's current state.
 */
using System;
using System.Threading.Tasks;

namespace GALVEFEN.AEClocks
{
    public class ClockStatusEventArgs : EventArgs
    {

        public ClockStatusEventType     ClockEventType;

        public String                   ClockName;
        public String                   ClockID;
        public ClockStatus              ClockStatus;
        public String                   ClockMessage;
        public String                   ClockErrorMessage;

        public String                   TaskMessage;
        public ClockTaskCtrlStatus      TaskStatus;

        public ClockSequencesStatus     SequenceStatus;
        public String                   SequenceMessage;

        public System.Guid              sequenceID;

        public ClockStatusEventArgs()
            : base()
        {
            
        }

        /// <summary>
        /// Sets only ClockStatus and ClockMessage. Name, ID, event type, task and sequence fields
        /// keep their defaults.
        /// </summary>
        public ClockStatusEventArgs(ClockStatus s, String message)
        {
            ClockStatus     = s;
            ClockMessage    = message;
        }
        
        /// <summary>
        /// Copies every field of src, so changing the copy leaves src unchanged.
        /// </summary>
        public ClockStatusEventArgs(ClockStatusEventArgs src)
        {
            ClockEventType = src.ClockEventType;

            ClockName           = src.ClockName;
            ClockID             = src.ClockID;
            ClockStatus         = src.ClockStatus;
            ClockMessage        = src.ClockMessage;
            ClockErrorMessage   = src.ClockErrorMessage;

            TaskMessage         = src.TaskMessage;
            TaskStatus          = src.TaskStatus;

            SequenceStatus      = src.SequenceStatus;
            SequenceMessage     = src.SequenceMessage;

            sequenceID = src.sequenceID;
        }

        /// <summary>
        /// ClockID is turned into text with ToString. The event type, task and sequence fields stay
        /// at their defaults.
        /// </summary>
        public ClockStatusEventArgs(AEClock clock)
        {
            ClockName           = clock.ClockName;
            ClockID             = clock.ClockID.ToString();
            ClockStatus         = clock.Status;
            ClockMessage        = clock.StatusMessage;
            ClockErrorMessage   = clock.LastErrorMessage;
        }

        public ClockStatusEventArgs(ClockStatus s, String message, AEClock clock)
            : this(clock)
        {
            // A null or empty message keeps the clock's StatusMessage, which this(clock) has
            // already set. Any other message replaces it.
            if (String.IsNullOrEmpty(message))
            {
                ClockMessage = clock.StatusMessage;
            }
            else
            {
                ClockMessage = message;
            }
        }
        
    }
}
