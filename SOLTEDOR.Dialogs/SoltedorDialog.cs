using System;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs
{
    /// <summary>
    /// Base for one command: Command and Len frame the payload, Status comes from the response, and
    /// Retries, WaitTimeInMs and Timeout are taken from the static defaults.
    /// </summary>
    public class SoltedorDialog : SoltedorBinaryBase
    {
        /// <summary>
        /// Die Anzahl der Retries, wenn auf einen Dialog nichts antwortet 
        /// </summary>
        public byte Retries { get; set; }

        /// <summary>
        /// Wartezeit zwischen den Retries in Millisekunden
        /// </summary>
        public int WaitTimeInMs { get; set; }

        /// <summary>
        /// Das SOLTEDOR Kommando, also das 1 Byte, welches die Funktion, die ausgeführt werden soll angibt
        /// </summary>
        public byte Command { get; set; }

        /// <summary>
        /// Die Zugriffsrechte die benötigt werden um das Kommando auszuführen. (Master, Service, Confidential, Secure) etc...
        /// </summary>
        public SoltedorDialogAccessRightFlags MinAccessRights { get; set; }

        /// <summary>
        /// Die Länge der Daten, die in dieser Dialog vorhanden sind
        /// </summary>
        public byte Len { get; set; }

        /// <summary>
        /// Status, der angibt, ob das Kommando erfolgreich gelaufen ist, oder ob ein Fehler aufgetreten ist
        /// </summary>
        public StatusCode Status { get; set; }

        /// <summary>
        /// Welche Art des Pakets, durch die Dioalg ausgelöst wird.
        /// (HF, LF, Internal, RS485, UDP, RouteReply, RouteRequestpacket)
        /// 
        /// Das Packet type sagt auch, ob es sich hierbei um einen Dialog aus einem Request handelt oder
        /// um einen Dialog eines Response-Pakets.
        /// </summary>
        public PacketType PacketType { get; set; }

        /// <summary>
        /// Die Rohdaten (ohne Command und Länge)
        /// </summary>
        public byte[] RawPayload { get; set; }

        /// <summary>
        /// Legt fest, wie lange der SOLTEDOR Master warten will, bis das Paket vom Empfänger komplett verarbeitet wurde
        /// Angabe in 50ms Schritten
        /// 1 = 50ms, 2 = 100ms, 3 = 150ms, ..., <=127
        /// </summary>
        public byte Timeout { get; set; }
        public SoltedorPacket CorrespondingPacket { get; set; }

        /// <summary>
        /// Erstellt ein neues SOLTEDOR-Dialog-Objekt
        /// </summary>
        /// <param name="command">Das SOLTEDOR-Kommando</param>
        /// <param name="accessRights">Die benötigten Zugriffsrechte zum Ausführen des Kommandos</param>
        protected SoltedorDialog(byte command, SoltedorDialogAccessRightFlags accessRights)
        {
            this.IsReaderCheckActive = true;
            this.Command = command;
            this.MinAccessRights = accessRights;
            this.Len = 0;
            this.Status = StatusCode.NotAnswered;
            // The defaults are copied when the dialog is created, so a later
            // Set...RetriesAndWaitTime call only affects dialogs created after it.
            this.Timeout = StandardTimeout;
            this.Retries = StandardRetries;
            this.WaitTimeInMs = StandardWaitTimeInMs;
            this.PacketType = PacketType.PacketNotInitialized;
        }

        private SoltedorDialog() { }

        /// <summary>
        /// Erstellt die Payload des Dialoges (ohne Kommando und Länge) und speichert sie in RawPayload.
        /// </summary>
        public override byte[] BuildByteData()
        {
            // The built payload is cached in RawPayload so the raw bytes stay available after
            // building.
            this.RawPayload = base.BuildByteData();
            return this.RawPayload;
        }

        /// <summary>
        /// Liest die Daten aus einem Array nach dem Schema des aktuellen Dialogs aus und speichert die Datenin im aktuellen Dialog-Objekt.
        /// </summary>
        public override void FillFromByteData(byte[] bytes)
        {
            // The raw payload is stored before parsing, so it is kept even if parsing throws.
            this.RawPayload = bytes;

            base.FillFromByteData(bytes);
        }

        /// <summary>
        /// Liest das Statusbyte des Kommandos
        /// Diese Methode kann überschrieben werden für, dass die Statusbyte z.B am Ende des payload steht.
        /// </summary>
        protected virtual void ReadStatusByte(SoltedorBinaryReader reader)
        {
            this.Status = (StatusCode)reader.ReadByte();
        }


        /// <summary>
        /// Standard mässiges Schreiben des Status Bytes des Kommandoergebnisses.
        /// Diese Methode kann überschrieben werden wenn das Statusbyte NICHT am Anfang des payload steht.
        /// (In der Basisklasse wird das Statusbyte am Anfang des payload erwartet)
        /// </summary>
        protected virtual void WriteStatusByte(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)this.Status);
        }


        public override string ToString()
        {
            return string.Format("SOLTEDORDialog (0x{0})", TypConvertierungen.ByteToHexString(this.Command));
        }

        /// <summary>
        /// Setzt die Standardwerte für Retries und WaitTimeInMS auf die Stranderwerte.
        /// Die Standardwerte sind für normalen Betrieb angedacht.
        /// </summary>
        public static void SetStandardRetriesAndWaitTime()
        {
            StandardRetries = 6;
            StandardWaitTimeInMs = 5;
            StandardTimeout = 20;
        }

        /// <summary>
        /// Setzt die Standardwerte für Retries und WaitTimeInMS auf die Werte, die im Desktop-Programmiermodus gefragt werden.
        /// </summary>
        public static void SetDesktopProgrammingRetriesAndWaitTime()
        {
            StandardRetries = 15;
            StandardWaitTimeInMs = 5;
            StandardTimeout = 20;
        }

        /// <summary>
        /// Setzt die Standardwerte für Retries und WaitTimeInMS auf die Werte, die im Bluetooth-Programmiermodus gefragt werden.
        /// </summary>
        public static void SetBluetoothProgrammingRetriesAndWaitTime()
        {
            StandardRetries = 4;
            StandardWaitTimeInMs = 5;
            StandardTimeout = 20;
        }

        /// <summary>
        /// Erstellt ein Layer7-Datenbyte-Array für dieses Objekt im Format Command + Length + DialogData
        /// </summary>
        public byte[] BuildLayer7Data()
        {
            var layer7 = this.BuildByteData();
            var data = new byte[layer7.Length + 2];
            data[0] = this.Command;
            data[1] = (byte)layer7.Length;
            if (layer7.Length > 0)
            {
                Buffer.BlockCopy(layer7, 0, data, 2, layer7.Length);
            }
            return data;
        }

        /// <summary>
        /// Standardanzahl der Retries für neue Dialoge
        /// </summary>
        public static byte StandardRetries = 6;

        /// <summary>
        /// Standardwartezeit zwischen den Retries in Millisekunden für neue Dialoge
        /// </summary>
        public static int StandardWaitTimeInMs = 5;

        /// <summary>
        /// Standard-Timeout (in 50ms Schritten) für neue Dialoge
        /// </summary>
        public static byte StandardTimeout = 20;
    }
}
