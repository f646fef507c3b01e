namespace QUALAVEX.Classes.Models.Inventory {
    /// <summary>
    /// Data structure representing system startup entries.
    /// </summary>
    public class AutoStartup {
        /// <summary>
        /// No field is initialised, so the strings stay null until assigned.
        /// </summary>
        public int AutoStartupDefinitionId;
        public string Name;
        public string Value;
        public string FileName;
    }
}
