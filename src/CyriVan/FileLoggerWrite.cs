namespace CyriVan
{
    /// <summary>
    /// Opening the log file and writing entries through the native logger.
    /// </summary>
    public partial class FileLogger
    {
        /// <summary>
        /// Opens FileName for the log. Entries with a detail above DetailLevel are skipped; the
        /// file starts over once it grows past MaxFileSizeMB.
        /// </summary>
        public static bool InitLog(string FileName, uint DetailLevel, uint MaxFileSizeMB, bool Append)
        {
            return Module1.LogInit(FileName, DetailLevel, MaxFileSizeMB, Append);
        }

        /// <summary>
        /// Writes one entry when logging is enabled and the type passes the entry type mask.
        /// </summary>
        public static void Write2Log(EntryTypes EntryType, uint Detail, string Source, string Text)
        {
            Module1.LogWrite((uint)EntryType, Detail, Source, Text);
        }
    }
}
