using System;

namespace GALRIZO.Components.SystemEventing.Windows.Interfaces
{
    /// <summary>
    /// One subscription per local channel, fed by the selectors and excluders added for that
    /// channel; every event any channel delivers is offered to every listener.
    /// </summary>
    public interface IWindowsEventLogSubscriptionAggregator
    {
        Guid SubscriptionId { get; }
        IWindowsEventLogSubscriptionMetrics AggregateMetrics { get; }
        bool SubscriptionsEnabled { get; set; }

        IWindowsEventLogSubscriptionListener AddListener(Func<IWindowsEvent, bool> discriminator, Action<IWindowsEvent> handler);
        IWindowsEventLogSubscriptionExcluder AddExcluder(string channelName, string exclusionXPath);
        IWindowsEventLogSubscriptionSelector AddSelector(string channelName, string selectionXPath);
        IWindowsEventLogSubscriptionMetrics GetChannelMetrics(string channel);
        void RemoveListener(IWindowsEventLogSubscriptionListener listener);
        void RemoveExcluder(IWindowsEventLogSubscriptionExcluder excluder);
        void RemoveSelector(IWindowsEventLogSubscriptionSelector selector);
    }
}
