/*
 * UDP endpoint that is opened on an address and port, sends datagrams to endpoints, and passes
 * received packets to subscriber callbacks.
 */
using System;
using System.Net;
using SOLTEDOR.Dialogs.Packet;

namespace SOLTEDOR.Communication.NetworkLayer
{
	public interface IUdpServer : IDisposable
	{
		void Open(IPAddress address, int port);

		void Send(byte[] data, IPEndPoint endpoint);

		IDisposable Subscribe(Action<UdpPacket> onNext);

		int Port { get; set; }
	}
}
