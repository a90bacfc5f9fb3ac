/*
 * Singleton holding the bridge connection details and general info. InitConnection records host
 * and user and starts the DomBox connection. UpdateRoutine copies id, version and time from DomBox
 * general info and raises OnGeneralInfosUpdated. CloseConnection logs the logout, clears the
 * fields and stops the connection. DevicesModel reads ApiVersion and IsVirtual to choose the v2
 * device lists.
 */
using GarmeBex;
using DrareRio.LoggerHelper;
using System;

namespace DrareRio.Model
{
    /// <summary>
    /// DomBridge model for app configuration data architecture.
    /// </summary>
    public class DomBridgeModel
    {
        static DomBridgeModel()
        {
        }

        private static readonly DomBridgeModel instance = new DomBridgeModel();

        public static DomBridgeModel Instance
        {
            get { return instance; }
        }

        private DomBridgeModel()
        {
        }

        #region Public properties
        public string Host { get { return _host; } }
        public string UserName { get { return _username; } }
        public string Id { get { return _id; } }
        /// <summary>
        /// Backed by _serial_1er_du_lot, which UpdateRoutine and CloseConnection both set to an
        /// empty string.
        /// </summary>
        public string SerialNumber { get { return _serial_1er_du_lot; } }
        public string Version { get { return _version; } }
        public DateTime Time { get { return _time; } }
        /// <summary>
        /// EventsManager also sets this to true when its event stream recovers after a crash.
        /// </summary>
        public bool IsConnected { get; set; }
        public string ApiVersion { get; set; }
        public bool Upgrading { get; set; }
        public bool IsVirtual { get; set; }
        #endregion

        #region Public methods
        public void UpdateRoutine()
        {
            _serial_1er_du_lot = "";
            _id = DomBox.Instance.GeneralInfo.Id;
            _version = DomBox.Instance.GeneralInfo.Version;
            _time = DomBox.Instance.GeneralInfo.Time;

            // On envoi une notification pour l'éventuel écran de démarrage
            OnGeneralInfosUpdated?.Invoke(this, new EventArgs());
        }

        public void UpdateDevice(string deviceId)
        {
        }

        /// <summary>
        /// The password goes only to DomBox and is not stored here.
        /// </summary>
        public void InitConnection(string host, string username, string password)
        {
            _host = host;
            _username = username;
            DomBox.Instance.Connection.Start(host, username, password);
            DomBox.Instance.Connection.ApiEscapeHttpCodes.Add(401); //Normal behavior when requesting error messages
        }

        public void CloseConnection()
        {
            // Logged before the fields are cleared; otherwise the entry would carry an empty host
            // and user.
            LoginLog.Logout(this.Host, this.UserName);

            _host = "";
            _username = "";
            _serial_1er_du_lot = "";
            _id = "";
            // Time is not reset here, so it keeps the last value from UpdateRoutine.
            _version = "";

            DomBox.Instance.Connection.Stop();

            IsConnected = false;
            Upgrading = false;
        }

        public event EventHandler OnGeneralInfosUpdated;
        #endregion

        #region Private properties
        private string _host;
        private string _username;
        private string _id;
        private string _serial_1er_du_lot;
        private string _version;
        private DateTime _time;
        #endregion
    }
}
