/*
 * Builds a DeviceAddressKeyProvider from delimited text, one key entry per line.
 * LoadKeysFromCsvFile opens the file and hands the reader to CreateAndFillKeyProvider, which skips
 * an optional header and passes each remaining line to ProcessLine. That method splits the line
 * into six fields, strips quotes and builds source and device addresses. It then adds the entry to
 * the provider.
 */
using System.IO;
using SOLTEDOR.Dialogs;

namespace SOLTEDOR.Communication.Keys
{
    public class DeviceAddressKeyLoader
    {
        public char Delimiter { get; set; }

        public DeviceAddressKeyLoader()
        {
            // Comma by default; set Delimiter before loading to read text with another separator.
            this.Delimiter = ',';
        }

        public IKeyProvider LoadKeysFromCsvFile(string filename)
        {
            IKeyProvider provider = null;
            using (StreamReader file = System.IO.File.OpenText(filename))
            {
                provider = this.CreateAndFillKeyProvider(file);
            }
            return provider;
        }

        public IKeyProvider CreateAndFillKeyProvider(StreamReader streamReader)
        {
            DeviceAddressKeyProvider provider = new DeviceAddressKeyProvider();
            var line = streamReader.ReadLine();
            // A first line starting with "sourceAddress" is treated as a header and skipped; any
            // other first line is parsed as data.
            if (line != null && line.StartsWith("sourceAddress")) 
            {
                line = streamReader.ReadLine();
            }
            while (line != null)
            {
                this.ProcessLine(line, provider);
                line = streamReader.ReadLine();
            }
            return provider;
        }

        private void ProcessLine(string line, DeviceAddressKeyProvider provider)
        {
            // sourceAddress; sourceType; deviceAddress; deviceType; privateKey; sharedKey
            string[] parts = line.Split(this.Delimiter);
            // Indexing assumes at least six fields. A shorter or empty line throws
            // IndexOutOfRangeException, which aborts the whole load.
            var sa = this.ClearValue(parts[0]);
            var st = this.ClearValue(parts[1]);
            var da = this.ClearValue(parts[2]);
            var dt = this.ClearValue(parts[3]);
            var privKey = this.ClearValue(parts[4]);
            var shrKey = this.ClearValue(parts[5]);
            // SoltedorAddress takes the type before the address, so each column pair is passed in
            // reverse of its file order.
            SoltedorAddress deviceAddress = new SoltedorAddress(dt, da);
            SoltedorAddress sourceAddress = new SoltedorAddress(st, sa);

            DeviceKeyLine keyLine = new DeviceKeyLine()
                {
                    SourceAddress = sourceAddress,
                    DeviceAddress = deviceAddress,
                    PrivateKey = this.NullIfEmpty(privKey),
                    SharedKey = this.NullIfEmpty(shrKey)
                };
            // A second line with the same device and source addresses throws, because the provider
            // adds entries with Dictionary.Add.
            provider.AddKey(keyLine);
        }

        private CryptoKey NullIfEmpty(string value)
        {
            CryptoKey result=null;
            if (!string.IsNullOrEmpty(value))
            {
                result = value;
            }
            return result;
        }

        private string ClearValue(string str)
        {
            if (string.IsNullOrEmpty(str))
            {
                return str;
            }
            // Only single and double quotes are stripped, and only at the very ends. "\"A1\""
            // becomes A1, but a value with a leading space keeps its quotes.
            return str.Trim(new char[]{'"', '\''});
        }

    }
}
