using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using GALRIZO.Components.SystemEventing.Windows.Enums;
using GALRIZO.Components.SystemEventing.Windows.Interfaces;
using GALRIZO.Components.SystemEventing.Windows.Native;
using GALRIZO.Components.SystemEventing.Windows.SubscriptionManager;
using GALRIZO.Components.SystemEventing.Windows.Utilities;
using Xunit;

// The event log API fed from test data: subscriptions are kept with their query and callback,
// Deliver hands an event's XML to the callbacks of its channel as wevtapi would.
internal class FakeWinEvtApi : IWinEvtApi
{
    public readonly Dictionary<IntPtr, Tuple<string, string, EVT_SUBSCRIBE_CALLBACK>> Subscriptions = new Dictionary<IntPtr, Tuple<string, string, EVT_SUBSCRIBE_CALLBACK>>();
    private readonly Dictionary<IntPtr, Tuple<string, string>> _events = new Dictionary<IntPtr, Tuple<string, string>>();
    private int _nextHandle = 100;

    public void Deliver(string channel, int id, int level, string provider, string message)
    {
        var handle = (IntPtr)_nextHandle++;
        _events[handle] = Tuple.Create(string.Format(
            "<Event xmlns='http://schemas.microsoft.com/win/2004/08/events/event'><System><Provider Name='{0}'/>" +
            "<EventID Qualifiers='16384'>{1}</EventID><Level>{2}</Level><Keywords>0x8080000000000000</Keywords>" +
            "<TimeCreated SystemTime='2024-03-01T10:20:30.123456700Z'/><EventRecordID>{3}</EventRecordID><Channel>{4}</Channel>" +
            "</System><EventData><Data>x</Data></EventData></Event>", provider, id, level, (int)handle, channel), message);
        foreach (var subscription in Subscriptions.Values.Where(s => s.Item1.Equals(channel, StringComparison.OrdinalIgnoreCase)).ToList())
            subscription.Item3(EVT_SUBSCRIBE_NOTIFY_ACTION.EvtSubscribeActionDeliver, IntPtr.Zero, handle);
    }

    public bool EvtRender(IntPtr context, IntPtr fragment, EVT_RENDER_FLAGS flags, int bufferSize, StringBuilder buffer, out int bufferUsed, out int propertyCount)
    {
        var xml = _events[fragment].Item1;
        propertyCount = 0;
        bufferUsed = (xml.Length + 1) * 2;
        if (buffer == null || bufferSize < bufferUsed)
        {
            // ERROR_INSUFFICIENT_BUFFER, as the renderer reads it after the sizing call.
            typeof(Marshal).GetMethod("SetLastWin32Error", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { 122 });
            return false;
        }
        buffer.Append(xml);
        return true;
    }

    public bool EvtFormatMessage(SafeHandle publisherMetadata, IntPtr @event, int messageId, int valueCount, IntPtr values, EVT_FORMAT_MESSAGE_FLAGS flags, int bufferSize, StringBuilder buffer, out int bufferUsed)
    {
        buffer.Append(_events[@event].Item2);
        bufferUsed = buffer.Length + 1;
        return true;
    }

    // Not owned, so disposing it never reaches wevtapi.dll.
    public WindowsEventLogSafeHandle EvtOpenPublisherMetadata(SafeHandle session, string publisherId, string logFilePath, int locale, int flags)
        => new WindowsEventLogSafeHandle((IntPtr)1, false);

    public IntPtr EvtSubscribe(IntPtr session, IntPtr signalEvent, string channelPath, string query, IntPtr bookmark, IntPtr context, EVT_SUBSCRIBE_CALLBACK callback, EVT_SUBSCRIBE_FLAGS flags)
    {
        var handle = (IntPtr)_nextHandle++;
        Subscriptions[handle] = Tuple.Create(channelPath, query, callback);
        return handle;
    }

    public bool EvtClose(IntPtr handle) => Subscriptions.Remove(handle);

