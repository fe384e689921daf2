using System;
using System.Runtime.CompilerServices;

namespace CyriVan
{
    /// <summary>
    /// Construction, start/stop, debug recording and replay, trigger and kV settings and the
    /// results of a dose session.
    /// </summary>
    public partial class DoseSession
    {
        /// <summary>
        /// Builds a session on the device from the module's sensors, the profile's channels, the kV
        /// parameter set and the linearization. The session is owned: Dispose destroys it.
        /// </summary>
        public unsafe DoseSession(MagicMax magicMax, ModuleInfo moduleInfo, SessionProfile sessionProfile,
                                  KVParameters kVParameters, LinParameters linParameters, SessionDebugFlags debugFlags)
        {
            if (magicMax == null || moduleInfo == null || sessionProfile == null)
                throw new Exception("parameter error");
            pNative = CDoseSession.Create(magicMax.pNativeMagicMax, moduleInfo.pModule, sessionProfile.pProfile,
                                          kVParameters == null ? null : kVParameters.pNative,
                                          linParameters == null ? null : linParameters.pNative, (uint)debugFlags);
            OwnCreate = true;
        }

        /// <summary>
        /// Starts measuring; a negative result means the device is not open.
        /// </summary>
        public unsafe int Start()
        {
            return CDoseSession.Start(pNative);
        }

        /// <summary>
        /// Ends the session; a running measurement is completed.
        /// </summary>
        public unsafe void Stop()
        {
            CDoseSession.Stop(pNative);
        }

        public unsafe void Pause()
        {
            CDoseSession.Pause(pNative);
        }

        public unsafe void Resume()
        {
            CDoseSession.Resume(pNative);
        }

        /// <summary>
        /// Records every line the session delivers into FileName, from the next start on.
        /// </summary>
        public unsafe void SetDebugSaveRawData(string FileName)
        {
            CDoseSession.SetDebugSaveRawData(pNative, FileName);
        }

        /// <summary>
        /// Replays a raw recording at once; the results are complete on return.
        /// </summary>
        public unsafe bool StartDebug(string FileName)
        {
            return CDoseSession.StartDebug(pNative, FileName);
        }

        /// <summary>
        /// Replays a raw recording in real time, like a running measurement.
        /// </summary>
        public unsafe bool StartStreamDebug(string FileName)
        {
            return CDoseSession.StartStreamDebug(pNative, FileName);
        }

        /// <summary>
        /// Reads channel count, interval, quotient use and the header of a raw recording.
        /// </summary>
        public static unsafe bool GetRawDebugFileHeader(string FileName, ref int ChannelCount, ref int MeasureInterval,
                                                        ref bool HasQuotient, DumpFileHeader Header)
        {
            TDebugRawDumpExtended* native = (TDebugRawDumpExtended*)Module1.@new((uint)sizeof(TDebugRawDumpExtended));
            try
            {
                if (!CDoseSession.GetRawDebugFileHeader(FileName, out ChannelCount, out MeasureInterval, out HasQuotient, native))
                    return false;
                if (Header != null)
                {
                    DumpFileHeader read = DumpFileHeader.FromNative(native);
                    foreach (System.Reflection.FieldInfo field in typeof(DumpFileHeader).GetFields())
                        field.SetValue(Header, field.GetValue(read));
                }
                return true;
            }
            finally
            {
                Module1.delete(native);
            }
        }

        /// <summary>
        /// The session's results; the list belongs to the session.
        /// </summary>
        public unsafe MeasurementResultList MeasurementResults
        {
            get { return new MeasurementResultList(pNative->Results); }
        }

        /// <summary>
        /// Uses another kV parameter set for the measurements that follow.
        /// </summary>
        public unsafe bool SetNewkVCoeffSet(KVParameters kVParameters)
        {
            if (kVParameters == null)
                return false;
            CDoseSession.SetNewkVCoeffSet(pNative, kVParameters.pNative);
            return true;
        }

        /// <summary>
        /// Triggers on Level counts per sample instead of the profile's limit.
        /// </summary>
        public unsafe void SetOverrideTriggerLevel(int Level)
        {
            pNative->OverrideTriggerLevel = Level;
        }

        public unsafe void RestoreTriggerLevel()
        {
            pNative->OverrideTriggerLevel = 0;
        }

        /// <summary>
        /// Base unit per count of each channel: the sensor's calibration factor for the ray
        /// quality chosen in the profile.
        /// </summary>
        [IndexerName("BaseUnitConversionFactor")]
        public unsafe double this[int ChannelIndex]
        {
            get
            {
                if (ChannelIndex < 0 || ChannelIndex >= CSessionProfile.MaxChannels)
                    throw new Exception("parameter error");
                return pNative->ConversionFactor[ChannelIndex];
            }
        }
    }
}
