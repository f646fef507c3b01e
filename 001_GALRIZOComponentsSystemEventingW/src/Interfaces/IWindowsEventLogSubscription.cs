using System;
using System.Collections.Generic;
using GALRIZO.Components.SystemEventing.Windows.Enums;

namespace GALRIZO.Components.SystemEventing.Windows.Interfaces
{
    /// <summary>
    /// The subscription to one local channel, built from its selectors and excluders.
    /// </summary>
    internal interface IWindowsEventLogSubscription
    {
        WindowsEventLogSubscriptionState SubscriptionState { get; }
        ICollection<IWindowsEventLogSubscriptionSelector> Selectors { get; }
        ICollection<IWindowsEventLogSubscriptionExcluder> Excluders { get; }
        IWindowsEventLogSubscriptionMetrics SubscriptionMetrics { get; }

        void StartSubscription();
        void PauseSubscription();
        void ResumeSubscription();
        void EndSubscription();
        IWindowsEventLogSubscriptionSelector AddSelector(string channelName, string selectionXPath);
        IWindowsEventLogSubscriptionExcluder AddExcluder(string channelName, string exclusionXPath);
        void RemoveSelector(IWindowsEventLogSubscriptionSelector selector);
        void RemoveExcluder(IWindowsEventLogSubscriptionExcluder excluder);
        void AddListener(Action<IWindowsEvent> listener);
    }

    internal interface IWindowsEventLogSubscriptionInternalFactory
    {
        IWindowsEventLogSubscription CreateLocalSubscription(WindowsEventLogRendererMode rendererMode,
            WindowsEventLogSubscriptionSchedulerMode schedulerMode, IWindowsEventLogSubscriptionWritableMetrics metrics);
    }

    internal interface IWindowsEventLogRenderer
    {
        IWindowsEvent RenderEvent(IntPtr eventHandle);
    }

    internal interface IWindowsEventLogEventMessageParser
    {
        string GetMessageFromEvent(IntPtr @event, string providerName);
    }

    internal interface IWindowsEventLogSubscriptionEventScheduler
    {
        event Action<IWindowsEvent> OnEventHandled;
        void ScheduleEvent(IWindowsEvent @event);
        void StartScheduler();
        void StopScheduler();
    }
}
