using System;

namespace GALRIZO.Components.SystemEventing.Windows.Interfaces
{
    /// <summary>
    /// A registered listener: Handler gets the events Discriminator accepts.
    /// </summary>
    public interface IWindowsEventLogSubscriptionListener
    {
        Guid Identifier { get; }
        Func<IWindowsEvent, bool> Discriminator { get; }
        Action<IWindowsEvent> Handler { get; }
        IWindowsEventLogSubscriptionListenerMetrics Metrics { get; }
    }
}
