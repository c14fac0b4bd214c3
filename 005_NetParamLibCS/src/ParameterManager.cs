using System;
using System.Collections.Generic;

namespace NetParamLibCS
{
    /// <summary>
    /// The parameters made so far, one for each name and kind.
    /// </summary>
    public sealed class ParameterManager
    {
        private static ParameterManager sThis = new ParameterManager();
        private readonly Dictionary<Tuple<String, int>, Parameter> parameters = new Dictionary<Tuple<String, int>, Parameter>();

        private ParameterManager()
        {
        }

        public static ParameterManager sGet()
        {
            return sThis;
        }

        /// <summary>
        /// The parameter with this name and kind, or null when there is none.
        /// </summary>
        public Parameter GetParameter(String aParameterName, ParameterType aParameterType)
        {
            lock (parameters)
            {
                Parameter found;
                parameters.TryGetValue(Tuple.Create(aParameterName, (int)aParameterType), out found);
                return found;
            }
        }

        public void AddParameter(Parameter aParameter)
        {
            lock (parameters)
            {
                parameters[Tuple.Create(aParameter.Name, aParameter.mVariantData.mParameterType)] = aParameter;
            }
        }
    }

    /// <summary>
    /// Translates texts shown to the user; CultureConverter uses the one its caller sets.
    /// </summary>
    public abstract class Translator
    {
        public abstract string translate(string key);

        public abstract string translate(string key, string defaultValue);
    }

    /// <summary>
    /// Reports the errors the parameters meet on their standard error.
    /// </summary>
    public sealed class ClientWarningManager
    {
        private static ClientWarningManager sThis = new ClientWarningManager();

        public static ClientWarningManager get()
        {
            return sThis;
        }

        public void reportException(Exception exc)
        {
            Console.Error.WriteLine("Warning: " + exc.Message);
        }

        public void reportException(Exception exc, string message)
        {
            Console.Error.WriteLine("Warning: " + message + ": " + exc.Message);
        }
    }
}
