using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using GALRIZO.Components.SystemEventing.Windows.Enums;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;
using GALRIZO.Components.SystemEventing.Windows.Models;
using GALRIZO.Components.SystemEventing.Windows.Native;

namespace GALRIZO.Components.SystemEventing.Windows.SubscriptionManager
{
    /// <summary>
    /// The subscription to one local channel. Started or resumed, it subscribes to the channel's
    /// future events with a query list of its selectors and excluders; paused, it closes that
    /// subscription, so a resume picks up the rules as they are then. Each delivered event is
    /// rendered, timed into the metrics and handed to the scheduler, which calls the listeners.
    /// </summary>
    internal class WindowsEventLogLocalSubscription : IWindowsEventLogSubscription
    {
        private readonly IWinEvtApi _eventApi;
        private readonly IWindowsEventLogRenderer _renderer;
        private readonly IWindowsEventLogSubscriptionEventScheduler _scheduler;
        private readonly IWindowsEventLogSubscriptionWritableMetrics _metrics;
        // Kept in a field so the delegate lives as long as the native subscription that calls it.
        private readonly EVT_SUBSCRIBE_CALLBACK _callback;
        private IntPtr _subscriptionHandle;
        private bool _schedulerStarted;
        private string _channelName;

        public WindowsEventLogLocalSubscription(IWinEvtApi eventApi, IWindowsEventLogRenderer renderer,
            IWindowsEventLogSubscriptionEventScheduler scheduler, IWindowsEventLogSubscriptionWritableMetrics metrics)
        {
            _eventApi = eventApi;
            _renderer = renderer;
            _scheduler = scheduler;
            _metrics = metrics;
            _callback = SubscriptionCallback;
            Selectors = new List<IWindowsEventLogSubscriptionSelector>();
            Excluders = new List<IWindowsEventLogSubscriptionExcluder>();
            SubscriptionState = WindowsEventLogSubscriptionState.Unstarted;
        }

        public WindowsEventLogSubscriptionState SubscriptionState { get; private set; }
        public ICollection<IWindowsEventLogSubscriptionSelector> Selectors { get; }
        public ICollection<IWindowsEventLogSubscriptionExcluder> Excluders { get; }
        public IWindowsEventLogSubscriptionMetrics SubscriptionMetrics => _metrics;

        public void AddListener(Action<IWindowsEvent> listener)
        {
            _scheduler.OnEventHandled += listener;
        }

        public IWindowsEventLogSubscriptionSelector AddSelector(string channelName, string selectionXPath)
        {
            var selector = new WindowsEventLogSubscriptionSelector(channelName, selectionXPath);
            _channelName = channelName;
            Selectors.Add(selector);
            return selector;
        }

        public IWindowsEventLogSubscriptionExcluder AddExcluder(string channelName, string exclusionXPath)
        {
            var excluder = new WindowsEventLogSubscriptionExcluder(channelName, exclusionXPath);
            _channelName = channelName;
            Excluders.Add(excluder);
            return excluder;
        }

        public void RemoveSelector(IWindowsEventLogSubscriptionSelector selector)
        {
            Selectors.Remove(selector);
        }

        public void RemoveExcluder(IWindowsEventLogSubscriptionExcluder excluder)
        {
            Excluders.Remove(excluder);
        }

        /// <summary>
        /// Starts the scheduler once; a scheduler is never restarted, so pausing leaves it running.
        /// </summary>
        public void StartSubscription()
        {
            if (!_schedulerStarted)
            {
                _scheduler.StartScheduler();
                _schedulerStarted = true;
            }
            Subscribe();
            SubscriptionState = WindowsEventLogSubscriptionState.Started;
        }

        public void PauseSubscription()
        {
            CloseSubscription();
            SubscriptionState = WindowsEventLogSubscriptionState.Paused;
        }

        public void ResumeSubscription()
        {
            Subscribe();
            SubscriptionState = WindowsEventLogSubscriptionState.Started;
        }

        public void EndSubscription()
        {
            CloseSubscription();
            if (_schedulerStarted)
            {
                _scheduler.StopScheduler();
                _schedulerStarted = false;
            }
            SubscriptionState = WindowsEventLogSubscriptionState.Ended;
        }

        /// <summary>
        /// A channel with no rules yet (one made only for its metrics) has nothing to subscribe to.
        /// With excluders only, every event of the channel is selected before they suppress theirs.
        /// </summary>
        private void Subscribe()
        {
            CloseSubscription();
            if (_channelName == null)
                return;

            _subscriptionHandle = _eventApi.EvtSubscribe(IntPtr.Zero, IntPtr.Zero, _channelName, BuildQuery(), IntPtr.Zero,
                IntPtr.Zero, _callback, EVT_SUBSCRIBE_FLAGS.EvtSubscribeToFutureEvents);

            if (_subscriptionHandle == IntPtr.Zero)
                throw new Win32Exception(Marshal.GetLastWin32Error());
        }

        private void CloseSubscription()
        {
            if (_subscriptionHandle != IntPtr.Zero)
            {
                _eventApi.EvtClose(_subscriptionHandle);
                _subscriptionHandle = IntPtr.Zero;
            }
        }

        /// <summary>
        /// For the channel System with one selector this gives
        /// &lt;QueryList&gt;&lt;Query Id="0" Path="System"&gt;&lt;Select Path="System"&gt;*[System[(EventID=7036)]]&lt;/Select&gt;&lt;/Query&gt;&lt;/QueryList&gt;.
        /// </summary>
        private string BuildQuery()
        {
            var channel = SecurityElement.Escape(_channelName);
            var query = new StringBuilder();
            query.AppendFormat("<QueryList><Query Id=\"0\" Path=\"{0}\">", channel);
            if (Selectors.Count == 0)
                query.AppendFormat("<Select Path=\"{0}\">*</Select>", channel);
            foreach (var selector in Selectors)
                query.AppendFormat("<Select Path=\"{0}\">{1}</Select>", channel, SecurityElement.Escape(selector.XPath));
            foreach (var excluder in Excluders)
                query.AppendFormat("<Suppress Path=\"{0}\">{1}</Suppress>", channel, SecurityElement.Escape(excluder.XPath));
            query.Append("</Query></QueryList>");
            return query.ToString();
        }

        /// <summary>
        /// Rendering time goes to the rendering figures, rendering and scheduling together to the
        /// processing figures. An event that fails to render is dropped; nothing is thrown back into
        /// the event log service's thread.
        /// </summary>
        private uint SubscriptionCallback(EVT_SUBSCRIBE_NOTIFY_ACTION action, IntPtr userContext, IntPtr eventHandle)
        {
            if (action != EVT_SUBSCRIBE_NOTIFY_ACTION.EvtSubscribeActionDeliver)
                return 0;

            var timer = Stopwatch.StartNew();
            try
            {
                var @event = _renderer.RenderEvent(eventHandle);
                _metrics.AddRenderingEventTiming(1, timer.Elapsed);
                if (@event != null)
                    _scheduler.ScheduleEvent(@event);
                _metrics.AddProcessingEventTimining(1, timer.Elapsed);
            }
            catch (Exception)
            {
            }
            return 0;
        }
    }
}
