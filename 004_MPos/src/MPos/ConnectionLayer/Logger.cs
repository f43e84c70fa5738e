/*
 * Wraps an NLog logger named by the given string and prefixes each message with the managed thread
 * id of the calling thread, for example "(7) - connectPos". Lines from the caller, pool and
 * handler threads can therefore be told apart. Each of the six methods writes at the NLog level of
 * the same name, except critical, which writes at Fatal.
 */
using System;

namespace MPos.ConnectionLayer
{
    public class Logger
    {

        private NLog.Logger logger;

        public Logger(string className)
        {
            // GetLogger hands back NLog's logger for this name, so instances created with the same
            // name follow the same configured rules.
            this.logger = NLog.LogManager.GetLogger(className);
        }

        public void trace(string message)
        {
            // This is the id of the thread making the call, so one logger shows different ids for
            // work done on the caller, pool and handler threads.
            String threadId = System.Threading.Thread.CurrentThread.ManagedThreadId.ToString();
            message = "(" + threadId + ") - " + message;
            logger.Trace(message);
        }

        public void debug(string message)
        {
            String threadId = System.Threading.Thread.CurrentThread.ManagedThreadId.ToString();
            message = "(" + threadId + ") - " + message;
            logger.Debug(message);
        }

        public void info(string message)
        {
            String threadId = System.Threading.Thread.CurrentThread.ManagedThreadId.ToString();
            message = "(" + threadId + ") - " + message;
            logger.Info(message);
        }

        public void warn(string message)
        {
            String threadId = System.Threading.Thread.CurrentThread.ManagedThreadId.ToString();
            message = "(" + threadId + ") - " + message;
            logger.Warn(message);
        }

        public void error(string message)
        {
            String threadId = System.Threading.Thread.CurrentThread.ManagedThreadId.ToString();
            message = "(" + threadId + ") - " + message;
            logger.Error(message);
        }

        public void critical(string message)
        {
            String threadId = System.Threading.Thread.CurrentThread.ManagedThreadId.ToString();
            message = "(" + threadId + ") - " + message;
            logger.Fatal(message);
        }
    }
}
