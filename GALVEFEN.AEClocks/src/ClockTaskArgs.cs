/*
 * Holds and parses command arguments for clock tasks. The abstract base stores the target terminal
 * address, controller address and app ID as character codes, and can pull a terminal number or
 * "all" off the end of an argument string. The sleep subclass reads a wait in seconds, and the
 * download subclass splits its argument into a file path plus an optional trailing terminal.
 * ClockFilePath keeps a file name and a directory apart and joins them on request.
 */
using System;
using System.IO;

namespace GALVEFEN.AEClocks
{
    public abstract class ClockTaskArgs
    {
        // recipient of the task
        protected int m_termAddr;
        protected int m_termAppID;
        protected int m_termCtrlID;

        public abstract bool ParseTaskArguments(string cmdArgs);

        /// <summary>
        /// Defaults are character codes: app ID 'A' and both addresses '!', which is what
        /// ExtractTerminalID produces for terminal 1.
        /// </summary>
        public ClockTaskArgs()
        {
            m_termAppID = 'A';
            m_termAddr = '!';
            m_termCtrlID = '!';
        }

        public int TerminalAddr
        {
            get
            {
                return m_termAddr;
            }
            set
            {
                m_termAddr = value;
            }
        }

        public int TerminalAppID
        {
            get
            {
                return m_termAppID;
            }
            set
            {
                m_termAppID = value;
            }
        }

        public int TerminalCtrlAddr
        {
            get
            {
                return m_termCtrlID;
            }
            set
            {
                m_termCtrlID = value;
            }
        }

        /// <summary>
        /// Parses the last space-separated token as a 1-based terminal number or "all" and sets the
        /// address fields as a side effect. It returns the index of that last space, 0 when the
        /// string is a lone number or "all", or -1 on failure.
        /// </summary>
        public virtual int ExtractTerminalID(string cmdArgs)
        {
            try
            {
                if (String.IsNullOrEmpty(cmdArgs))
                {
                    return -1;
                }

                int ind;
                int nTermStartInd = cmdArgs.LastIndexOf(' ');
                int nVal;

                // With no space, or only one at index 0, the whole string must be an integer or
                // exactly lowercase "all", although the later comparison ignores case.
                if (nTermStartInd < 1) // terminal must be at least 1 away from start
                {
                    if (!int.TryParse(cmdArgs, out nVal) && cmdArgs != "all")
                    {
                        return -1;
                    }
                    nTermStartInd = 0;
                }

                // The number starts at the first digit 1 to 9 after the space, so leading zeros
                // are skipped: "file 07" reads 7, and "file 0" finds no digit and falls through to
                // the "all" test. Trailing non-digits make int.Parse throw, which returns -1.
                ind = cmdArgs.IndexOfAny(new Char[] { '1', '2', '3', '4', '5', '6', '7', '8', '9' }, nTermStartInd);
                if (ind >= 0)
                {
                    String sTermNum;
                    int nTermAddr, cntrlVal;

                    sTermNum = cmdArgs.Substring(ind);
                    nTermAddr = int.Parse(sTermNum) - 1;
                    // Terminals are split into groups of 32, and both the position in the group
                    // and the group number are offset by '!'. Example: terminal 33 gives nTermAddr
                    // 32, TerminalAddr code 33 and TerminalCtrlAddr code 34. cntrlVal must stay
                    // within 1 to 32, so terminals 1 to 1024 are accepted.
                    cntrlVal = (nTermAddr / 32) + 1;
                    if (cntrlVal > 0 && cntrlVal <= 32)
                    {
                        TerminalAddr = (nTermAddr % 32) + '!';
                        TerminalCtrlAddr = (nTermAddr / 32) + '!';
                        return nTermStartInd;
                    }
                    return -1;
                }
                ind = String.Equals(cmdArgs.Substring(nTermStartInd).Trim(), "all", StringComparison.CurrentCultureIgnoreCase) ? nTermStartInd : -1;
                if (ind >= 0)
                {
                    // "all" sets both addresses to the space character instead of a terminal code.
                    TerminalAddr = ' ';
                    TerminalCtrlAddr = ' ';
                    return nTermStartInd;
                }

                return -1;
            }
            catch (Exception)
            {
                return -1;
            }
        }
    }

