#region Namespace Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using GALRIZO.Components.SystemEventing.Windows.Enums;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;
using GALRIZO.Components.SystemEventing.Windows.Models;
using GALRIZO.Components.SystemEventing.Windows.Utilities;

#endregion

namespace GALRIZO.Components.SystemEventing.Windows.SubscriptionManager
{
  internal class WindowsEventLogAggregateLocalSubscription : IWindowsEventLogSubscriptionAggregator, IDisposable
  {
    #region Nested Classes

    /// <summary>
    /// Per-channel metrics that also forward every timing sample to the shared aggregate. The
    /// aggregate total is therefore the sum over all channels, including channels that have since
    /// been removed.
    /// </summary>
    private class ChannelMetrics : WindowsEventLogSubscriptionWritableMetrics
    {
      private readonly IWindowsEventLogSubscriptionWritableMetrics _aggregateMetrics;

      #region Public Constructors

      public ChannelMetrics(IWindowsEventLogSubscriptionWritableMetrics aggregateMetrics)
      {
        _aggregateMetrics = aggregateMetrics;
      }

      #endregion

      #region Public Methods

      public override void AddProcessingEventTimining(long eventsProcessed, TimeSpan timeTaken)
      {
        base.AddProcessingEventTimining(eventsProcessed, timeTaken);
        // The aggregate may be null. In that case only the per-channel figures are kept.
        _aggregateMetrics?.AddProcessingEventTimining(eventsProcessed, timeTaken);
      }

      public override void AddRenderingEventTiming(long eventsRendered, TimeSpan timeTaken)
      {
        base.AddRenderingEventTiming(eventsRendered, timeTaken);
        _aggregateMetrics?.AddRenderingEventTiming(eventsRendered, timeTaken);
      }

      #endregion
    }

    #endregion

    #region Instance Fields

    private readonly ReaderWriterLockSlim _internalStateLock;
    private readonly WindowsEventLogSubscriptionSchedulerMode _schedulerMode;
    private readonly WindowsEventLogRendererMode _rendererMode;

    private readonly IWindowsEventLogSubscriptionWritableMetrics _aggregateMetrics;
    private readonly IWindowsEventLogSubscriptionInternalFactory _subscriptionFactory;

    private readonly IDictionary<string, IWindowsEventLogSubscription> _activeSubscriptions;
    private readonly IDictionary<Guid, IWindowsEventLogSubscriptionListener> _listeners;
    private bool _subscriptionsEnabled;

    private bool disposedValue = false; // To detect redundant calls

    #endregion

    #region Constructors

    public WindowsEventLogAggregateLocalSubscription(IWindowsEventLogSubscriptionInternalFactory subscriptionFactory,
      WindowsEventLogRendererMode rendererMode, WindowsEventLogSubscriptionSchedulerMode schedulerMode,
      IWindowsEventLogSubscriptionWritableMetrics aggregateMetrics)
    {
      SubscriptionId = Guid.NewGuid();

      _aggregateMetrics = aggregateMetrics;
      _schedulerMode = schedulerMode;
      _rendererMode = rendererMode;
      _subscriptionFactory = subscriptionFactory;
      _internalStateLock = new ReaderWriterLockSlim();

      // Channel names are matched case-insensitively, using invariant culture rules.
      _activeSubscriptions = new Dictionary<string, IWindowsEventLogSubscription>(StringComparer.InvariantCultureIgnoreCase);
      _listeners = new Dictionary<Guid, IWindowsEventLogSubscriptionListener>();

      _subscriptionsEnabled = true;
    }

    #endregion

    #region Public Properties

    /// <summary>
    /// Gets a unique identifier for the subscription manager. The identifier is used to ensure that 
    /// concurrency is correctly handled.
    /// </summary>
    /// <value>The subscription manger's ID.</value>
    public Guid SubscriptionId { get; private set; }

    /// <summary>
    /// Gets the slim-wrapped metrics for the wider aggregate local log subscription manager.
    /// </summary>
    /// <value>The aggregate metrics.</value>
    public IWindowsEventLogSubscriptionMetrics AggregateMetrics
    {
      get { return _aggregateMetrics; }
    }

