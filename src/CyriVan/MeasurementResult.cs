/*
 * Exposes a native CMeasurementResult to managed code. Scalar getters read pNative on each call,
 * and the ResultValueSet and ResultSimpleSet helpers copy native value sets, including their
 * display strings, into detached managed objects. The constructor also creates ten PulseResult
 * wrappers that point at fields inside the native Pulses block, so they stay valid only while that
 * native result does. RawMeasurement hands out a new non-owning Measurement each time it is read.
 * Ownership follows OwnCreate: the constructor sets it to false, so disposal only clears pNative,
 * and FreeHGlobal runs only if other code sets the flag.
 */
using System;
using System.Runtime.InteropServices;
using MagicMaxEngine;

namespace CyriVan
{
    public partial class MeasurementResult : IDisposable
    {
        #region embedded types and classes
        /// <summary>
        /// Request states read back by MeasurementResultList.RequestState through a plain cast of
        /// the native value.
        /// </summary>
        public enum RequestStates
        {
            ReqNone = 0,
            ReqNew = 1,
            ReqCurrent = 2,
            ReqDidClose = 3,
            ReqClosed = 4
        };
        /// <summary>
        /// Managed snapshot of a native TResultValueSet. It holds base-unit, display-unit and count
        /// values together with display strings, change flags and a range validity.
        /// </summary>
        public class ResultValueSet
        {
            public enum RangeValidities
            {
                RangeUnchecked = 0,
                RangeWithin = 1,
                RangeOutOf = 2,
                RangeRanging = 3
            };
            public double BaseUnitValue;
            public double DisplayUnitValue;
            public double DisplayValue;
            public int DisplayValueExponent;
            public uint CountValue;
            public int DecimalDigitCount;
            public string StrDisplayValue;
            public string StrDisplayUnit;

            /// <summary>
            /// These flags are copied as they stood when FromNative ran. Later native changes are
            /// not reflected.
            /// </summary>
            public bool DisplayValueChanged;
            public bool DisplayUnitChanged;
            public bool Changed;
            public bool Active;
            
            public ResultValueSet.RangeValidities RangeValidity;

            /// <summary>
            /// Copies field by field and casts CountValue to uint. Each display string is built
            /// with new string(char*), which reads UTF-16 characters up to the first null
            /// character, so the native buffers must be null-terminated.
            /// </summary>
            static internal unsafe ResultValueSet FromNative(TResultValueSet* MySet)
            {
                ResultValueSet MyEncap = new ResultValueSet();
                MyEncap.BaseUnitValue = MySet->BaseUnitValue;
                MyEncap.DisplayUnitValue = MySet->DisplayUnitValue;
                MyEncap.DisplayValue = MySet->DisplayValue;
                MyEncap.DisplayValueExponent = MySet->DisplayValueExponent;
                MyEncap.CountValue = (uint) MySet->CountValue;
                MyEncap.DecimalDigitCount = MySet->DecimalDigitCount;
                MyEncap.DisplayValueChanged = MySet->DisplayValueChanged;
                MyEncap.DisplayUnitChanged = MySet->DisplayUnitChanged;
                MyEncap.Changed = MySet->Changed;
                MyEncap.Active = MySet->Active;
                MyEncap.StrDisplayValue = new string(MySet->StrDisplayValue);
                MyEncap.StrDisplayUnit = new string(MySet->StrDisplayUnit);
                // Plain cast. Values outside 0 to 3 keep no RangeValidities name.
                MyEncap.RangeValidity = (RangeValidities)MySet->RangeValidity;
                return MyEncap;
            }
        };
        /// <summary>
        /// Smaller snapshot for a single integer result with its display string and change flags.
        /// </summary>
        public class ResultSimpleSet
        {
            public int Value;
            public string StrDisplayValue;
            public bool Changed;
            public bool Active;

