/*
 * Logging provider that returns a new EFLogger on every call, ignoring the category name.
 */
using Microsoft.Extensions.Logging;
using NLog;

namespace TalsaRen
{
	internal class MyLoggerProvider : ILoggerProvider
	{
		public Microsoft.Extensions.Logging.ILogger CreateLogger(string categoryName)
		{
			return new EFLogger();
		}

		public void Dispose()
		{
		}
	}
}
