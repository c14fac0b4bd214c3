/*
 * Defines a serializable exception type with the usual empty, message, and message-plus-inner
 * constructors, which pass their arguments on to System.Exception, plus a protected serialization
 * constructor.
 */
using System;
using System.Runtime.Serialization;

namespace SimMan3GVitalsBridge {
    [Serializable()]
    public class SimMan3GVitalsBridgeDeviceException : System.Exception {
        public SimMan3GVitalsBridgeDeviceException() : base() {
        }

        public SimMan3GVitalsBridgeDeviceException(string message) : base(message) {
        }

        public SimMan3GVitalsBridgeDeviceException(string message, System.Exception inner) : base(message, inner) {
        }

        protected SimMan3GVitalsBridgeDeviceException(SerializationInfo info, StreamingContext context) {
        }
    }
}
