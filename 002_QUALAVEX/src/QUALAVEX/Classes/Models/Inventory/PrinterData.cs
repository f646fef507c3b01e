/*
 * Holds one printer's details as public fields, with no behavior or validation of its own.
 */
namespace QUALAVEX.Classes.Models.Inventory {
    using System.Collections.Generic;

    /// <summary>
    /// Data structure representing a printer.
    /// </summary>
    public class PrinterData {
        public string PrinterName;
        public int Attributes;
        /// <summary>
        /// A collection, so one printer can list several ports. It starts as null until something
        /// assigns it.
        /// </summary>
        public ICollection<string> Ports;
        public string Resolution;
        public string ShareName;
        public ICollection<string> PaperTypes;
        public string User;
    }
}
