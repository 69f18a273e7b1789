using System;
using System.Collections;

namespace Ixlarix.GameManagement.Scopone.RuleEngine
{
    /// <summary>
    /// Combinations generates all vectors containing nCount (0,...,nMaxIndex)
    /// indexes in a special order.
    /// The returned index vector has a size of nCount  and the following property:
    ///
    /// 0 &lt;= aryIndex[0] &lt; aryIndex [1] &lt; ... &lt; aryIndex[nCount-1] &lt;= nMaxIndex
    /// </summary>
    public class Combinations : CombinatorialBase
    {
        /// <summary>create combinations of nKlass-objects of arrayObjects</summary>
        /// <remarks>no doublettes allowed</remarks>
        public Combinations(System.Array arrayObjects, int nKlass)
            : base (arrayObjects, nKlass)
        {
        }

        /// <summary>create combinations of nKlass-objects of listObjects</summary>
        /// <remarks>no doublettes allowed</remarks>
        public Combinations(IList listObjects, int nKlass)
            : base (listObjects, nKlass)
        {
        }

        /// <summary>create combinations of nKlass-objects of enumeratorObjects</summary>
        /// <remarks>no doublettes allowed</remarks>
        public Combinations(IEnumerator enumeratorObjects, int nKlass)
            : base (enumeratorObjects, nKlass)
        {
        }

        /// <summary>get the indeces for the next combination</summary>
        /// <remarks>
        /// This function is the basic heart of this class and generates
        /// all combinations in a special order.
        /// </remarks>
        /// <param name="bReturnDublicate">return a clone of temporary storage only</param>
        /// <returns>the next combination array</returns>
        protected override int[] NextIndeces(bool bReturnDublicate)
        {
            // get initial indices if not run
            if (!m_bInitialized)
                return FirstIndeces(false);

            // find the current rightmost index that can be incremented
            int iStep;
            // m_nKlass serves as the "nothing found" marker, since valid positions are
            // 0..m_nKlass-1.
            int iCurMaxStep = m_nKlass;
            // Position iStep may rise only to m_nMaxIndex-(m_nKlass-1-iStep), leaving room for
            // strictly larger values to its right. For example, with nKlass 3 and nMaxIndex 4, the
            // caps are 2, 3, 4, so {0,1,4} is followed by {0,2,3}.
            for(iStep=m_arrayIndeces.Length-1; iStep>=0; iStep--)
                if(m_arrayIndeces[iStep]<m_nMaxIndex-(m_nKlass-1-iStep)) // rightmost position found
                {
                    iCurMaxStep = iStep;
                    break;
                }

            // no valid index found, all possibilities enumerated, return empty vector
            if(iCurMaxStep==m_nKlass)
                return new int[0];

            // increment the index
            m_arrayIndeces[iCurMaxStep]++;
            // so new index, at every position are recalculated, assigning simply the index to the left plus one
            for(int i=iCurMaxStep+1; i<m_arrayIndeces.Length; i++)
                m_arrayIndeces[i]=m_arrayIndeces[i-1]+1;

            // return either the result or the internal vector
            if(bReturnDublicate)
            {
                // The returned copy is m_arrayIndecesDummy. That buffer is shared, so the next
                // call with bReturnDublicate true overwrites it.
                System.Array.Copy(m_arrayIndeces, m_arrayIndecesDummy, m_nKlass);
                return m_arrayIndecesDummy;
            }
            // return the self-maintained array
            return m_arrayIndeces;
        }
    }
}
