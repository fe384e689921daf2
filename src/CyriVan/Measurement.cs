/*
 * Wraps a native CMeasurement, reached through pNative, as a managed object whose properties read
 * the native fields each time they are called, so values follow whatever the native side has
 * written since. The internal constructor takes a pointer owned elsewhere and sets OwnCreate to
 * false, so Free, DisposeUnmanaged and both Dispose paths then only clear pNative. The owning
 * branch, which unlinks waves and then releases the block with Marshal.FreeHGlobal, runs only if
 * other code sets OwnCreate to true. ValueSet and DblValueSet copy native value sets into detached
 * managed objects. The pulse list wrapper is built once in the constructor.
 */
using System;
using System.Runtime.InteropServices;
using MagicMaxEngine;

namespace CyriVan
{
    public partial class Measurement : IDisposable
    {
        #region embedded types and classes
        /// <summary>
        /// Managed mirror of the native trigger mode. TriggerMode casts the raw native value onto
        /// it, so values other than 0 and 1 come back with no name.
        /// </summary>
        public enum TriggerModes
        {
            TriggerFreeRun = 1,
            TriggerActive = 0
        };
        /// <summary>
        /// Detached copy of a native TValueSet. Its fields are filled once in FromNative and do not
        /// change when the native set changes later.
        /// </summary>
        public class ValueSet
        {
            public uint RawValue;
            public uint RawFiltered;
            public uint RawFinal;
            public double FinalValue;

            /// <summary>
            /// Copies each field from the native set into a new object, casting the three raw
            /// fields to uint and taking FinalValue as is. MySet must point to a live native set,
            /// because it is dereferenced without a null check.
            /// </summary>
            static internal unsafe ValueSet FromNative(TValueSet* MySet)
            {
                ValueSet MyEncap = new ValueSet();
                MyEncap.RawValue = (uint)MySet->RawValue;
                MyEncap.RawFiltered = (uint)MySet->RawFiltered;
                MyEncap.RawFinal = (uint)MySet->RawFinal;
                MyEncap.FinalValue = MySet->FinalValue;
                return MyEncap;
            }
        };
        /// <summary>
        /// Same pattern as ValueSet, for TDblValueSet. Every field stays a double, so no cast is
        /// applied.
        /// </summary>
        public class DblValueSet
        {
            public double RawValue;
            public double RawFiltered;
            public double RawFinal;
            public double FinalValue;

            static internal unsafe DblValueSet FromNative(TDblValueSet* MySet)
            {
                DblValueSet MyEncap = new DblValueSet();
                MyEncap.RawValue = MySet->RawValue;
                MyEncap.RawFiltered = MySet->RawFiltered;
                MyEncap.RawFinal = MySet->RawFinal;
                MyEncap.FinalValue = MySet->FinalValue;
                return MyEncap;
            }
        };

        #endregion
        #region --- constructor/destructor ---
        /// <summary>
        /// True only when this wrapper is responsible for the native block. It decides whether Free
        /// and Dispose release memory or just forget the pointer.
        /// </summary>
        internal bool OwnCreate;
        /// <summary>
        /// Every property dereferences this pointer without a null check, so it must stay valid
        /// until disposal clears it.
        /// </summary>
        internal unsafe CMeasurement* pNative;

