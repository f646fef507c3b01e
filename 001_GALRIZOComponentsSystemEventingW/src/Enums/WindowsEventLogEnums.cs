namespace GALRIZO.Components.SystemEventing.Windows.Enums
{
    /// <summary>
    /// The standard event levels; byte, as Level is in the event schema.
    /// </summary>
    public enum WindowsEventLogStandardLevel : byte
    {
        LogAlways = 0,
        Critical = 1,
        Error = 2,
        Warning = 3,
        Information = 4,
        Verbose = 5
    }

    /// <summary>
    /// How a channel subscription turns an event handle into an event: by its XML or by its system
    /// property values.
    /// </summary>
    public enum WindowsEventLogRendererMode
    {
        Xml,
        Property
    }

    /// <summary>
    /// How a channel subscription hands events to its listeners: in order on its own thread, or each
    /// on the thread pool.
    /// </summary>
    public enum WindowsEventLogSubscriptionSchedulerMode
    {
        SelfScheduled,
        ThreadPool
    }

    public enum WindowsEventLogSubscriptionState
    {
        Unstarted,
        Started,
        Paused,
        Ended
    }
}
