using System;

namespace GALRIZO.Components.SystemEventing.Windows.Interfaces
{
    public interface IWindowsEventLogSubscriptionMetrics
    {
        double EventsProcessedPerSecond { get; }
        double EventsRenderedPerSecond { get; }
        long EventsProcessed { get; }
        TimeSpan TotalTimeProcessing { get; }
        long EventsRendered { get; }
        TimeSpan TotalTimeRendering { get; }
    }

    public interface IWindowsEventLogSubscriptionWritableMetrics : IWindowsEventLogSubscriptionMetrics
    {
        void AddProcessingEventTimining(long eventsProcessed, TimeSpan timeTaken);
        void AddRenderingEventTiming(long eventsRendered, TimeSpan timeTaken);
    }

    public interface IWindowsEventLogSubscriptionListenerMetrics
    {
        double EventsHandledPerSecond { get; }
        long EventsHandled { get; }
        TimeSpan TotalTimeHandling { get; }
    }

    public interface IWindowsEventLogSubscriptionListenerWritableMetrics : IWindowsEventLogSubscriptionListenerMetrics
    {
        void AddHandlingEventTimining(long eventsHandled, TimeSpan timeTaken);
    }
}
