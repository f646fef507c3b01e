using System;
using GALRIZO.Components.SystemEventing.Windows.Enums;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;

namespace GALRIZO.Components.SystemEventing.Windows.Models
{
    /// <summary>
    /// The event the renderers fill in.
    /// </summary>
    internal class WindowsEvent : IWindowsEvent
    {
        public int? EventId { get; set; }
        public ulong? RecordNumber { get; set; }
        public DateTime? GenerationDate { get; set; }
        public ulong? Keywords { get; set; }
        public string LogName { get; set; }
        public string Source { get; set; }
        public string Message { get; set; }
        public WindowsEventLogStandardLevel? WindowsLevel { get; set; }
    }
}
