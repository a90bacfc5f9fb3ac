/*
 * Holds the connection to one bridge and the general information it reports, and drives periodic
 * polling. InitConnection stores the credentials in GarmeBexHelper, starts event listening, resets
 * the devices, runs UpdateRoutine once and then starts a one-minute timer that repeats it.
 * CloseConnection clears the credentials, stops events, drops the devices and users, and stops the
 * timer.
 */
using System;
using System.Windows.Threading;
using GarmeBex;
using GarmeBex.Entities;
using DrareRio.Events;
using DrareRio.Manager;
using Seal.Logging;

namespace DrareRio.Model {
  public class SoltedorBridgeModel {
    public event EventHandler OnGeneralInfosUpdated;

    private static SoltedorBridgeModel _instance;
    public static SoltedorBridgeModel Instance => _instance ??= new SoltedorBridgeModel();

    private DispatcherTimer _timer;
    public string Host { get; private set; }
    public string UserName { get; private set; }
    public string Id { get; private set; }
    public string SerialNumber { get; private set; }
    public string Version { get; private set; }
    public DateTime Time { get; private set; }
    public bool IsConnected { get; set; }
    public string ApiVersion { get; set; }
    public bool Upgrading { get; set; }
    public bool IsVirtual { get; set; }

    private SoltedorBridgeModel() {
      _timer = new DispatcherTimer();
      _timer.Interval = TimeSpan.FromMinutes(1);
      _timer.Tick += timer_Tick;
    }

    public void UpdateRoutine() {
      // The door file is reread on every cycle without raising OnDoorsUpdated, while general info
      // and devices come back through the callbacks given to GarmeBexHelper.
      DoorsManager.Instance.Refresh();
      GarmeBexHelper.GetGeneralInfo(UpdateGeneralInfo);
      GarmeBexHelper.GetAllDevices(DevicesModel.Instance.BuildDeviceList);

    }

    public void UpdateDevice(string deviceId) {
      // The bridge's own id is skipped, so only other devices are fetched one at a time.
      if (string.IsNullOrEmpty(deviceId) || deviceId == Id) return;

      GarmeBexHelper.RefreshDevice(deviceId, DevicesModel.Instance.UpdateDeviceInfo);
    }

    public void InitConnection(string host, string username, string password) {
      Host = host;
      UserName = username;

      // Connection info is set before subscribing to events and before the first refresh, since
      // both go through GarmeBexHelper.
      GarmeBexHelper.SetConnectionInfo(Host, UserName, password);

      EventsManager.Instance.Init();
      DevicesModel.Instance.Init();

      UpdateRoutine();

      _timer.Start();

      IsConnected = true;
    }

    public void CloseConnection() {
      GarmeBexHelper.SetConnectionInfo(null, null, null);

      EventsManager.Instance.Stop();
      DevicesModel.Instance.RemoveDevices();
      UserModel.Instance.UserList.Clear();

      LoggerHelper.RequestLog.ConnectionClosed();

      // SerialNumber, Time, ApiVersion, Upgrading and IsVirtual keep their last values after
      // closing.
      Host = null;
      UserName = null;
      Id = null;
      Version = null;

      _timer.Stop();

      IsConnected = false;
    }

    void timer_Tick(object sender, EventArgs e) {
      UpdateRoutine();
    }

    private void UpdateGeneralInfo(SoltedorBoxInfo info) {
      if (info == null) {
        return;
      }

      Id = info.Id;
      SerialNumber = info.SerialNumber;
      Version = info.SoftwareVersion;
      Time = info.Datetime;
      ApiVersion = info.ApiVersion;
      // The bridge time is converted to local time before OnGeneralInfosUpdated fires.
      Time = Time.ToLocalTime();
      Upgrading = info.Upgrading;
      IsVirtual = info.IsVirtual;

      if (OnGeneralInfosUpdated != null) {
        OnGeneralInfosUpdated.Invoke(this, EventArgs.Empty);
      }
    }
  }
}
