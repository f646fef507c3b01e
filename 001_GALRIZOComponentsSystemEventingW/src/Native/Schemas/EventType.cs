using System;
using System.Xml.Serialization;

namespace GALRIZO.Components.SystemEventing.Windows.Native.Schemas
{
    /// <summary>
    /// The System part of an event's XML, as EvtRender gives it with EvtRenderEventXml; other
    /// elements of the event schema are skipped.
    /// </summary>
    [XmlRoot("Event", Namespace = Namespace)]
    [XmlType(Namespace = Namespace)]
    public class EventType
    {
        public const string Namespace = "http://schemas.microsoft.com/win/2004/08/events/event";

        public SystemPropertiesType System { get; set; }
    }

    [XmlType(Namespace = EventType.Namespace)]
    public class SystemPropertiesType
    {
        public ProviderType Provider { get; set; }
        public EventIdType EventID { get; set; }
        public byte Level { get; set; }
        public string Keywords { get; set; }
        public TimeCreatedType TimeCreated { get; set; }
        public ulong? EventRecordID { get; set; }
        public string Channel { get; set; }
    }

    [XmlType(Namespace = EventType.Namespace)]
    public class ProviderType
    {
        [XmlAttribute]
        public string Name { get; set; }
    }

    [XmlType(Namespace = EventType.Namespace)]
    public class EventIdType
    {
        [XmlText]
        public ushort Value { get; set; }
    }

    [XmlType(Namespace = EventType.Namespace)]
    public class TimeCreatedType
    {
        [XmlAttribute]
        public DateTime SystemTime { get; set; }
    }
}
