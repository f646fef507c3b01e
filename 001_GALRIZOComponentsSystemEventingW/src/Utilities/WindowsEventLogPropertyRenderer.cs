/*
 * Builds a WindowsEvent from an event handle by rendering its system properties into an unmanaged
 * array of EvtVariant values and reading fixed positions from that array. The first EvtRender call
 * passes a zero-size buffer only to learn how many bytes are needed, and the second fills a buffer
 * allocated at that size. The message text comes from the injected message parser, using the
 * provider name read here. Failed API calls, and exceptions thrown during the second render and
 * the reads, end in a null result.
 */
using GALRIZO.Components.SystemEventing.Windows.Enums;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;
using GALRIZO.Components.SystemEventing.Windows.Models;
using GALRIZO.Components.SystemEventing.Windows.Native;
using System;
using System.Runtime.InteropServices;

namespace GALRIZO.Components.SystemEventing.Windows.Utilities
{
    internal class WindowsEventLogPropertyRenderer : IWindowsEventLogRenderer
    {
        private readonly IWinEvtApi _eventApi;
        private readonly IWindowsEventLogEventMessageParser _messageParser;

        public WindowsEventLogPropertyRenderer(IWinEvtApi eventApi, IWindowsEventLogEventMessageParser messageParser)
        {
            _eventApi = eventApi;
            _messageParser = messageParser;
        }

        public IWindowsEvent RenderEvent(IntPtr eventHandle)
        {
            // The system render context selects a fixed set of system properties, so the position
            // of each value in the rendered array is known in advance.
            IntPtr systemRenderContext = _eventApi.EvtCreateRenderContext(0, null, EVT_RENDER_CONTEXT_FLAGS.EvtRenderContextSystem);

            if (IntPtr.Zero == systemRenderContext)
            {
                return null;
            }

            bool renderResult;
            int lastError;
            IntPtr renderBuffer = IntPtr.Zero;

            renderResult = _eventApi.EvtRender(
                systemRenderContext,
                eventHandle,
                EVT_RENDER_FLAGS.EvtRenderEventValues,
                0,
                renderBuffer,
                out int propertyPointersSize,
                out int propertiesReturned);

            // The last error is read straight after the first call, before any other interop call
            // can overwrite it.
            lastError = Marshal.GetLastWin32Error();

            // Continues on success or on error 122, the same value the XML renderer names
            // WIN32_ERROR_INSUFFICIENT_BUFFER. In that case propertyPointersSize holds the number
            // of bytes to allocate.
            if (!(renderResult || lastError == 122))
            {
                return null;
            }

            int bufferUsed;

            renderBuffer = Marshal.AllocHGlobal(propertyPointersSize);

            WindowsEvent message = new WindowsEvent();

            try
            {
                renderResult = _eventApi.EvtRender(
                    systemRenderContext,
                    eventHandle,
                    EVT_RENDER_FLAGS.EvtRenderEventValues,
                    propertyPointersSize,
                    renderBuffer,
                    out bufferUsed,
                    out propertiesReturned);

                if (!renderResult)
                {
                    return null;
                }

                // Each property starts at its index times the size of EvtVariant. If that size is
                // 16 bytes, index 2 (read as the event ID) starts at byte 32 and index 14 (read as
                // the log name) at byte 224.
                IntPtr valuePtr = (IntPtr)((ulong)renderBuffer + (ulong)(0 * Marshal.SizeOf(typeof(EvtVariant))));

                var eventProvider = (EvtVariant)Marshal.PtrToStructure(valuePtr, typeof(EvtVariant));

                valuePtr = (IntPtr)((ulong)renderBuffer + (ulong)(2 * Marshal.SizeOf(typeof(EvtVariant))));

                var eventId = (EvtVariant)Marshal.PtrToStructure(valuePtr, typeof(EvtVariant));

                valuePtr = (IntPtr)((ulong)renderBuffer + (ulong)(4 * Marshal.SizeOf(typeof(EvtVariant))));

                var winLevel = (EvtVariant)Marshal.PtrToStructure(valuePtr, typeof(EvtVariant));

                valuePtr = (IntPtr)((ulong)renderBuffer + (ulong)(7 * Marshal.SizeOf(typeof(EvtVariant))));

                var rawKeywrods = (EvtVariant)Marshal.PtrToStructure(valuePtr, typeof(EvtVariant));

                var logName = (EvtVariant)Marshal.PtrToStructure(renderBuffer + (Marshal.SizeOf(typeof(EvtVariant)) * 14), typeof(EvtVariant));

                valuePtr = (IntPtr)((ulong)renderBuffer + (ulong)(9 * Marshal.SizeOf(typeof(EvtVariant))));

                var recordNumber = (EvtVariant)Marshal.PtrToStructure(valuePtr, typeof(EvtVariant));

                valuePtr = (IntPtr)((ulong)renderBuffer + (ulong)(8 * Marshal.SizeOf(typeof(EvtVariant))));

                var timeCreated = (EvtVariant)Marshal.PtrToStructure(valuePtr, typeof(EvtVariant));

                string source = (string)eventProvider.GetNullableValue(EVT_VARIANT_TYPE.EvtVarTypeString);
                // A missing level falls back to Information, and so does any value that is not
                // defined in WindowsEventLogStandardLevel.
                byte retrievedWindowsLevel = (byte?)winLevel.GetNullableValue(EVT_VARIANT_TYPE.EvtVarTypeUInt8) ?? (byte)WindowsEventLogStandardLevel.Information;

                message.EventId = (ushort?)eventId.GetNullableValue(EVT_VARIANT_TYPE.EvtVarTypeUInt16);
                message.RecordNumber = (ulong?)recordNumber.GetNullableValue(EVT_VARIANT_TYPE.EvtVarTypeUInt64);
                message.GenerationDate = (DateTime?)timeCreated.GetNullableValue(EVT_VARIANT_TYPE.EvtVarTypeFileTime);
                message.Keywords = (ulong?)rawKeywrods.GetNullableValue(EVT_VARIANT_TYPE.EvtVarTypeHexInt64);
                message.LogName = (string)logName.GetNullableValue(EVT_VARIANT_TYPE.EvtVarTypeString);
                message.Source = source;
                message.WindowsLevel = (WindowsEventLogStandardLevel)(Enum.IsDefined(typeof(WindowsEventLogStandardLevel), retrievedWindowsLevel) ? retrievedWindowsLevel : (byte)WindowsEventLogStandardLevel.Information);

                // If the parser cannot format a message, it returns null, and the event is still
                // returned with a null Message.
                message.Message = _messageParser.GetMessageFromEvent(eventHandle, source);

                _eventApi.EvtClose(systemRenderContext);

                return message;
            }
            catch
            {
                return null;
            }
            finally
            {
                // Runs on every exit from the try block, including the early null return and the
                // catch, so the AllocHGlobal buffer is always released.
                Marshal.FreeHGlobal(renderBuffer);
            }
        }
    }
}
