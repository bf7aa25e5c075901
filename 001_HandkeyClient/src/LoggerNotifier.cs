/*
 * Forwards each log and close call to every added logger, in the order they were added. Null
 * loggers are skipped at add time, and with none added both calls do nothing.
 */
using System.Collections.Generic;

namespace HandkeyClient
{
    public class LoggerNotifier : ILogger
    {
        private List<ILogger> mLoggers;
        public LoggerNotifier()
        {
            mLoggers = new List<ILogger>();
        }

        public void addLogger(ILogger pLogger)
        {
            if (pLogger != null)
            {
                mLoggers.Add(pLogger);
            }
        }

        public void log(string pText, bool pReturn = true)
        {
            // An exception from one logger ends the loop, so later loggers miss that entry.
            foreach (ILogger _log in mLoggers)
            {
                _log.log(pText, pReturn);
            }
        }

        public void close()
        {
            foreach (ILogger _log in mLoggers)
            {
                _log.close();
            }
        }
    }
}
