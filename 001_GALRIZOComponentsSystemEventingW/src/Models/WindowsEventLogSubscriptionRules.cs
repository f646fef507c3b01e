using GALRIZO.Components.SystemEventing.Windows.Interfaces;

namespace GALRIZO.Components.SystemEventing.Windows.Models
{
    internal class WindowsEventLogSubscriptionSelector : IWindowsEventLogSubscriptionSelector
    {
        public WindowsEventLogSubscriptionSelector(string channelName, string xPath)
        {
            ChannelName = channelName;
            XPath = xPath;
        }

        public string ChannelName { get; }
        public string XPath { get; }
    }

    internal class WindowsEventLogSubscriptionExcluder : IWindowsEventLogSubscriptionExcluder
    {
        public WindowsEventLogSubscriptionExcluder(string channelName, string xPath)
        {
            ChannelName = channelName;
            XPath = xPath;
        }

        public string ChannelName { get; }
        public string XPath { get; }
    }
}
