using System;
using System.Diagnostics;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;

namespace GALRIZO.Components.SystemEventing.Windows.Models
{
    /// <summary>
    /// A listener with a new identifier; its Handler runs the caller's handler and records how long
    /// each event took in the listener's metrics, also when the handler throws.
    /// </summary>
    internal class WindowsEventLogSubscriptionListener : IWindowsEventLogSubscriptionListener
    {
        private readonly Action<IWindowsEvent> _handler;
        private readonly IWindowsEventLogSubscriptionListenerWritableMetrics _metrics;

        public WindowsEventLogSubscriptionListener(Func<IWindowsEvent, bool> discriminator, Action<IWindowsEvent> handler,
            IWindowsEventLogSubscriptionListenerWritableMetrics metrics)
        {
            Identifier = Guid.NewGuid();
            Discriminator = discriminator;
            Handler = HandleEvent;
            _handler = handler;
            _metrics = metrics;
        }

        public Guid Identifier { get; }
        public Func<IWindowsEvent, bool> Discriminator { get; }
        public Action<IWindowsEvent> Handler { get; }
        public IWindowsEventLogSubscriptionListenerMetrics Metrics => _metrics;

        private void HandleEvent(IWindowsEvent @event)
        {
            var timer = Stopwatch.StartNew();
            try
            {
                _handler(@event);
            }
            finally
            {
                _metrics.AddHandlingEventTimining(1, timer.Elapsed);
            }
        }
    }
}
