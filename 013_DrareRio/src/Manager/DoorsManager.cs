using GarmeBex;
using GarmeBex.Entities;
using System;
using System.Collections.Generic;
using System.IO;

namespace DrareRio.Manager
{
    public class DoorsManager
    {
        #region Singleton
        static DoorsManager()
        {
        }

        private static readonly DoorsManager instance = new DoorsManager();

        public static DoorsManager Instance
        {
            get { return instance; }
        }

        private DoorsManager()
        {
        }
        #endregion
        #region Public properties
        /// <summary>
        /// Both loaders put the key "0" with an empty name first, so GetName("0") returns "" and
        /// never NOT_FOUND.
        /// </summary>
        public Dictionary<string, string> ListOfDoorNames { get; private set; } = new Dictionary<string, string>();

        public event EventHandler OnDoorsUpdated;

        public string FileName { get; set; }
        #endregion
        #region Public methods
        /// <summary>
        /// Door names come from the gateway. A repeated Id, including "0", is stored under
        /// "Id - Name".
        /// </summary>
        public void Refresh()
        {
            this.ListOfDoorNames = new Dictionary<string, string>();

            var devices = DomBox.Instance.Device.GetList(include_file_data: false);
            var wm = new StatusManager();

            this.ListOfDoorNames.Add("0", "");

            foreach (Device dev in devices)
            {
                // For the 3rd of 10 devices, "(3" fills the resource placeholder and "/10)" is
                // appended after the formatted text. IndexOf scans the list once per device.
                wm.UpdateStatus(string.Format((string)Resources.StringResource.TryFindResource("SynchroDevicesInProgress"), "(" + (devices.IndexOf(dev) + 1)) + "/" + devices.Count + ")", isPercent: false);
                if (dev.Details is DoorDetails d)
                {
                    //Gets the door name
                    if (this.ListOfDoorNames.ContainsKey(d.Id))
                    {
                        //Can be because there are 2 doors with the same identifier
                        this.ListOfDoorNames[d.Id + " - " + d.Name] = d.Name;
                    }
                    else
                    {
                        this.ListOfDoorNames.Add(d.Id, d.Name);
                    }
                }
            }
            wm.RemoveStatus();
            OnDoorsUpdated?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// Rebuilds the names from the file in FileName. For each line, the first ExtractUntil
        /// result is discarded, the second is used as the id and the third as the name.
        /// </summary>
        public void Reload()
        {
            this.ListOfDoorNames = new Dictionary<string, string>();
            this.ListOfDoorNames.Add("0", "");
            var lines = File.ReadAllLines(this.FileName);
            IEnumerator<string> enumerator = ((IEnumerable<string>)lines).GetEnumerator();

            // The first line is skipped as a header. An empty or header-only file leaves only the
            // "0" entry.
            enumerator.MoveNext();

            while (enumerator.MoveNext() == true)
            {
                string current = enumerator.Current;

                var dataLine = new BufferedString(current);
                dataLine.ExtractUntil("\"");
                var identi = dataLine.ExtractUntil("\"").ToString();
                var nom = dataLine.ExtractUntil("\"").ToString();


                // A repeated id with a name is stored under "id - name". If that composite key
                // already exists, Add throws. A repeated id with an empty name keeps the first
                // entry.
                if (this.ListOfDoorNames.ContainsKey(identi))
                {
                    //Can be because there are 2 doors with the same identifier
                    if (!String.IsNullOrEmpty(nom))
                    {
                        this.ListOfDoorNames.Add(identi + " - " + nom, nom);
                    }

                }
                else //standart case
                {
                    this.ListOfDoorNames.Add(identi, nom);
                }
            }
            OnDoorsUpdated?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// Unknown ids give "NOT_FOUND". A null id throws, because Dictionary does not accept null
        /// keys.
        /// </summary>
        public string GetName(string id)
        {
            if (!this.ListOfDoorNames.TryGetValue(id, out var name))
            {
                name = "NOT_FOUND";
            }
            return name;
        }
        #endregion
    }
}
