namespace QUALAVEX.Classes.Models.Inventory {
    using System;

    /// <summary>
    /// Data structure representing an event log entry.
    /// </summary>
    public class EventLogData {
        public long EventId;
        public string LogName;
        public string Message;
        public string Source;
        /// <summary>
        /// Timestamp is kept as text; nothing here parses or validates its format.
        /// </summary>
        public string Timestamp;
        public int Type;
    }
}
