// Stand-in for the locks' Bluetooth side: the simulated locks (SimulatedLock) on the air of the dongle stand-in
// (stubs/BgApiDriver, whose header gives the messages), a UDP socket on 127.0.0.1. While a dongle scans, each lock that
// is not connected advertises in turn: 31 bytes of AD data, the flags and 26 bytes of manufacturer data (company
// FFFF, spec version 1, its address, the serial of its master or FFFFFFFF when uncoupled, a wake-up card, its
// function unlock, firmware revision 0), and, when the dongle scans actively, a scan response with its CPU id. Its
// Bluetooth address is its serial (low byte first), its type and C0, a random static address. Connected, it holds the
// tunnelling service (DTS): a collector characteristic for what the dongle writes and a sensor characteristic for what
// the lock notifies, each with its client configuration. The packet written in chunks to the collector is
// acknowledged there with 0F, answered by the lock as in radio mode and the reply notified in chunks on the sensor,
// chunked and joined with 003's BlePacketCollector. A lock answers a connection interval (AnswerDelayMs) after it was
// asked.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using Soltedor.Communication.BluetoothDongle;

namespace LockSimulator
{
    class BluetoothAir
    {
        const int AdvertisingIntervalMs = 100;
        const int AnswerDelayMs = 50;
        const int Service = 0x10, ServiceEnd = 0x16, Collector = 0x12, Sensor = 0x15;
        static readonly byte[] PrimaryService = { 0x00, 0x28 }, Characteristic = { 0x03, 0x28 }, ClientConfiguration = { 0x02, 0x29 };
        static readonly byte[] Dts = SoltedorBluetoothDongle.DtsServiceUuid.Reverse().ToArray();

        /// <summary>The lock's attributes: handle and UUID, in the order they have on the air.</summary>
        static readonly Tuple<int, byte[]>[] Attributes =
        {
            Tuple.Create(Service, PrimaryService),
            Tuple.Create(0x11, Characteristic),
            Tuple.Create(Collector, SoltedorBluetoothDongle.CollectorCharacteristicUuid.Reverse().ToArray()),
            Tuple.Create(0x13, ClientConfiguration),
            Tuple.Create(0x14, Characteristic),
            Tuple.Create(Sensor, SoltedorBluetoothDongle.SensorCharacteristicUuid.Reverse().ToArray()),
            Tuple.Create(0x16, ClientConfiguration),
        };

        /// <summary>A lock connected to a dongle.</summary>
        class Link
        {
            public SimulatedLock Lock;
            public IPEndPoint Dongle;
            public byte Connection;
            public readonly BlePacketCollector Chunks = new BlePacketCollector();
            public readonly HashSet<int> Notifying = new HashSet<int>();
        }

        readonly UdpClient air;
        readonly List<SimulatedLock> locks;
        readonly List<Link> links = new List<Link>();
        readonly Dictionary<IPEndPoint, int> scanning = new Dictionary<IPEndPoint, int>();

        public BluetoothAir(int port, List<SimulatedLock> locks)
        {
            air = new UdpClient(new IPEndPoint(IPAddress.Loopback, port));
            this.locks = locks;
        }

        public static byte[] BluetoothAddress(SimulatedLock simulatedLock) =>
            simulatedLock.Address.Serial.Reverse().Concat(new byte[] { simulatedLock.Address.AddressType, 0xC0 }).ToArray();

        static byte[] U16(params int[] values) => values.SelectMany(v => new[] { (byte)v, (byte)(v >> 8) }).ToArray();

        void Send(IPEndPoint dongle, params byte[] message)
        {
            air.Send(message, message.Length, dongle);
        }

        void Send(Link link, char kind, params byte[] data)
        {
            Send(link.Dongle, new[] { (byte)kind, link.Connection }.Concat(data).ToArray());
        }

        public void Run()
        {
            while (true)
            {
                var from = new IPEndPoint(IPAddress.Any, 0);
                byte[] m = air.Receive(ref from);
                if (m.Length == 0) continue;
                lock (links)
                {
                    if (m[0] == 'S' || m[0] == 'E') Scan(from, m[0] == 'S', m.Length > 1 && m[1] == 1);
                    else if (m.Length > 1) Answer(from, m);
                }
            }
        }

