using System;
using System.Runtime.CompilerServices;

namespace CyriVan
{
    /// <summary>
    /// List access, coefficients, the standard set and release of the kV parameters.
    /// </summary>
    public partial class KVParameterList
    {
        public unsafe int Count
        {
            get { return pNative->Count; }
        }

        /// <summary>
        /// Borrows the set at ListIndex from the list.
        /// </summary>
        public unsafe KVParameters GetByListIndex(int ListIndex)
        {
            if (ListIndex < 0 || ListIndex >= pNative->Count)
                throw new Exception("parameter error");
            return new KVParameters(&pNative->Items[ListIndex]);
        }

        /// <summary>
        /// Borrows the set with that ID; throws when there is none.
        /// </summary>
        public unsafe KVParameters GetByID(int ID)
        {
            for (int i = 0; i < pNative->Count; i++)
            {
                if (pNative->Items[i].ID == ID)
                    return new KVParameters(&pNative->Items[i]);
            }
            throw new Exception("kV parameter set " + ID + " not found");
        }

        private unsafe void ReleaseNative()
        {
            if (OwnCreate && pNative != null)
                CKVParameterList.Destroy(pNative);
            pNative = null;
        }
    }

    public partial class KVParameters
    {
        /// <summary>
        /// A new set owned by the caller: a copy of the standard set of the configuration.
        /// </summary>
        public static unsafe KVParameters CreateStandardSet()
        {
            KVParameters set = new KVParameters(CKVParameters.CreateStandardSet());
            set.OwnCreate = true;
            return set;
        }

        /// <summary>
        /// One coefficient matrix as a new 8 x 8 array. A smaller array may be set; the cells it
        /// does not cover become 0, larger ones throw.
        /// </summary>
        [IndexerName("Coefficient")]
        public unsafe double[,] this[CoeffTypes CoeffType]
        {
            get
            {
                CheckCoeffType(CoeffType);
                double[,] matrix = new double[8, 8];
                for (int row = 0; row < 8; row++)
                    for (int col = 0; col < 8; col++)
                        matrix[row, col] = pNative->Coefficient[(int)CoeffType * 64 + row * 8 + col];
                return matrix;
            }
            set
            {
                CheckCoeffType(CoeffType);
                if (value == null || value.GetLength(0) > 8 || value.GetLength(1) > 8)
                    throw new Exception("parameter error");
                for (int row = 0; row < 8; row++)
                    for (int col = 0; col < 8; col++)
                        pNative->Coefficient[(int)CoeffType * 64 + row * 8 + col] =
                            row < value.GetLength(0) && col < value.GetLength(1) ? value[row, col] : 0;
            }
        }

        private static void CheckCoeffType(CoeffTypes CoeffType)
        {
            if (CoeffType < CoeffTypes.a1 || CoeffType > CoeffTypes.dd)
                throw new Exception("parameter error");
        }

        private unsafe void ReleaseNative()
        {
            if (OwnCreate && pNative != null)
                CKVParameters.Destroy(pNative);
            pNative = null;
        }
    }
}
