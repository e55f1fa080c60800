using System;

namespace Fendelor.Tuple 
{
    /// <summary>
    /// Represents a generic triple of objects.
    /// </summary>
    public class Troika<T0, T1, T2>
    {
        private T0 _first;
        private T1 _second;
        private T2 _third;

        /// <summary>
        /// Creates a troika with default parameters.
        /// </summary>
        public Troika() {}

        /// <summary>
        /// Creates a troika based on parameters provided
        /// </summary>
        public Troika(T0 a0, T1 a1, T2 a2)
        {
            _first = a0;
            _second = a1;
            _third = a2;
        }

        public T0 First
        {
            get { return _first; }
            set { _first = value; }
        }

        public T1 Second
        {
            get { return _second; }
            set { _second = value; }
        }

        public T2 Third
        {
            get { return _third; }
            set { _third = value; }
        }
    }
}
