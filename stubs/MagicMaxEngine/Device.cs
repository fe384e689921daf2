// Stand-in for the meter's native engine: the USB device commands of one simulated meter.
// MAGICMAX_DEVICE=0 reports no device; the flash holds the configuration file (ConfigFile.cs) and
// the exposure script (Script.cs) may ask for low-level error bits.
using System;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;

namespace MagicMaxEngine
{
    internal unsafe partial struct CMagicMax
    {
        const int Closed = 0, Open = 1;

        public static int USBDeviceCount()
        {
            return Environment.GetEnvironmentVariable("MAGICMAX_DEVICE") != "0" && File.Exists(ConfigFile.DefaultPath) ? 1 : 0;
        }

        public static int USBPortOpen(CMagicMax* m)
        {
            if (USBDeviceCount() == 0) return -1;
            if (m->ConStates == Closed) m->ConStates = Open;
            return 0;
        }

        public static void PortClose(CMagicMax* m) { m->ConStates = Closed; }

        static ConfigFile.Section ModuleKeys()
        {
            return ConfigFile.Find(ConfigFile.Read(File.ReadAllBytes(ConfigFile.DefaultPath)), "module");
        }

        static int[] Version(string key)
        {
            string[] parts = ModuleKeys().S(key, "0").Split('.');
            return Array.ConvertAll(new[] { 0, 1, 2 }, i => i < parts.Length ? int.Parse(parts[i], CultureInfo.InvariantCulture) : 0);
        }

        public static bool USBQueueFlush(CMagicMax* m) { return m->ConStates != Closed; }

        public static bool CmdResetErrorState(CMagicMax* m)
        {
            if (m->ConStates == Closed) return false;
            m->LastLowLevelError = 0;
            return true;
        }

        public static int CmdGetVersion(CMagicMax* m, out int major, out int minor)
        {
            major = minor = 0;
            if (m->ConStates == Closed) return -1;
            int[] v = Version("firmware");
            major = v[0];
            minor = v[1];
            return 0;
        }

        public static bool CmdReadErrorState(CMagicMax* m, out uint errors)
        {
            errors = 0;
            if (m->ConStates == Closed) return false;
            errors = Script.Load().StateErrors;
            return true;
        }

        public static bool CmdGetCRCs(CMagicMax* m, out ushort main, out bool mainOK, out ushort boot, out bool bootOK)
        {
            main = boot = 0;
            mainOK = bootOK = false;
            if (m->ConStates == Closed) return false;
            ConfigFile.Section keys = ModuleKeys();
            main = ushort.Parse(keys.S("firmwarecrc", "0"), NumberStyles.HexNumber);
            boot = ushort.Parse(keys.S("bootcrc", "0"), NumberStyles.HexNumber);
            mainOK = bootOK = true;
            return true;
        }

        public static bool USBGetDriverVersion(out int major, out int minor, out int revision)
        {
            int[] v = Version("driver");
            major = v[0]; minor = v[1]; revision = v[2];
            return true;
        }

        public static bool USBGetLibraryVersion(out int major, out int minor, out int revision)
        {
            int[] v = Version("library");
            major = v[0]; minor = v[1]; revision = v[2];
            return true;
        }

        public static void FlashClearSections(CMagicMax* m)
        {
            Native.Free(m->FlashStorage.SectionData);
            m->FlashStorage = default(TFlashStorage);
        }

        /// <summary>Reads the flash: one section, ID 0, holding the configuration file.</summary>
        public static bool FlashReadConfig(CMagicMax* m, bool readAll)
        {
            if (m->ConStates == Closed) return false;
            byte[] data = File.ReadAllBytes(ConfigFile.DefaultPath);
            FlashClearSections(m);
            m->FlashStorage.SectionData = (byte*)Module1.@new((uint)data.Length);
            Marshal.Copy(data, 0, (IntPtr)m->FlashStorage.SectionData, data.Length);
            m->FlashStorage.SectionSize = data.Length;
            m->FlashStorage.SectionVersion = ModuleKeys().I("version");
            m->FlashStorage.SectionCount = 1;
            return true;
        }

        public static byte[] GetFlashSection(CMagicMax* m, int index, out int id, out int version)
        {
            if (index < 0 || index >= m->FlashStorage.SectionCount) throw new ArgumentOutOfRangeException("index");
            id = m->FlashStorage.SectionID;
            version = m->FlashStorage.SectionVersion;
            byte[] data = new byte[m->FlashStorage.SectionSize];
            Marshal.Copy((IntPtr)m->FlashStorage.SectionData, data, 0, data.Length);
            return data;
        }

        /// <summary>Measures the background of every channel whose bit is clear in exclusionMap.</summary>
        public static bool CmdLowLevelBackComp(CMagicMax* m, byte exclusionMap)
        {
            if (m->ConStates == Closed) return false;
            Script script = Script.Load();
            for (int ch = 0; ch < 8; ch++)
                m->Background[ch] = (exclusionMap & (1 << ch)) == 0 ? script.Background[ch] : 0;
            m->BackCompDone = true;
            m->LastLowLevelError |= script.BackCompErrors;
            return CheckLowLevelError(m);
        }

        public static bool CheckLowLevelError(CMagicMax* m)
        {
            if (m->ThrowOnLowLevelError && m->LastLowLevelError != 0)
                throw new InvalidOperationException("low level error 0x" + m->LastLowLevelError.ToString("X"));
            return true;
        }

        public static void Free(CMagicMax* m)
        {
            FlashClearSections(m);
            Marshal.FreeHGlobal((IntPtr)m);
        }
    }
}
