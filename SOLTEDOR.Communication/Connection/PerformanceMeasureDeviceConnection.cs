/*
 * Wraps another IDeviceConnection to time each dialog, writes semicolon-separated send and receive
 * lines to the logger named PERFORMANCE, and keeps per-command durations in memory. All other
 * calls are forwarded unchanged.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Enums.Firmware;
using NLog;

namespace SOLTEDOR.Communication.Connection
{
	public class PerformanceMeasureDeviceConnection : IDeviceConnection
	{
		private static Logger logger = LogManager.GetLogger("PERFORMANCE");

		private IDeviceConnection Connection;

		public SoltedorDevice Device
		{
			get => Connection.Device;

			set => Connection.Device = value;
		}

		/// <summary>
		/// Holds one entry per completed send, made of the command byte and elapsed milliseconds;
		/// the list only grows.
		/// </summary>
		ICollection<Tuple<byte, long>> Timings = new List<Tuple<byte, long>>();

		public PerformanceMeasureDeviceConnection(IDeviceConnection connection)
		{
			this.Connection = connection;
		}

		public void Dispose()
		{
			this.Connection.Dispose();

			GC.SuppressFinalize(this);
		}

		public void RegisterObserver(ICommunicationObserver observer)
		{
			this.Connection.RegisterObserver(observer);
		}

		public SoltedorDialog SendDialog(SoltedorDialog dialog, bool waitForResponse = true)
		{
			var stopWatch = new System.Diagnostics.Stopwatch();

			stopWatch.Start();

			// Device and its Routing must be set before sending, because the address is read
			// before the dialog goes out.
			var routingAddress = Device.Routing.Address.ToString();

			// Logs the command as two hex digits, its DialogKommando name if one is defined, and
			// the serialized request length.
			logger.Info("{0};Send;{1:X2};{2};{3}", routingAddress, dialog.Command, Enum.GetName(typeof(DialogKommando), dialog.Command), dialog.BuildByteData().Length);

			var result = Connection.SendDialog(dialog, waitForResponse);

			stopWatch.Stop();

			// A send that throws leaves no timing entry.
			Timings.Add(new Tuple<byte, long>(dialog.Command, stopWatch.ElapsedMilliseconds));

			int length = 0;

			// A reply without payload is logged with length 0.
			if (result.RawPayload != null)
			{
				length = result.RawPayload.Length;
			}

			logger.Info("{0};Receive;{1:X2};{2};{3};{4}", routingAddress, result.Command, Enum.GetName(typeof(DialogKommando), result.Command), length, stopWatch.Elapsed.ToString());

			return result;
		}

		public void UnregisterObserver(ICommunicationObserver observer)
		{
			this.Connection.UnregisterObserver(observer);
		}

		/// <summary>
		/// Returns the average of the recorded milliseconds; with nothing recorded, LINQ Average
		/// throws InvalidOperationException.
		/// </summary>
		public double CalculateAverage()
		{
			return Timings.Select(t => t.Item2).Average();
		}

		public void DebugPrintValues()
		{
			foreach (var timing in Timings)
			{

			}
		}

		public void Disconnect()
		{
			this.Connection.Disconnect();
		}
	}
}