            /// <summary>
            /// Same copy pattern as ResultValueSet.FromNative, with one string read up to its null
            /// terminator.
            /// </summary>
            static internal unsafe ResultSimpleSet FromNative(TResultSimpleSet* MySet)
            {
                ResultSimpleSet MyEncap = new ResultSimpleSet();
                MyEncap.Value = MySet->Value;
                MyEncap.Changed = MySet->Changed;
                MyEncap.Active = MySet->Active;
                MyEncap.StrDisplayValue = new string(MySet->StrDisplayValue);
                return MyEncap;
            }
        };
        public partial class PulseResult
        {
            /// <summary>
            /// Interior pointer into the owning CMeasurementResult. It is not cleared when that
            /// result is freed.
            /// </summary>
            internal unsafe CPulseResult* pNative;
            internal unsafe PulseResult(CPulseResult* _pNative)
            {
                // Rejects a null pointer up front, so PulseIndex can dereference pNative without a
                // check.
                if (_pNative == null) throw new Exception("parameter error");
                pNative = _pNative;
            }
            public unsafe int PulseIndex
            {
                get
                {
                    return pNative->PulseIndex;
                }
            }
        };

        #endregion
        #region --- constructor/destructor ---
        /// <summary>
        /// Decides whether Free and Dispose release the native block. The constructor shown here
        /// sets it to false.
        /// </summary>
        internal bool OwnCreate;
        internal unsafe CMeasurementResult* pNative;
        /// <summary>
        /// Pulse wrappers are created once in the constructor, and each getter returns the same
        /// object on every read.
        /// </summary>
        internal PulseResult _AveragePulse;
        internal PulseResult _TypicalPulse;
        internal PulseResult _MinWidthPulse;
        internal PulseResult _MaxWidthPulse;
        internal PulseResult _MaxDosePulse;
        internal PulseResult _MinDosePulse;
        internal PulseResult _MinWidthTypicalPulse;
        internal PulseResult _MaxWidthTypicalPulse;
        internal PulseResult _MaxDoseTypicalPulse;
        internal PulseResult _MinDoseTypicalPulse;
        /// <summary>
        /// pNative will be initialized here.
        /// </summary>
        internal unsafe MeasurementResult(CMeasurementResult* _pNative)
        {
            pNative = _pNative;
            OwnCreate = false;
            // Each wrapper receives the address of one field of the native Pulses record rather
            // than a copy, so PulseIndex reflects later native updates. The first line reaches the
            // field through _pNative and the rest through pNative, which hold the same pointer at
            // this point.
            _AveragePulse = new PulseResult(&_pNative->Pulses.AvgPulse);
            _TypicalPulse = new PulseResult(&(pNative->Pulses.TypicalPulse));
            _MinWidthPulse = new PulseResult(&(pNative->Pulses.MinWidthPulse));
            _MaxWidthPulse = new PulseResult(&(pNative->Pulses.MaxWidthPulse));
            _MinDosePulse = new PulseResult(&(pNative->Pulses.MinDosePulse));
            _MaxDosePulse = new PulseResult(&(pNative->Pulses.MaxDosePulse));
            _MinWidthTypicalPulse = new PulseResult(&(pNative->Pulses.MinWidthTypicalPulse));
            _MaxWidthTypicalPulse = new PulseResult(&(pNative->Pulses.MaxWidthTypicalPulse));
            _MinDoseTypicalPulse = new PulseResult(&(pNative->Pulses.MinDoseTypicalPulse));
            _MaxDoseTypicalPulse = new PulseResult(&(pNative->Pulses.MaxDoseTypicalPulse));
        }

        #region --- private routines ---

        /// <summary>
        /// Frees the native block only when OwnCreate is set, then clears pNative. The ten pulse
        /// wrappers keep their interior pointers.
        /// </summary>
        private unsafe void Free()
        {
            if (OwnCreate)
            {
                if (pNative != null)
                {
                    Marshal.FreeHGlobal((IntPtr)pNative);
                }
            }
            // Cleared on every path, so a repeated call sees null and frees nothing a second time.
            pNative = null;
        }  // Free
        
