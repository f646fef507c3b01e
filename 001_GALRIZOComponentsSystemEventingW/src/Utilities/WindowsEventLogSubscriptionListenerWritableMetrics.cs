/*
 * Accumulates how many events a subscription listener has handled and the total time spent
 * handling them. Interlocked adds keep concurrent updates from being lost. The rate divides the
 * count by the total seconds, so 500 events over 2 seconds gives 250, and it is 0 until some time
 * has been recorded.
 */
using System;
using System.Threading;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;

namespace GALRIZO.Components.SystemEventing.Windows.Utilities
{
    internal class WindowsEventLogSubscriptionListenerWritableMetrics : IWindowsEventLogSubscriptionListenerWritableMetrics, IWindowsEventLogSubscriptionListenerMetrics
    {
        private long _handledEventCounter = 0;
        private long _handlingTimeTotal = 0;
        public double EventsHandledPerSecond => TotalTimeHandling.TotalSeconds == 0 ? 0 : (_handledEventCounter / TotalTimeHandling.TotalSeconds);
        public long EventsHandled => _handledEventCounter;
        public TimeSpan TotalTimeHandling => TimeSpan.FromTicks(_handlingTimeTotal);

        public void AddHandlingEventTimining(long eventsHandled, TimeSpan timeTaken)
        {
            Interlocked.Add(ref _handledEventCounter, eventsHandled);
            Interlocked.Add(ref _handlingTimeTotal, timeTaken.Ticks);
        }
    }
}
