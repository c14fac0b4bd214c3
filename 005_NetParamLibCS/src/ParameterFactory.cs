/*
 * Builds Parameter objects from VariantData and registers them with ParameterManager; if one is
 * already registered under the same name and parameter type, that one is reused. The class is a
 * singleton reached through sGet. The local overload fills a VariantData with host "Local" and an
 * empty value. The typed overload checks that only WEBAPI parameters carry a .NET type and maps
 * that type to a variant type. Both end in the VariantData overload, which picks the concrete
 * class from the variant type and whether the parameter type is DOCUMENTATION or WEBAPI; unmatched
 * variant types fall back to a plain Parameter.
 */
using System;

using NetRpcLib;
using NetDataLib;

namespace NetParamLibCS
{
    /// <summary>
    /// Factory for creating appropriate parameters (Parameter)
    /// </summary>
    public sealed class ParameterFactory
    {
        /// <summary>
        /// Handle to the singleton class
        /// </summary>
        private static ParameterFactory sThis = new ParameterFactory();

        /// <summary>
        /// Dummy constructor - do not use
        /// </summary>
        private ParameterFactory()
        {
      
        }
       
        /// <summary>
        /// One of the only ways to obtain an instance of this singleton class
        /// </summary>
        /// <returns>TInstance of the ParameterFactory class</returns>
        public static ParameterFactory sGet()
        {
            if (sThis == null)
            {
                sThis = new ParameterFactory();
            }

            return sThis;
        }

        /// <summary>
        /// Create a new Parameter with the desired name and type. 
        /// Useful to create 'local' parameters that originates and end at this machine
        /// </summary>
        /// <param name="aParameterName">Free text name of parameter</param>
        /// <param name="aParameterType">Type of parameter (pars type of behavior for the parameter, Eg getter/setter functionality)</param>
        /// <param name="aVariantType">Type of parameter value (specifying the base type like Int, Double, boolean etc..)</param>
        /// <param name="aSetParamCall">Delegate method for sending data updates to other part in system</param>
        /// <returns></returns>
        public Parameter createParameter(String aParameterName, string aParameterDescr,
        ParameterType aParameterType, VariantType aVariantType, SetParamCall aSetParamCall)
        {
            // The host is set to "Local" and the value to an empty string before the shared
            // creation path runs.
            VariantData varData = new VariantData();
            varData.mHostName = "Local";
            varData.mParameterName = aParameterName;
            varData.mDescription = aParameterDescr;
            varData.mParameterType = (int)aParameterType;
            varData.mVariantType = (int)aVariantType;
            varData.mValue = "";
            // Because creation goes through the registry lookup, an existing parameter with this
            // name and type is returned as is, and the description given here is ignored.
            return createParameter(varData, aSetParamCall);
        }

        public Parameter createParameter(VariantData aVariantData, SetParamCall aSetParamCall, Type aType)
        {
            // This check and the next enforce that a .NET type is given exactly when the parameter
            // type is WEBAPI; either mismatch throws.
            if (aVariantData.mParameterType != (int)ParameterType.WEBAPI && aType != null)
            {
                throw new Exception("Only WEBAPI parameters specify type");
            }
            if (aVariantData.mParameterType == (int)ParameterType.WEBAPI && aType == null)
            {
                throw new Exception("WEBAPI parameters must specify type");
            }
            // Maps int and long to INTEGER, double and float to DOUBLE, string to GENERIC_STRING,
            // bool to BOOL, void to EVENT and Enum to ENUM. A type not listed leaves mVariantType
            // as it was. The passed VariantData is changed in place.
            if (aVariantData.mParameterType == (int)ParameterType.WEBAPI)
            {
                if (aType == typeof(int)) aVariantData.mVariantType = (int)VariantType.INTEGER;
                if (aType == typeof(double)) aVariantData.mVariantType = (int)VariantType.DOUBLE;
                if (aType == typeof(float)) aVariantData.mVariantType = (int)VariantType.DOUBLE;
                if (aType == typeof(long)) aVariantData.mVariantType = (int)VariantType.INTEGER;
                if (aType == typeof(string)) aVariantData.mVariantType = (int)VariantType.GENERIC_STRING;
                if (aType == typeof(bool)) aVariantData.mVariantType = (int)VariantType.BOOL;
                if (aType == typeof(void)) aVariantData.mVariantType = (int)VariantType.EVENT;
                // The comparison matches System.Enum itself, not a specific enum type; an ENUM or
                // EVENT result then throws NotImplementedException for WEBAPI below.
                if (aType == typeof(Enum)) aVariantData.mVariantType = (int)VariantType.ENUM;
            }
            return createParameter(aVariantData, aSetParamCall);
        }

