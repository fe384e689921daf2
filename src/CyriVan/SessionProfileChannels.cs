using System;

namespace CyriVan
{
    /// <summary>
    /// Per channel settings of a session profile, channels 0 to 7.
    /// </summary>
    public partial class SessionProfile
    {
        /// <summary>
        /// Indexed view of one per channel setting: profile.SensorAssignment(3) reads and writes
        /// channel 3.
        /// </summary>
        public class ChannelSettings<T>
        {
            private readonly Func<int, T> read;
            private readonly Action<int, T> write;

            internal ChannelSettings(Func<int, T> read, Action<int, T> write)
            {
                this.read = read;
                this.write = write;
            }

            public T this[int ChannelIndex]
            {
                get { return read(CheckChannel(ChannelIndex)); }
                set { write(CheckChannel(ChannelIndex), value); }
            }
        }

        /// <summary>
        /// ID of the sensor on each channel.
        /// </summary>
        public unsafe ChannelSettings<int> SensorAssignment
        {
            get { return new ChannelSettings<int>(ch => pProfile->SensorAssignment[ch], (ch, v) => pProfile->SensorAssignment[ch] = v); }
        }

        /// <summary>
        /// Index of the ray quality (calibration) used on each channel.
        /// </summary>
        public unsafe ChannelSettings<int> RayQualityIndex
        {
            get { return new ChannelSettings<int>(ch => pProfile->RayQualityIndex[ch], (ch, v) => pProfile->RayQualityIndex[ch] = v); }
        }

        public unsafe ChannelSettings<ChannelTypes> ChannelType
        {
            get { return new ChannelSettings<ChannelTypes>(ch => (ChannelTypes)pProfile->ChannelType[ch], (ch, v) => pProfile->ChannelType[ch] = (int)v); }
        }

        private static int CheckChannel(int ChannelIndex)
        {
            if (ChannelIndex < 0 || ChannelIndex >= CSessionProfile.MaxChannels)
                throw new Exception("parameter error");
            return ChannelIndex;
        }
    }

    public partial class SessionProfiles
    {
        /// <summary>
        /// Borrows the profile at ListIndex from the collection.
        /// </summary>
        public unsafe SessionProfile GetByListIndex(int ListIndex)
        {
            if (ListIndex < 0 || ListIndex >= pProfiles->Count)
                throw new Exception("parameter error");
            return new SessionProfile(&pProfiles->Items[ListIndex]);
        }
    }

    public partial class ConfigurationStore
    {
        /// <summary>
        /// Reads a configuration file into a new store owned by the caller; null when the file
        /// holds no configuration.
        /// </summary>
        public static unsafe ConfigurationStore LoadFile(string FileName)
        {
            return Own(CConfigurationStore.LoadFile(FileName));
        }

        /// <summary>
        /// Same as LoadFile, from the stream's current position to its end.
        /// </summary>
        public static unsafe ConfigurationStore LoadStream(System.IO.Stream Stream)
        {
            return Own(CConfigurationStore.LoadStream(Stream));
        }

        private static unsafe ConfigurationStore Own(CConfigurationStore* native)
        {
            if (native == null)
                return null;
            ConfigurationStore store = new ConfigurationStore(native);
            store.OwnCreate = true;
            return store;
        }
    }
}
