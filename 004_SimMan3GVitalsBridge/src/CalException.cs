/*
 * Defines the exception type that calibration code throws and rethrows, for example when a curve
 * is fitted without any calibration data.
 */
using System.Runtime.Serialization;

namespace SimMan3GVitalsBridge
{
    [System.Serializable]
    class CalException : System.Exception
    {
        public CalException() { }
        public CalException(string message) : base(message) { }
        public CalException(string message, System.Exception inner) : base(message, inner) { }
        protected CalException(
          SerializationInfo info,
          StreamingContext context) { }
    }

}
