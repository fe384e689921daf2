/*
 * Reads flags and counts of a native CPulseRawResultList through pNative, fetching each value from
 * native memory on every access. No constructor is declared here, so Measurement builds it with an
 * object initializer that sets pNative and OwnCreate. Every teardown path, whatever OwnCreate
 * holds, only clears pNative and never frees native memory.
 */
using System;
using System.Runtime.InteropServices;
using MagicMaxEngine;

namespace CyriVan
{
    public partial class PulseRawResultList : IDisposable
    {
        /// <summary>
        /// Must be set before any getter runs, and is null again after Dispose, because the getters
        /// dereference it without a check.
        /// </summary>
        internal unsafe CPulseRawResultList* pNative;
        internal bool OwnCreate;

        #region --- destructor ---
        // Called from destructor only; implementation detail.
        private unsafe void Free()
        {
            pNative = null;
        }
        private unsafe void DisposeUnmanaged()
        {
            pNative = null;
        }
        #endregion
        #region interface getters 
        public unsafe bool IsAnalyzed
        {
            get
            {
                return pNative->IsAnalyzed;
            }
        }
        public unsafe bool IsPulsed
        {
            get
            {
                return pNative->IsPulsed;
            }
        }
        public unsafe bool IsFirstPulseNormal
        {
            get
            {
                return pNative->IsFirstPulseNormal;
            }
        }
        public unsafe bool IsLastPulseNormal
        {
            get
            {
                return pNative->IsLastPulseNormal;
            }
        }
        public unsafe int SectionCount
        {
            get
            {
                return pNative->SectionCount;
            }
        }
        public unsafe int TypicalSectionCount
        {
            get
            {
                return pNative->TypicalSectionCount;
            }
        }
        public unsafe int TotalSamplesInDutyCycles
        {
            get
            {
                return pNative->TotalSamplesInDutyCycles;
            }
        }
        #endregion
        #region IDisposable methods
        /// <summary>
        /// Both branches only clear the pointer, and OwnCreate is not consulted.
        /// </summary>
        protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool DISPOSING)
        {
            if (DISPOSING)
            {
                pNative = null;
            }
            else
            {
                DisposeUnmanaged();
            }
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

    };
}
