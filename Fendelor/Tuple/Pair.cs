using System;

namespace Fendelor.Tuple 
{
    /// <summary>
    /// Represents a generic pair of objects.
    /// </summary>
    /// <typeparam name="T0"></typeparam>
    /// <typeparam name="T1"></typeparam>
    public class Pair<T0, T1>
    {
        //private class fields
        private T0 _first;
        /// <summary>
        /// Both fields keep their type default until set, so a pair made with no arguments may hold
        /// nulls.
        /// </summary>
        private T1 _second;

        #region CONSTRUCTOR METHODS
        /// <summary>
        /// Creates a pair with default parameters.
        /// </summary>
        public Pair() {}
        
        /// <summary>
        /// Creates a pair based on parameters provided
        /// </summary>
        /// <param name="a0"></param>
        /// <param name="a1"></param>
        public Pair(T0 a0, T1 a1)
        {
            // Values are stored as given, with no copy and no null check.
            _first = a0;
            _second = a1;
        }
        #endregion

        #region PROPERTIES
        /// <summary>
        /// Returns or sets the first object in the pair.
        /// </summary>
        public T0 First
        {
            get { return _first; }
            set { _first = value; }
        }

        /// <summary>
        /// Returns or sets the second object in the pair.
        /// </summary>
        public T1 Second
        {
            get { return _second; }
            set { _second = value; }
        }
        #endregion
    }
}
