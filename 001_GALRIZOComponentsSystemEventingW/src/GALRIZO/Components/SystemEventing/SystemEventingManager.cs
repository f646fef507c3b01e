/*
 * Exposes two process-wide shared objects, a subscription factory and a local system information
 * reader, both created once when the class is first used and both built over WinEvtApi.Instance.
 */
using GALRIZO.Components.SystemEventing.Windows.Interfaces;
using GALRIZO.Components.SystemEventing.Windows.Native;
using GALRIZO.Components.SystemEventing.Windows.SubscriptionManager;
using GALRIZO.Components.SystemEventing.Windows.Utilities;

namespace GALRIZO.Components.SystemEventing
{
    public static class SystemEventingManager
    {
        public static IWindowsEventLogSubscriptionFactory WindowsSubscriptionFactory { get; } = new WindowsEventLogSubscriptionFactory(WinEvtApi.Instance);

        public static IWindowsEventLogSystemInformation WindowsEventLogLocalSystemInfo { get; } = new Windows.Utilities.WindowsEventLogLocalSystemInfo(WinEvtApi.Instance);
    }
}
