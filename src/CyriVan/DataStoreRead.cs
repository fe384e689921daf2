using System;

namespace CyriVan
{
    public partial class DataStore
    {
        /// <summary>
        /// One value of a stored line: index 0 is the timestamp, 1 to ChannelCount the cumulative
        /// counts of the channels. Lines not yet written throw.
        /// </summary>
        public unsafe uint ReadValue(uint LineIndex, int ValueIndex)
        {
            if (LineIndex >= (uint)pDataStore->m_LineIndex || ValueIndex < 0 || ValueIndex >= pDataStore->m_MaxValues)
                throw new Exception("parameter error");
            return pDataStore->m_pData[LineIndex * (uint)pDataStore->m_MaxValues + (uint)ValueIndex];
        }
    }
}
