/*
 * An event parameter that also carries a bool value, written after the event flag. Its constructor
 * passes false to the base, so the whole stream (base fields, flag, then the bool) is read once,
 * here. Deserializing sets the received and pending values together and notifies value listeners
 * only when the received value changed. Setting paramValue records the pending value, serializes
 * it, and sends it through the set-call delegate or applies it locally; in this class only
 * DeserializeData writes the received value.
 */
using System;
using System.ComponentModel;
using NetRpcLib;
using System.IO;
using NetDataLib;

namespace NetParamLibCS
{
    public class ParameterDocEventBool : ParameterDocEvent
    {
        /// <summary>
        /// Separate from the inherited event notification; raised only when the received bool
        /// changes.
        /// </summary>
        private event PropertyChangedEventHandler ParameterValueChanged;

        private bool boolValue;
        /// <summary>
        /// Equal to boolValue after each read; the setter changes only this field, so the two
        /// differ until a later read overwrites it.
        /// </summary>
        private bool boolValueToSend; //Local only storage of the value we are about to send

        // ############# Constructors #############################

        public ParameterDocEventBool(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall, false)
        {

            // The base constructor skipped deserialization, so this single pass covers the base
            // fields, the event flag and this bool.
            bool unpackEverything = true;//This stream is ready for deserialization immediatly
            this.DeserializeData(new MemoryStream(mVariantData.GetValueBytes()), ref unpackEverything);
        }


        // ############# Public Methods ############################
        public override bool DeserializeData(MemoryStream data, ref bool unpackEverything)
        {

            // If the base stopped early (a failed read, or an event raised with unpackEverything
            // false), the bool is not read.
            if (!base.DeserializeData(data, ref unpackEverything))
                return false;

            try
            {
                // The read writes straight into boolValue, so the previous value is saved first to
                // detect a change.
                bool tmpLastValue = this.boolValue;

                // 1.3 Get the Boolean value
                if (!DataSerialization.GetBoolFromStream(data, ref boolValue))
                    return false;
                // A fresh read replaces any pending value.
                boolValueToSend = boolValue;

                // 1.4.1 Notify value change listener
                if ((tmpLastValue != boolValue) && (this.ParameterValueChanged != null))
                {
                    this.ParameterValueChanged(this, new PropertyChangedEventArgs("Value"));
                    if (!unpackEverything)
                        return false;
                }
            }
            catch (Exception exc)
            {
                ClientWarningManager.get().reportException(exc);
                return false;
            }

            return true;

        }//DeserializeData()

        public override bool SerializeData(MemoryStream stream)
        {

            if (!base.SerializeData(stream))
                return false;

            try
            {
                // Pushes the pending value, not the received one, after the base fields and the
                // event flag.
                DataSerialization.PushBoolOntoStream(stream, boolValueToSend);
                return true;
            }
            catch (Exception exc)
            {
                ClientWarningManager.get().reportException(exc);
                return false;
            }


        }//SerializeData()

        public bool paramValue
        {
            get { return boolValue; }
            set
            {
                // Locking the instance keeps concurrent setters from interleaving the
                // pending-value update with its serialization.
                lock (this)
                {
                    // Sends when the value differs from either field; for example, received true
                    // and pending false from an earlier set, setting true still sends because the
                    // pending value differs.
                    if (this.boolValue != value || this.boolValueToSend != value)
                    {
                        this.boolValueToSend = value;
                        string stream = this.Serialize();
                        if (stream.Length == 0)
                        {
                            // The pending value has already been updated even though nothing is
                            // sent.
                            return;
                        }
                        if (this.mSetParamCall != null && this.mSetParamCall.GetInvocationList().Length > 0)
                        {
                            this.mSetParamCall(this.mVariantData.mHostName, this.mVariantData.mParameterName, this.mVariantData.mParameterType, stream);
                        }
                        else
                        {
                            SetValue(stream);
                        }
                    }
                }
            }
        }


        public override string ToString()
        {
            return paramValue.ToString();
        }

        public void RemoveValueListener(PropertyChangedEventHandler listener)
        {
            this.ParameterValueChanged -= listener;
        }

        public void AddValueListener(PropertyChangedEventHandler listener)
        {
            // Removing first keeps a handler from being registered twice.
            this.ParameterValueChanged -= listener;
            this.ParameterValueChanged += listener;
        }



    }//class ParameterDocEventBool
}
