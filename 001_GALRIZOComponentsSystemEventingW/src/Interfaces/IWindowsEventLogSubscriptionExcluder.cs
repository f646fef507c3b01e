namespace GALRIZO.Components.SystemEventing.Windows.Interfaces
{
    /// <summary>
    /// An XPath that suppresses events of one channel that its selectors would deliver.
    /// </summary>
    public interface IWindowsEventLogSubscriptionExcluder
    {
        string ChannelName { get; }
        string XPath { get; }
    }
}