        #endregion
        // Called from destructor only; implementation detail.
        private unsafe void DisposeUnmanaged()
        {
            if (OwnCreate)
            {
                if (pNative != null)
                {
                    Marshal.FreeHGlobal((IntPtr)pNative);
                }
            }
            pNative = null;
        } // DisposeUnmanaged
        #endregion
        #region --- interface getters --- 
        /// <summary>
        /// Read live from the native result, so polling it reports changes the native side made
        /// since the last read.
        /// </summary>
        public unsafe bool Completed
        {
            get
            {
                return pNative->Completed;
            }
        }
        public unsafe int Index
        {
            get
            {
                return pNative->Index;
            }
        }
        public unsafe int ID
        {
            get
            {
                return pNative->ID;
            }
        }
        public unsafe uint TimeStampStart
        {
            get
            {
                return pNative->TimeStampStart;
            }
        }
        public unsafe uint UpdateCount
        {
            get
            {
                return pNative->UpdateCount;
            }
        }
        public unsafe ResultValueSet FilteredDuration
        {
            get
            {
                // Builds the value set from the native FilteredkV field and returns a new copy on
                // each read.
                return ResultValueSet.FromNative(&pNative->FilteredkV);
            }
        }
        public unsafe ResultValueSet DoseRatio
        {
            get
            {
                return ResultValueSet.FromNative(&pNative->DoseRatio);
            }
        }
        /// <summary>
        /// in kV
        /// </summary>
        public unsafe ResultValueSet AvekV
        {
            get
            {
                return ResultValueSet.FromNative(&pNative->AvekV);
            }
        }
        public unsafe ResultValueSet HVL
        {
            get
            {
                return ResultValueSet.FromNative(&pNative->HVL);
            }
        }
        /// <summary>
        /// in kV
        /// </summary>
        public unsafe ResultValueSet kVp
        {
            get
            {
                return ResultValueSet.FromNative(&pNative->kVp);
            }
        }
        /// <summary>
        /// in mmAl
        /// </summary>
        public unsafe ResultValueSet Filtration
        {
            get
            {
                return ResultValueSet.FromNative(&pNative->Filtration);
            }
        }
        public unsafe ResultValueSet CorrectedDose
        {
            get
            {
                return ResultValueSet.FromNative(&pNative->CorrectedDose);
            }
        }
        public unsafe ResultValueSet CorrectedRate
        {
            get
            {
                return ResultValueSet.FromNative(&pNative->CorrectedRate);
            }
        }
        public unsafe bool IsCorrected
        {
            get
            {
                return pNative->IsCorrected;
            }
        }
        public unsafe Measurement RawMeasurement
        {
            get
            {
                // Each read allocates a fresh non-owning Measurement, which also builds its own
                // PulseRawResultList wrapper. Disposing it leaves the native raw measurement in
                // place.
                return new Measurement(pNative->RawMeasurement);
            }
        }
        public unsafe bool BackgroundCompensated
        {
            get
            {
                return pNative->BackgroundCompensated;
            }
        }
        public unsafe bool ValidkVValues
        {
            get
            {
                return pNative->ValidkVValues;
            }
        }
        public PulseResult AveragePulse
        {
            get
            {
                return _AveragePulse;
            }
        }
        public PulseResult TypicalPulse
        {
            get
            {
                return _TypicalPulse;
            }
        }
        public PulseResult MinWidthPulse
        {
            get
            {
                return _MinWidthPulse;
            }
        }
        public PulseResult MaxWidthPulse
        {
            get
            {
                return _MaxWidthPulse;
            }
        }
        public PulseResult MinDosePulse
        {
            get
            {
                return _MinDosePulse;
            }
        }
        public PulseResult MaxDosePulse
        {
            get
            {
                return _MaxDosePulse;
            }
        }
        public PulseResult MinWidthTypicalPulse
        {
            get
            {
                return _MinWidthTypicalPulse;
            }
        }
        public PulseResult MaxWidthTypicalPulse
        {
            get
            {
                return _MaxWidthTypicalPulse;
            }
        }
        public PulseResult MinDoseTypicalPulse
        {
            get
            {
                return _MinDoseTypicalPulse;
            }
        }
        public PulseResult MaxDoseTypicalPulse
        {
            get
            {
                return _MaxDoseTypicalPulse;
            }
        }
        public unsafe bool IsMammoMeasurement
        {
            get
            {
                return pNative->IsMammoMeasurement;
            }
        }
        public unsafe double CorrectionFactor
        {
            get
            {
                return pNative->CorrectionFactor;
            }
        }
        public unsafe double ManualDoseCorrectionFactor
        {
            get
            {
                return pNative->ManualDoseCorrectionFactor;
            }
        }
        #endregion
        #region private methods 
        #endregion
        #region IDisposable Members

        /// <summary>
        /// The DISPOSING branch repeats Free's steps inline, and the other branch calls Free. Both
        /// end with pNative null and at most one FreeHGlobal.
        /// </summary>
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
                Free();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // Keeps the runtime from finalizing an object whose native state Dispose(true) has
            // already handled.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
