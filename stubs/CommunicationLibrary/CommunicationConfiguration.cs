// Part of a stand-in for the outside push-channel library: the settings the agent fills in.
using System;

namespace CommunicationLibrary
{
    /// <summary>
    /// What the handler needs to know: who the computer is, where the servers are, where to log,
    /// how long a poll is held and how long to sleep after a connection error.
    /// </summary>
    public class CommunicationConfiguration
    {
        public int ComputerID { get; set; }

        /// <summary>Kept for the caller; the stand-in server asks for no password.</summary>
        public string ComputerPassword { get; set; }

        /// <summary>Kept for the caller; the stand-in server asks for no password.</summary>
        public string ServerPassword { get; set; }

        public bool Enabled { get; set; }

        /// <summary>Server addresses joined by "|"; the handler uses the first.</summary>
        public Func<string> GetServers { get; set; }

        public Action<string> LogError { get; set; }
        public Action<string> LogMessage { get; set; }
        public Action<string> LogTrace { get; set; }

        /// <summary>How long the server may hold one poll before it answers "".</summary>
        public int PokeMilliseconds { get; set; }

        public int ConnectErrorReconnectSleepMin { get; set; }
        public int ConnectErrorReconnectSleepMax { get; set; }

        /// <summary>Raised when the server asks the computer to check in.</summary>
        public event EventHandler CheckInCommandReceived;

        /// <summary>Raises CheckInCommandReceived with this configuration as the sender.</summary>
        public void RaiseCheckInCommandReceived()
        {
            EventHandler handler = CheckInCommandReceived;
            if (handler != null) handler(this, EventArgs.Empty);
        }
    }
}
