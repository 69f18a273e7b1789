using System;
using System.Collections;

namespace Ixlarix.GameManagement.Scopone.RuleEngine
{
    /// <summary>
    /// Enumerates groups of nKlass objects taken from a list: the derived class gives the order
    /// of the index vectors (NextIndeces), this class turns each vector into the array of its
    /// objects (Current).
    /// </summary>
    public abstract class CombinatorialBase : IEnumerator
    {
        protected object[] m_arrayObjects;
        protected int m_nKlass;
        protected int m_nMaxIndex;
        protected int[] m_arrayIndeces;
        protected int[] m_arrayIndecesDummy;
        protected bool m_bInitialized;

        private int[] m_arrayCurrent;
        private bool m_bFinished;

        protected CombinatorialBase(System.Array arrayObjects, int nKlass)
            : this ((IList)arrayObjects, nKlass)
        {
        }

        protected CombinatorialBase(IList listObjects, int nKlass)
        {
            m_arrayObjects = new object[listObjects.Count];
            listObjects.CopyTo(m_arrayObjects, 0);
            Init(nKlass);
        }

        protected CombinatorialBase(IEnumerator enumeratorObjects, int nKlass)
        {
            ArrayList listObjects = new ArrayList();
            while (enumeratorObjects.MoveNext())
                listObjects.Add(enumeratorObjects.Current);
            m_arrayObjects = listObjects.ToArray();
            Init(nKlass);
        }

        private void Init(int nKlass)
        {
            m_nKlass = nKlass;
            m_nMaxIndex = m_arrayObjects.Length - 1;
            m_arrayIndeces = new int[nKlass];
            m_arrayIndecesDummy = new int[nKlass];
            Reset();
        }

        /// <summary>get the indeces of the first combination, 0 to nKlass-1</summary>
        /// <returns>an empty array when there are fewer objects than nKlass</returns>
        protected int[] FirstIndeces(bool bReturnDublicate)
        {
            m_bInitialized = true;
            if (m_nKlass <= 0 || m_nKlass > m_nMaxIndex + 1)
                return new int[0];

            for (int i = 0; i < m_nKlass; i++)
                m_arrayIndeces[i] = i;

            if (bReturnDublicate)
            {
                System.Array.Copy(m_arrayIndeces, m_arrayIndecesDummy, m_nKlass);
                return m_arrayIndecesDummy;
            }
            return m_arrayIndeces;
        }

        /// <summary>get the indeces for the next combination</summary>
        /// <returns>an empty array when all combinations were returned</returns>
        protected abstract int[] NextIndeces(bool bReturnDublicate);

        public bool MoveNext()
        {
            if (m_bFinished)
                return false;

            int[] aryIndeces = NextIndeces(false);
            if (aryIndeces.Length == 0)
            {
                m_bFinished = true;
                m_arrayCurrent = null;
                return false;
            }
            m_arrayCurrent = aryIndeces;
            return true;
        }

        /// <summary>the objects of the current combination, as an object array</summary>
        public object Current
        {
            get
            {
                if (m_arrayCurrent == null)
                    throw new InvalidOperationException();

                object[] arrayResult = new object[m_nKlass];
                for (int i = 0; i < m_nKlass; i++)
                    arrayResult[i] = m_arrayObjects[m_arrayCurrent[i]];
                return arrayResult;
            }
        }

        public void Reset()
        {
            m_bInitialized = false;
            m_bFinished = false;
            m_arrayCurrent = null;
        }
    }
}
