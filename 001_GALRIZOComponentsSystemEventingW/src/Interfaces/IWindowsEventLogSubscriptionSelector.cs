namespace GALRIZO.Components.SystemEventing.Windows.Interfaces
{
    /// <summary>
    /// An XPath that selects the events of one channel.
    /// </summary>
    public interface IWindowsEventLogSubscriptionSelector
    {
        string ChannelName { get; }
        string XPath { get; }
    }
}
