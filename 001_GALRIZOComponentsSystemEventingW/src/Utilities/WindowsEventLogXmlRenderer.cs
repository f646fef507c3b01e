/*
 * Builds a WindowsEvent by rendering an event handle to XML, deserializing it into the schema type
 * EventType and copying fields from its System section. The message text comes from the injected
 * parser. Rendering takes two calls: a size query with no buffer, then a real render into a buffer
 * of the reported size. If either call fails, the result is null.
 */
using GALRIZO.Components.SystemEventing.Windows.Interfaces;
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using GALRIZO.Components.SystemEventing.Windows.Models;
using System.Xml.Serialization;
using GALRIZO.Components.SystemEventing.Windows.Native.Schemas;
using GALRIZO.Components.SystemEventing.Windows.Native;
using GALRIZO.Components.SystemEventing.Windows.Enums;

namespace GALRIZO.Components.SystemEventing.Windows.Utilities
{
    internal class WindowsEventLogXmlRenderer : IWindowsEventLogRenderer
    {
        private const int WIN32_ERROR_INSUFFICIENT_BUFFER = 122;
        /// <summary>
        /// Created once in the static constructor and shared by all instances, so the serializer
        /// for EventType is built only once.
        /// </summary>
        private static readonly XmlSerializer Serializer;
        private readonly IWinEvtApi _eventApi;
        private readonly IWindowsEventLogEventMessageParser _messagParser;

        static WindowsEventLogXmlRenderer()
        {
            Serializer = new XmlSerializer(typeof(EventType));
        }

        public WindowsEventLogXmlRenderer(IWinEvtApi eventApi, IWindowsEventLogEventMessageParser messageParser)
        {
            _eventApi = eventApi;
            _messagParser = messageParser;
        }

        public IWindowsEvent RenderEvent(IntPtr eventHandle)
        {
            StringBuilder eventXml = null;
            WindowsEvent @event = null;

            var renderResult = _eventApi.EvtRender(
                IntPtr.Zero,
                eventHandle,
                EVT_RENDER_FLAGS.EvtRenderEventXml,
                0,
                eventXml,
                out int eventBufferSize,
                out int propertyCount);

            var lastError = Marshal.GetLastWin32Error();

            // Only the insufficient-buffer error from the size query leads on to the second call;
            // success without a buffer or any other error returns null.
            if (!renderResult && lastError == WIN32_ERROR_INSUFFICIENT_BUFFER)
            {
                eventXml = new StringBuilder(eventBufferSize);

                var doubleTap = _eventApi.EvtRender(
                    IntPtr.Zero,
                    eventHandle,
                    EVT_RENDER_FLAGS.EvtRenderEventXml,
                    eventBufferSize,
                    eventXml,
                    out int bufferUsed,
                    out int propertiesUsed);


                if (doubleTap)
                {
                    EventType eventType;
                    using (var sr = new StringReader(eventXml.ToString()))
                    {
                        // Deserialization errors are not caught here, so they reach the caller.
                        eventType = (EventType)Serializer.Deserialize(sr);
                    }

                    @event = new WindowsEvent();

                    @event.EventId = (int)eventType.System.EventID.Value;
                    @event.RecordNumber = eventType.System.EventRecordID.Value;
                    @event.GenerationDate = eventType.System.TimeCreated.SystemTime;
                    // Substring(2) drops a two-character prefix before the value is parsed as base
                    // 16; for example, "0x8000000000000000" gives 9223372036854775808.
                    @event.Keywords = Convert.ToUInt64(eventType.System.Keywords.Substring(2), 16);
                    @event.LogName = eventType.System.Channel;
                    @event.Source = eventType.System.Provider.Name;
                    // Levels not defined in WindowsEventLogStandardLevel fall back to Information,
                    // as they do in the property renderer.
                    @event.WindowsLevel = (WindowsEventLogStandardLevel)(Enum.IsDefined(typeof(WindowsEventLogStandardLevel), eventType.System.Level) ? eventType.System.Level : (byte)WindowsEventLogStandardLevel.Information);

                    @event.Message = _messagParser.GetMessageFromEvent(eventHandle, eventType.System.Provider.Name);

                    return @event;
                }
            }
            return @event;
        }
    }
}
