/*
 * Wraps another IDeviceEncryption and appends a line to a text file before and after each
 * encryption or decryption, passing every call through to the wrapped instance. Each line is a row
 * of fields in double quotes separated by semicolons: timestamp, process name, target address and
 * direction, then a Dialog or Packet tag, followed by dialog details or the dotted hex of the raw
 * packet. InitEncryption stores the target so that later lines can show its address.
 */
using System;
using System.Linq;
using System.Text;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Communication.Encryption
{
    public class SoltedorEncryptionLogger : IDeviceEncryption, IDisposable
    {
        IDeviceEncryption encryption;
        string filePath;
        SoltedorAddress Source;
        SoltedorDevice Target;

        /// <summary>
        /// The delimiter closes one quoted field and opens the next, so each line needs its opening
        /// and closing quote added only once.
        /// </summary>
        const string delimiter = "\";\"";
        const string startDelimiter = "\"";
        const string endDelimiter = "\"";

        public SoltedorEncryptionLogger(IDeviceEncryption encryption, string filePath)
        {
            this.filePath = filePath;
            this.encryption = encryption;
        }

        private void WriteLogLine(SoltedorDialog dialog, string direction)
        {
            var line = CreateLogLineBuilder(direction);

            line.Append("Dialog");
            line.Append(delimiter);
            line.Append(dialog.GetType().Name);
            line.Append(delimiter);
            line.Append(dialog.PacketType);
            line.Append(delimiter);
            line.Append(TypConvertierungen.ByteToHexString(dialog.Command));
            line.Append(delimiter);
            line.Append(TypConvertierungen.ByteToHexString(dialog.Len));
            line.Append(delimiter);
            line.Append(TypConvertierungen.ByteArrayToHexString(dialog.RawPayload, false, '.'));
            line.Append(endDelimiter);
            line.AppendLine();

            WriteFileLine(line.ToString());
        }

        private void WriteLogLine(SoltedorPacket packet, string direction)
        {
            var line = CreateLogLineBuilder(direction);

            line.Append("Packet");
            // Packet rows leave the type name, command and length columns empty, so both kinds of
            // row share one column layout.
            line.Append(delimiter);
            line.Append(delimiter);
            line.Append(packet.PacketType);
            line.Append(delimiter);
            line.Append(delimiter);
            line.Append(delimiter);
            line.Append(GeneratePacketString(packet.RawPacket));
            line.Append(endDelimiter);
            line.AppendLine();

            WriteFileLine(line.ToString());
        }

        private System.Text.StringBuilder CreateLogLineBuilder(string direction)
        {
            var line = new StringBuilder();

            line.Append(startDelimiter);
            line.Append(DateTime.Now);                  // Zeitstempel
            line.Append(delimiter);
            line.Append(WindowsHelper.GetProcessName());     // ProzessName
            line.Append(delimiter);
            // Before InitEncryption, or when the target has no routing, the address column reads
            // Not Set.
            if (this.Target != null &&
                this.Target.Routing != null)
            {
                line.Append((String)this.Target.Routing.Address);
            }
            else
            {
                line.Append("Not Set");
            }
            line.Append(delimiter);
            line.Append(direction);                     // IN|OUT
            line.Append(delimiter);

            return line;
        }

        private void WriteFileLine(String line)
        {
            // Each line opens and closes the file, and the file is created if it is missing.
            System.IO.File.AppendAllText(filePath, line);
        }

        public int DownloadCounter
        {
            get
            {
                return encryption.DownloadCounter;
            }
        }

        public PacketType EncryptionType
        {
            get
            {
                return encryption.EncryptionType;
            }

            set
            {
                encryption.EncryptionType = value;
            }
        }

        public SoltedorDialog DecryptPacket(SoltedorPacket packet, bool isResponse = true)
        {
            WriteLogLine(packet, "Decrypt");

            SoltedorDialog dialog = encryption.DecryptPacket(packet, isResponse);

            // If the wrapped decryption throws, only the packet line has been written.
            WriteLogLine(dialog, "Decrypt");

            return dialog;
        }

        public void Dispose()
        {
            // Disposing the logger disposes the wrapped encryption as well.
            encryption.Dispose();
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Logs the dialog after building its byte data, then delegates and logs the resulting
        /// packet; BuildByteData runs first because the dialog line reads Len and RawPayload.
        /// </summary>
        public SoltedorPacket EncryptPacket(SoltedorDialog dialog, NoncePart nonce = null)
        {
            // Bereit LayerData aus
            dialog.BuildByteData();

            // Schreibe Dialog Log
            WriteLogLine(dialog, "Encrypt");

            // Rufe echte Enrcyptionmethode auf
            SoltedorPacket packet = encryption.EncryptPacket(dialog, nonce);

            // Schreibe Packet Log
            WriteLogLine(packet, "Encrypt");

            return packet;
        }

        public void InitEncryption(SoltedorAddress source, SoltedorDevice target)
        {
            this.Source = source;
            this.Target = target;
            encryption.InitEncryption(source, target);
        }

        private string GeneratePacketString(byte[] packetBytes)
        {
            var result = new StringBuilder(TypConvertierungen.ByteArrayToHexString(packetBytes, false, '.'));

            var splitIndexes = new int[] { 2, 10, 12, 20, 22, 24, 26 };
            // Dots are inserted from the highest index down, so each insertion leaves the lower
            // positions unshifted; indexes past the string length are skipped, so short packets
            // get fewer breaks.
            foreach (int splitIndex in splitIndexes.OrderByDescending(i => i))
            {
                if (result.Length > splitIndex) result.Insert(splitIndex, '.');
            }

            return result.ToString();
        }
    }
}
