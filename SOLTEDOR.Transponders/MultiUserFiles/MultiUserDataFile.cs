/*
 * Models the multi-user file on the transponder: a type byte, seven UID bytes, four object-id
 * bytes, exactly ten eight-byte booking entries and two reserved bytes, 94 bytes in all as written
 * by BuildByteDataWithoutCrc. In memory the entries are a list that may hold fewer or more than
 * ten items; serialization pads or cuts it to ten. Reset and resize free device slots and return
 * the formatted type and serial strings of the devices they drop, so callers can report lost
 * registrations.
 */
using System.Collections.Generic;
using System.Linq;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles;

namespace SOLTEDOR.Transponders.MultiUserFiles
{
    public class MultiUserDataFile : TransponderFileWithChecksum
    {
        public byte TransponderTyp { get; set; }
        public byte[] TransponderUID { get; set; } = new byte[7];
        public byte[] ObjectId { get; set; } = new byte[4];
        public IList<MultiUserBookingEntry> BookingEntries { get; set; } = new List<MultiUserBookingEntry>();
        public byte[] FutureUse { get; set; } = new byte[2];

        private const int MaxNumberOfEntries = 10;

        #region MiFare DESfire specific

            /// <summary>
            /// Counts each entry that is not all 0xFF, so irregular entries count too.
            /// </summary>
            public int CountFreeAndUsedEntries()
            {
                var count = 0;
                foreach (var entry in BookingEntries)
                {
                    if (!entry.IsNotUsableEntry())
                    {
                        count++;
                    }
                }

                return count;
            }

            /// <summary>
            /// Appends free entries to whatever the list already holds; it neither clears the list
            /// nor caps it at ten.
            /// </summary>
            public void CreateBookingEntries(int numberOfUsableDevices)
            {
                for (var i = 0; i < numberOfUsableDevices; i++)
                {
                    BookingEntries.Add(MultiUserBookingEntry.CreateFreeEntry());
                }
            }

            /// <summary>
            /// Resets the booking entries to use
            /// </summary>
            /// <returns>The list of entries previous registered.</returns>
            public string[] ResetBookingEntries()
            {
                var registered = new List<string>();
                foreach (var bookingEntry in BookingEntries)
                {
                    if (bookingEntry.IsUsedEntry())
                    {
                        registered.Add(bookingEntry.CreateDeviceTypeAndSerialString());
                        bookingEntry.SetToFreeEntry();
                    }
                }

                return registered.ToArray();
            }

            /// <summary>
            /// Compacts the list: the first newNumberOfUsableDevices used entries keep their order
            /// at the front, later used entries are reported and dropped, old free slots are
            /// discarded, then fresh free entries fill up to the new count and not-usable ones up
            /// to ten. Example: used A, free, used B, used C resized to 2 gives A, B and eight
            /// not-usable entries, and returns C's string. A count above ten yields that many
            /// entries.
            /// </summary>
            public string[] ResizeBookingEntries(int newNumberOfUsableDevices)
            {
                var count = 0;
                var registered = new List<string>();
                var availableEntries = new List<MultiUserBookingEntry>();
                foreach (var bookingEntry in BookingEntries)
                {
                    if (bookingEntry.IsUsedEntry())
                    {
                        if (count < newNumberOfUsableDevices)
                        {
                            availableEntries.Add(bookingEntry);
                            count++;
                        }
                        else
                        {
                            registered.Add(bookingEntry.CreateDeviceTypeAndSerialString());
                        }
                    }
                }

                for (; count < newNumberOfUsableDevices; count++)
                {
                    availableEntries.Add(MultiUserBookingEntry.CreateFreeEntry());
                }

                for (; count < MaxNumberOfEntries; count++)
                {
                    availableEntries.Add(MultiUserBookingEntry.CreateNotUsableEntry());
                }

                BookingEntries = availableEntries;

                return registered.ToArray();
            }

        #endregion
        
        public override void BuildByteDataWithoutCrc(SoltedorBinaryWriter writer)
        {
            writer.Write(TransponderTyp);
            writer.Write(TransponderUID);
            writer.Write(ObjectId);

            // Always writes exactly ten entries: missing ones become not-usable, and list items
            // past ten are not written.
            for (var i = 0; i < MaxNumberOfEntries; i++)
            {
                MultiUserBookingEntry entry;
                if (i < BookingEntries.Count)
                {
                    entry = BookingEntries[i];
                }
                else
                {
                    entry = MultiUserBookingEntry.CreateNotUsableEntry();
                }
                writer.Write(entry);
            }

            writer.Write(FutureUse);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            TransponderTyp = reader.ReadByte();
            TransponderUID = reader.ReadBytes(7); 
            ObjectId = reader.ReadBytes(4); 

            // Inserts at index i, so on a fresh object the ten entries land in file order; any
            // entries already present end up behind them.
            for (var i = 0; i < MaxNumberOfEntries; i++)
            {
                var entry = new MultiUserBookingEntry();
                entry.FillFromByteData(reader);
                BookingEntries.Insert(i, entry);
            }

            FutureUse = reader.ReadBytes(2); 

            base.FillFromByteData(reader);
        }
    }
}
