using System;
using Microsoft.Extensions.Logging;

namespace TalsaRen
{
	/// <summary>
	/// Writes EF Core log output to NLog; the two level scales share their order.
	/// </summary>
	internal class EFLogger : ILogger
	{
		private static readonly NLog.Logger logger = NLog.LogManager.GetLogger("TalsaRen.EF");

		public IDisposable BeginScope<TState>(TState state) => null;

		public bool IsEnabled(LogLevel logLevel) => logger.IsEnabled(NLog.LogLevel.FromOrdinal((int)logLevel));

		public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
		{
			if (IsEnabled(logLevel))
				logger.Log(NLog.LogLevel.FromOrdinal((int)logLevel), exception, formatter(state, exception));
		}
	}
}
