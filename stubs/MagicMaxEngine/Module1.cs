// Stand-in for the meter's native engine: the module's global functions (heap, constructor and
// destructor thunks, the logger globals, session and process helpers) that the CyriVan wrapper calls.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace MagicMaxEngine
{
    internal static unsafe class Module1
    {
        // Logger globals: entry count, debug output, enabled, detail level, entry type mask.
        public static uint LogEntryCount;
        public static bool LogDebugOutput;
        public static bool LogEnabled;
        public static uint LogDetailLevel;
        public static uint LogEntryTypeMask = 0xFFFFFFFF;
        static string logFile;
        static long logMaxBytes;
        static readonly object logLock = new object();

        public static void* @new(uint size)
        {
            IntPtr p = Marshal.AllocHGlobal((int)size);
            byte* b = (byte*)p;
            for (uint i = 0; i < size; i++) b[i] = 0;
            return (void*)p;
        }

        public static void delete(void* p)
        {
            if (p != null) Marshal.FreeHGlobal((IntPtr)p);
        }

        // CSensor constructor / destructor
        public static CSensor* CSensor_Construct(CSensor* p)
        {
            p->Ext = Native.Alloc<CSensorData>();
            return p;
        }

        public static void CSensor_Destruct(CSensor* p)
        {
            delete(p->Ext);
            p->Ext = null;
        }

        // CModuleInfo constructor / destructor / clone without sensors / delete all sensors
        public static CModuleInfo* CModuleInfo_Construct(CModuleInfo* p) { return p; }

        public static void CModuleInfo_Destruct(CModuleInfo* p) { CModuleInfo_DeleteAllSensors(p); }

        public static CModuleInfo* CModuleInfo_CloneWithoutSensors(CModuleInfo* p)
        {
            CModuleInfo* c = (CModuleInfo*)@new((uint)sizeof(CModuleInfo));
            *c = *p;
            c->Sensors = null;
            c->SensorCount = 0;
            return c;
        }

        public static void CModuleInfo_DeleteAllSensors(CModuleInfo* p)
        {
            for (int i = 0; i < p->SensorCount; i++) CSensor_Destruct(&p->Sensors[i]);
            delete(p->Sensors);
            p->Sensors = null;
            p->SensorCount = 0;
        }

        /// <summary>Gives dst its own copy of src's sensors.</summary>
        public static void CopySensors(CModuleInfo* dst, CModuleInfo* src)
        {
            dst->Sensors = Native.AllocArray<CSensor>(src->SensorCount);
            for (int i = 0; i < src->SensorCount; i++)
            {
                dst->Sensors[i] = src->Sensors[i];
                CSensor_Construct(&dst->Sensors[i]);
                *dst->Sensors[i].Ext = *src->Sensors[i].Ext;
            }
            dst->SensorCount = src->SensorCount;
        }

        // ATL string helper: assign and release.
        public static void bgr(ATL.aw* c, ATL.aw* e) { *c = *e; }
        public static void bgs(ATL.aw* c) { *c = default(ATL.aw); }

        // data store block
        public static void CDataStore_DeleteData(uint* data) { delete(data); }

        // logger
        public static bool LogInit(string file, uint detailLevel, uint maxSizeMB, bool append)
        {
            lock (logLock)
            {
                logFile = file;
                LogDetailLevel = detailLevel;
                logMaxBytes = (long)maxSizeMB * 1024 * 1024;
                LogEntryCount = 0;
                if (!append) File.WriteAllText(file, "");
                return true;
            }
        }

        public static void LogWrite(uint type, uint detail, string source, string text)
        {
            lock (logLock)
            {
                if (!LogEnabled || logFile == null || (type & LogEntryTypeMask) == 0 || detail > LogDetailLevel) return;
                if (logMaxBytes > 0 && File.Exists(logFile) && new FileInfo(logFile).Length > logMaxBytes) File.WriteAllText(logFile, "");
                string line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "\t" + type + "\t" + detail + "\t" + source + "\t" + text;
                File.AppendAllText(logFile, line + Environment.NewLine);
                if (LogDebugOutput) System.Diagnostics.Debug.WriteLine(line);
                LogEntryCount++;
            }
        }

        public static bool LogClose()
        {
            lock (logLock) { bool wasOpen = logFile != null; logFile = null; return wasOpen; }
        }

        // dose session
        public static void CDoseSession_Destroy(CDoseSession* p) { Engine.DestroySession(p); }

        public static void CLinearizationTable_SetActive(uint table, bool active) { Engine.SetLinearization(table, active); }

        // process priority: recorded only, the stand-in runs at the caller's priority
        public static uint PriorityClass = 0x20;
        public static IntPtr GetCurrentProcess() { return new IntPtr(-1); }
        /// <summary>
        /// The process handle is ignored and 1 is returned for any handle or class value, so this
        /// stub never fails, unlike the Windows SetPriorityClass, which returns zero for an invalid
        /// handle or priority class.
        /// </summary>
        public static int SetPriorityClass(IntPtr process, uint priorityClass) { PriorityClass = priorityClass; return 1; }
    }
}