    /// <summary>
    /// Gets or sets a value indicating whether subscriptions will be set to active. You can use this to control
    /// pausing and resuming all WinEvent channels.
    /// </summary>
    /// <value><c>true</c> if subscriptions are enabled; otherwise, <c>false</c>.</value>
    public bool SubscriptionsEnabled
    {
      get
      {
        _internalStateLock.EnterReadLock();
        try
        {
          return _subscriptionsEnabled;
        }
        finally
        {
          _internalStateLock.ExitReadLock();
        }
      }
      set
      {
        _internalStateLock.EnterUpgradeableReadLock();
        try
        {
          _internalStateLock.EnterWriteLock();
          try
          {
            _subscriptionsEnabled = value;
          }
          finally
          {
            _internalStateLock.ExitWriteLock();
          }
          // Channels are paused, resumed or started while the upgradeable lock is still held, so
          // no channel can be added or removed during the loop. Only the flag assignment itself
          // needs the write lock. A channel that is Unstarted is started only when enabling;
          // disabling pauses only channels that are Started.
          foreach (var subscription in _activeSubscriptions)
          {
            if (value)
            {
              if (subscription.Value.SubscriptionState == WindowsEventLogSubscriptionState.Paused)
                subscription.Value.ResumeSubscription();
              else if (subscription.Value.SubscriptionState == WindowsEventLogSubscriptionState.Unstarted)
                subscription.Value.StartSubscription();
            }
            else if (!value && subscription.Value.SubscriptionState == WindowsEventLogSubscriptionState.Started)
              subscription.Value.PauseSubscription();
          }
        }
        finally
        {
          _internalStateLock.ExitUpgradeableReadLock();
        }
      }
    }

    #endregion

    #region Public Methods and Operators

    /// <summary>
    /// Adds a listener that will be invoked whenever a subscription receives a new
    /// event.
    /// </summary>
    /// <param name="discriminator">A function to call to determine if the listener wants to 
    /// handle the event object. This should be a lightweight function; put complex logic in
    /// the event handler below.</param>
    /// <param name="handler">The event handler to call when the event is raised. If the event
    /// does not match the discriminator criteria, the handler will not be invoked.</param>
    /// <returns>The listener that was registered. If you lose this reference, you will be
    /// unable to remove the listener later.</returns>
    public IWindowsEventLogSubscriptionListener AddListener(Func<IWindowsEvent, bool> discriminator,
      Action<IWindowsEvent> handler)
    {
      if (discriminator == null) throw new ArgumentNullException("discriminator", "You must specify a discriminator for a listener.");
      if (handler == null) throw new ArgumentNullException("handler", "You must specify a handler for a listener.");

      var subscriptionMetrics = new WindowsEventLogSubscriptionListenerWritableMetrics();
      var listener = new WindowsEventLogSubscriptionListener(discriminator, handler, subscriptionMetrics);

      // Listener identifiers are assumed unique. Dictionary.Add throws on a duplicate key.
      _internalStateLock.EnterWriteLock();
      try
      {
        _listeners.Add(listener.Identifier, listener);
        return listener;
      }
      finally
      {
        _internalStateLock.ExitWriteLock();
      }
    }

    /// <summary>
    /// Adds an excluder for a specific channel.
    /// </summary>
    /// <param name="channelName">The specific channel to apply an excluder for.</param>
    /// <param name="exclusionXPath">The XPath pattern to use when subscribing to an event.</param>
    /// <returns>The identifier that should be used to remove the excluder at a later date.</returns>
    public IWindowsEventLogSubscriptionExcluder AddExcluder(string channelName, string exclusionXPath)
    {
      return
        AddDataToSubscription(channelName,
          (IWindowsEventLogSubscription subscription) => subscription.AddExcluder(channelName, exclusionXPath));
    }

    /// <summary>
    /// Adds a selector for a specific channel.
    /// </summary>
    /// <param name="channelName">The specific channel to apply a selector for.</param>
    /// <param name="selectionXPath">The XPath pattern to use when subscribing to an event.</param>
    /// <returns>The identifier that should be used to remove the selector at a later date.</returns>
    public IWindowsEventLogSubscriptionSelector AddSelector(string channelName, string selectionXPath)
    {
      return
        AddDataToSubscription(channelName,
          (IWindowsEventLogSubscription subscription) => subscription.AddSelector(channelName, selectionXPath));
    }

