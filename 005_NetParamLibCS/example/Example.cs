// Makes a few parameters through ParameterFactory, sets values with and without a SetParamCall,
// and prints what the listeners and the SetParamCall receive.
using System;
using System.Linq;
using NetParamLibCS;
using NetRpcLib;

static class Example
{
    /// <summary>
    /// Fills a VariantData with host "Local", the name, both kinds cast to int and the serialized
    /// value text.
    /// </summary>
    static VariantData describe(string name, ParameterType kind, VariantType type, string value)
    {
        return new VariantData { mHostName = "Local", mParameterName = name, mParameterType = (int)kind, mVariantType = (int)type, mValue = value };
    }

    static void Main()
    {
        // One shared factory comes from sGet. Each createParameter result is cast to the class
        // expected for its parameter and variant type, so a mismatch throws InvalidCastException.
        ParameterFactory factory = ParameterFactory.sGet();
        // Prints instead of sending; the Replace calls show NUL and U+0001 characters in the
        // serialized value as \0 and \1.
        SetParamCall send = (host, name, kind, value) =>
            Console.WriteLine("  SetParamCall {0}/{1}: \"{2}\"", host, name, value.Replace("\0", "\\0").Replace("\u0001", "\\1"));

        // Rate gets no SetParamCall, so its set is applied locally, and that is what lets the
        // listener added below print.
        var rate = (ParameterDocValue<double>)factory.createParameter(
            describe("Rate", ParameterType.DOCUMENTATION, VariantType.DOUBLE, "Double(1.5)"), null);
        Console.WriteLine("Rate from Double(1.5): " + rate.paramValue);
        rate.AddValueListener((s, e) => Console.WriteLine("  listener: Rate is now " + rate.paramValue));
        rate.paramValue = 2.25;

        var wave = (ParameterDocTimeList<int>)factory.createParameter(
            describe("Wave", ParameterType.DOCUMENTATION, VariantType.TIMELIST_INT, "TimeListInt(r|1000|5|2000|7)"), null);
        Console.WriteLine("Wave: " + string.Join(", ", wave.paramValue.Select(p => p.Key + " ms = " + p.Value)));

        VariantData modeData = describe("Mode", ParameterType.VARIABLE, VariantType.ENUM, "");
        modeData.mEnumEntriesList = new[] { new EnumData { mEnumName = "Off", mEnumValue = 0 }, new EnumData { mEnumName = "Auto", mEnumValue = 1 } };
        // mEnumEntriesList supplies the names, so GetIntValueByName("Auto") can find the value 1
        // given for it.
        var mode = (ParameterVariableEnum)factory.createParameter(modeData, null);
        mode.AddValueListener((s, e) => Console.WriteLine("  listener: Mode is now " + mode));
        mode.paramValue = mode.GetIntValueByName("Auto");

        // Alarm and Limit get send, so their sets and the trigger are printed by it.
        var alarm = (ParameterDocEventBool)factory.createParameter(
            describe("Alarm", ParameterType.DOCUMENTATION, VariantType.EVENT_BOOL, ""), send);
        Console.WriteLine("Alarm set to true with a SetParamCall:");
        alarm.paramValue = true;
        Console.WriteLine("Alarm triggered with a SetParamCall:");
        alarm.TriggerEvent(null, EventArgs.Empty);

        var limit = (ParameterDocValue<int>)factory.createParameter(
            describe("Limit", ParameterType.DOCUMENTATION, VariantType.INTEGER, "Int(10)"), send);
        Console.WriteLine("Limit set to 12 with a SetParamCall (its own value stays " + limit.paramValue + "):");
        limit.paramValue = 12;
    }
}