        /// <summary>
        /// pNative will be initialized here.
        /// </summary>
        internal unsafe Measurement(CMeasurement* _pMeasurement)
        {
            pNative = _pMeasurement;
            OwnCreate = false;

            // Builds the pulse list wrapper once, pointing at the native measurement's
            // PulseRawList and marked non-owning, so disposing that wrapper never frees this
            // memory. Because this line reads _pMeasurement, the pointer passed in must not be
            // null.
            _PulseRawList = new PulseRawResultList { pNative = _pMeasurement->PulseRawList, OwnCreate = false };
        }
        // --- private member for destructor; 
        private unsafe void Free()
        {
            if (OwnCreate)
            {
                if (pNative != null)
                {
                    CMeasurement* tmp = pNative;
                    // Wave links are released through the native object first, while its memory is
                    // still allocated. After FreeHGlobal the block must no longer be dereferenced.
                    tmp->UnReferenceWaveLinks();
                    Marshal.FreeHGlobal((IntPtr)tmp);
                }
            }
            // Cleared in every case, owning or not, so a second call finds null and frees nothing
            // twice.
            pNative = null;
        }
        // Called from destructor only; implementation detail.
        private unsafe void DisposeUnmanaged()
        {
            if (OwnCreate)
            {
                if (pNative != null)
                {
                    CMeasurement* tmp = pNative;
                    tmp->UnReferenceWaveLinks();
                    Marshal.FreeHGlobal((IntPtr)tmp);
                }
            }
            pNative = null;
        }
        #endregion
        #region --- interface properties ---
        public unsafe uint Index
        {
            get
            {
                return (uint)pNative->MeasurementIndex;
            }
        }
        public unsafe bool MeasInProgress
        {
            get
            {
                return pNative->MeasInProgress;
            }
        }
        public unsafe bool ValidWaveLink
        {
            get
            {
                return pNative->ValidWaveLink;
            }
        }
        public unsafe uint StartIndex
        {
            get
            {
                return (uint)pNative->StartIndex;
            }
        }
        public unsafe uint StopIndex
        {
            get
            {
                return (uint)pNative->StopIndex;
            }
        }
        public unsafe uint CurrentIndex
        {
            get
            {
                return (uint)pNative->CurrentIndex;
            }
        }
        public unsafe uint StartTime
        {
            get
            {
                return (uint)pNative->TimeStampStart;
            }
        }
        public unsafe uint StartTickTime
        {
            get
            {
                return (uint)pNative->TimeStampStartTick;
            }
        }
        public unsafe double TotalFiltration
        {
            get
            {
                return pNative->TotalFiltration;
            }
        }
        public unsafe uint FilterSectionCount
        {
            get
            {
                return (uint)pNative->FilterSectionCount;
            }
        }
        public unsafe bool TimePostFilterOverflow
        {
            get
            {
                return pNative->TimePostFilterOverflow;
            }
        }
        public unsafe bool PacketOverflow
        {
            get
            {
                return pNative->PacketOverflow;
            }
        }
        public unsafe bool ChannelOverflow
        {
            get
            {
                return  pNative->ChannelOverflow;
            }
        }
        public unsafe bool DataStoreOverflow
        {
            get
            {
                return pNative->DataStoreOverflow;
            }
        }
        public unsafe bool GapError
        {
            get
            {
                return pNative->GapError;
            }
        }
        public unsafe bool MeasurementFailure
        {
            get
            {
                // Unlike the neighbouring properties, this one calls a native method,
                // GetPulsingErrors, on each read instead of reading a stored field.
                return pNative->GetPulsingErrors();
            }
        }
        public unsafe uint GapLines
        {
            get
            {
                return (uint)pNative->GapLines;
            }
        }
        public unsafe ValueSet Duration
        {
            get
            {
                // Each ValueSet property builds a new copy on every read. The address of the
                // native field is passed rather than its value, so FromNative copies from the live
                // native record at that moment.
                return ValueSet.FromNative(&pNative->kV);
            }
        }
        public unsafe ValueSet AvekV
        {
            get
            {
                return ValueSet.FromNative(&pNative->AvekV);
            }
        }
        public unsafe ValueSet kVp
        {
            get
            {
                return ValueSet.FromNative(&pNative->kVp);
            }
        }
        public unsafe ValueSet HVL
        {
            get
            {
                return ValueSet.FromNative(&pNative->HVL);
            }
        }
        public unsafe Measurement.TriggerModes TriggerMode
        {
            get
            {
                return (TriggerModes)pNative->TriggerMode;
            }
        }
        public unsafe bool ValidkVValues
        {
            get
            {
                return pNative->ValidkVValues;
            }
        }
        public unsafe bool ValidkVWave
        {
            get
            {
                return pNative->ValidkVWave;
            }
        }
        public unsafe int kVWaveLength
        {
            get
            {
                return (int)pNative->kVWaveLength;
            }
        }
        public unsafe bool ValidVoltageWave
        {
            get
            {
                return pNative->ValidVoltageWave;
            }
        }
        public unsafe int VoltageWaveLength
        {
            get
            {
                return (int)pNative->VoltageWaveLength;
            }
        }
        public unsafe bool PostFiltered
        {
            get
            {
                return pNative->PostFiltered;
            }
        }
        internal PulseRawResultList _PulseRawList;
        public PulseRawResultList PulseRawList
        {
            get
            {
                // Returns the same wrapper object on every read. It is not rebuilt if the native
                // PulseRawList pointer changes later.
                return _PulseRawList;
            }
        }
        public unsafe double DoseCorrectionFactor
        {
            get
            {
                return pNative->DoseCorrectionFactor;
            }
        }
        public unsafe int AnodeID
        {
            get
            {
                return (int)pNative->AnodeID;
            }
        }
        public unsafe int FilterID
        {
            get
            {
                return (int)pNative->FilterID;
            }
        }
        public unsafe int TubeID
        {
            get
            {
                return (int)pNative->TubeID;
            }
        }
        public unsafe int kVParametersID
        {
            get
            {
                return (int)pNative->kVParametersID;
            }
        }
        public unsafe bool ValidCorrectedDoseWave
        {
            get
            {
                return pNative->ValidCorrectedDoseWave;
            }
        }
        public unsafe int CorrectedDoseWaveLength
        {
            get
            {
                return (int)pNative->CorrectedDoseLength;
            }
        }
        public unsafe bool kVOutOfRangeWarning
        {
            get
            {
                return pNative->kVOutOfRangeWarning;
            }
        }
        public unsafe bool FiltrationOutOfRange
        {
            get
            {
                return pNative->FiltrationOutOfRange;
            }
        }
        [System.Runtime.CompilerServices.IndexerName("GetHighLevelBackgroundRatePerSample")]
        public unsafe double this[int channelIndex]
        {
            get
            {
                // Accepts indexes 0 to MaxChannels - 1. For example, if MaxChannels were 8, index
                // 7 reads the last slot, while 8 or -1 throws a plain Exception instead of reading
                // out of bounds.
                if (channelIndex >= 0 && channelIndex < CSessionProfile.MaxChannels)
                    return (double)pNative->HighLevelBackgroundRatePerSample[channelIndex];
                else throw new Exception("parameter error");
            }
        }
        #endregion // interface routines
        #region private methods 
        #endregion
        #region IDisposable Members
        /// <summary>
        /// With DISPOSING true, the owning branch is written out inline. With false, it goes
        /// through Free, which runs the same steps. Both paths leave pNative null and free the
        /// block at most once.
        /// </summary>
        protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool DISPOSING)
        {
            if (DISPOSING)
            {
                if (OwnCreate)
                {
                    if (pNative != null)
                    {
                        CMeasurement* tmp = pNative;
                        tmp->UnReferenceWaveLinks();
                        Marshal.FreeHGlobal((IntPtr)tmp);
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
            // Suppresses finalization because Dispose(true) has already handled the native block.
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
