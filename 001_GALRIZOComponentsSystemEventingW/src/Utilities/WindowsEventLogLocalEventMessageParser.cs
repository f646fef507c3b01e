/*
 * Turns an event handle into its formatted message text through the Windows Event Log API, keeping
 * one open publisher metadata handle per provider name. GetMessageFromEvent looks the provider up
 * in the cache under a lock, opening and storing a handle the first time a provider is seen. It
 * then formats the message outside the lock, into a fixed-size buffer with one larger retry.
 * Dispose closes every cached handle, so no handle taken from the cache may be used after it.
 */
using System;
using System.Collections.Generic;
using System.Text;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;
using GALRIZO.Components.SystemEventing.Windows.Native;

namespace GALRIZO.Components.SystemEventing.Windows.Utilities
{
    internal class WindowsEventLogLocalEventMessageParser : IWindowsEventLogEventMessageParser, IDisposable
    {
        private readonly IWinEvtApi _eventApi;
        /// <summary>
        /// Keys are compared case-insensitively, so "Application" and "application" share one
        /// handle; only valid handles are stored.
        /// </summary>
        private readonly IDictionary<string, WindowsEventLogSafeHandle> _providerMetadataCache;
        private readonly object _providerMetadataCacheLock;

        public WindowsEventLogLocalEventMessageParser(IWinEvtApi eventApi)
        {
            _eventApi = eventApi;
            _providerMetadataCache = new Dictionary<string, WindowsEventLogSafeHandle>(StringComparer.InvariantCultureIgnoreCase);
            _providerMetadataCacheLock = new object();
        }

        public string GetMessageFromEvent(            IntPtr @event,            string providerName)
        {
            WindowsEventLogSafeHandle providerMetadataHandle = WindowsEventLogSafeHandle.Zero;

            lock (_providerMetadataCacheLock)
            {
                if (!_providerMetadataCache.ContainsKey(providerName))
                {
                    // A zero session and a null log file path open the local publisher. A failed
                    // open is not cached, so the next call for the same provider tries again.
                    providerMetadataHandle = _eventApi.EvtOpenPublisherMetadata(
                        WindowsEventLogSafeHandle.Zero,
                        providerName,
                        null,
                        0,
                        0);

                    if (!providerMetadataHandle.IsInvalid)
                        _providerMetadataCache[providerName] = providerMetadataHandle;
                }
                else
                    providerMetadataHandle = _providerMetadataCache[providerName];
            }

            if (!providerMetadataHandle.IsInvalid)
            {
                // Starts at 10000 characters, the same size passed to the first format call.
                var messageBuffer = new StringBuilder(10000);
                bool renderMessageResult;
                int bufferUsed;

                renderMessageResult = _eventApi.EvtFormatMessage(
                    providerMetadataHandle,
                    @event,
                    0,
                    0,
                    IntPtr.Zero,
                    EVT_FORMAT_MESSAGE_FLAGS.EvtFormatMessageEvent,
                    10000,
                    messageBuffer,
                    out bufferUsed);

                if (!renderMessageResult)
                {
                    // If first render call fails because buffer isn't big enough, retry with it sized accordingly
                    messageBuffer.EnsureCapacity(bufferUsed);

                    renderMessageResult = _eventApi.EvtFormatMessage(
                        providerMetadataHandle,
                        @event,
                        0,
                        0,
                        IntPtr.Zero,
                        EVT_FORMAT_MESSAGE_FLAGS.EvtFormatMessageEvent,
                        bufferUsed,
                        messageBuffer,
                        out int overflow);
                }

                if (renderMessageResult)
                    return messageBuffer.ToString();
            }

            // Reached when no valid metadata handle exists for the provider or when both format
            // attempts failed.
            return null;
        }

        private bool disposedValue = false;

        /// <summary>
        /// Disposes and clears the cached handles under the same lock that lookups take. A second
        /// call does nothing because disposedValue is already set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    lock (_providerMetadataCacheLock)
                    {
                        foreach (var providerMetadataHandle in _providerMetadataCache)
                        {
                            providerMetadataHandle.Value.Dispose();
                        }
                        _providerMetadataCache.Clear();
                    }
                }

                disposedValue = true;
            }
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
        }
    }
}
