using System;
using GALRIZO.Components.SystemEventing.Windows.Enums;

namespace GALRIZO.Components.SystemEventing.Windows.Interfaces
{
    /// <summary>
    /// One event read from a Windows event log channel. Each value is null when the event does not
    /// carry it or it could not be rendered.
    /// </summary>
    public interface IWindowsEvent
    {
        int? EventId { get; }
        ulong? RecordNumber { get; }
        DateTime? GenerationDate { get; }
        ulong? Keywords { get; }
        string LogName { get; }
        string Source { get; }
        string Message { get; }
        WindowsEventLogStandardLevel? WindowsLevel { get; }
    }
}
