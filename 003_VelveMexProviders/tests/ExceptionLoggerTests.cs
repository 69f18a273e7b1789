using System;
using log4net.Appender;
using log4net.Config;
using log4net.Core;
using VelveMex.Debug;
using Xunit;

namespace VelveMex.Providers.Tests
{
    public class ExceptionLoggerTests
    {
        [Fact]
        public void LogWritesErrorsThroughLog4net()
        {
            MemoryAppender appender = new MemoryAppender();
            BasicConfigurator.Configure(log4net.LogManager.GetRepository(typeof(ExceptionLogger).Assembly), appender);

            InvalidOperationException ex = new InvalidOperationException("boom");
            ExceptionLogger.Instance.Log(ex, "GetGameId");
            ExceptionLogger.Instance.Log("no row", "GetUserIsAdmin");

            LoggingEvent[] events = appender.GetEvents();
            Assert.Equal(2, events.Length);
            Assert.Equal(Level.Error, events[0].Level);
            Assert.Equal("GetGameId", events[0].RenderedMessage);
            Assert.Same(ex, events[0].ExceptionObject);
            Assert.Equal("GetUserIsAdmin: no row", events[1].RenderedMessage);
        }
    }
}
