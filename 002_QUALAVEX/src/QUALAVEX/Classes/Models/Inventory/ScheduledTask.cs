namespace QUALAVEX.Classes.Models.Inventory {
    /// <summary>
    /// Data structure representing a scheduled task.
    /// </summary>
    public class ScheduledTask {
        public int TaskId;
        public int JobId;
        public string Command;
        public string StartTime;
        /// <summary>
        /// RunRepeatedly and Interactive are ints, not bools, so values beyond zero and one pass
        /// unchecked.
        /// </summary>
        public int RunRepeatedly;
        public int DaysOfWeek;
        public int Interactive;
        public string TaskName;
    }
}
