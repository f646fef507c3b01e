/*
 * Holds one process's details as plain public fields, with no behavior or validation.
 */
namespace QUALAVEX.Classes.Models.Inventory {
    /// <summary>
    /// Data structure representing a running process.
    /// </summary>
    public class ProcessData {
        public string Name;
        public int ProcessId;
        public int Priority;
        public string CreationDate;
        public string ProcessPath;
        public double CPUTime;
        /// <summary>
        /// A long rather than an int, so sizes beyond the int range still fit.
        /// </summary>
        public long MemorySize;
        public string Arguments;
        public string Modules;
    }
}
