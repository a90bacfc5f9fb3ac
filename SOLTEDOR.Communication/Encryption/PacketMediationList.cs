/*
 * Pairs outgoing requests with the responses that arrive for them, using a static dictionary
 * shared by all callers. A sender first calls RegisterWaitingRequest, which stores an empty slot
 * under the request's key. The receiving side calls RegisterReceivedResponse, which fills that
 * slot only if it exists. The sender then polls with WaitForResponsePacket, and the entry is
 * removed once its response is handed out. Keys join the two addresses with a counter pair, and
 * the address order is swapped for responses so both directions of one exchange produce the same
 * key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;
using NLog;
using System.Collections.Concurrent;

namespace SOLTEDOR.Communication.Encryption
{
    public static class PacketMediationList
    {
        static readonly Logger logger = LogManager.GetCurrentClassLogger();

        static IDictionary<string, SoltedorPacket> WaitingPackets = new ConcurrentDictionary<string, SoltedorPacket>();

        public static void RegisterWaitingRequest(SoltedorPacket request)
        {
            var key = GetRequestKey(request);
            // Registering the same key twice leaves the existing slot unchanged, including any
            // response already stored.
            if (!WaitingPackets.ContainsKey(key))
            {
                WaitingPackets.Add(key, null);
            }
        }

        public static SoltedorPacket WaitForResponsePacket(SoltedorPacket packet, int tries = 1, int sleepTimeInMs = 10)
        {
            if (tries < 1) throw new ArgumentException("Retries has to be at least one!", "tries");

            int numberOfTries = 0;
            SoltedorPacket result = null;

            // The first try runs at once and each later try sleeps first, so tries=3 with 10 ms
            // waits at most about 20 ms before returning null.
            for (numberOfTries = 0; numberOfTries < tries; numberOfTries++)
            {
                if (numberOfTries > 0) System.Threading.Thread.Sleep(sleepTimeInMs);

                result = GetResponse(packet);
                if (result != null) break;
            }

            return result;
        }

        public static bool RegisterReceivedResponse(SoltedorPacket response)
        {
            var key = GetResponseKey(response);
            if (WaitingPackets.ContainsKey(key))
            {
                WaitingPackets[key] = response;
                return true;
            }

            logger.Warn("Device -> Master | Response couldn't be registered with Key {0}. No waiting request.", key);
            return false;
        }

        private static SoltedorPacket GetResponse(SoltedorPacket request)
        {
            var key = GetRequestKey(request);
            if (!WaitingPackets.ContainsKey(key))
            {
                logger.Debug("Request Key {0} not found. Request is not registered.", key);
                return null;
            }
            else
            {
                var response = WaitingPackets[key];

                // A null value means the request is registered but no response has arrived yet, so
                // the entry is kept.
                if (response == null) return null;

                // Paar gehört Response -> Entfernen und Response zurückgeben
                WaitingPackets.Remove(key);

                return response;
            }
        }

        private static string GetRequestKey(SoltedorPacket pack)
        {
            return GetPaketKey(pack.Target, pack.Source, pack);
        }

        private static string GetResponseKey(SoltedorPacket pack)
        {
            return GetPaketKey(pack.Source, pack.Target, pack);
        }

        private static string GetPaketKey(SoltedorAddress first, SoltedorAddress second, SoltedorPacket packet)
        {
            int counter;
            int targetCounter;
            // HasFlag with the combined value is true only when both flags are set; otherwise the
            // first Layer7 data byte is the counter and the second part is 0.
            if (packet.PacketType.HasFlag(PacketType.NonceEncrypted | PacketType.Encrypted))
            {
                // Key im Nonce Feld
                var nonce = new NoncePart();
                nonce.FillFromByteData(packet.Nonce);

                counter = (int)nonce.Counter;
                targetCounter = (int)nonce.SubCounter;
            }
            else
            {
                // Key im Layer7 Feld
                counter = packet.Data[0];
                targetCounter = 0;
            }

            return string.Concat(first.ToStringAsIdentityValue(), ".", second.ToStringAsIdentityValue(), ".", counter, ".", targetCounter);
        }
    }
}
