// Stand-in for the lock devices on the radio: simulated locks (SimulatedLock) on the air of the RF stick stand-in
// (stubs/STKCom), a UDP socket on 127.0.0.1. A datagram is a sync word (2 bytes, high first) and a radio frame: its
// length, a 7-byte header (0x80, flags, target type, packet number, the sender's sync word low/high, protocol
// version) and a SOLTEDOR packet. A lock hears only the frames on its own sync word, the low 16 bits of its serial,
// and answers on it. A stick that listens on sync word FFFF (the broadcast channel) hears the next lock that has not
// yet announced itself; each lock broadcasts once, half a second after a stick started to listen. The same locks are on
// the Bluetooth air of the dongle stand-in too (BluetoothAir). On UDP (47119, the port of SimpleUdpSender and of the
// locks' routing entries) a datagram is a SOLTEDOR packet, answered with the reply of the lock it targets to its
// sender. With --serial it also plays the device on the other end of the stand-in serial device (the path of that end):
// a packet is its header, then the length that the header gives, and the lock's reply is written back.
//
//     LockSimulator.exe <locks file> [port] [Bluetooth port] [UDP port] [--serial <device end>]
//                                          (47120, 47121 and 47119 unless given, as STKCOM_RADIO_PORT says to the
//                                           stick and BGAPI_RADIO_PORT to the dongle)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using SOLTEDOR.HelpFunctions.Tools;

namespace LockSimulator
{
    static class Program
    {
        const int BroadcastSyncWord = 0xFFFF;
        const int BroadcastDelayMs = 500;
        const byte FrameAnswer = 0x04;
        const int LengthPosition = 12;

        static readonly Dictionary<IPEndPoint, int> listening = new Dictionary<IPEndPoint, int>();
        static byte packetNumber;

        static int Main(string[] args)
        {
            int serialOption = Array.IndexOf(args, "--serial");
            string serialDevice = serialOption >= 0 && serialOption + 1 < args.Length ? args[serialOption + 1] : null;
            if (serialOption >= 0) args = args.Take(serialOption).Concat(args.Skip(serialOption + 2)).ToArray();
            if (args.Length < 1)
            {
                Console.WriteLine("LockSimulator.exe <locks file> [port] [Bluetooth port] [UDP port] [--serial <device end>]");
                return -1;
            }
            var locks = LoadLocks(args[0]);
            int port = args.Length > 1 ? int.Parse(args[1]) : 47120;
            int bluetoothPort = args.Length > 2 ? int.Parse(args[2]) : 47121;
            int udpPort = args.Length > 3 ? int.Parse(args[3]) : 47119;
            var air = new UdpClient(new IPEndPoint(IPAddress.Loopback, port));
            new Thread(new BluetoothAir(bluetoothPort, locks).Run) { IsBackground = true }.Start();
            var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, udpPort));
            new Thread(() => AnswerUdp(udp, locks)) { IsBackground = true }.Start();
            if (serialDevice != null) new Thread(() => AnswerSerial(serialDevice, locks)) { IsBackground = true }.Start();
            Console.WriteLine($"{locks.Count} locks on 127.0.0.1:{port}, by Bluetooth on {bluetoothPort}, by UDP on {udpPort}{(serialDevice != null ? ", on " + serialDevice : "")}: {string.Join(", ", locks.Select(l => l.Address + (l.Alive.Crypto == 1 ? " (coupled)" : "")))}");

