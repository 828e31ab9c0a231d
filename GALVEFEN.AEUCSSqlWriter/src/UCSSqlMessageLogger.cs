/*
 * Turns resource keys into formatted messages, logs them through a named NLog logger and returns
 * the text, so callers can keep it as their last error. LogError looks the key up in the
 * assembly's resources and formats it with the parameters. It falls back to a not-found message
 * for an unknown key, to the first parameter verbatim when no key is given, or to the exception
 * text when a step throws.
 */
using System;
using System.Resources;


using System.Text;
using NLog; 

namespace GALVEFEN.AEUCSSqlWriter
{
    // This class replaces CLogger and CResMgr for AEUCSSqlWriters
    // needed because we are NLog for CLogger and CResourceMgr can 
    // be used again across .dlls
    public class UCSSqlMessageLogger
    {
        private ResourceManager m_rcMgr;
        private NLog.Logger m_logger;

        public UCSSqlMessageLogger(string logName)
        {

            m_logger = NLog.LogManager.GetLogger(logName);
            
        }

        public string LogError(string resFmt, NLog.LogLevel level, params string[] errParms)
        {
            // The cast makes this call bind to the object[] overload; passing the string[]
            // unchanged would select this overload again and recurse without end.
            return LogError(resFmt, level, (object[])errParms); 
        }

        public string LogError(string resFmt, NLog.LogLevel level, object[] errParms)
        {
            try
            {
                m_rcMgr = AEUCSSqlWriter.Properties.Resources.ResourceManager;
                if (m_logger == null)
                {
                    if (m_rcMgr == null)
                        return "Error log name has not been set";
                    else
                        return m_rcMgr.GetString("ERR_LOGNAME");
                }
                else
                {
                    string resFormat,errMsg ; 
                    if (!String.IsNullOrEmpty(resFmt))
                    {
                        resFormat = m_rcMgr.GetString(resFmt);
                        if (!String.IsNullOrEmpty(resFormat))
                        {
                            if (errParms == null)
                            {
                                m_logger.Log(level, resFormat);
                                return resFormat;
                            }
                            else
                            {
                                // String.Format fills the format's placeholders from errParms in
                                // order; a format that needs more parameters than were given
                                // throws, and the catch returns that exception's text.
                                errMsg = String.Format(resFormat, errParms);
                                m_logger.Log(level, errMsg);
                                return errMsg;
                            }
                        }
                        else
                        {
                            resFormat = m_rcMgr.GetString("ERR_RESOURCE_NOTFOUND");
                            // A missing key is logged at Error whatever level was requested, with
                            // the key name formatted into the ERR_RESOURCE_NOTFOUND text.
                            errMsg = String.Format(resFormat, resFmt);
                            m_logger.Log(LogLevel.Error, errMsg); 
                            return errMsg;
                        }
                    }
                    else
                    {

                        // With no key, the first parameter is the whole message; an empty
                        // parameter array throws here, and the catch returns that exception's
                        // text.
                        if (errParms[0] is String)
                        {
                            m_logger.Log(level,(string)errParms[0]);
                            return (string)errParms[0]; 
                        }
                        else
                            throw new Exception("Invalid parameter in call to LogError"); 
                    }
                }
            }
            catch (Exception ex)
            {
                if (m_logger != null)
                    m_logger.Log(LogLevel.Error, ex.Message);
                return ex.Message;
            }
        }

    }
}