    /// <summary>
    /// Gets the metrics for a specific channel. If the subscription does not
    /// exist, it will be created.
    /// </summary>
    /// <param name="channel">The channel to fetch the metrics for.</param>
    /// <returns>The metrics for the given channel subscription.</returns>
    public IWindowsEventLogSubscriptionMetrics GetChannelMetrics(string channel)
    {
      // Asking for metrics creates the channel subscription if it does not yet exist. That
      // subscription has no rules and is not started by this call.
      return
        SafelyCreateOrFetchExistingSubscription(channel,
          (IWindowsEventLogSubscription subscription) => subscription.SubscriptionMetrics);
    }

    /// <summary>
    /// Removes an specific listener.
    /// </summary>
    /// <param name="listener">The listener.</param>
    public void RemoveListener(IWindowsEventLogSubscriptionListener listener)
    {
      if (listener == null) throw new ArgumentNullException("listener", "You must specify a listener to remove.");

      _internalStateLock.EnterUpgradeableReadLock();
      try
      {
        // A listener that came from another aggregator, or one already removed, is rejected here
        // rather than ignored silently.
        if (!_listeners.ContainsKey(listener.Identifier))
          throw new InvalidOperationException(string.Format("Listener {0} is not owned by this subscription.", listener.Identifier));

        _internalStateLock.EnterWriteLock();
        try
        {
          _listeners.Remove(listener.Identifier);
        }
        finally
        {
          _internalStateLock.ExitWriteLock();
        }
      }
      finally
      {
        _internalStateLock.ExitUpgradeableReadLock();
      }
    }

    public void RemoveExcluder(IWindowsEventLogSubscriptionExcluder excluder)
    {
      if (excluder == null) throw new ArgumentNullException("excluder", "You must specify an excluder to remove.");

      RemoveDataFromSubscription(excluder.ChannelName, subscription => { subscription.RemoveExcluder(excluder); });
    }

    public void RemoveSelector(IWindowsEventLogSubscriptionSelector selector)
    {
      if (selector == null) throw new ArgumentNullException("selector", "You must specify a selector to remove.");

      RemoveDataFromSubscription(selector.ChannelName, subscription => { subscription.RemoveSelector(selector); });
    }

    #endregion

    #region Methods

    /// <summary>
    /// Ends every channel and also drops all listeners. Listener references handed out earlier can
    /// no longer be removed; RemoveListener throws for them.
    /// </summary>
    public void ClearSubscriptions()
    {
      _internalStateLock.EnterWriteLock();
      try
      {
        foreach (var subscription in _activeSubscriptions)
        {
          subscription.Value.EndSubscription();
        }

        _activeSubscriptions.Clear();
        _listeners.Clear();
      }
      finally
      {
        _internalStateLock.ExitWriteLock();
      }
    }

    private void GlobalEventListener(IWindowsEvent @event)
    {
      _internalStateLock.EnterReadLock();
      List<IWindowsEventLogSubscriptionListener> listeners;
      try
      {
        // Copies the listeners under the read lock and then calls them without the lock held. A
        // handler can therefore add or remove listeners without deadlocking, and a listener
        // removed during dispatch may still receive the current event.
        listeners = _listeners.Values.ToList();
      }
      finally
      {
        _internalStateLock.ExitReadLock();
      }

      foreach (var subscription in listeners)
      {
        // Every listener whose discriminator accepts the event gets it, in dictionary order, with
        // no ordering guarantee. An exception thrown by a discriminator or handler stops the
        // remaining listeners from receiving this event.
        if (subscription.Discriminator(@event))
          subscription.Handler(@event);
      }
    }

    private TResult AddDataToSubscription<TResult>(string channelName, Func<IWindowsEventLogSubscription, TResult> callback)
    {
      return
        SafelyCreateOrFetchExistingSubscription<TResult>(channelName,
          (IWindowsEventLogSubscription subscription) =>
          {
            // Pauses a running channel before the callback changes its selector or excluder rules,
            // then restarts it below, so that the channel picks up the new XPath set. The flag is
            // read without a separate read lock; the upgradeable lock held by the caller keeps
            // writers out while this runs.
            if (_subscriptionsEnabled && subscription.SubscriptionState == WindowsEventLogSubscriptionState.Started)
              subscription.PauseSubscription();

            var result = callback(subscription);

            if (_subscriptionsEnabled)
            {
              if (subscription.SubscriptionState == WindowsEventLogSubscriptionState.Paused)
                subscription.ResumeSubscription();
              else if (subscription.SubscriptionState == WindowsEventLogSubscriptionState.Unstarted)
                subscription.StartSubscription();
            }

            return result;
          });
    }

