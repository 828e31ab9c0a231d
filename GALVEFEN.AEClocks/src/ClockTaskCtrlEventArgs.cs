using System;
using System.Collections.Concurrent;

namespace GALVEFEN.AEClocks
{
    #region Public Event Argument Classes

    /// <summary>
    /// Arguments for task controller event
    /// </summary>
    public class ClockTaskCtrlEventArgs : EventArgs
    {
        #region Fields

        /// <summary>
        /// Task controller status
        /// </summary>
        public ClockTaskCtrlStatus TaskControllerStatus;

        /// <summary>
        /// Task controller detail message
        /// </summary>
        public String TaskControllerMessage;

        /// <summary>
        /// Active clock task sequence
        /// </summary>
        public ClockTaskSequence ActiveSequence;

        #endregion

        #region Properties

        /// <summary>
        /// The default state reports a stopped controller with no message and no active sequence.
        /// </summary>
        public ClockTaskCtrlEventArgs()
        {
            TaskControllerStatus = ClockTaskCtrlStatus.TASK_CTRL_STOPPED;
            TaskControllerMessage = null;
            ActiveSequence = null;
        }

        /// <summary>
        /// ActiveSequence is not assigned here, so it stays null until the caller sets it.
        /// </summary>
        public ClockTaskCtrlEventArgs(ClockTaskCtrlStatus s, String m)
        {
            TaskControllerStatus = s;
            TaskControllerMessage = m;
        }
        #endregion
    }
    #endregion
}
