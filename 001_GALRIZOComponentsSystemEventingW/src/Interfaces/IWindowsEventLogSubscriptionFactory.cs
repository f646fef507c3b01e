namespace GALRIZO.Components.SystemEventing.Windows.Interfaces
{
    /// <summary>
    /// Creates the subscription managers that callers register their listeners and selectors with.
    /// </summary>
    public interface IWindowsEventLogSubscriptionFactory
    {
        IWindowsEventLogSubscriptionAggregator CreateLocalSubscriptionAggregator();
    }
}
