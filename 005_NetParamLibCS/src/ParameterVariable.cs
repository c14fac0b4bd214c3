/*
 * Holds one typed value decoded from a parameter's serialized bytes, first from the VariantData
 * when the object is built and later from each stream passed to DeserializeData, which reads the
 * base fields and then hands the value to the subclass's GetValueFromStream. Setting paramValue
 * stores the new value as pending, serializes the base fields plus that pending value, and either
 * hands the text to the SetParamCall, leaving mValue as it was until the value comes back, or
 * feeds it straight to SetValue. Listeners are told only when a decoded value differs from the
 * previous one. The four subclasses differ only in how the value is written: int and bool as raw
 * stream values, double as text, and string with null written as empty.
 */
using System;
using System.ComponentModel;
using System.IO;

using NetDataLib;
using NetRpcLib;

namespace NetParamLibCS
{
    /// <summary>
    /// A plain value parameter in the shape of ParameterVariableEnum: the value on the stream,
    /// paramValue to read and set it, and listeners told of each change.
    /// </summary>
    public abstract class ParameterVariable<T> : Parameter
    {
        /// <summary>
        /// Raised from DeserializeData only, so a set that goes out through a SetParamCall notifies
        /// no one until the value is received back.
        /// </summary>
        private event PropertyChangedEventHandler ParameterValueChanged;

        /// <summary>
        /// mValue is the last value received; mValueToSend is the value the next SerializeData
        /// writes, which differs from mValue only while a set is pending.
        /// </summary>
        private T mValue;
        private T mValueToSend;

        protected ParameterVariable(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall)
        {
            // No listener can be attached yet, so this first decode never raises the event; the
            // flag only matters for that branch.
            bool unpackEverything = true;//This stream is ready for deserialization immediatly
            this.DeserializeData(new MemoryStream(mVariantData.GetValueBytes()), ref unpackEverything);
        }

        protected abstract bool GetValueFromStream(MemoryStream data, ref T value);

        protected abstract void PushValueOntoStream(MemoryStream stream, T value);

        public override bool DeserializeData(MemoryStream data, ref bool unpackEverything)
        {
            if (!base.DeserializeData(data, ref unpackEverything))
                return false;

            try
            {
                // The subclass decodes into mValue in place, so the old value is kept here for the
                // change check.
                T tmpLastValue = this.mValue;
                if (!GetValueFromStream(data, ref mValue))
                    return false;
                // Resets the pending value to what arrived, so a later set is compared against the
                // confirmed value.
                mValueToSend = mValue;

                if (!Equals(tmpLastValue, mValue) && (this.ParameterValueChanged != null))
                {
                    this.ParameterValueChanged(this, new PropertyChangedEventArgs("Value"));
                    // When the caller asked not to unpack everything, a change stops the read with
                    // false, although mValue already holds the new value.
                    if (!unpackEverything)
                        return false;
                }
                return true;
            }
            catch (Exception exc)
            {
                // A parse error, such as a FormatException from Double.Parse in the double
                // subclass, is reported and turned into false.
                ClientWarningManager.get().reportException(exc);
                return false;
            }
        }

        public override bool SerializeData(MemoryStream stream)
        {
            if (!base.SerializeData(stream))
                return false;

            try
            {
                // Writes the pending value, not mValue, so an unconfirmed set is what goes out.
                PushValueOntoStream(stream, mValueToSend);
                return true;
            }
            catch (Exception exc)
            {
                ClientWarningManager.get().reportException(exc);
                return false;
            }
        }

        public T paramValue
        {
            get { return mValue; }
            set
            {
                lock (this)
                {
                    // Example: mValue is 1, pending is 2, and 1 is set; mValue matches but pending
                    // does not, so 1 is sent again. Only a value that equals both is skipped.
                    if (!Equals(this.mValue, value) || !Equals(this.mValueToSend, value))
                    {
                        this.mValueToSend = value;
                        string stream = this.Serialize();
                        if (stream.Length == 0)
                        {
                            return;
                        }
                        // With a sender, the text goes out and mValue waits; without one, SetValue
                        // applies it at once, as the tests' local parameters show.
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

        public override String ToString()
        {
            // Formats with CultureConverter's number format, so the text does not depend on the
            // thread's culture.
            return Convert.ToString(paramValue, CultureConverter.NumberFormat);
        }

        public void RemoveValueListener(PropertyChangedEventHandler listener)
        {
            this.ParameterValueChanged -= listener;
        }

        public void AddValueListener(PropertyChangedEventHandler listener)
        {
            // Removing first means a handler that is added twice is still called only once per
            // change.
            this.ParameterValueChanged -= listener;
            this.ParameterValueChanged += listener;
        }
    }

    public class ParameterVariableInteger : ParameterVariable<int>
    {
        public ParameterVariableInteger(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall)
        {
        }

        protected override bool GetValueFromStream(MemoryStream data, ref int value)
        {
            return DataSerialization.GetIntFromStream(data, ref value);
        }

        protected override void PushValueOntoStream(MemoryStream stream, int value)
        {
            DataSerialization.PushIntOntoStream(stream, value);
        }
    }

    public class ParameterVariableBool : ParameterVariable<bool>
    {
        public ParameterVariableBool(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall)
        {
        }

        protected override bool GetValueFromStream(MemoryStream data, ref bool value)
        {
            return DataSerialization.GetBoolFromStream(data, ref value);
        }

        protected override void PushValueOntoStream(MemoryStream stream, bool value)
        {
            DataSerialization.PushBoolOntoStream(stream, value);
        }
    }

    /// <summary>
    /// The double travels as text in the network culture.
    /// </summary>
    public class ParameterVariableDouble : ParameterVariable<double>
    {
        public ParameterVariableDouble(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall)
        {
        }

        protected override bool GetValueFromStream(MemoryStream data, ref double value)
        {
            String text = null;
            if (!DataSerialization.GetStringFromStream(data, ref text))
                return false;
            // A malformed text throws here and DeserializeData turns that into false, with mValue
            // left unchanged.
            value = Double.Parse(text, CultureConverter.NumberFormat);
            return true;
        }

        protected override void PushValueOntoStream(MemoryStream stream, double value)
        {
            DataSerialization.PushStringOntoStream(stream, CultureConverter.ToString(value));
        }
    }

    public class ParameterVariableString : ParameterVariable<String>
    {
        public ParameterVariableString(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall)
        {
        }

        protected override bool GetValueFromStream(MemoryStream data, ref String value)
        {
            return DataSerialization.GetStringFromStream(data, ref value);
        }

        protected override void PushValueOntoStream(MemoryStream stream, String value)
        {
            // A null value is written as an empty string, so it reads back as "" rather than null.
            DataSerialization.PushStringOntoStream(stream, value ?? "");
        }
    }
}
