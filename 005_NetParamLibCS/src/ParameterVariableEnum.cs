/*
 * An integer-valued parameter whose allowed values have names listed in the VariantData's enum
 * entries. DeserializeData reads one int after the base fields, keeps it as both the received and
 * the pending value, and notifies value listeners when it changed. Setting paramValue records a
 * pending value, serializes it, and sends it through the set-call delegate or SetValue. The lookup
 * methods walk mEnumEntriesList as EnumData items to map names to values and back.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;

using NetDataLib;
using NetRpcLib;

namespace NetParamLibCS
{
    public class ParameterVariableEnum : Parameter
    {
        private event PropertyChangedEventHandler ParameterValueChanged;

        /// <summary>
        /// Received value, written only by DeserializeData.
        /// </summary>
        private int mEnum;
        /// <summary>
        /// Pending value: set by the setter, reset to the received value on each read, and written
        /// by SerializeData.
        /// </summary>
        private int mEnumToSend;

        // ############# Constructors #############################
        public ParameterVariableEnum(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall)
        {

            // No listener exists yet at construction, so a change in the initial value notifies no
            // one.
            bool unpackEverything = true;//This stream is ready for deserialization immediatly
            this.DeserializeData(new MemoryStream(mVariantData.GetValueBytes()), ref unpackEverything);

        }


        // ############# Public Methods ############################
        override public bool DeserializeData(MemoryStream data, ref bool unpackEverything)
        {

            // A failed base read stops here only when unpackEverything is false; with true,
            // reading goes on to the int.
            if (!base.DeserializeData(data, ref unpackEverything))
                if (!unpackEverything)
                    return false;

            try
            {
                // The read writes straight into mEnum, so the old value is saved first to detect a
                // change.
                int tmpLastValue = this.mEnum;


                if (!DataSerialization.GetIntFromStream(data, ref mEnum))
                    return false;

                // A fresh read replaces any pending value.
                mEnumToSend = mEnum;

                if ((tmpLastValue != mEnum) && (this.ParameterValueChanged != null))
                {
                    this.ParameterValueChanged(this, new PropertyChangedEventArgs("Value"));
                    if (!unpackEverything)
                        return false;
                }

                return true;

            }
            catch (Exception exc)
            {
                ClientWarningManager.get().reportException(exc);
                return false;
            }

        }//DeserializeData()

        override public bool SerializeData(MemoryStream stream)
        {

            if (!base.SerializeData(stream))
                return false;

            try
            {

                // Writes the pending value after the base fields, matching the read order.
                DataSerialization.PushIntOntoStream(stream, mEnumToSend);

                return true;

            }
            catch (Exception exc)
            {
                ClientWarningManager.get().reportException(exc);
                return false;
            }


        }//SerializeData()


        public int GetVariableType()
        {
            return (int)VariantType.ENUM;
        }

        public int GetIntValue()
        {
            return mEnum;
        }

        public int paramValue
        {
            get { return mEnum; }
            set
            {
                lock (this)
                {
                    // Sends when the value differs from either field; with received 2 and pending
                    // 5, setting 2 still sends because the pending value differs.
                    if (this.mEnum != value || this.mEnumToSend != value)
                    {
                        this.mEnumToSend = value;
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

        /// <summary>
        /// Returns the value of the first entry whose name matches exactly, compared
        /// case-sensitively; -1 when none matches.
        /// </summary>
        public int GetIntValueByName(String aValue)
        {
            IEnumerator den = GetEnumerator().GetEnumerator();
            while (den.MoveNext())
            {
                EnumData ed = (EnumData)den.Current;
                if (ed.mEnumName.Equals(aValue))
                {
                    return ed.mEnumValue;
                }
            }
            return -1;
        }

        public override String ToString()
        {
            // Throws IndexOutOfRangeException when the current value has no named entry.
            return GetNameByIntValue(paramValue);
        }

        //must be called when a change in parameter occurs, to get right string name
        //used by GUI only
        public String GetNameByIntValue(int i)
        {
            // Returns the name of the first entry with this value, in list order.
            IEnumerator den = GetEnumerator().GetEnumerator();
            while (den.MoveNext())
            {
                EnumData ed = (EnumData)den.Current;
                if (ed.mEnumValue.Equals(i))
                {
                    return ed.mEnumName;
                }
            }
            throw new IndexOutOfRangeException("The value " + i + " is not a legal index");
        }


        public int GetEnumCount()
        {
            return mVariantData.mEnumEntriesList.Length;
        }

        //for GUI only
        public ICollection GetEnumerator()
        {
            // Returns the entry array itself, not a copy.
            return mVariantData.mEnumEntriesList;
        }
        //for JDP only
        public ICollection<int> GetEnumValues()
        {
            // Copies the values in list order; GetEnumNames below builds the names in the same
            // order, so equal indexes match.
            ICollection<int> l = new List<int>();
            IEnumerator en = GetEnumerator().GetEnumerator();
            while (en.MoveNext())
            {
                EnumData a = (EnumData)en.Current;
                l.Add(a.mEnumValue);
            }
            return l;
        }
        //for JDP only
        public ICollection<String> GetEnumNames()
        {
            ICollection<String> l = new List<String>();
            IEnumerator en = GetEnumerator().GetEnumerator();
            while (en.MoveNext())
            {
                EnumData a = (EnumData)en.Current;
                l.Add(a.mEnumName);
            }
            return l;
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


    }//class ParameterVariableEnum
}
