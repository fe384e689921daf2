using System;
using System.IO;
using System.Runtime.InteropServices;
using MagicMaxEngine;

namespace CyriVan
{
    /// <summary>
    /// Device commands of MagicMax: USB port, versions, error state, CRCs, flash configuration and
    /// the low-level background compensation, each a thin call into the native device.
    /// </summary>
    public partial class MagicMax
    {
        /// <summary>
        /// Number of meters connected over USB.
        /// </summary>
        public int USBDeviceCount()
        {
            return CMagicMax.USBDeviceCount();
        }

        /// <summary>
        /// Opens the USB port; a negative result means no device answered.
        /// </summary>
        public unsafe int USBPortOpen()
        {
            return CMagicMax.USBPortOpen(pNativeMagicMax);
        }

        public unsafe void PortClose()
        {
            CMagicMax.PortClose(pNativeMagicMax);
        }

        public unsafe bool USBQueueFlush()
        {
            return CMagicMax.USBQueueFlush(pNativeMagicMax);
        }

        public unsafe bool CmdResetErrorState()
        {
            return CMagicMax.CmdResetErrorState(pNativeMagicMax);
        }

        /// <summary>
        /// Reads the firmware version; a negative result means the command failed.
        /// </summary>
        public unsafe int CmdGetVersion(ref int Major, ref int Minor)
        {
            return CMagicMax.CmdGetVersion(pNativeMagicMax, out Major, out Minor);
        }

        public unsafe bool CmdReadErrorState(ref LowLevelErrors ErrorState)
        {
            uint errors;
            bool result = CMagicMax.CmdReadErrorState(pNativeMagicMax, out errors);
            ErrorState = (LowLevelErrors)errors;
            return result;
        }

        /// <summary>
        /// Reads the CRCs of the main application and the bootloader and whether each matches.
        /// </summary>
        public unsafe bool CmdGetCRCs(ref ushort MainCRC, ref bool MainOK, ref ushort BootCRC, ref bool BootOK)
        {
            return CMagicMax.CmdGetCRCs(pNativeMagicMax, out MainCRC, out MainOK, out BootCRC, out BootOK);
        }

        public bool USBGetDriverVersion(ref int Major, ref int Minor, ref int Revision)
        {
            return CMagicMax.USBGetDriverVersion(out Major, out Minor, out Revision);
        }

        public bool USBGetLibraryVersion(ref int Major, ref int Minor, ref int Revision)
        {
            return CMagicMax.USBGetLibraryVersion(out Major, out Minor, out Revision);
        }

        public unsafe void FlashClearSections()
        {
            CMagicMax.FlashClearSections(pNativeMagicMax);
        }

        public unsafe bool FlashReadConfig([MarshalAs(UnmanagedType.U1)] bool ReadAll)
        {
            return CMagicMax.FlashReadConfig(pNativeMagicMax, ReadAll);
        }

        /// <summary>
        /// Copies one flash section into a new FlashSection; the index runs below
        /// GetFlashSectionCount.
        /// </summary>
        public unsafe FlashSection GetFlashSection(int Index)
        {
            FlashSection section = new FlashSection();
            byte[] data = CMagicMax.GetFlashSection(pNativeMagicMax, Index, out section.ID, out section.Version);
            section.Size = (uint)data.Length;
            section.DataStream = new MemoryStream(data);
            return section;
        }

        /// <summary>
        /// Background compensation of the channels whose bit is clear in ExclusionMap.
        /// </summary>
        public unsafe bool CmdLowLevelBackComp(byte ExclusionMap)
        {
            return CMagicMax.CmdLowLevelBackComp(pNativeMagicMax, ExclusionMap);
        }

        /// <summary>
        /// Closes the port and releases the native object; later calls do nothing.
        /// </summary>
        public unsafe void Free()
        {
            if (pNativeMagicMax != null)
            {
                CMagicMax.PortClose(pNativeMagicMax);
                CMagicMax.Free(pNativeMagicMax);
                pNativeMagicMax = null;
            }
        }

        ~MagicMax()
        {
            Dispose(false);
        }
    }
}