    public bool EvtRender(IntPtr context, IntPtr fragment, EVT_RENDER_FLAGS flags, int bufferSize, IntPtr buffer, out int bufferUsed, out int propertyCount) => throw new NotSupportedException();
    public WindowsEventLogSafeHandle EvtOpenChannelEnum(SafeHandle session, int flags) => throw new NotSupportedException();
    public bool EvtNextChannelPath(SafeHandle channelEnum, int channelPathBufferSize, StringBuilder channelPathBuffer, out int channelPathBufferUsed) => throw new NotSupportedException();
    public IntPtr EvtCreateRenderContext(int valuePathsCount, string[] valuePaths, EVT_RENDER_CONTEXT_FLAGS flags) => throw new NotSupportedException();
}

public class SystemEventingTests
{
    [Fact]
    public void ChannelEventsReachTheListenersTheirDiscriminatorsAcceptAndAreCounted()
    {
        var api = new FakeWinEvtApi();
        var aggregator = new WindowsEventLogSubscriptionFactory(api).CreateLocalSubscriptionAggregator();
        var received = new BlockingCollection<IWindowsEvent>();
        var errors = aggregator.AddListener(e => e.WindowsLevel == WindowsEventLogStandardLevel.Error, received.Add);
        var others = aggregator.AddListener(e => e.EventId == 1, received.Add);
        aggregator.AddSelector("System", "*[System[Provider[@Name='Disk']]]");
        Assert.Equal("System", api.Subscriptions.Values.Single().Item1);
        Assert.Contains("<Select Path=\"System\">*[System[Provider[@Name=&apos;Disk&apos;]]]</Select>", api.Subscriptions.Values.Single().Item2);

        api.Deliver("System", 7036, 4, "Service Control Manager", "started");
        api.Deliver("System", 7, 2, "Disk", "bad block");

        Assert.True(received.TryTake(out var error, 5000));
        Assert.Equal(7, error.EventId);
        Assert.Equal("Disk", error.Source);
        Assert.Equal("System", error.LogName);
        Assert.Equal("bad block", error.Message);
        Assert.Equal(0x8080000000000000UL, error.Keywords);
        Assert.Equal(new DateTime(2024, 3, 1, 10, 20, 30, DateTimeKind.Utc).AddTicks(1234567), error.GenerationDate.Value.ToUniversalTime());
        Assert.True(SpinWait.SpinUntil(() => errors.Metrics.EventsHandled == 1, 5000));
        Assert.Equal(0, others.Metrics.EventsHandled);
        Assert.Empty(received);
        Assert.Equal(2, aggregator.AggregateMetrics.EventsRendered);
        Assert.Equal(2, aggregator.GetChannelMetrics("SYSTEM").EventsProcessed);
        ((IDisposable)aggregator).Dispose();
        Assert.Empty(api.Subscriptions);
    }

    [Fact]
    public void SelectorsShareTheirChannelsSubscriptionUntilTheLastIsRemoved()
    {
        var api = new FakeWinEvtApi();
        var aggregator = new WindowsEventLogSubscriptionFactory(api).CreateLocalSubscriptionAggregator();
        var first = aggregator.AddSelector("Application", "*[System[(EventID=1)]]");
        var second = aggregator.AddSelector("application", "*[System[(EventID=2)]]");
        Assert.Contains("EventID=1", api.Subscriptions.Values.Single().Item2);
        Assert.Contains("EventID=2", api.Subscriptions.Values.Single().Item2);

        // Disabled, the channel is paused and a change waits for the resume.
        aggregator.SubscriptionsEnabled = false;
        Assert.Empty(api.Subscriptions);
        aggregator.RemoveSelector(first);
        Assert.Empty(api.Subscriptions);
        aggregator.SubscriptionsEnabled = true;
        Assert.DoesNotContain("EventID=1", api.Subscriptions.Values.Single().Item2);

        aggregator.RemoveSelector(second);
        Assert.Empty(api.Subscriptions);
        Assert.Throws<InvalidOperationException>(() => aggregator.RemoveSelector(second));

        var listener = aggregator.AddListener(e => true, e => { });
        aggregator.RemoveListener(listener);
        Assert.Throws<InvalidOperationException>(() => aggregator.RemoveListener(listener));
    }
}
