// Stand-in for a lock device (an electronic lock cylinder with its RF module): one simulated lock of
// stubs/LockSimulator. It announces itself with its broadcast and answers the dialogs sent to it, decoding each
// request and building each reply with the project's own packet, encryption and dialog classes (001, 004): plain with
// CRC32, or, when it is coupled (a shared key with its master), with nonce, encryption and signature. It keeps the
// routing and online configuration written to it; what nothing writes (events, permissions, schedules...) it holds
// empty, as a lock fresh from production.
using System;
using System.Collections.Generic;
using SOLTEDOR.Communication;
using SOLTEDOR.Communication.Dialoge;
using SOLTEDOR.Communication.Encryption;
using SOLTEDOR.Communication.Keys;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;

namespace LockSimulator
{
    class SimulatedLock
    {
        public SoltedorAddress Address { get; }
        /// <summary>Where its broadcast goes: 01.FFFFFFFF while uncoupled, else its master.</summary>
        public SoltedorAddress Master { get; }
        public AliveResponse Alive { get; }
        /// <summary>The radio sync word it listens on: the low 16 bits of its serial.</summary>
        public int SyncWord => Address.Serial[2] << 8 | Address.Serial[3];
        public bool Broadcasted { get; set; }

        readonly CryptoKey sharedKey;
        readonly VersionMajorMinor version;
        readonly SimpleInMemoryPaketCounter counter;
        readonly RoutingDataset routing;
        ConfigOnlineDataset online;

        /// <summary>
        /// One row of the locks file: Address, Firmware (main.sub), Master, PrivateKey and SharedKey (hex; a shared
        /// key makes the lock coupled, Crypto=1), ServerIp, Dhcp, IpAddress, Subnetmask, Gateway.
        /// </summary>
        public SimulatedLock(IDictionary<string, string> row)
        {
            Address = row["Address"];
            Master = string.IsNullOrEmpty(row["Master"]) ? "01.FFFFFFFF" : row["Master"];
            version = (VersionMajorMinor)row["Firmware"];
            byte coupled = (byte)(string.IsNullOrEmpty(row["SharedKey"]) ? 0 : 1);
            sharedKey = coupled == 1 ? (CryptoKey)row["SharedKey"] : null;
            counter = new SimpleInMemoryPaketCounter(0, 0);
            Alive = new AliveResponse
            {
                TypUID = Address,
                PublicKey = new MontgomeryCurve25519KeyGenerator().CreatePublicKey((CryptoKey)row["PrivateKey"]),
                Routingeintragsnummer = 0xFF,
                Crypto = coupled, Signatur = coupled, Nonce = coupled,
                PacketType = PacketType.Response,
            };
            routing = new RoutingDataset
            {
                TypUndSeriennummer = Master,
                Interface = (byte)RoutingInterface.Ethernet,
                InterfaceDaten = new RoutingEthernetInterfaceDataset { IPAddresse = row["ServerIp"], Port = 47119 },
            };
            online = new ConfigOnlineDataset
            {
                Disable = bool.Parse(row["Dhcp"]) ? 0 : OnlineFunctionDisable.DHCP,
                Device_IP = row["IpAddress"], Device_Subnetmask = row["Subnetmask"], Device_Gateway = row["Gateway"],
            };
        }

        SoltedorCommunicationEncryption EncryptionTo(SoltedorAddress peer)
        {
            byte flag = Alive.Crypto;
            var encryption = new SoltedorCommunicationEncryption();
            encryption.InitEncryption(Address, new SoltedorDevice
            {
                Routing = new SoltedorRouting(peer, null, sharedKey, counter, flag, flag, flag),
                Version = version,
            });
            return encryption;
        }

        /// <summary>The broadcast packet: its alive data to its master, plain with CRC32.</summary>
        public byte[] Broadcast()
        {
            var encryption = new SoltedorCommunicationEncryption();
            encryption.InitEncryption(Address, new SoltedorDevice { Routing = new SoltedorRouting { Address = Master }, Version = version });
            return encryption.EncryptPacket(Alive).RawPacket;
        }

