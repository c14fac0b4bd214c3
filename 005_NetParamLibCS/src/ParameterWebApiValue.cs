/*
 * A typed parameter whose value travels as plain UTF-8 text converted by WebAPIClient instead of
 * in a tagged stream. The constructor applies the VariantData text through SetValue.
 * DeserializeData reads the remaining stream bytes, converts them the same way and notifies value
 * listeners on every successful read, changed or not. Setting paramValue records a pending value,
 * writes it as text, and sends it through the set-call delegate or SetValue. No base serialization
 * runs around its own data.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;

using NetDataLib;
using NetRpcLib;
using UnifiedWebClientLib;

namespace NetParamLibCS
{
    public class ParameterWebAPIValue<T> : Parameter where T : System.IComparable<T>
    {
        private event PropertyChangedEventHandler ParameterValueChanged;

        /// <summary>
        /// Pending value written by SerializeData; set only by the paramValue setter.
        /// </summary>
        private T valueToSend;
        /// <summary>
        /// Received value, set by DeserializeData and SetValue.
        /// </summary>
        private T localValue;

        public ParameterWebAPIValue(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall)
        {
            
            // No listener exists yet, so nothing is notified; a conversion error here propagates
            // out of the constructor.
            SetValue(aVariantData.mValue);

        }

        public T paramValue
        {
            get { return localValue; }
            set
            {
                lock (this)
                {
                    // Sends when the received value is null (for example, string before any value
                    // arrived) or differs from either the new value or the pending value.
                    if (localValue == null || !localValue.Equals(value) || !localValue.Equals(valueToSend))
                    {
                        valueToSend = value;
                        string stream = this.Serialize();
                        if (stream.Length == 0)
                        {
                            return;
                        }
                        if (this.mSetParamCall != null && this.mSetParamCall.GetInvocationList().Length > 0)
                        {
                            this.mSetParamCall(this.mVariantData.mHostName, this.mVariantData.mParameterName, this.mVariantData.mParameterType, stream);
                        }
                        else
                        {
                            // Without a delegate, the text goes to SetValue, which converts it
                            // into the received value and notifies listeners at once.
                            SetValue(stream);
                        }
                    }
                }
            }
        }


        // Deserialize a value from a Stream
        // Returns a bool indicating true if the data was valid and someone should take actions
        // Data might be valid and no actions should be taken when the client simply needs the updated value
        // Input parameters; data contains the new value, unpackEverything is true if data is a complete set
        public override bool DeserializeData(MemoryStream data, ref bool unpackEverything)
        {
            try
            {
                // Copies from the input's current position to its end. GetBuffer can be longer
                // than the data, so decoding is limited to ms.Length.
                MemoryStream ms = new MemoryStream();
                CopyStream(data, ms);

                this.localValue = WebAPIClient.ValueFromString<T>(Encoding.UTF8.GetString(ms.GetBuffer(), 0, (int)ms.Length));
             
                if (this.ParameterValueChanged != null)
                {
                    // Every successful read notifies listeners, and unpackEverything is not
                    // consulted.
                    this.ParameterValueChanged(this, new PropertyChangedEventArgs("Value"));
                }
                return true;
            }
            catch (Exception ex)
            {
                ClientWarningManager.get().reportException(ex);
                return false;
            }
        }

        public override int SetValue(String aValue)
        {
            // Conversion errors propagate from here, unlike in DeserializeData; the result is 1
            // whenever conversion succeeds.
            this.localValue = WebAPIClient.ValueFromString<T>(aValue);
            if (this.ParameterValueChanged != null)
            {
                this.ParameterValueChanged(this, new PropertyChangedEventArgs("Value"));
            }
            return 1;
        }

        private static void CopyStream(System.IO.Stream input, System.IO.Stream output)
        {
            byte[] buffer = new byte[32768];
            int read;
            // Reads in 32 KiB chunks until Read returns 0 at the end of the input.
            while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                output.Write(buffer, 0, read);
        }

        // Serialize the value to a Stream
        // Returns true if valid, false if not
        public override bool SerializeData(MemoryStream stream)
        {
            try
            {
                // The text is written at the stream's current position, and the stream is not
                // rewound afterwards.
                byte[] arr = Encoding.UTF8.GetBytes(WebAPIClient.ValueToString<T>(valueToSend));
                stream.Write(arr, 0, arr.Length);
                return true;
            }
            catch (Exception ex)
            {
                ClientWarningManager.get().reportException(ex);
                return false;
            }
        }


        public void RemoveValueListener(PropertyChangedEventHandler listener)
        {
            this.ParameterValueChanged -= listener;
        }

        public void AddValueListener(PropertyChangedEventHandler listener)
        {
            this.ParameterValueChanged -= listener;
            // Removing first keeps a handler from being registered twice.
            this.ParameterValueChanged += listener;
        }
    }
}