    public class ClockSleepTaskArgs : ClockTaskArgs
    {
        public int slptime;

        public ClockSleepTaskArgs() : base()
        {
            slptime = 1000;     // millisecs
        }

        public ClockSleepTaskArgs(int s) : base()
        {
            if (s < 0)
            {
                throw new ArgumentException("ClockSleepTask wait time cannot be less than zero"); 
            }
            slptime = s;
        }

        public int SleepTime
        {
            get
            {
                return slptime;
            }
            set
            {
                if (value >= 0)
                {
                    slptime = value;
                }
                else
                {
                    throw new ArgumentException("ClockSleepTask wait time cannot be less than zero"); 
                }
            }
        }

        public override bool ParseTaskArguments(string cmdArgs)
        {
            try
            {
                if (String.IsNullOrEmpty(cmdArgs))
                {
                    throw new ArgumentException("Missing or invalid task arguments for wait");
                }
                string myStr = cmdArgs.Trim();
                // Splitting with null separators breaks on whitespace, and only the first token is
                // used, as whole seconds turned into milliseconds; "5 extra" gives 5000. A
                // non-number or negative value throws inside and returns false.
                string[] args = myStr.Split((string[])null, StringSplitOptions.RemoveEmptyEntries);
                if (args != null)
                {
                    int s = Convert.ToInt32(args[0]);
                    SleepTime = s * 1000;
                    return true;
                }
                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }

    public class ClockFilePath
    {
        protected string m_fileName;
        protected string m_filePath;

        public ClockFilePath()
        {
        }

        public ClockFilePath(string s)
        {
            // A bare name such as "a.bin" yields an empty directory, which FullPath then leaves
            // out.
            string p = Path.GetDirectoryName(s);
            string f = Path.GetFileName(s);

            if (f == null)
            {
                throw new ArgumentException("Invalid file name specified");
            }
            else
            {
                m_fileName = f;
                m_filePath = p;
            }
        }

        public string FileName
        {
            get
            {
                return m_fileName;
            }
            set
            {
                // strip out any directory spec from the filename
                try
                {
                    m_fileName = System.IO.Path.GetFileName(value);
                }
                catch (Exception)
                {
                }
            }
        }

        public string FilePath
        {
            get
            {
                return m_filePath;
            }
            set
            {
                // strip out any file name component from the path
                try
                {
                    // GetDirectoryName keeps everything before the last separator, so
                    // "C:\data\clock.bin" stores "C:\data" and a directory given without a
                    // trailing separator loses its last part. If the call throws, the previous
                    // value stays.
                    m_filePath = System.IO.Path.GetDirectoryName(value);
                }
                catch (Exception)
                {
                }
            }
        }

        public string FullPath
        {
            get
            {
                try
                {
                    // With no directory, the bare file name is returned (possibly null); a
                    // directory with no file name returns null rather than the directory.
                    if (String.IsNullOrEmpty(m_filePath))
                    {
                        return m_fileName;
                    }
                    if (String.IsNullOrEmpty(m_fileName))
                    {
                        return null;
                    }
                    return System.IO.Path.Combine(m_filePath, m_fileName);
                }
                catch (Exception)
                {
                    return null;
                }
            }
        }
    }

    public class ClockDownloadTaskArgs : ClockTaskArgs
    {
        public ClockFilePath FileInfo;

        public ClockDownloadTaskArgs() : base()
        {
            FileInfo = new ClockFilePath();
        }

        public override bool ParseTaskArguments(string cmdArgs)
        {
            try
            {
                if (String.IsNullOrEmpty(cmdArgs))
                {
                    throw new ArgumentException("Missing or invalid task arguments for download");
                }
                string myStr = cmdArgs.Trim();

                // ExtractTerminalID also sets the terminal fields. Only a positive index, meaning
                // a space before the terminal token, trims the path. A lone number or "all"
                // returns 0, so that text itself becomes the file name, and a failed parse keeps
                // the whole string as the path.
                int ind = ExtractTerminalID(myStr);
                if (ind > 0)
                {
                    myStr = myStr.Substring(0, ind);
                    myStr = myStr.Trim();
                }

                FileInfo = new ClockFilePath(myStr);
                if (FileInfo.FileName == null)
                {
                    throw new ArgumentException("Invalid file or missing download file");
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