        /// <summary>
        /// The reply packet to a request packet, or null when the request is not for this lock or fails its checks. By radio
        /// and by Bluetooth one request at a time.
        /// </summary>
        public byte[] Handle(byte[] requestPacket)
        {
            lock (this) return HandleOne(requestPacket);
        }

        byte[] HandleOne(byte[] requestPacket)
        {
            var packet = SoltedorPacket.FromByteArray(requestPacket);
            if (!packet.Target.Equals(Address)) return null;
            var encryption = EncryptionTo(packet.Source);
            SoltedorDialog request;
            try
            {
                request = encryption.DecryptPacket(packet, false);
            }
            catch (NotImplementedException) when (packet.Data[0] == AliveRequest.DialogCommand)
            {
                // 004's AliveRequest is only built, never read: its command tells the lock to answer its alive.
                request = new AliveRequest();
            }
            catch (Exception ex)
            {
                Console.WriteLine($"{Address}: refused a packet from {packet.Source}: {ex.Message}");
                return null;
            }
            Console.WriteLine($"{Address}: {request.GetType().Name} from {packet.Source}");
            SoltedorDialog reply = Answer(request);
            reply.PacketType = packet.PacketType | PacketType.Response;
            return encryption.EncryptPacket(reply).RawPacket;
        }

        SoltedorDialog Answer(SoltedorDialog request)
        {
            switch (request)
            {
                case FirmwareVersionReadRequest _:
                    return new FirmwareVersionReadResponse { Status = StatusCode.OK, Data = { MainVersion = (byte)version.Major, SubVersion = (byte)version.Minor } };
                case AliveRequest _:
                    // Its reply reads a status byte before the alive data, which AliveResponse does not write.
                    return Raw(request, Alive.BuildByteData());
                case RoutingReadRequest _:
                    return Raw(request, routing.BuildByteData());
                case RoutingWriteRequest write:
                    routing.InterfaceDaten = write.Daten.InterfaceDaten;
                    routing.Interface = write.Daten.Interface;
                    routing.SharedKey = write.Daten.SharedKey;
                    Console.WriteLine($"{Address}: routing {write.Index} now {routing.InterfaceDaten}");
                    return new RoutingWriteResponse { Status = StatusCode.NO_ERROR, Index = write.Index };
                case ConfigOnlineRequest config:
                    if (config.Daten.Update.HasFlag(OnlineFunctionUpdate.Online_Funktionen))
                    {
                        online = config.Daten;
                        online.Update = OnlineFunctionUpdate.Empty;
                        Console.WriteLine($"{Address}: online config now {online.ToString().Trim().Replace(Environment.NewLine, ", ")}");
                    }
                    return new ConfigOnlineResponse { Data = online };
                case DateTimeReadRequest _:
                    return new DateTimeReadResponse { RTC_Value = DateTimeOffset.UtcNow.ToUnixTimeSeconds() };
                // Nothing written: no special-function schedules, permissions, vacations or week schedules.
                case SpecialFunctionWeeklyScheduleReadRequest _:
                    return Raw(request, new SpecialFunctionWeeklySchedulesDataset().BuildByteData());
                case PermissionCountRequest _:
                    return Raw(request, new byte[4]);
                case VacationCountRequest _:
                    return Raw(request, new byte[2]);
                case WeeklyScheduleCountRequest _:
                    return Raw(request, new byte[1]);
                default:
                    // The other reads (device parameters, clock settings, battery, event counts and events,
                    // production data, day schedule count): the reply type's empty data.
                    return SoltedorDialogFactory.GetSoltedorDialogObject(request.Command, version, true);
            }
        }

        /// <summary>A reply whose type writes no data of its own: status OK, then the data.</summary>
        static SoltedorDialog Raw(SoltedorDialog request, byte[] data)
        {
            return new RawDialogResponse { Command = request.Command, RawPayload = ArrayHelper.Concat(new byte[] { (byte)StatusCode.OK }, data) };
        }
    }
}
