/*
 * Holds a list of values of type T, each paired with an item number, parsed from a tagged string
 * such as "TimeListInt(...)". Construction finds by reflection a way to parse T and picks the tag
 * for T; DeserializeData needs both, so they are set before the initial value is read. After the
 * tag, each received string holds a behavior field and then pairs of item number and value, all
 * separated by '|'. An 'r' in the behavior field clears the list before the pairs are appended,
 * and value listeners are notified whenever any field follows the behavior field.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;

using NetDataLib;
using NetRpcLib;

namespace NetParamLibCS
{
    public class ParameterDocTimeList<T> : ParameterDoc
    {
        private event PropertyChangedEventHandler ParameterValueChanged;

        /// <summary>
        /// Entries are kept in arrival order; the trimming step in DeserializeData looks only at
        /// the front entry as the oldest.
        /// </summary>
        private List<KeyValuePair<int,T>> localValue = new List<KeyValuePair<int,T>>(); //This is highly typed data recieved from the model
		/// <summary>
		/// For example "TimeListInt(_)": the text before "(_)" is the required prefix, and the
		/// position of "(" tells how many leading characters to strip.
		/// </summary>
		private string tagForCurrentType;

        /// <summary>
        /// Only one path is used: meth when T has a matching Parse, otherwise ctor, which takes a
        /// char array.
        /// </summary>
        private ConstructorInfo ctor = null;
        private MethodInfo meth = null;

        // ############# Constructors #############################

        public ParameterDocTimeList(VariantData aVariantData, SetParamCall aSetParamCall)
			: base(aVariantData, aSetParamCall)
		{
            this.SetupReflectionType();
			this.ResolveTag();
			bool unpackEverything = true;//This stream is ready for deserialization immediatly
			this.DeserializeData(new MemoryStream(mVariantData.GetValueBytes()), ref unpackEverything);
        }//constructor


        
        /// <summary>
        /// The search tries Parse(String, NumberFormatInfo) first, then Parse(String), then a
        /// char[] constructor. String has no Parse, so for string T the constructor is found. A T
        /// with none of these throws NotSupportedException at construction.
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
            
            String valueStr = default(String);


			// 1.1 Get the String value
			if (!DataSerialization.GetStringFromStream(data, ref valueStr))
				return false;
			// Strings arrive as UTF-8 bytes carried through the default encoding, as in ParameterDocValue
			if (typeof(T) == typeof(String))
				valueStr = Encoding.UTF8.GetString(DataSerialization.DefaultEncoding.GetBytes(valueStr));

			// 1.2 Unstream the data into a highly typed object
			try
			{
                StringBuilder sb = new StringBuilder(valueStr);
                // For example, the tag "TimeListInt(_)" gives the prefix "TimeListInt", which
                // "TimeListInt(r|5|7)" passes.
                if (!sb.ToString().StartsWith(this.Tag.Replace("(_)", "")))
                {
                    throw new FormatException(String.Format("Incorrect format: tag should be '{0}'", Tag));
                }

                //remove opener and closer parentheses
                StringBuilder se = sb.Remove(0, this.Tag.IndexOf("(") + 1);
                // Stripping through "(" (12 characters here) and the last character leaves
                // "r|5|7", which splits into ["r","5","7"].
                string[] values = se.Remove(se.Length - 1, 1).ToString().Split('|');


                if (values.Length < 1)
                {
                    throw new FormatException("Serialized value missing behavior specifier");
                }

                // Any 'r' in the behavior field clears the list first, so the pairs that follow
                // replace it instead of extending it.
                if (values[0].Contains("r"))
                {
                    localValue.Clear();
                }

                // Remove entries older than two minutes
                bool doRemoveEntry = false;
                // With at least one pair, the second-to-last field is the newest item number. If
                // the front entry's number is more than 120000 below it (e.g. front 50000, newest
                // 200000), one front entry is removed per appended pair.
                if (values.Length >= 3)
                {
                    Int32 latestEntry = Int32.Parse(values[values.Length - 2], CultureConverter.NumberFormat);
                    IEnumerator<KeyValuePair<int, T>> en = localValue.GetEnumerator();
                    if (en.MoveNext())
                    {
                        if (en.Current.Key < latestEntry - 120*1000)
                        {
                            doRemoveEntry = true;
                        }
                    }
                }

                // Odd indexes hold item numbers and the next field holds the value text;
                // ["r","5","7"] appends (5, 7).
                for (int i = 1; i < values.Length; i += 2)
                {
                    // Item numbers are parsed with the network culture's number format, which
                    // CultureConverter sets to en-US by default.
                    Int32 itemnumber = Int32.Parse(values[i], CultureConverter.NumberFormat);
                    T newValue = default(T);
                    this.UnStream(values[i + 1], ref newValue);

                    localValue.Add(new KeyValuePair<int, T>(itemnumber, newValue));

                    if (doRemoveEntry)
                    {
                        localValue.RemoveAt(0);
                    }
                }

                // 1.3 Notify change listeners
                if ((values.Length > 1) && (this.ParameterValueChanged != null))
                {
                    this.ParameterValueChanged(this, new PropertyChangedEventArgs("Value"));
                    if (!unpackEverything)
                        return false;
                }

			}
			catch (Exception exc)
			{
                // A wrong tag and parse errors land here with the parameter name and raw text.
                // Entries cleared or appended before the error stay as they are.
                ClientWarningManager.get().reportException(exc, String.Format("ParameterDocTimeList.DeserializeData. Parameter name='{0}', Value='{1}'", this.Name, valueStr));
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
				throw new Exception("The method or operation is not implemented.");
			}
			catch (Exception exc)
			{
                ClientWarningManager.get().reportException(exc);
				return false;
			}


		}//SerializeData()

        /// <summary>
        /// Parse is static, so the target passed to Invoke is ignored. The char[] path turns "\)"
        /// back into ")" and "\\" into "\", reversing the escaping that
        /// ParameterDocValue.SerializeData applies.
        /// </summary>
        private void UnStream(String newValue, ref T t) 
        {
            if (meth != null)
            {
                if (meth.GetParameters().Length > 1)
                {
                    t = (T)meth.Invoke(t, new Object[] { newValue, CultureConverter.NumberFormat });
                }
                else
                {
                    t = (T)meth.Invoke(t, new Object[] { newValue });
                }
            }
            else
            {
                String metaChars = newValue.Replace("\\)", ")").Replace("\\\\", @"\");
                t = (T)ctor.Invoke(new object[] { metaChars.ToCharArray() });
            }
        }

		/// <summary>
		/// Picks the tag from T's full type name; types other than double, int, string and bool
		/// throw NotSupportedException at construction.
		/// </summary>
		private void ResolveTag()
		{
			String s = typeof(T).FullName;
			if (s.Equals("System.Double"))
			{
                tagForCurrentType = "TimeListDouble(_)";
				return;
			}
			else if (s.Equals("System.Int32"))
			{
                tagForCurrentType = "TimeListInt(_)";
				return;
			}
			else if (s.Equals("System.String"))
			{
                tagForCurrentType = "TimeListGString(_)";
				return;
			}
			else if (s.Equals("System.Boolean"))
			{
                tagForCurrentType = "TimeListBool(_)";
				return;
			}

			throw new NotSupportedException("The type is not supported");
		}

		public List<KeyValuePair<int, T>> paramValue
		{
			// Returns the live list, not a copy.
			get { return localValue; }
			set
			{
				throw new Exception("The method or operation is not implemented.");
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

   



    }//class ParameterDocTimeList
}
