/*
 * Writes a message to the Windows Application event log under the source named by
 * clsGlobal.appName, registering that source on first use if it is not yet known.
 */
using System.Diagnostics;
using System.ServiceProcess;

namespace evraTor
{
    public class clsEventLog
    {
        private string logSection;
        private string logSource;
        private string logMessage;
        
        public void write(string oMessage)
        {
            logSection = "Application";
            logSource = clsGlobal.appName;
            logMessage = oMessage;

            // WriteEntry needs a registered source, so an unknown source is created first.
            if (!EventLog.SourceExists(logSource))
            {
                EventLog.CreateEventSource(logSource, logSection);
            }
            EventLog.WriteEntry(logSource, logMessage);
        }
    }
}
