/*
 * Keeps running totals for two stages of a subscription, processing and rendering. Each stage
 * holds an event count plus elapsed ticks, both added with Interlocked. Each per-second rate
 * divides its count by its total seconds and is 0 until some time has been recorded; for example,
 * 300 events rendered in 1.5 seconds gives 200.
 */
using System;
using System.Threading;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;

namespace GALRIZO.Components.SystemEventing.Windows.Utilities
{
    internal class WindowsEventLogSubscriptionWritableMetrics : IWindowsEventLogSubscriptionWritableMetrics, IWindowsEventLogSubscriptionMetrics
    {
        private long _processedEventCounter = 0;
        private long _processedTimeTotal = 0;
        private long _renderingEventCounter = 0;
        private long _renderingTimeTotal = 0;

        public double EventsProcessedPerSecond => TotalTimeProcessing.TotalSeconds == 0 ? 0 : (_processedEventCounter / TotalTimeProcessing.TotalSeconds);
        public double EventsRenderedPerSecond => TotalTimeRendering.TotalSeconds == 0 ? 0 : (_renderingEventCounter / TotalTimeRendering.TotalSeconds);
        public long EventsProcessed => _processedEventCounter;
        public TimeSpan TotalTimeProcessing => TimeSpan.FromTicks(_processedTimeTotal);
        public long EventsRendered => _renderingEventCounter;
        public TimeSpan TotalTimeRendering => TimeSpan.FromTicks(_renderingTimeTotal);

        public virtual void AddProcessingEventTimining(long eventsProcessed, TimeSpan timeTaken)
        {
            // The count and the time are two separate atomic adds, so a concurrent reader can see
            // one updated before the other.
            Interlocked.Add(ref _processedEventCounter, eventsProcessed);
            Interlocked.Add(ref _processedTimeTotal, timeTaken.Ticks);
        }

        public virtual void AddRenderingEventTiming(long eventsRendered, TimeSpan timeTaken)
        {
            Interlocked.Add(ref _renderingEventCounter, eventsRendered);
            Interlocked.Add(ref _renderingTimeTotal, timeTaken.Ticks);
        }

        #region Override Methods

        public override string ToString()
        {
            // Produces two lines separated by CRLF, with each rate rounded by Math.Round to whole
            // events per second; for example, 200.6 becomes 201.
            return $"Processed {EventsProcessed} events in {TotalTimeProcessing} @ {Math.Round(EventsProcessedPerSecond)} events/sec (approx)\r\n" +
                $"Rendered {EventsRendered} events in {TotalTimeRendering} @ {Math.Round(EventsRenderedPerSecond)} events/sec (approx)";
        }
        #endregion
    }
}
