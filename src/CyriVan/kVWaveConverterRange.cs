using System;

namespace CyriVan
{
    public partial class kVWaveConverter
    {
        /// <summary>
        /// Resamples the kV wave samples StartIndex to StopIndex into NewWidth entries of channel 0:
        /// a step below 1 repeats samples, a larger step averages the samples it covers. The scale
        /// follows the data (RecalcScaleMaxMin).
        /// </summary>
        public static bool Convert(ref WaveForm wave, Measurement measurement, DoseSession dosesession, SessionProfile sessionprofile,
                                   int NewWidth, int StartIndex, int StopIndex)
        {
            if (measurement == null)
                throw new kVWaveConverterException("measurement parameter error");
            if (dosesession == null)
                throw new kVWaveConverterException("dosesession parameter error");
            if (sessionprofile == null)
                throw new kVWaveConverterException("session profile parameter error");
            if (wave == null)
                throw new kVWaveConverterException("wave parameter error");
            if (!measurement.ValidkVWave)
                throw new kVWaveConverterException("no kv wave attached to this measurement");
            // As in the other converters, a stop index of zero or less means no data.
            if (StopIndex <= 0)
                return false;
            if (NewWidth <= 0)
                throw new kVWaveConverterException("new width too small");
            if (StartIndex < 0 || StartIndex > StopIndex)
                throw new kVWaveConverterException("start index does not fit");
            if (StopIndex >= measurement.kVWaveLength)
                throw new kVWaveConverterException("stop index error");

            wave.MaxWaveEntryCount = (uint)NewWidth;
            wave.WaveEntryCount = (uint)NewWidth;
            double ds = (double)(StopIndex - StartIndex + 1) / NewWidth;
            for (int entry = 0; entry < NewWidth; entry++)
            {
                int first = StartIndex + (int)Math.Floor(entry * ds);
                int last = Math.Max(first, Math.Min(StopIndex, StartIndex + (int)Math.Ceiling((entry + 1) * ds) - 1));
                double sum = 0;
                for (int i = first; i <= last; i++)
                    sum += measurement.kVWave(i);
                wave.SetValue(0, (uint)entry, sum / (last - first + 1));
            }
            wave.RecalcScaleMaxMin();
            return true;
        }
    }
}
