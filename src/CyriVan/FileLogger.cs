/*
 * Exposes static controls for a log whose state is held in Module1. Each method forwards to one
 * Module1 member to close the log, read its entry count or set its enabled, detail,
 * entry-type-mask and debug-output settings.
 */
using System.Runtime.InteropServices;

namespace CyriVan
{
    public partial class FileLogger
    {
        /// <summary>
        /// The private constructor blocks outside instantiation, so callers use only the static
        /// members.
        /// </summary>
        private FileLogger() { }

        public enum EntryTypes : int
        {
            /// <summary>
            /// Each value is a separate bit, so they can be combined with OR, e.g. Error | Loop
            /// gives 0x0003.
            /// </summary>
            Warning = 0x0010,
            UILayer = 0x0008,
            Command = 0x0004,
            Loop = 0x0002,
            Error = 0x0001
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool CloseLog()
        {
    	    return Module1.LogClose();
        }
        public static void SetDetailLevel(uint _DetailLevel)
        {
    	    Module1.LogDetailLevel = _DetailLevel;
        }
        public static void SetEntryTypeMask(uint _EntryTypeMask)
        {
    	    Module1.LogEntryTypeMask = _EntryTypeMask;
        }
        public static void SetEnabled([MarshalAs(UnmanagedType.U1)]bool _Enabled)
        {
    	    Module1.LogEnabled = _Enabled;
        }
        public static uint GetEntryCount()
        {
    	    return Module1.LogEntryCount;
        }
        public static void SetDebugOutput([MarshalAs(UnmanagedType.U1)]bool EnableDebug)
        {
    	    Module1.LogDebugOutput = EnableDebug;
        }
    }
}
