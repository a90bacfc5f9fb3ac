using GarmeBex;
using GarmeBex.Entities;
using DrareRio.Events;
using DrareRio.LoggerHelper;
using DrareRio.Model;
using DrareRio.Resources;
using DrareRio.Services;
using DrareRio.Utils;
using DrareRio.ViewModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace DrareRio.Manager
{
    public class EventsManager
    {
        #region Singleton
        static EventsManager()
        {
        }

        private static readonly EventsManager instance = new EventsManager();

        public static EventsManager Instance
        {
            get { return instance; }
        }

        private EventsManager()
        {
        }
        #endregion
        #region Public properties
        /// <summary>
        /// Returns an array copy of _all_events, newest first.
        /// </summary>
        public IEnumerable<EventViewModel> AllEvents { get { return _all_events.ToArray(); } }
        #endregion
        #region Public methods
        /// <summary>
        /// Stop must come before Init. Init subscribes with +=, so two Init calls without a Stop
        /// would handle each event twice.
        /// </summary>
        public void Restart()
        {
            Stop();
            Init();
        }

        /// <summary>
        /// Clears _all_events only; AllEventList keeps its entries. Raises OnConnectionLost.
        /// </summary>
        public void ClearEvent()
        {
            this._all_events.Clear();
            OnConnectionLost?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// _filters is the shared EventsFilterManager.Instance, so settings changed there
        /// apply here.
        /// </summary>
        public void Init()
        {
            this._filters = EventsFilterManager.Instance;

            PopupService.Instance.SetMessageBox((string)StringResource.TryFindResource("popupEventConnectionLost"), Message.DOMBRIDGE_CONNECTION_TIMEOUT.ToString());

            // On démarre l'écoute d'events
            DomBox.Instance.Event.OnEventReceived += EventReceivedRoutine;
            DomBox.Instance.Event.OnOtherError += OnOtherError;
            DomBox.Instance.Event.OnDisconnect += OnDisconnect;
            // The handlers are attached before Start, so events arriving right after start reach
            // them.
            DomBox.Instance.Event.Start();
            // This only has an effect when the event manager is flagged as crashed.
            UpdateConnectionState(true);
        }

        // Duplicate with SetEventLogState from ViewSystem who contains UI information
        public void Stop()
        {
            // On arrête complètement l'écoute d'events
            DomBox.Instance.Event.OnEventReceived -= EventReceivedRoutine;
            DomBox.Instance.Event.OnOtherError -= OnOtherError;
            DomBox.Instance.Event.OnDisconnect -= OnDisconnect;
            DomBox.Instance.Event.Stop();
            ConnectionManager.Instance.SubscribeToPing(); // The event manager is a listener, so it requires to try to subscribe to a ping even when it has crashed
            UpdateConnectionState(false);
        }

        public event EventHandler OnConnectionLost;
        public event EventHandler<AllEventsArgs> AllEventListUpdate;
        public event EventHandler<TagRefusedEventArgs> TagRefusedEventReceived;

        /// <summary>
        /// Every gateway event is passed to AllEventListUpdate and stored in _all_events.
        /// AllEventList receives only the events that the filters below let through.
        /// </summary>
        public void EventReceivedRoutine(object sender, EventReceivedEventArgs e)
        {
            UpdateConnectionState(true);
            EventViewModel event_vm = new EventViewModel(e.Event);

            // Renvoi vers le flux de tous les events (système DrareRio et DOM)
            AllEventListUpdate?.Invoke(this, new AllEventsArgs() { Event = event_vm });
            // On conserve en même temps tout les events depuis le lancement d'DrareRio dans _all_events
            _all_events.Insert(0, event_vm);
            // Caps the list at 200 entries by removing the last (oldest) entry.
            if (_all_events.Count > 200)
            {
                _all_events.RemoveAt(_all_events.Count - 1);
            }

            // While the user filter is active, only matching events are kept, and the three quick
            // flags below are not consulted.
            if (_filters.Filter.IsActivate)
            { // Système de filtres user dans l'écran Event
                if (_filters.Filter.Statement(event_vm))
                {
                    AllEventList.Insert(0, event_vm);
                    if (AllEventList.Count > 200)
                    {
                        AllEventList.RemoveAt(AllEventList.Count - 1);
                    }
                }
            }
            else
            { // We keep it because there is faster than using the filters
                // An "alive" is a device or general state change with an empty AccessState.
                // AllEventList keeps only the newest alive per DeviceId, removing the older one
                // before inserting.
                if (_filters.FilterAliveMessage
                    && (e.Event.Type is Event.EventType.DEVICE_STATE_CHANGED || e.Event.Type is Event.EventType.GENERAL_STATE_CHANGED)
                    // Alive
                    && ((GarmeBex.Entities.StateDetails)event_vm.Data).AccessState == string.Empty
                    )
                {
                    // On conserve seulement les derniers alive par device dans AllEventList
                    var aliveIndex = AllEventList.IndexOf(AllEventList.FirstOrDefault(elem =>
                    elem.Data is GarmeBex.Entities.StateDetails elemState && elemState.DeviceId == ((GarmeBex.Entities.StateDetails)event_vm.Data).DeviceId
                    ));
                    if (aliveIndex != -1)
                    {
                        AllEventList.RemoveAt(aliveIndex);
                    }
                    AllEventList.Insert(0, event_vm);
                    if (AllEventList.Count > 200)
                    {
                        AllEventList.RemoveAt(AllEventList.Count - 1);
                    }
                }

                else if (_filters.FilterLoginLogoutEvents
                    && (e.Event.Type is Event.EventType.WEB_USER_LOGIN || e.Event.Type is Event.EventType.WEB_USER_LOGOUT))
                {
                    // The branches form an else-if chain, so an event takes at most one of them.
                    // Types that match no enabled flag stay out of AllEventList but remain in
                    // _all_events.
                    AllEventList.Insert(0, event_vm);
                    if (AllEventList.Count > 200)
                    {
                        AllEventList.RemoveAt(AllEventList.Count - 1);
                    }
                }

                else if (_filters.FilterDomDeviceServiceInfoEvents
                    && e.Event.Type is Event.EventType.DEVICE_SERVICE_INFO)
                {

                    //do not show Access denied or authentification failed events for mobile device
                    //because auth is new and unused in DrareRio.
                    if (e.Event.Data.GetObjectField<DeviceServiceInfoDetails>("Data").Method != "password")
                    {
                        // Only DEVICE_SERVICE_INFO events whose Method is not "password" are kept.
                        AllEventList.Insert(0, event_vm);
                        if (AllEventList.Count > 200)
                        {
                            AllEventList.RemoveAt(AllEventList.Count - 1);
                        }
                    }
                }
            }
        }

        #endregion
        #region Private methods
        /// <summary>
        /// Acts only when res is true and the crashed flag is set; false calls change nothing here.
        /// The catch keeps a failed reconnect from propagating into the event source's handler.
        /// </summary>
        private void UpdateConnectionState(bool res)
        {
            try
            {
                if (res && CurrentModel.Instance.IsEventManagerCrashed)
                {
                    DomBridgeModel.Instance.IsConnected = true;
                    CurrentModel.Instance.IsEventManagerCrashed = false;
                    ConnectionManager.Instance.EstablishConnection();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Error entries go into _all_events only, and this insert skips the 200 cap.
        /// </summary>
        private void OnOtherError(object sender, OtherErrorEventArgs e)
        {
            this._all_events.Insert(0, new EventViewModel((string)StringResource.TryFindResource("ErrorvmOccured"), e.ErrorMessage, DateTime.Now));

            UpdateConnectionState(false);
        }

        private void OnDisconnect(object sender, EventArgs e)
        {
            UpdateConnectionState(false);
        }
        #endregion
        #region Private members
        // Events message filter
        private EventsFilterManager _filters;
        /// <summary>
        /// Holds every received event since start, newest first.
        /// </summary>
        private List<EventViewModel> _all_events = new List<EventViewModel>();
        #endregion

        #region Publics members
        /// <summary>
        /// The filtered view, newest first and capped as above. This is a public mutable field.
        /// </summary>
        public List<EventViewModel> AllEventList = new List<EventViewModel>();
        #endregion
    }
}
