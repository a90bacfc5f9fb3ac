/*
 * Loads a door-name table from a semicolon-separated file and remembers, for each bridge host,
 * which file was used. The file path for a host sits in the DoorFile setting at the same index as
 * that host in the IPs setting, so the constructor pads DoorFile to the length of IPs before
 * reading from it. GetDoorsName checks the header and maps each line's second field to its first.
 * On any failure it logs, shows a message and clears the stored path. Refresh and Reload both
 * rebuild the table, but only Reload raises OnDoorsUpdated.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using DrareRio.Model;
using Seal.Logging;

namespace DrareRio.Manager {
  public class DoorsManager {
    private static DoorsManager _instance;
    private Dictionary<string, string> _listOfDoorNames;

    public event EventHandler OnDoorsUpdated;

    public static DoorsManager Instance => _instance ??= new DoorsManager();

    public Dictionary<string, string> ListOfDoorNames => _listOfDoorNames ??= GetDoorsName();

    public string FileName { get; set; }

    private DoorsManager() {
      
      if (Properties.Settings.Default.DoorFile == null)
      {
        Properties.Settings.Default.DoorFile = new System.Collections.Specialized.StringCollection();
        Properties.Settings.Default.Save();
      }
      
      while (Properties.Settings.Default.DoorFile.Count < Properties.Settings.Default.IPs.Count)
      {
        Properties.Settings.Default.DoorFile.Add(string.Empty);
        Properties.Settings.Default.Save();
      }
      
      // The current host must be listed in IPs, because an index of -1 makes the StringCollection
      // indexer throw.
      FileName = Properties.Settings.Default.DoorFile[Properties.Settings.Default.IPs.IndexOf(SoltedorBridgeModel.Instance.Host)];
    }

    public void Refresh() {
      _listOfDoorNames = GetDoorsName();
    }

    public void Reload() {
      _listOfDoorNames = GetDoorsName();

      if (OnDoorsUpdated != null) {
        OnDoorsUpdated.Invoke(this, EventArgs.Empty);
      }
    }

    private Dictionary<string, string> GetDoorsName() {
      Stream stream = null;

      if (string.IsNullOrEmpty(FileName)) return new Dictionary<string, string>();

      try {
        var dic = new Dictionary<string, string>();

        stream = new FileStream(FileName, FileMode.Open, FileAccess.Read);

        using (var reader = new StreamReader(stream)) {
          // The reader now owns the stream, so clearing the local keeps the finally block from
          // disposing it a second time.
          stream = null;

          var firstLine = reader.ReadLine();

          // The header must be exactly DoorName;EniqId.
          if (firstLine.Split(';').Count() != 2 || firstLine.Split(';')[0] != "DoorName" || firstLine.Split(';')[1] != "EniqId")
            throw new FileFormatException("File Syntax Error : Invalid or missing header !");

          string line;

          while ((line = reader.ReadLine()) != null) {
            var splitLine = line.Split(';');

            if (splitLine.Count() != 2)
              throw new FileFormatException("File Syntax Error : Invalid line !");

            // The table is keyed by id, so the line "Front;42" maps "42" to "Front". A repeated id
            // makes Add throw, which lands in the catch and empties the whole table.
            dic.Add(splitLine[1], splitLine[0]);
          }

          // The path is saved for this host only after the whole file has been read without error.
          SaveDoorFileName();

          return dic;
        }
      }
      catch (Exception ex) {
        Logger.Error("Loading door configuration failed", ex);
        MessageBox.Show(Properties.Resources.ErrorLoadingDoorFile, Properties.Resources.Error, MessageBoxButton.OK);
        FileName = string.Empty;

        SaveDoorFileName();

        return new Dictionary<string, string>();
      }
      finally {
        if (stream != null)
          stream.Dispose();
      }
    }

    private void SaveDoorFileName()
    {
      Properties.Settings.Default.DoorFile[Properties.Settings.Default.IPs.IndexOf(SoltedorBridgeModel.Instance.Host)] = FileName;
      Properties.Settings.Default.Save();
    }

    public string GetName(string id) {
      // Returns null for an empty or unknown id.
      if (!string.IsNullOrEmpty(id) && _listOfDoorNames.ContainsKey(id)) {
        return _listOfDoorNames[id];
      }

      return null;
    }
  }
}
