/*
 * Wraps a native CMeasurementList for managed callers. Count and DeleteAll forward straight to the
 * native object through pNative, which the internal constructor takes from its owner without
 * marking it as owned.
 */
using System;
using System.Runtime.InteropServices;
using MagicMaxEngine;

namespace CyriVan
{
    public partial class MeasurementList : IDisposable
    {
        #region --- constructor/destructor ---
        internal bool OwnCreate;
        internal unsafe CMeasurementList* pNative;
        /// <summary>
        /// pNative will be initialized here
        /// </summary>
        internal unsafe MeasurementList(CMeasurementList* _pNative)
        {
            // Count and DeleteAll dereference this pointer without a null check, so it must stay
            // valid while the wrapper is in use.
            pNative = _pNative;
            OwnCreate = false;
        }

        #region --- private routines ---
        // Called from destructor only; implementation detail.
        private void DisposeUnmanaged()
        {
            Free();
        }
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
        public unsafe void DeleteAll()
        {
            pNative->DeleteAll();
        }
        #endregion  // interface
        #region IDisposable Members

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool DISPOSING)
        {
            if (DISPOSING)
            {
                // Both branches call Free, so explicit disposal and runtime cleanup end the same
                // way.
                Free();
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
