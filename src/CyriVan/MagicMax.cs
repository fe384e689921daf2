using System;
using System.Runtime.InteropServices;
using System.IO;
using MagicMaxEngine;

namespace CyriVan
{
    public partial class MagicMax : IDisposable
    {
        #region embedded classes and types
        /// <summary>
        /// Mirrors the native connection state. A native value outside 0 to 2 still casts to an
        /// MMStates value with no name.
        /// </summary>
        public enum MMStates
        {
            MMStateHighSpeed = 2,
            MMStateOpen = 1,
            MMStateClosed = 0
        }
        /// <summary>
        /// Bit values that LastLowLevelErrorCode may hold ORed together, e.g. HighTempError |
        /// Pwr5VError = 128 | 2 = 130. 0 means no error.
        /// </summary>
        public enum LowLevelErrors : uint
        {
            BkgCompError = 32768u,
            HighTempError = 128u,
            RefAsicError = 32u,
            Pwr3VError = 4u,
            Pwr5VError = 2u,
            HvError = 1u,
            NoLowLevelError = 0u
        }
        public class MMValueSet
        {
            public int TimeStamp;
            public int[] Channels;
        };
        public class FlashSection
        {
            public int ID;
            public int Version;
            public uint Size;
            public System.IO.MemoryStream DataStream;
        };

        #endregion
        #region --- constructor/destructor ---
        /// <summary>
        /// Set by the constructor and cleared by Free; members other than Free dereference it
        /// without a null check.
        /// </summary>
        internal unsafe CMagicMax* pNativeMagicMax;

        /// <summary>
        /// constructor for an independent MagicMax object that exists by itself
        /// </summary>
        public unsafe MagicMax()
        {
            // Native memory sized to CMagicMax, initialised by copying in a default-constructed
            // value.
            CMagicMax* created = (CMagicMax*)Marshal.AllocHGlobal(sizeof(CMagicMax));
            *created = new CMagicMax();
            pNativeMagicMax = created;
        }
        #endregion

        #region --- private routines ---
        // Called from destructor only; implementation detail.
        private unsafe void DisposeUnmanaged()
        {
            Free();
        }
        // DisposeUnmanaged
        #endregion
        #region interface properties and methods
        /// <summary>
        /// Obtain status information from the MagicMax device. Revision level is now obsolete.
        /// </summary>
        /// <returns>MMStates The MagicMax device state.</returns>
        public unsafe MMStates GetOnlineState()
        {
            // Plain cast with no check that ConStates matches a listed state.
            return (MagicMax.MMStates) (pNativeMagicMax->ConStates);
        }
        /// <summary>
        /// Get the number of section in the Flash Memory Storage
        /// </summary>
        /// <returns>integer</returns>
        public unsafe int GetFlashSectionCount()
        {
            return (int) (pNativeMagicMax->FlashStorage.SectionCount);
        }
        /// <summary>
        /// Gets/Sets whether to throw an exception or not, when a low level error is encountered
        /// </summary>
        /// <returns>
        /// True: Exception is thrown when a low level error is encountered during a hardware transaction
        /// False: No exception is thrown, and the error is stored in the Magic Max properties LastLowLevelError
        /// </returns>
        public unsafe bool ThrowOnLowLevelError
        {
            get
            {
                return (bool) pNativeMagicMax->ThrowOnLowLevelError;
            }
            set
            {
                // Written straight into the native object, so the setting applies to the hardware
                // transactions that follow on this instance.
                pNativeMagicMax->ThrowOnLowLevelError = value;
            }
        }

        /// <summary>
        /// Gets the Low Level Error that occured during the last transaction with the AUX controller
        /// </summary>
        /// <returns>None, or a combination of the following values combined by a bitwise or: LowLevelErrors</returns>
        public unsafe MagicMax.LowLevelErrors LastLowLevelErrorCode
        {
            get
            {
                // Read fresh on each access. It reflects only the most recent transaction, and its
                // bits decode with the LowLevelErrors flags.
                return (LowLevelErrors) pNativeMagicMax->LastLowLevelError;
            }
        }

        #endregion

        #region private methods
        #endregion

        #region IDisposable Members

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool DISPOSING)
        {
            // Both the disposing path and the finalizer path end in Free().
            if (DISPOSING)
            {
                Free();
            }
            else
            {
                DisposeUnmanaged();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // Tells the garbage collector not to finalize this object after it has already been
            // released here.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
