using System;
using System.Runtime.InteropServices;
using System.Text;
using GALRIZO.Components.SystemEventing.Windows.Utilities;

namespace GALRIZO.Components.SystemEventing.Windows.Native
{
    /// <summary>
    /// The wevtapi.dll functions the component calls. Each sets the thread's last Win32 error as the
    /// native function does, so callers read it with Marshal.GetLastWin32Error.
    /// </summary>
    internal interface IWinEvtApi
    {
        bool EvtRender(IntPtr context, IntPtr fragment, EVT_RENDER_FLAGS flags, int bufferSize, StringBuilder buffer, out int bufferUsed, out int propertyCount);
        bool EvtRender(IntPtr context, IntPtr fragment, EVT_RENDER_FLAGS flags, int bufferSize, IntPtr buffer, out int bufferUsed, out int propertyCount);
        WindowsEventLogSafeHandle EvtOpenPublisherMetadata(SafeHandle session, string publisherId, string logFilePath, int locale, int flags);
        bool EvtFormatMessage(SafeHandle publisherMetadata, IntPtr @event, int messageId, int valueCount, IntPtr values, EVT_FORMAT_MESSAGE_FLAGS flags, int bufferSize, StringBuilder buffer, out int bufferUsed);
        WindowsEventLogSafeHandle EvtOpenChannelEnum(SafeHandle session, int flags);
        bool EvtNextChannelPath(SafeHandle channelEnum, int channelPathBufferSize, StringBuilder channelPathBuffer, out int channelPathBufferUsed);
        IntPtr EvtCreateRenderContext(int valuePathsCount, string[] valuePaths, EVT_RENDER_CONTEXT_FLAGS flags);
        IntPtr EvtSubscribe(IntPtr session, IntPtr signalEvent, string channelPath, string query, IntPtr bookmark, IntPtr context, EVT_SUBSCRIBE_CALLBACK callback, EVT_SUBSCRIBE_FLAGS flags);
        bool EvtClose(IntPtr handle);
    }

    /// <summary>
    /// Called by EvtSubscribe for each event of the subscription; the event handle is valid only
    /// during the call.
    /// </summary>
    internal delegate uint EVT_SUBSCRIBE_CALLBACK(EVT_SUBSCRIBE_NOTIFY_ACTION action, IntPtr userContext, IntPtr eventHandle);

    internal enum EVT_RENDER_FLAGS
    {
        EvtRenderEventValues = 0,
        EvtRenderEventXml = 1
    }

    internal enum EVT_RENDER_CONTEXT_FLAGS
    {
        EvtRenderContextSystem = 1
    }

    internal enum EVT_FORMAT_MESSAGE_FLAGS
    {
        EvtFormatMessageEvent = 1
    }

    internal enum EVT_SUBSCRIBE_FLAGS
    {
        EvtSubscribeToFutureEvents = 1
    }

    internal enum EVT_SUBSCRIBE_NOTIFY_ACTION
    {
        EvtSubscribeActionError = 0,
        EvtSubscribeActionDeliver = 1
    }

    internal enum EVT_VARIANT_TYPE
    {
        EvtVarTypeNull = 0,
        EvtVarTypeString = 1,
        EvtVarTypeUInt8 = 4,
        EvtVarTypeUInt16 = 6,
        EvtVarTypeUInt64 = 10,
        EvtVarTypeFileTime = 17,
        EvtVarTypeHexInt64 = 21
    }
}
