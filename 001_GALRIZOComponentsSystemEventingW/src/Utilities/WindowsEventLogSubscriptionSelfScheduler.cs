/*
 * Delivers queued events to OnEventHandled one at a time, on a single dedicated background thread,
 * in the order they were scheduled. Producers enqueue under a lock and then signal an
 * AutoResetEvent; the thread drains the queue and waits on that signal whenever the queue is
 * empty. StartScheduler must run before any events are delivered. StopScheduler ends the thread
 * and discards whatever is still queued.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;

namespace GALRIZO.Components.SystemEventing.Windows.Utilities
{
    internal class WindowsEventLogSubscriptionSelfScheduler : IWindowsEventLogSubscriptionEventScheduler, IDisposable
    {
        private Queue<IWindowsEvent> _eventQueue;
        private readonly object _eventQueueLock;
        private readonly AutoResetEvent _processingThreadSignal;
        private readonly Thread _processingThread;
        private bool _threadStopped;

        public WindowsEventLogSubscriptionSelfScheduler()
        {
            _eventQueue = new Queue<IWindowsEvent>();
            _eventQueueLock = new object();
            _threadStopped = false;
            _processingThreadSignal = new AutoResetEvent(false);
            // The thread is created here but only started by StartScheduler. A Thread cannot be
            // started twice, so the scheduler cannot run again after it has been stopped.
            _processingThread = new Thread(EventPropagationThread)
            {
                Name = "Event Log Subscription Processing Thread",
                IsBackground = true
            };
        }

        public event Action<IWindowsEvent> OnEventHandled;

        public void ScheduleEvent(IWindowsEvent @event)
        {
            if (!_threadStopped)
            {
                lock (_eventQueueLock)
                {
                    _eventQueue.Enqueue(@event);
                }
                // The signal is set after the lock is released, so the worker wakes even when it
                // was waiting on an empty queue.
                _processingThreadSignal.Set();
            }
        }

        public void StartScheduler()
        {
            _processingThread.Start();
        }

        public void StopScheduler()
        {
            _threadStopped = true;
            // Wakes a worker that is blocked on an empty queue, so it sees the stop flag and exits
            // before Join waits for it.
            _processingThreadSignal.Set();
            if (_processingThread.IsAlive)
                _processingThread.Join();
            _eventQueue.Clear();
        }

        private void EventPropagationThread()
        {
            while (!_threadStopped)
            {
                IWindowsEvent windowsEvent = null;
                lock (_eventQueueLock)
                {
                    if (_eventQueue.Count > 0)
                        windowsEvent = _eventQueue.Dequeue();
                }

                if (windowsEvent != null)
                    OnEventHandled?.Invoke(windowsEvent);
                else
                    // Force pause here until more events are added to queue
                    _processingThreadSignal.WaitOne();
            }
        }

        #region IDisposable Support
        private bool disposedValue = false;

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    StopScheduler();
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
        }
        #endregion
    }
}
