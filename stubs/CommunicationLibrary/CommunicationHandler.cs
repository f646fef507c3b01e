// Part of a stand-in for the outside push-channel library: the long-poll loop on its own thread.
using System;
using System.IO;
using System.Net;
using System.Threading;

namespace CommunicationLibrary
{
    /// <summary>
    /// Long-polls GET &lt;first server&gt;/push?id=&lt;ComputerID&gt;&amp;wait=&lt;PokeMilliseconds&gt;.
    /// The answer "checkin" raises CheckInCommandReceived, "" polls again; after a connection error
    /// it sleeps a random time between ConnectErrorReconnectSleepMin and Max and polls again.
    /// </summary>
    public class CommunicationHandler
    {
        /// <summary>The server's hold time when the poll names none (PokeMilliseconds 0 or less).</summary>
        private const int DefaultHoldMilliseconds = 30000;

        /// <summary>How much longer than the hold time a poll may take before it counts as failed.</summary>
        private const int TimeoutMarginMilliseconds = 15000;

        private readonly CommunicationConfiguration _config;
        private readonly ManualResetEvent _stopping = new ManualResetEvent(false);
        private readonly Random _random = new Random();
        private readonly object _requestLock = new object();
        private HttpWebRequest _request;
        private Thread _thread;

        public CommunicationHandler(CommunicationConfiguration config)
        {
            if (config == null) throw new ArgumentNullException("config");
            _config = config;
        }

        /// <summary>Starts polling on a background thread and returns.</summary>
        public void Run()
        {
            if (_thread != null) return;
            if (!_config.Enabled)
            {
                Trace("Push channel disabled; not started.");
                return;
            }
            _stopping.Reset();
            _thread = new Thread(Loop) { IsBackground = true, Name = "CommunicationHandler" };
            _thread.Start();
        }

        /// <summary>Ends the poll in flight and waits for the thread.</summary>
        public void Stop(string reason)
        {
            if (_thread == null) return;
            _stopping.Set();
            lock (_requestLock)
            {
                if (_request != null) _request.Abort();
            }
            _thread.Join();
            _thread = null;
            Message("Push channel stopped: " + reason);
        }

        private void Loop()
        {
            while (!_stopping.WaitOne(0))
            {
                string url = null;
                try
                {
                    url = PollUrl();
                    string answer = Poll(url);
                    if (answer == "checkin")
                    {
                        Trace("Push channel: check-in requested.");
                        _config.RaiseCheckInCommandReceived();
                    }
                    else if (answer.Length > 0)
                    {
                        Trace("Push channel: ignored answer " + answer);
                    }
                }
                catch (Exception ex)
                {
                    if (_stopping.WaitOne(0)) break;
                    int min = _config.ConnectErrorReconnectSleepMin;
                    int max = Math.Max(min, _config.ConnectErrorReconnectSleepMax);
                    int sleep = _random.Next(min, max + 1);
                    Error("Push channel: " + (url ?? "no server") + " failed: " + ex.Message + "; retrying in " + sleep + " ms.");
                    _stopping.WaitOne(sleep);
                }
            }
        }

        private string PollUrl()
        {
            string servers = _config.GetServers == null ? null : _config.GetServers();
            string first = null;
            foreach (string server in (servers ?? "").Split('|'))
            {
                if (server.Trim().Length > 0) { first = server.Trim(); break; }
            }
            if (first == null) throw new InvalidOperationException("no server address");

            string url = first.TrimEnd('/') + "/push?id=" + _config.ComputerID;
            if (_config.PokeMilliseconds > 0) url += "&wait=" + _config.PokeMilliseconds;
            return url;
        }

        private string Poll(string url)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            int hold = _config.PokeMilliseconds > 0 ? _config.PokeMilliseconds : DefaultHoldMilliseconds;
            request.Timeout = hold + TimeoutMarginMilliseconds;
            request.ReadWriteTimeout = request.Timeout;
            lock (_requestLock)
            {
                if (_stopping.WaitOne(0)) return "";
                _request = request;
            }
            try
            {
                Trace("Push channel: connecting to " + url);
                using (var response = request.GetResponse())
                using (var reader = new StreamReader(response.GetResponseStream()))
                {
                    return reader.ReadToEnd().Trim();
                }
            }
            finally
            {
                lock (_requestLock) { _request = null; }
            }
        }

        private void Error(string text)
        {
            if (_config.LogError != null) _config.LogError(text);
        }

        private void Message(string text)
        {
            if (_config.LogMessage != null) _config.LogMessage(text);
        }

        private void Trace(string text)
        {
            if (_config.LogTrace != null) _config.LogTrace(text);
        }
    }
}