    private void RemoveDataFromSubscription(string channelName, Action<IWindowsEventLogSubscription> callback)
    {
      _internalStateLock.EnterUpgradeableReadLock();
      // Force lock to remain under concurrency until we've finished checking
      // and unloading this bit of info from the table
      try
      {
        // Removing rules from a channel that has no subscription throws rather than doing nothing.
        if (!_activeSubscriptions.ContainsKey(channelName))
          throw new InvalidOperationException(string.Format("No active subscription exists for the channel '{0}'.", channelName));

        var subscription = _activeSubscriptions[channelName];

        // The same pause and resume pattern as in AddDataToSubscription. When subscriptions are
        // globally disabled, the channel is left in whatever state it already has.
        if (_subscriptionsEnabled && subscription.SubscriptionState == WindowsEventLogSubscriptionState.Started)
          subscription.PauseSubscription();

        callback(subscription);

        // When the last selector and the last excluder are gone, the channel subscription is ended
        // and dropped. A later AddSelector or AddExcluder for that channel builds a fresh
        // subscription with new ChannelMetrics, so that channel's metrics start again from zero.
        if (subscription.Selectors.Count == 0 && subscription.Excluders.Count == 0)
        {
          // No active channel subscriptions, remove the channel
          subscription.EndSubscription();
          // The upgradeable read lock allows only one holder at a time and already excludes
          // writers, so the check, the callback and this removal happen as one step with respect
          // to other mutators.
          _internalStateLock.EnterWriteLock();
          try
          {
            _activeSubscriptions.Remove(channelName);
          }
          finally
          {
            _internalStateLock.ExitWriteLock();
          }
        }
        else if (_subscriptionsEnabled)
        {
          if (subscription.SubscriptionState == WindowsEventLogSubscriptionState.Paused)
            subscription.ResumeSubscription();
          else if (subscription.SubscriptionState == WindowsEventLogSubscriptionState.Unstarted)
            subscription.StartSubscription();
        }
      }
      finally
      {
        _internalStateLock.ExitUpgradeableReadLock();
      }
    }

    private TResult SafelyCreateOrFetchExistingSubscription<TResult>(string channelName,
        Func<IWindowsEventLogSubscription, TResult> callback)
    {
      _internalStateLock.EnterUpgradeableReadLock();
      try
      {
        // Checking and creating under the same upgradeable lock ensures that two callers asking
        // for the same channel never create two subscriptions. Keys compare case-insensitively, so
        // "Application" and "application" share one subscription.
        if (!_activeSubscriptions.ContainsKey(channelName))
        {
          // Channel subscription doesn't exist; we need to create one.
          var channelMetrics = new ChannelMetrics(_aggregateMetrics);
          var subscription = _subscriptionFactory.CreateLocalSubscription(_rendererMode, _schedulerMode, channelMetrics);

          // The subscription will notify our listener when a new event is available. The listener
          // will then propogate and handle the event to any matching sub-listener
          subscription.AddListener(GlobalEventListener);

          _internalStateLock.EnterWriteLock();
          try
          {
            _activeSubscriptions[channelName] = subscription;
          }
          finally
          {
            _internalStateLock.ExitWriteLock();
          }
        }
        // The callback runs while the upgradeable lock is still held, so a callback must not try
        // to enter the read lock. ReaderWriterLockSlim is created without recursion support and
        // would throw in that case.
        return callback(_activeSubscriptions[channelName]);
      }
      finally
      {
        _internalStateLock.ExitUpgradeableReadLock();
      }
    }

    protected virtual void Dispose(bool disposing)
    {
      if (!disposedValue)
      {
        if (disposing)
        {
          // Cleanup runs only on the first call. Later calls to Dispose do nothing.
          ClearSubscriptions();
        }

        disposedValue = true;
      }
    }

    public void Dispose()
    {
      // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
      Dispose(true);
    }
    #endregion
  }
}