        /// <summary>
        /// Create a parameter that corresponds to the supplied VariantData
        /// </summary>
        /// <param name="aVariantData">VariantData containing input data to determine parameter type and content</param>
        /// <param name="aSetParamCall">Delegate method for sending data updates to other part in system</param>
        public Parameter createParameter(VariantData aVariantData, SetParamCall aSetParamCall)
        {
            // A hit is returned without looking at the variant type, host or delegate, so each
            // name and type pair maps to one object.
            Parameter newParam = ParameterManager.sGet().GetParameter(aVariantData.mParameterName, (ParameterType)aVariantData.mParameterType);

            if (newParam != null)
            {
                return newParam;
            }
            
            // DOCUMENTATION selects ParameterDocValue for the four basic variant types and WEBAPI
            // selects ParameterWebAPIValue; any other parameter type gets a ParameterVariable
            // class.
            bool isDoc = aVariantData.mParameterType == (int)ParameterType.DOCUMENTATION;
            bool isWebAPI = aVariantData.mParameterType == (int)ParameterType.WEBAPI;

            switch (aVariantData.mVariantType)
            {
                case (int)VariantType.INTEGER:
                    if (isDoc)
                    {
                        newParam = new ParameterDocValue<int>(aVariantData, aSetParamCall);
                    }
                    else if (isWebAPI)
                    {
                        newParam = new ParameterWebAPIValue<int>(aVariantData, aSetParamCall);
                    }
                    else
                    {
                        newParam = new ParameterVariableInteger(aVariantData, aSetParamCall);
                    }

                    break;

                case (int)VariantType.DOUBLE:
                    if (isDoc)
                    {
                        newParam = new ParameterDocValue<double>(aVariantData, aSetParamCall);
                    }
                    else if (isWebAPI)
                    {
                        newParam = new ParameterWebAPIValue<double>(aVariantData, aSetParamCall);
                    }
                    else
                    {
                        newParam = new ParameterVariableDouble(aVariantData, aSetParamCall);
                    }
                    break;

                case (int)VariantType.GENERIC_STRING:
                    if (isDoc)
                    {
                        newParam = new ParameterDocValue<String>(aVariantData, aSetParamCall);
                    }
                    else if (isWebAPI)
                    {
                        newParam = new ParameterWebAPIValue<string>(aVariantData, aSetParamCall);
                    }
                    else
                    {
                        newParam = new ParameterVariableString(aVariantData, aSetParamCall);
                    }
                    break;

                case (int)VariantType.BOOL:
                    if (isDoc)
                    {
                        newParam = new ParameterDocValue<bool>(aVariantData, aSetParamCall);
                    }
                    else if (isWebAPI)
                    {
                        newParam = new ParameterWebAPIValue<bool>(aVariantData, aSetParamCall);
                    }
                    else
                    {
                        newParam = new ParameterVariableBool(aVariantData, aSetParamCall);
                    }
                    break;

                // For ENUM, EVENT, EVENT_BOOL and TIMELIST_INT, a WEBAPI parameter throws
                // NotImplementedException, and every other parameter type, DOCUMENTATION included,
                // gets the single class listed.
                case (int)VariantType.ENUM:
                    if (isWebAPI)
                    {
                        throw new NotImplementedException("Not implemented for webAPI");
                    }
                    newParam = new ParameterVariableEnum(aVariantData, aSetParamCall);
                    break;

                case (int)VariantType.EVENT:
                    if (isWebAPI)
                    {
                        throw new NotImplementedException("Not implemented for webAPI");
                    }
                    newParam = new ParameterDocEvent(aVariantData, aSetParamCall);
                    break;

                case (int)VariantType.SCALED_DOUBLE:
                    if (isWebAPI)
                    {
                        throw new NotImplementedException("Not implemented for webAPI");
                    }
                    newParam = new ParameterDocEvent(aVariantData, aSetParamCall);
                    break;

                case (int)VariantType.EVENT_BOOL:
                    if (isWebAPI)
                    {
                        throw new NotImplementedException("Not implemented for webAPI");
                    }
                    newParam = new ParameterDocEventBool(aVariantData, aSetParamCall);
                    break;

                case (int)VariantType.TIMELIST_INT:
                    if (isWebAPI)
                    {
                        throw new NotImplementedException("Not implemented for webAPI");
                    }
                    newParam = new ParameterDocTimeList<int>(aVariantData, aSetParamCall);
                    break;
                // Unmatched variant types get a plain Parameter, so creation does not fail on
                // them.
                default:
                    newParam = new Parameter(aVariantData, aSetParamCall);
                    break;
            }//switch


            // Registration comes only after construction, so a constructor that throws, such as
            // for an unsupported type, leaves nothing registered.
            if (newParam != null)
                ParameterManager.sGet().AddParameter(newParam);
            return newParam;
        }

    }//class ParameterFactory
}
