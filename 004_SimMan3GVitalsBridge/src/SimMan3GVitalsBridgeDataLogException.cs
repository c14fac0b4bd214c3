/*
 * Defines the exception Device throws when asked for the next new log entry while every entry in a
 * non-empty log has already been read.
 */
using System.Runtime.Serialization;

namespace SimMan3GVitalsBridge
{
    [System.Serializable]
    class SimMan3GVitalsBridgeDataLogException : System.Exception
    {
        public SimMan3GVitalsBridgeDataLogException() { }
        public SimMan3GVitalsBridgeDataLogException(string message) : base(message) { }
        public SimMan3GVitalsBridgeDataLogException(string message, System.Exception inner) : base(message, inner) { }
        protected SimMan3GVitalsBridgeDataLogException(
          SerializationInfo info,
          StreamingContext context) { }
    }
}
