using System;
using log4net;

namespace VelveMex.Debug
{
    /// <summary>
    /// The one logger of the exceptions that gateways and containers catch: each entry goes to
    /// log4net as an error, headed by the place that caught it.
    /// </summary>
    public sealed class ExceptionLogger
    {
        private static readonly ExceptionLogger instance = new ExceptionLogger();

        private readonly ILog logger = LogManager.GetLogger(typeof(ExceptionLogger));

        private ExceptionLogger()
        {
        }

        public static ExceptionLogger Instance
        {
            get { return instance; }
        }

        public void Log(Exception ex, string where)
        {
            logger.Error(where, ex);
        }

        public void Log(string text, string where)
        {
            logger.Error(where + ": " + text);
        }
    }
}
