/*
 * Wraps another IDeviceConnection, forwards every call and increments a Windows performance
 * counter for each dialog sent. If the counter cannot be loaded, the wrapper still works but
 * counts nothing.
 */
using System;
using System.Diagnostics;
using SOLTEDOR.Dialogs;
using SOLTEDOR.HelpFunctions.Tools;
using NLog;

namespace SOLTEDOR.Communication.Connection
{
	public class PerformanceCounterDeviceConnection : IDeviceConnection
	{
		private static readonly Logger logger = LogManager.GetCurrentClassLogger();

		private const string performanceCategory = "Soltedor.Communication";

		private IDeviceConnection Connection;

		private PerformanceCounter DialogCounter = null;

		public SoltedorDevice Device
		{
			get => Connection.Device;

			set => Connection.Device = value;
		}

		public PerformanceCounterDeviceConnection(IDeviceConnection connection)
		{
			this.Connection = connection;

			// A failure is logged as a warning and leaves DialogCounter null, which the later null
			// checks rely on.
			try
			{
				DialogCounter = PerformanceCounterHelper.GetPerformanceCounter(performanceCategory, "SendDialog per Second", false);
			}
			catch (Exception e)
			{
				logger.Warn("Performance counter for connections couldn't be loaded.", e);
			}
		}

		/// <summary>
		/// Disposing the wrapper also disposes the wrapped connection.
		/// </summary>
		public void Dispose()
		{
			this.Connection.Dispose();

			if (DialogCounter != null)
			{
				DialogCounter.Close();
			}

			GC.SuppressFinalize(this);
		}

		public void RegisterObserver(ICommunicationObserver observer)
		{
			this.Connection.RegisterObserver(observer);
		}

		public SoltedorDialog SendDialog(SoltedorDialog dialog, bool waitForResponse = true)
		{
			// The count is raised only after the inner send returns, so a send that throws is not
			// counted.
			var response = this.Connection.SendDialog(dialog, waitForResponse);

			if (DialogCounter != null)
			{
				DialogCounter.Increment();
			}

			return response;
		}

		public void UnregisterObserver(ICommunicationObserver observer)
		{
			this.Connection.UnregisterObserver(observer);
		}

		public void Disconnect()
		{
			this.Connection.Disconnect();
		}
	}
}
