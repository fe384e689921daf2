using System;

namespace CyriVan
{
    /// <summary>
    /// Wave samples and filter sections of a raw measurement. Sample 0 is the measurement's
    /// StartIndex; the lengths are kVWaveLength and VoltageWaveLength.
    /// </summary>
    public partial class Measurement
    {
        public unsafe float get_VoltageWave(int Index)
        {
            if (Index < 0 || Index >= pNative->VoltageWaveLength)
                throw new Exception("parameter error");
            return pNative->VoltageWave[Index];
        }

        /// <summary>
        /// kV value of one sample, 0 where no kV was measured.
        /// </summary>
        public unsafe float kVWave(int Index)
        {
            if (Index < 0 || Index >= pNative->kVWaveLength)
                throw new Exception("parameter error");
            return pNative->kVWave[Index];
        }

        public unsafe DataStore.DataSection GetFilterSection(int Index)
        {
            if (Index < 0 || Index >= pNative->FilterSectionCount)
                throw new Exception("parameter error");
            return DataStore.DataSection.FromNative(&pNative->FilterSections[Index]);
        }
    }

    public partial class PulseRawResultList
    {
        public unsafe DataStore.DataSection GetSection(int Index)
        {
            if (Index < 0 || Index >= pNative->SectionCount)
                throw new Exception("parameter error");
            return DataStore.DataSection.FromNative(&pNative->Sections[Index]);
        }

        public unsafe bool GetIsPulseTypical(int Index)
        {
            if (Index < 0 || Index >= pNative->SectionCount)
                throw new Exception("parameter error");
            return pNative->Typical[Index];
        }
    }
}
