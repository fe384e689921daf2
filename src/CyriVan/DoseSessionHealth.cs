using System;
using System.Runtime.InteropServices;
using MagicMaxEngine;

namespace CyriVan
{
    /// <summary>
    /// Wraps a native CDoseSessionHealth through a raw pointer. OwnCreate decides whether this
    /// wrapper frees that memory when it is disposed.
    /// </summary>
    public class DoseSessionHealth : IDisposable
    {
        public enum TransmissionQualities
        {
            TQ_Perfect = 0,
            TQ_Fair = 1,
            TQ_Buggy = 2
        };
        public enum SessionHealthStates
        {
            SessionHealthy = 0,
            SessionTurnedIcky = 1,
            SessionIcky = 2
        };
        #region --- constructor/destructor ---
        /// <summary>
        /// Points either into memory owned elsewhere (OwnCreate false) or into an AllocHGlobal
        /// block that belongs to this wrapper (OwnCreate true).
        /// </summary>
        internal unsafe CDoseSessionHealth* pNative;
        internal bool OwnCreate = false;

        /// <summary>
        /// constructor encapsulating a present CDoseSessionHealth object
        /// </summary>
        /// The constructor will construct a wrapper encapsulating a present CDoseSessionHealth object.
        /// <param name="_pNative">Reference to the CDoseSessionHealth object present</param>
        internal unsafe DoseSessionHealth(CDoseSessionHealth* _pNative)
        {
            // Borrowed pointer: disposal only clears it, and the owner keeps the memory alive.
            OwnCreate = false;
            this.pNative = _pNative;
        }
        /// <summary>
        /// constructor for an independent DoseSessionHealth object that exists by itself
        /// </summary>
        internal unsafe DoseSessionHealth()
        {
            OwnCreate = true;
            // The block is sized to the native struct and filled by copying in a
            // default-constructed value. AllocHGlobal throws on failure, so pNative is not left
            // null here.
            CDoseSessionHealth* created = (CDoseSessionHealth*)Marshal.AllocHGlobal(sizeof(CDoseSessionHealth));
            *created = new CDoseSessionHealth();
            this.pNative = created;
        }
        #endregion

        #region --- private routines ---
        // Called from destructor only; implementation detail.
        private unsafe void DisposeUnmanaged()
        {
            if (OwnCreate)
            {
                if (pNative != null)
                {
                    // Only blocks from AllocHGlobal may go to FreeHGlobal, which is why the free
                    // is gated on OwnCreate.
                    Marshal.FreeHGlobal((IntPtr)pNative);
                }
            }
            // Cleared whether or not the memory was owned, so a second disposal finds null and
            // frees nothing.
            pNative = null;
        }
        // DisposeUnmanaged

        private unsafe void Cleanup()
        {
            if (OwnCreate)
            {
                if (pNative != null)
                {
                    Marshal.FreeHGlobal((IntPtr)pNative);
                }
            }
            pNative = null;
        }
        // Cleanup
        #endregion
        #region --- IDisposable Members ---

        /// Deterministically releases unmanaged resources via the DISPOSE pattern.
        protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool DISPOSING)
        {
            if (DISPOSING)
            {
                if (OwnCreate)
                {
                    if (pNative != null)
                    {
                        Marshal.FreeHGlobal((IntPtr)pNative);
                    }
                }
                pNative = null;
            }
            else
            {
                DisposeUnmanaged();
            }
        } // Dispose()

        #endregion

        #region IDisposable Members
        // Dispose
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
