using System.Collections.Generic;

namespace GALRIZO.Components.SystemEventing.Windows.Interfaces
{
    public interface IWindowsEventLogSystemInformation
    {
        IEnumerable<string> GetEventLogChannels();
    }
}
