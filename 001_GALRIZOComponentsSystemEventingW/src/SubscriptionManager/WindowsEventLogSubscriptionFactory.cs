using GALRIZO.Components.SystemEventing.Windows.Enums;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;
using GALRIZO.Components.SystemEventing.Windows.Native;
using GALRIZO.Components.SystemEventing.Windows.Utilities;

namespace GALRIZO.Components.SystemEventing.Windows.SubscriptionManager
{
    /// <summary>
    /// Builds aggregators and their channel subscriptions over one event log API. All subscriptions
    /// share one message parser, so each provider's metadata is opened once.
    /// </summary>
    internal class WindowsEventLogSubscriptionFactory : IWindowsEventLogSubscriptionFactory, IWindowsEventLogSubscriptionInternalFactory
    {
        private readonly IWinEvtApi _eventApi;
        private readonly IWindowsEventLogEventMessageParser _messageParser;

        public WindowsEventLogSubscriptionFactory(IWinEvtApi eventApi)
        {
            _eventApi = eventApi;
            _messageParser = new WindowsEventLogLocalEventMessageParser(eventApi);
        }

        /// <summary>
        /// An aggregator whose channels render events from their XML and deliver them in order on
        /// each channel's own thread.
        /// </summary>
        public IWindowsEventLogSubscriptionAggregator CreateLocalSubscriptionAggregator()
        {
            return new WindowsEventLogAggregateLocalSubscription(this, WindowsEventLogRendererMode.Xml,
                WindowsEventLogSubscriptionSchedulerMode.SelfScheduled, new WindowsEventLogSubscriptionWritableMetrics());
        }

        public IWindowsEventLogSubscription CreateLocalSubscription(WindowsEventLogRendererMode rendererMode,
            WindowsEventLogSubscriptionSchedulerMode schedulerMode, IWindowsEventLogSubscriptionWritableMetrics metrics)
        {
            IWindowsEventLogRenderer renderer;
            if (rendererMode == WindowsEventLogRendererMode.Property)
                renderer = new WindowsEventLogPropertyRenderer(_eventApi, _messageParser);
            else
                renderer = new WindowsEventLogXmlRenderer(_eventApi, _messageParser);

            IWindowsEventLogSubscriptionEventScheduler scheduler;
            if (schedulerMode == WindowsEventLogSubscriptionSchedulerMode.ThreadPool)
                scheduler = new WindowsEventLogSubscriptionThreadPoolEventScheduler();
            else
                scheduler = new WindowsEventLogSubscriptionSelfScheduler();

            return new WindowsEventLogLocalSubscription(_eventApi, renderer, scheduler, metrics);
        }
    }
}
