/*
 * Writes a message to the Windows Application event log under a source named after the assembly,
 * registering that source first if it does not exist. It then copies the message into the daily
 * text log.
 */
using System.Data.SqlClient;
using System.Diagnostics;

namespace secMngService
{
    class clsLog
    {
        private string logSection;
        private string logSource;
        private string logMessage;
        public void write(string oMessage)
        {
            logSection = "Application";
            logSource = clsGlobal.appName;
            logMessage = oMessage;
            
            if (!EventLog.SourceExists(logSource))
            {
                EventLog.CreateEventSource(logSource, logSection);
            }
            EventLog.WriteEntry(logSource, logMessage);
            clsGlobal.logErr("write to windows event log", logMessage);
        }
    }
}
