/*
 * Holds a single typed value (double, int, string or bool) exchanged as a tagged string such as
 * "Int(42)". Construction resolves by reflection how to parse T and which tag to use, then reads
 * the initial value. DeserializeData reads the string after the base fields, strips the tag and
 * parses the text. If the result compares unequal to the stored value, it stores the result as
 * both the received and pending value and notifies value listeners. Setting paramValue stores the
 * pending value, which SerializeData formats through CultureConverter, wraps in the tag and
 * writes; the text is then sent through the set-call delegate or applied locally via SetValue.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;

using NetDataLib;
using NetRpcLib;

namespace NetParamLibCS
{
    /// <summary>
    /// The IComparable&lt;T&gt; constraint is what lets DeserializeData detect a change with
    /// CompareTo.
    /// </summary>
    public class ParameterDocValue<T> : ParameterDoc where T : System.IComparable<T>
    {
        private event PropertyChangedEventHandler ParameterValueChanged;

        /// <summary>
        /// Set by the setter and overwritten on each changed read; SerializeData writes this field,
        /// not localValue.
        /// </summary>
        private T valueToSend; //Local only storage of the value we are about to send
        private T localValue; //This is highly typed data recieved from the model
        private String tagForCurrentType;

        private ConstructorInfo ctor = null;
        private MethodInfo meth = null;

        // ############# Constructors #############################

        public ParameterDocValue(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall)
        {
            // Both the reflection lookup and the tag must be set before DeserializeData runs.
            this.SetupReflectionType();
            this.ResolveTag();
            bool unpackEverything = true;//This stream is ready for deserialization immediatly
            this.DeserializeData(new MemoryStream(mVariantData.GetValueBytes()), ref unpackEverything);
        }//constructor

        /// <summary>
        /// For string T no Parse exists, so the char[] constructor is used; a null meth also
        /// switches on escaping in SerializeData.
        /// </summary>
        private void SetupReflectionType()
        {
            Type t = typeof(T);

            meth = t.GetMethod("Parse", new Type[] { typeof(String), typeof(NumberFormatInfo) });
            if (meth == null)
            {
                meth = t.GetMethod("Parse", new Type[] { typeof(String) });
                if (meth == null)
                {
                    ctor = t.GetConstructor(new Type[] { typeof(char[]) });
                    if (ctor == null)
                    {
                        throw new NotSupportedException("Type not supported");
                    }
                }
            }
        }

        // ############# Public Methods ############################
        public override bool DeserializeData(MemoryStream data, ref bool unpackEverything)
        {

            if (!base.DeserializeData(data, ref unpackEverything))
                return false;


            // 1.1 Get the String value
            String valueStr = default(String);
            // A failed read returns false and leaves the stored value untouched.
            if (!DataSerialization.GetStringFromStream(data, ref valueStr))
                return false;


            // Convert from utf-8 for "GString" types only
            if (typeof(T) == typeof(String))
            {
                valueStr = Encoding.UTF8.GetString(DataSerialization.DefaultEncoding.GetBytes(valueStr));
            }

            // 1.2 Unstream the data into a highly typed object
            T tmp = default(T);
            try
            {
                // On a parse failure the name, raw text and type are reported and the stored value
                // stays as it was.
                this.UnStream(valueStr, ref tmp);
            }
            catch (Exception exc)
            {
                ClientWarningManager.get().reportException(exc, String.Format("ParameterDocValue.DeserializeData failed Parameter='{0}' Value='{1}' Type='{2}'", this.Name, valueStr, typeof(T).ToString()));
                return false;
            }

            // 1.3 Check for change and after process the change
            if (tmp.CompareTo(localValue) != 0)
            {
                localValue = tmp;
                valueToSend = localValue;

                //Notify change listeners
                if (this.ParameterValueChanged != null)
                {
                    this.ParameterValueChanged(this, new PropertyChangedEventArgs("Value"));
                    // With unpackEverything false, a notified change ends with false.
                    if (!unpackEverything)
                        return false;
                }
            }

            return true;

        }//DeserializeData()


        public override bool SerializeData(MemoryStream stream)
        {

            if (!base.SerializeData(stream))
                return false;

            try
            {
                // T is not statically a double, so the object overload is used, and it formats
                // doubles with the network culture; under en-US, 1.5 gives "1.5".
                String data = CultureConverter.ToString(valueToSend);

                if (typeof(T) == typeof(String))
                {
                    // This reverses the read conversion: the UTF-8 bytes are carried as a string
                    // in the default encoding.
                    data = DataSerialization.DefaultEncoding.GetString(System.Text.Encoding.UTF8.GetBytes(data));
                }


                if (meth == null)
                {
                    // Escaping applies only to the char[] path: "\" becomes "\\" and ")" becomes
                    // "\)", so "a)b" is written as "a\)b" and can't close the tag early.
                    data = data.Replace(@"\", @"\\").Replace(")", "\\)");
                }

                // The "_" in the tag is replaced by the text, so "Int(_)" with 42 gives "Int(42)".
                DataSerialization.PushStringOntoStream(stream, this.Tag.Replace("_", data));
                stream.Position = 0; //Ready for output
                return true;

            }
            catch (Exception exc)
            {
                ClientWarningManager.get().reportException(exc);
                return false;
            }

        }//SerializeData()

        private void UnStream(String newValue, ref T t)
        {
            StringBuilder sb = new StringBuilder(newValue);
            // For example, "GString(_)" gives the prefix "GString" that the received text must
            // start with.
            if (!sb.ToString().StartsWith(this.Tag.Replace("(_)", "")))
            {
                throw new FormatException(String.Format("ParameterDocValue<{2}>.UnStream. Incorrect format of serialized value. Parameter name='{0}', Value='{1}'", Name, newValue, typeof(T).ToString()));
            }
            //remove opener and closer parentheses
            sb = sb.Remove(0, this.Tag.IndexOf("(") + 1);
            // After the leading tag and "(" are removed, this drops the closing ")"; "Double(1.5)"
            // leaves "1.5".
            sb = sb.Remove(sb.Length - 1, 1);
            if (meth != null)
            {
                if (meth.GetParameters().Length > 1)
                {
                    // Parse is static, so the target is ignored; numbers are read with the network
                    // culture's format.
                    t = (T)meth.Invoke(t, new Object[] { sb.ToString(), CultureConverter.NumberFormat });
                }
                else
                {
                    t = (T)meth.Invoke(t, new Object[] { sb.ToString() });
                }
            }
            else
            {
                // Unescapes "\)" to ")" and "\\" to "\", so "a\)b" becomes "a)b".
                String metaChars = sb.ToString().Replace("\\)", ")").Replace("\\\\", @"\");
                
                t = (T)ctor.Invoke(new object[] { metaChars.ToCharArray() });
            }
        }

        /// <summary>
        /// Picks the tag from T's full type name; other types throw NotSupportedException at
        /// construction.
        /// </summary>
        private void ResolveTag()
        {
            String s = typeof(T).FullName;
            if (s.Equals("System.Double"))
            {
                tagForCurrentType = "Double(_)";
                return;
            }
            else if (s.Equals("System.Int32"))
            {
                tagForCurrentType = "Int(_)";
                return;
            }
            else if (s.Equals("System.String"))
            {
                tagForCurrentType = "GString(_)";
                return;
            }
            else if (s.Equals("System.Boolean"))
            {
                tagForCurrentType = "Bool(_)";
                return;
            }
            throw new NotSupportedException("The type is not supported");
        }

        public T paramValue
        {
            get { return localValue; }
            set
            {
                // Locking the instance keeps the pending-value update and its serialization
                // together across threads.
                lock (this)
                {
                    // A set does nothing while localValue is null. Otherwise it sends when the
                    // value differs from either the received or the pending value.
                    if (localValue != null && (!localValue.Equals(value) || !localValue.Equals(valueToSend)))
                    {
                        valueToSend = value;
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

        public override String ToString()
        {
            return paramValue.ToString();
        }

        public String Tag
        {
            get { return tagForCurrentType; }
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

    }//class ParameterDocValue
}
