/*
 * Exception that the connection classes throw when opening, associating with or disconnecting from
 * a server fails, with a message and an optional inner cause.
 */
using System;
using System.Runtime.Serialization;

namespace SimMan3GVitalsBridge.Common
{
    internal class ConnectionException : Exception
    {
        public ConnectionException() { }
        public ConnectionException(string message) : base(message) { }
        public ConnectionException(string message, Exception inner) : base(message, inner) { }
        protected ConnectionException(SerializationInfo info, StreamingContext context) { }
    }
}
