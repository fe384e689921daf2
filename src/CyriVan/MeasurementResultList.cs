/*
 * Wraps a native CMeasurementResultList: Count and RequestState read the native list through
 * pNative on every call, and the CSV enums name separator and format choices. When OwnCreate is
 * set, teardown first calls Destroy on the native list and only then frees its block with
 * FreeHGlobal. The constructor sets the flag to false, so by default disposal just drops the
 * pointer.
 */
using System;
using System.Runtime.InteropServices;
using MagicMaxEngine;

namespace CyriVan
{
    public partial class MeasurementResultList : IDisposable
    {
        #region embedded types and classes
        public enum CSVSeparations
        {
            CommaSeparation,
            SemicolonSeparation
        };
        public enum CSVFormats
        {
            RawFormat,
            SIFormat
        };

        #endregion
        #region --- constructor/destructor ---
        internal unsafe CMeasurementResultList* pNative;
        internal bool OwnCreate;

        /// <summary>
        /// pNative will be initialized here
        /// </summary>
        internal unsafe MeasurementResultList(CMeasurementResultList* _pNative)
        {
            pNative = _pNative;
            OwnCreate = false;
        }
        #region --- private routines ---

        private unsafe void Free()
        {
            if (OwnCreate)
            {
                if (pNative != null)
                {
                    // Destroy runs while the memory is still allocated, so the native list can
                    // release what it holds before its own block is returned.
                    pNative->Destroy();
                    Marshal.FreeHGlobal((IntPtr)pNative);
                }
            }
            pNative = null;
        }  // Free
        // Called from destructor only; implementation detail.
        private unsafe void DisposeUnmanaged()
        {
            if (OwnCreate)
            {
                if (pNative != null)
                {
                    pNative->Destroy();
                    Marshal.FreeHGlobal((IntPtr)pNative);
                }
            }
            pNative = null;
        } // DisposeUnmanaged
        #endregion
        #endregion
        #region --- interface members ---
        public unsafe int Count
        {
            get
            {
                return pNative->Count;
            }
        }  // Count

        public unsafe MeasurementResult.RequestStates RequestState
        {
            get
            {
                // Plain cast onto MeasurementResult.RequestStates. A native value outside 0 to 4
                // comes back without a name.
                return (MeasurementResult.RequestStates)pNative->RequestState;
            }
        }  // RequestState

        #endregion
        #region IDisposable

        /// <summary>
        /// Both branches reach the same Destroy, FreeHGlobal and clear sequence, once inline and
        /// once through Free.
        /// </summary>
        protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool DISPOSING)
        {
            if (DISPOSING)
            {
                if (OwnCreate)
                {
                    if (pNative != null)
                    {
                        pNative->Destroy();
                        Marshal.FreeHGlobal((IntPtr)pNative);
                    }
                }
                pNative = null;
            }
            else
            {
                Free();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
