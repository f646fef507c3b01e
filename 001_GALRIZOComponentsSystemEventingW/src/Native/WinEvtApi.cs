using System;
using System.Runtime.InteropServices;
using System.Text;
using GALRIZO.Components.SystemEventing.Windows.Utilities;

namespace GALRIZO.Components.SystemEventing.Windows.Native
{
    /// <summary>
    /// IWinEvtApi over wevtapi.dll, the Windows Event Log API (Windows Vista and later).
    /// </summary>
    internal sealed class WinEvtApi : IWinEvtApi
    {
        private const string WevtApi = "wevtapi.dll";

        public static WinEvtApi Instance { get; } = new WinEvtApi();

        private WinEvtApi() { }

        public bool EvtRender(IntPtr context, IntPtr fragment, EVT_RENDER_FLAGS flags, int bufferSize, StringBuilder buffer, out int bufferUsed, out int propertyCount)
            => NativeEvtRender(context, fragment, flags, bufferSize, buffer, out bufferUsed, out propertyCount);

        public bool EvtRender(IntPtr context, IntPtr fragment, EVT_RENDER_FLAGS flags, int bufferSize, IntPtr buffer, out int bufferUsed, out int propertyCount)
            => NativeEvtRender(context, fragment, flags, bufferSize, buffer, out bufferUsed, out propertyCount);

        public WindowsEventLogSafeHandle EvtOpenPublisherMetadata(SafeHandle session, string publisherId, string logFilePath, int locale, int flags)
            => NativeEvtOpenPublisherMetadata(session, publisherId, logFilePath, locale, flags);

        public bool EvtFormatMessage(SafeHandle publisherMetadata, IntPtr @event, int messageId, int valueCount, IntPtr values, EVT_FORMAT_MESSAGE_FLAGS flags, int bufferSize, StringBuilder buffer, out int bufferUsed)
            => NativeEvtFormatMessage(publisherMetadata, @event, messageId, valueCount, values, flags, bufferSize, buffer, out bufferUsed);

        public WindowsEventLogSafeHandle EvtOpenChannelEnum(SafeHandle session, int flags)
            => NativeEvtOpenChannelEnum(session, flags);

        public bool EvtNextChannelPath(SafeHandle channelEnum, int channelPathBufferSize, StringBuilder channelPathBuffer, out int channelPathBufferUsed)
            => NativeEvtNextChannelPath(channelEnum, channelPathBufferSize, channelPathBuffer, out channelPathBufferUsed);

        public IntPtr EvtCreateRenderContext(int valuePathsCount, string[] valuePaths, EVT_RENDER_CONTEXT_FLAGS flags)
            => NativeEvtCreateRenderContext(valuePathsCount, valuePaths, flags);

        public IntPtr EvtSubscribe(IntPtr session, IntPtr signalEvent, string channelPath, string query, IntPtr bookmark, IntPtr context, EVT_SUBSCRIBE_CALLBACK callback, EVT_SUBSCRIBE_FLAGS flags)
            => NativeEvtSubscribe(session, signalEvent, channelPath, query, bookmark, context, callback, flags);

        public bool EvtClose(IntPtr handle) => NativeEvtClose(handle);

        [DllImport(WevtApi, EntryPoint = "EvtRender", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool NativeEvtRender(IntPtr context, IntPtr fragment, EVT_RENDER_FLAGS flags, int bufferSize, StringBuilder buffer, out int bufferUsed, out int propertyCount);

        [DllImport(WevtApi, EntryPoint = "EvtRender", SetLastError = true)]
        private static extern bool NativeEvtRender(IntPtr context, IntPtr fragment, EVT_RENDER_FLAGS flags, int bufferSize, IntPtr buffer, out int bufferUsed, out int propertyCount);

        [DllImport(WevtApi, EntryPoint = "EvtOpenPublisherMetadata", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern WindowsEventLogSafeHandle NativeEvtOpenPublisherMetadata(SafeHandle session, string publisherId, string logFilePath, int locale, int flags);

        [DllImport(WevtApi, EntryPoint = "EvtFormatMessage", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool NativeEvtFormatMessage(SafeHandle publisherMetadata, IntPtr @event, int messageId, int valueCount, IntPtr values, EVT_FORMAT_MESSAGE_FLAGS flags, int bufferSize, StringBuilder buffer, out int bufferUsed);

        [DllImport(WevtApi, EntryPoint = "EvtOpenChannelEnum", SetLastError = true)]
        private static extern WindowsEventLogSafeHandle NativeEvtOpenChannelEnum(SafeHandle session, int flags);

        [DllImport(WevtApi, EntryPoint = "EvtNextChannelPath", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool NativeEvtNextChannelPath(SafeHandle channelEnum, int channelPathBufferSize, StringBuilder channelPathBuffer, out int channelPathBufferUsed);

        [DllImport(WevtApi, EntryPoint = "EvtCreateRenderContext", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern IntPtr NativeEvtCreateRenderContext(int valuePathsCount, string[] valuePaths, EVT_RENDER_CONTEXT_FLAGS flags);

        [DllImport(WevtApi, EntryPoint = "EvtSubscribe", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern IntPtr NativeEvtSubscribe(IntPtr session, IntPtr signalEvent, string channelPath, string query, IntPtr bookmark, IntPtr context, EVT_SUBSCRIBE_CALLBACK callback, EVT_SUBSCRIBE_FLAGS flags);

        [DllImport(WevtApi, EntryPoint = "EvtClose", SetLastError = true)]
        private static extern bool NativeEvtClose(IntPtr handle);
    }
}