            while (true)
            {
                var from = new IPEndPoint(IPAddress.Any, 0);
                byte[] datagram = air.Receive(ref from);
                lock (listening)
                {
                    if (datagram.Length == 0) listening.Remove(from);
                    if (datagram.Length == 2) Listen(air, from, datagram[0] << 8 | datagram[1], locks);
                }
                if (datagram.Length < 3 + 8) continue;
                int syncWord = datagram[0] << 8 | datagram[1];
                byte[] packet = ArrayHelper.SliceArray(datagram, 2 + 8, datagram[2] + 1 - 8);
                foreach (var simulatedLock in locks.Where(l => l.SyncWord == syncWord))
                {
                    byte[] reply = simulatedLock.Handle(packet);
                    if (reply != null) Transmit(air, from, syncWord, FrameAnswer, simulatedLock, reply);
                }
            }
        }

        /// <summary>The reply of the lock that the packet targets, null when no lock answers.</summary>
        static byte[] Reply(List<SimulatedLock> locks, byte[] packet)
        {
            return locks.Select(l => l.Handle(packet)).FirstOrDefault(reply => reply != null);
        }

        static void AnswerUdp(UdpClient udp, List<SimulatedLock> locks)
        {
            while (true)
            {
                var from = new IPEndPoint(IPAddress.Any, 0);
                byte[] reply = Reply(locks, udp.Receive(ref from));
                if (reply != null) udp.Send(reply, reply.Length, from);
            }
        }

        static void AnswerSerial(string device, List<SimulatedLock> locks)
        {
            try
            {
                using (var port = new FileStream(device, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1))
                {
                    while (true)
                    {
                        byte[] header = Read(port, LengthPosition + 1);
                        byte[] reply = Reply(locks, ArrayHelper.Concat(header, Read(port, header[LengthPosition])));
                        if (reply == null) continue;
                        port.Write(reply, 0, reply.Length);
                        port.Flush();
                    }
                }
            }
            catch (IOException ex)
            {
                Console.WriteLine($"{device} closed: {ex.Message}");
            }
        }

        static byte[] Read(Stream port, int count)
        {
            byte[] data = new byte[count];
            for (int n = 0, read; n < count; n += read)
            {
                read = port.Read(data, n, count - n);
                if (read == 0) throw new EndOfStreamException();
            }
            return data;
        }

        /// <summary>
        /// A stick that still listens on the broadcast channel after the delay hears the next lock's broadcast.
        /// </summary>
        static void Listen(UdpClient air, IPEndPoint stick, int syncWord, List<SimulatedLock> locks)
        {
            int generation = listening.TryGetValue(stick, out int g) ? g + 1 : 1;
            listening[stick] = generation;
            if (syncWord != BroadcastSyncWord) return;
            Task.Delay(BroadcastDelayMs).ContinueWith(_ =>
            {
                lock (listening)
                {
                    var next = locks.FirstOrDefault(l => !l.Broadcasted);
                    if (next == null || !listening.TryGetValue(stick, out int now) || now != generation) return;
                    next.Broadcasted = true;
                    Console.WriteLine($"{next.Address}: broadcast to {next.Master}");
                    Transmit(air, stick, BroadcastSyncWord, 0, next, next.Broadcast());
                }
            });
        }

        static void Transmit(UdpClient air, IPEndPoint stick, int syncWord, byte flags, SimulatedLock sender, byte[] packet)
        {
            byte[] header = { (byte)(syncWord >> 8), (byte)syncWord, (byte)(7 + packet.Length), 0x80, flags, sender.Master.AddressType,
                              ++packetNumber, (byte)sender.SyncWord, (byte)(sender.SyncWord >> 8), 1 };
            byte[] datagram = ArrayHelper.Concat(header, packet);
            air.Send(datagram, datagram.Length, stick);
        }

        /// <summary>
        /// The locks file: a header line and one line per lock, fields separated by ';'.
        /// </summary>
        static List<SimulatedLock> LoadLocks(string file)
        {
            var lines = File.ReadAllLines(file).Where(l => l.Trim().Length > 0 && !l.StartsWith("#")).ToList();
            string[] names = lines[0].Split(';');
            return lines.Skip(1).Select(line => new SimulatedLock(names.Zip(line.Split(';'), (n, v) => new { n, v }).ToDictionary(p => p.n.Trim(), p => p.v.Trim()))).ToList();
        }
    }
}
