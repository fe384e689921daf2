using System;

namespace CyriVan
{
    /// <summary>
    /// Per channel results, pulse counts and start time of a measurement result. Channel indices
    /// are session channels, 0 to 7.
    /// </summary>
    public partial class MeasurementResult
    {
        public unsafe ResultValueSet FinalDose(int ChannelIndex)
        {
            return ResultValueSet.FromNative(&pNative->ChannelSets[3 * CheckChannel(ChannelIndex)]);
        }

        public unsafe ResultValueSet FinalDoseRate(int ChannelIndex)
        {
            return ResultValueSet.FromNative(&pNative->ChannelSets[3 * CheckChannel(ChannelIndex) + 1]);
        }

        /// <summary>
        /// The rate of the last 100 ms while the measurement runs, the final rate once completed.
        /// </summary>
        public unsafe ResultValueSet GetDisplayRate(int ChannelIndex)
        {
            return ResultValueSet.FromNative(&pNative->ChannelSets[3 * CheckChannel(ChannelIndex) + 2]);
        }

        /// <summary>
        /// Practical peak voltage, in kV.
        /// </summary>
        public unsafe ResultValueSet kVpp
        {
            get { return ResultValueSet.FromNative(&pNative->kVpp); }
        }

        public unsafe ResultSimpleSet PulseCount
        {
            get { return ResultSimpleSet.FromNative(&pNative->PulseCount); }
        }

        public unsafe ResultSimpleSet TypicalPulseCount
        {
            get { return ResultSimpleSet.FromNative(&pNative->TypicalPulseCount); }
        }

        public unsafe bool IsPulsed
        {
            get { return pNative->IsPulsed; }
        }

        /// <summary>
        /// Local date and time of the first sample.
        /// </summary>
        public unsafe DateTime StartTime
        {
            get { return DateTime.FromFileTime(pNative->StartFileTime); }
        }

        internal static int CheckChannel(int ChannelIndex)
        {
            if (ChannelIndex < 0 || ChannelIndex >= CSessionProfile.MaxChannels)
                throw new Exception("parameter error");
            return ChannelIndex;
        }

        public partial class PulseResult
        {
            public unsafe ResultValueSet Dose(int ChannelIndex)
            {
                return ResultValueSet.FromNative(&pNative->ChannelSets[2 * CheckChannel(ChannelIndex)]);
            }

            public unsafe ResultValueSet DoseRate(int ChannelIndex)
            {
                return ResultValueSet.FromNative(&pNative->ChannelSets[2 * CheckChannel(ChannelIndex) + 1]);
            }

            /// <summary>
            /// Time from the end of this pulse to the start of the next, in s.
            /// </summary>
            public unsafe ResultValueSet Pause
            {
                get { return ResultValueSet.FromNative(&pNative->Pause); }
            }

            /// <summary>
            /// Pulses per second.
            /// </summary>
            public unsafe ResultValueSet PulseRate
            {
                get { return ResultValueSet.FromNative(&pNative->PulseRate); }
            }

            /// <summary>
            /// Pulse width, in s.
            /// </summary>
            public unsafe ResultValueSet Width
            {
                get { return ResultValueSet.FromNative(&pNative->Width); }
            }
        }
    }

    public partial class MeasurementResultList
    {
        /// <summary>
        /// Compares the newest result with the previous call: ReqNone nothing new, ReqNew a new
        /// measurement, ReqCurrent its values changed, ReqDidClose it has just completed,
        /// ReqClosed it is completed and unchanged.
        /// </summary>
        public unsafe MeasurementResult.RequestStates Update()
        {
            return (MeasurementResult.RequestStates)CMeasurementResultList.Update(pNative);
        }

        /// <summary>
        /// The newest result as of the last Update (the newest one before any Update); null when
        /// there is none.
        /// </summary>
        public unsafe MeasurementResult Current
        {
            get
            {
                int index = pNative->CurrentIndex >= 0 ? pNative->CurrentIndex : pNative->Count - 1;
                if (index < 0)
                    return null;
                return new MeasurementResult(pNative->Items[index]);
            }
        }

        public unsafe MeasurementResult GetAt(int Index)
        {
            return new MeasurementResult(CMeasurementResultList.GetAt(pNative, Index));
        }
    }

    public partial class MeasurementList
    {
        /// <summary>
        /// Only an owned list is emptied and released.
        /// </summary>
        private unsafe void Free()
        {
            if (OwnCreate && pNative != null)
            {
                pNative->DeleteAll();
                Module1.delete(pNative);
            }
            pNative = null;
        }
    }
}
