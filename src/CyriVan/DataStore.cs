using System;

namespace CyriVan
{
    /// <summary>
    /// Wraps a native CDataStore pointer; every property reads through it, so none may be used
    /// after ReleaseBuffer has set it to null.
    /// </summary>
    public partial class DataStore
    {
        internal unsafe CDataStore* pDataStore;

        internal unsafe DataStore(CDataStore* _pDataStore)
        {
            pDataStore = _pDataStore;
        }

        public unsafe uint MaxValues
        {
            get { return (uint)pDataStore->m_MaxValues; }
        }
        public unsafe uint MaxLineCount
        {
            get { return (uint)pDataStore->m_MaxPoints; }
        }
        public unsafe uint LineIndex
        {
            get { return (uint)pDataStore->m_LineIndex; }
        }
        public unsafe int ChannelCount
        {
            get { return pDataStore->m_ChannelCount; }
        }
        public unsafe int Intervall
        {
            get { return pDataStore->m_IntervalMs; }
        }
        public unsafe void ReleaseBuffer()
        {
            // The data block held by m_pData is passed to CDataStore_DeleteData before the store
            // itself is deleted, because the store is the only holder of that pointer.
            CDataStore* store = pDataStore;
            if (store != null)
            {
                Module1.CDataStore_DeleteData(store->m_pData);
                Module1.delete(store);
            }
            
            // Clearing the pointer makes a second ReleaseBuffer call fail the null check instead
            // of freeing the same store twice.
            pDataStore = null;
        }

        public class DataSection
        {
            public uint StartIndex;
            public uint StopIndex;
            public uint StartTime;

            /// <summary>
            /// Copies the three native fields into a new managed object, so the result does not
            /// depend on MySec afterwards.
            /// </summary>
            internal unsafe static DataSection FromNative(TDataSection* MySec)
            {
                DataSection section = new DataSection();
                section.StartIndex = (uint)MySec->StartIndex;
                section.StopIndex = (uint)MySec->StopIndex;
                section.StartTime = (uint)MySec->StartTime;
                return section;
            }

        }
        public class DataLine
        {
            public uint[] Channels;
            public UInt32 TimeStamp;
        }
    }
}
