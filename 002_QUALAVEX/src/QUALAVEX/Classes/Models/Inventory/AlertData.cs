namespace QUALAVEX.Classes.Models.Inventory {
    /// <summary>
    /// Data structure representing an agent alert.
    /// </summary>
    public class AlertData {
        public int AgentId;
        /// <summary>
        /// Failed and FailCount are plain ints with no range check here.
        /// </summary>
        public int Failed;
        public int FailCount;
        public string Data;
        public bool IsSyncAlert;
    }
}
