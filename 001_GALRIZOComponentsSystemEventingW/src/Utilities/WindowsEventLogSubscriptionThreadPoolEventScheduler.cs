/*
 * Hands each scheduled event to the thread pool, which raises OnEventHandled on pool threads, so
 * handlers can run concurrently and in any order. Events are accepted only between StartScheduler
 * and StopScheduler. The flag is checked again when each work item runs, so items still waiting in
 * the pool when the scheduler stops are dropped.
 */
using GALRIZO.Components.SystemEventing.Windows.Interfaces;
using System;
using System.Threading;

namespace GALRIZO.Components.SystemEventing.Windows.Utilities
{
    internal class WindowsEventLogSubscriptionThreadPoolEventScheduler : IWindowsEventLogSubscriptionEventScheduler
    {
        private bool _canScheduleEvents;

        public WindowsEventLogSubscriptionThreadPoolEventScheduler()
        {
            _canScheduleEvents = false;
        }

        public event Action<IWindowsEvent> OnEventHandled;

        public void ScheduleEvent(IWindowsEvent @event)
        {
            if(_canScheduleEvents)
                ThreadPool.QueueUserWorkItem(ScheduledTaskCallback, @event);
        }

        public void StartScheduler()
        {
            _canScheduleEvents = true;
        }

        public void StopScheduler()
        {
            _canScheduleEvents = false;
        }

        private void ScheduledTaskCallback(object state)
        {
            if (_canScheduleEvents)
                OnEventHandled?.Invoke((IWindowsEvent)state);
        }
    }
}
