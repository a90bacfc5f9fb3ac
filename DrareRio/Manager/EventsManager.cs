/*
 * Subscribes to the bridge event stream through GarmeBexHelper, wraps each incoming event in an
 * EventViewModel, queues it and passes it on to listeners. Init and Restart both open the
 * subscription and start the watchdog. Restart also cancels any earlier subscription and queues a
 * synthetic restart entry, while Stop cancels the subscription and drops the queue. Denied-access
 * events are also raised separately through TagRefusedEventReceived, with their tag id and device.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows.Threading;
using GarmeBex;
using GarmeBex.Entities;
using DrareRio.Events;
using DrareRio.Model;
using DrareRio.ViewModel;
using Seal.Logging;

namespace DrareRio.Manager {
  /// <summary>
  /// Follows the bridge event stream. A two-minute watchdog raises OnConnectionLost whenever no
  /// SoltedorBoxAlive has arrived within that time.
  /// </summary>
  public class EventsManager {
    private static EventsManager _instance;
    /// <summary>
    /// These What names raise TagRefusedEventReceived, matched exactly and case-sensitively.
    /// </summary>
    private List<string> StatusEvent = new List<string>()
    {
      "SoltedorDeviceDeniedUnauthorised",
      "SoltedorDeviceAccessPoActiveUnauthorised",
      "SoltedorDeviceDeniedPcActiveUnauthorised"
    };

    private CancellationTokenSource _cancelToken;
    private DispatcherTimer _timer;

    /// <summary>
    /// Keeps every received event in arrival order until ClearEvent empties it or Init or Stop
    /// replaces it.
    /// </summary>
    private Queue<EventViewModel> _allEvents = new Queue<EventViewModel>();

    public event EventHandler OnConnectionLost;
    public event EventHandler<AllEventsArgs> AllEventListUpdate;
    public event EventHandler<TagRefusedEventArgs> TagRefusedEventReceived;

    public static EventsManager Instance => _instance ?? (_instance = new EventsManager());

    public IEnumerable<EventViewModel> AllEvents => _allEvents;

    private EventsManager() {
      _timer = new DispatcherTimer();
      _timer.Interval = TimeSpan.FromMinutes(2);
      _timer.Tick += TimerTick;
    }

    /// <summary>
    /// The DispatcherTimer keeps ticking, so a bridge that stays silent raises OnConnectionLost
    /// every two minutes, not just once.
    /// </summary>
    private void TimerTick(object sender, EventArgs e) {
      if (OnConnectionLost != null)
        OnConnectionLost(this, e);
    }

    public void Restart() {
      _timer.Stop();
      // After Stop the queue is made anew, as Init does.
      if (_allEvents == null) _allEvents = new Queue<EventViewModel>();

      if (_cancelToken != null) {
        // Ends the earlier subscription's token before a new one is taken.
        _cancelToken.Cancel();
        _cancelToken = null;
      }

      // A null result means no subscription was opened, but the timer still starts, so
      // OnConnectionLost follows two minutes later.
      _cancelToken = GarmeBexHelper.SubscribeToEvents(e => true, EventReceivedRoutine);

      if (_cancelToken != null) {
        Logger.Info("The software is now listenning to the dom bridge events.");
      }

      _timer.Start();

      // When holds only the UTC time of day, such as 14:03:27.1234567, with no date.
      var restartEvent = new EventViewModel(new Event() {
        What = "Restart Event Connection with DomBox.",
        When = DateTime.UtcNow.TimeOfDay.ToString()
      });

      if (restartEvent == null) return;
      _allEvents.Enqueue(restartEvent);

      if (AllEventListUpdate != null) {
        AllEventListUpdate(this, new AllEventsArgs(restartEvent));
      }
    }

    public void ClearEvent() {
      _allEvents.Clear();
    }

    public void Init() {
      _allEvents = new Queue<EventViewModel>();

      _cancelToken = GarmeBexHelper.SubscribeToEvents(e => true, EventReceivedRoutine);

      if (_cancelToken != null) {
        Logger.Info("The software is now listenning to the dom bridge events.");
      }

      _timer.Start();
    }

    public void Stop() {
      _timer.Stop();

      if (_cancelToken != null) {
        _cancelToken.Cancel();
        _cancelToken = null;
      }

      // After Stop, AllEvents, ClearEvent and any event still arriving will fail on the null queue
      // until Init or Restart runs.
      _allEvents = null;

      Logger.Info("The software stop listenning to the dom bridge events.");
    }

    public void EventReceivedRoutine(object sender, EventReceivedEventArgs e) {
      var evt = new EventViewModel(e.Event);

      if (evt == null) return;

      // Queued before the checks below, so every event is kept whatever its kind.
      _allEvents.Enqueue(evt);

      if (evt.What == "SoltedorBoxAlive") {
        // Stopping and starting the timer resets its countdown to a full two minutes.
        _timer.Stop();
        _timer.Start();
      }

      if (StatusEvent.Contains(e.Event.What) && TagRefusedEventReceived != null) {
        TagRefusedEventReceived(this, new TagRefusedEventArgs(e.Event.AccessEventData.TagId, e.Event.Device));
      }

      if (AllEventListUpdate != null) {
        AllEventListUpdate(this, new AllEventsArgs(evt));
      }
    }
  }
}