        /// <summary>Scanning starts or ends; while a dongle scans, the locks that are not connected advertise in turn.</summary>
        void Scan(IPEndPoint dongle, bool start, bool active)
        {
            int generation = scanning.TryGetValue(dongle, out int g) ? g + 1 : 1;
            scanning[dongle] = generation;
            if (start) Task.Run(async () =>
            {
                for (int i = 0; ; i = (i + 1) % locks.Count)
                {
                    await Task.Delay(AdvertisingIntervalMs);
                    lock (links)
                    {
                        if (scanning[dongle] != generation) return;
                        var advertiser = locks[i];
                        if (links.Any(l => l.Lock == advertiser)) continue;
                        Send(dongle, Advertisement(advertiser, 0, new byte[] { 2, 0x01, 0x06, 27, 0xFF, 0xFF, 0xFF, 1, advertiser.Address.AddressType },
                            advertiser.Address.Serial, advertiser.Master.Serial, new byte[7], U16((int)advertiser.Alive.FunctionUnlock, 0), new byte[3]));
                        if (active) Send(dongle, Advertisement(advertiser, 4, new byte[] { 22, 0xFF, 0xFF, 0xFF }, advertiser.Alive.CPUID, new byte[7]));
                    }
                }
            });
        }

        /// <summary>An advertisement (packet type 0) or scan response (4) of a lock, heard at -60 dBm.</summary>
        static byte[] Advertisement(SimulatedLock advertiser, byte packetType, params byte[][] data) =>
            new[] { new byte[] { (byte)'A', packetType, unchecked((byte)-60), 1 }, BluetoothAddress(advertiser) }.Concat(data).SelectMany(p => p).ToArray();

        /// <summary>What a lock does with a dongle's message on a connection, answered a connection interval later.</summary>
        void Answer(IPEndPoint dongle, byte[] m)
        {
            var link = links.FirstOrDefault(l => l.Dongle.Equals(dongle) && l.Connection == m[1]);
            int At(int i) => m[i] | m[i + 1] << 8;
            var answers = new List<Action>();
            switch ((char)m[0])
            {
                case 'C':
                    var called = locks.FirstOrDefault(l => BluetoothAddress(l).SequenceEqual(m.Skip(2)) && !links.Any(k => k.Lock == l));
                    if (called == null) return;
                    link = new Link { Lock = called, Dongle = dongle, Connection = m[1] };
                    links.Add(link);
                    Console.WriteLine($"{called.Address}: connected by Bluetooth");
                    answers.Add(() => Send(link, 's'));
                    break;
                case 'G' when link != null:
                    bool services = m.Skip(6).SequenceEqual(PrimaryService) && At(2) <= Service && Service <= At(4);
                    answers.Add(() =>
                    {
                        if (services) Send(link, 'g', U16(Service, ServiceEnd).Concat(Dts).ToArray());
                        Send(link, 'p');
                    });
                    break;
                case 'F' when link != null:
                    var found = Attributes.Where(a => At(2) <= a.Item1 && a.Item1 <= At(4)).ToList();
                    answers.Add(() =>
                    {
                        foreach (var attribute in found) Send(link, 'f', U16(attribute.Item1).Concat(attribute.Item2).ToArray());
                        Send(link, 'p');
                    });
                    break;
                case 'W' when link != null:
                    // A client configuration: bit 0 of its value turns the notifications of the characteristic before it on.
                    if ((m[4] & 1) == 1) link.Notifying.Add(At(2) - 1); else link.Notifying.Remove(At(2) - 1);
                    answers.Add(() => Send(link, 'p'));
                    break;
                case 'w' when link != null && At(2) == Collector:
                    link.Chunks.AddPacket(m.Skip(4).ToArray());
                    if (!link.Chunks.HasFinalPacket()) return;
                    byte[] request = link.Chunks.ConstructCompletePacket();
                    link.Chunks.Clear();
                    answers.Add(() => Notify(link, Collector, 0x0F));
                    answers.Add(() =>
                    {
                        byte[] reply = link.Lock.Handle(request);
                        if (reply != null) foreach (var chunk in BlePacketCollector.GenerateBlePackets(reply)) Notify(link, Sensor, chunk.BuildByteData());
                    });
                    break;
                case 'D' when link != null:
                    links.Remove(link);
                    Console.WriteLine($"{link.Lock.Address}: disconnected");
                    answers.Add(() => Send(link, 'd', 0, 0));
                    break;
            }
            Task.Run(async () =>
            {
                foreach (var answer in answers)
                {
                    await Task.Delay(AnswerDelayMs);
                    answer();
                }
            });
        }

        void Notify(Link link, int handle, params byte[] value)
        {
            if (link.Notifying.Contains(handle)) Send(link, 'v', U16(handle).Concat(new byte[] { 1 }).Concat(value).ToArray());
        }
    }
}
