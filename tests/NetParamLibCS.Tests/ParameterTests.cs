/*
 * Tests for the parameter library, run through ParameterFactory: which class each kind and variant
 * type yields, and when the same object comes back. They also cover how values are written as
 * tagged text and whether they go to a SetParamCall or are read back locally, how time lists are
 * replaced and trimmed, and when listeners fire. Parameters are built from fresh random names, so
 * the factory's lookup by name and kind never returns one made by another test. The culture test
 * changes static state and restores it afterwards.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using NetParamLibCS;
using NetRpcLib;
using Xunit;

public class ParameterTests
{
    /// <summary>A description with a name no other test uses, so the factory makes a new parameter.</summary>
    private static VariantData describe(ParameterType kind, VariantType type, string value = "")
    {
        // Guid format "N" is 32 hex digits without dashes; mValue is the serialized text the new
        // parameter decodes.
        return new VariantData { mHostName = "Local", mParameterName = Guid.NewGuid().ToString("N"),
            mParameterType = (int)kind, mVariantType = (int)type, mValue = value };
    }

    private static Parameter make(ParameterType kind, VariantType type, string value = "", SetParamCall send = null)
    {
        return ParameterFactory.sGet().createParameter(describe(kind, type, value), send);
    }

    [Fact]
    public void TheFactoryMakesTheKindOfEachVariantTypeOnce()
    {
        // DOCUMENTATION picks its class from the variant type; note that SCALED_DOUBLE also yields
        // ParameterDocEvent, and ENUM yields ParameterVariableEnum even here.
        var doc = ParameterType.DOCUMENTATION;
        Assert.IsType<ParameterDocValue<int>>(make(doc, VariantType.INTEGER));
        Assert.IsType<ParameterDocValue<double>>(make(doc, VariantType.DOUBLE));
        Assert.IsType<ParameterDocValue<string>>(make(doc, VariantType.GENERIC_STRING));
        Assert.IsType<ParameterDocValue<bool>>(make(doc, VariantType.BOOL));
        Assert.IsType<ParameterDocEvent>(make(doc, VariantType.EVENT));
        Assert.IsType<ParameterDocEvent>(make(doc, VariantType.SCALED_DOUBLE));
        Assert.IsType<ParameterDocEventBool>(make(doc, VariantType.EVENT_BOOL));
        Assert.IsType<ParameterDocTimeList<int>>(make(doc, VariantType.TIMELIST_INT));
        Assert.IsType<ParameterVariableEnum>(make(doc, VariantType.ENUM));
        Assert.IsType<ParameterVariableInteger>(make(ParameterType.VARIABLE, VariantType.INTEGER));
        Assert.IsType<ParameterVariableDouble>(make(ParameterType.VARIABLE, VariantType.DOUBLE));
        Assert.IsType<ParameterVariableString>(make(ParameterType.VARIABLE, VariantType.GENERIC_STRING));
        var localFlag = (ParameterVariableBool)make(ParameterType.VARIABLE, VariantType.BOOL);
        // There is no SetParamCall, so the set is applied at once and reads back true.
        localFlag.paramValue = true;
        Assert.True(localFlag.paramValue);
        // An unknown variant type (99) still yields a base Parameter rather than throwing.
        Assert.IsType<Parameter>(make(ParameterType.VARIABLE, (VariantType)99));

        VariantData described = describe(ParameterType.WEBAPI, VariantType.INTEGER, "7");
        Parameter web = ParameterFactory.sGet().createParameter(described, null, typeof(double));
        Assert.IsType<ParameterWebAPIValue<double>>(web);
        // A web API parameter needs a target type; asking again with the same description returns
        // the same object.
        Assert.Same(web, ParameterFactory.sGet().createParameter(described, null, typeof(double)));
        string name = Guid.NewGuid().ToString("N");
        Parameter local = ParameterFactory.sGet().createParameter(name, "a local value", ParameterType.VARIABLE, VariantType.DOUBLE, null);
        // Same name and kind return the existing parameter, while another kind makes a new one,
        // matching ParameterManager's key of name and kind.
        Assert.Same(local, ParameterFactory.sGet().createParameter(name, "", ParameterType.VARIABLE, VariantType.DOUBLE, null));
        Assert.NotSame(local, ParameterFactory.sGet().createParameter(name, "", ParameterType.DOCUMENTATION, VariantType.DOUBLE, null));

        // Assert.Throws needs the exact type: a plain Exception for a missing web API type and for
        // a type given to a VARIABLE, and NotImplementedException for an Enum target.
        Assert.Throws<Exception>(() => ParameterFactory.sGet().createParameter(describe(ParameterType.WEBAPI, VariantType.INTEGER), null, null));
        Assert.Throws<Exception>(() => ParameterFactory.sGet().createParameter(describe(ParameterType.VARIABLE, VariantType.INTEGER), null, typeof(int)));
        Assert.Throws<NotImplementedException>(() => ParameterFactory.sGet().createParameter(describe(ParameterType.WEBAPI, VariantType.INTEGER), null, typeof(Enum)));
    }

    [Fact]
    public void DocValuesReadAndWriteEachTag()
    {
        var sent = new List<string>();
        SetParamCall send = (host, name, kind, value) => sent.Add(value);

        // A documentation value's text is its tag with the value in parentheses.
        var number = (ParameterDocValue<double>)make(ParameterType.DOCUMENTATION, VariantType.DOUBLE, "Double(1.5)", send);
        Assert.Equal(1.5, number.paramValue);
        number.paramValue = 2.25;
        var count = (ParameterDocValue<int>)make(ParameterType.DOCUMENTATION, VariantType.INTEGER, "Int(3)", send);
        count.paramValue = 4;
        var flag = (ParameterDocValue<bool>)make(ParameterType.DOCUMENTATION, VariantType.BOOL, "Bool(False)", send);
        flag.paramValue = true;
        var text = (ParameterDocValue<string>)make(ParameterType.DOCUMENTATION, VariantType.GENERIC_STRING, "GString(x)", send);
        text.paramValue = "Grüße (1)";

        // A SetParamCall takes the set; the parameters keep their values until it comes back.
        Assert.Equal(new[] { "Double(2.25)\0", "Int(4)\0", "Bool(True)\0", "GString(GrÃ¼Ã\u009fe (1\\))\0" }, sent);
        // The set went to the SetParamCall, so the value stays 3.
        Assert.Equal(3, count.paramValue);
        // SetValue returns 1 when it accepts the text; feeding back what was sent decodes the
        // UTF-8 and the escape.
        Assert.Equal(1, text.SetValue(sent[3]));
        Assert.Equal("Grüße (1)", text.paramValue);

        // Without a SetParamCall the set is read back at once, and the listeners hear of it.
        var local = (ParameterDocValue<double>)make(ParameterType.DOCUMENTATION, VariantType.DOUBLE, "Double(1.5)");
        int heard = 0;
        local.AddValueListener((s, e) => heard++);
        local.paramValue = 3.5;
        Assert.Equal(3.5, local.paramValue);
        // One set raised exactly one notification.
        Assert.Equal(1, heard);

        // A value under another tag is refused and the old one stays.
        Assert.Equal(0, local.SetValue("Int(7)"));
        Assert.Equal(3.5, local.paramValue);
    }

    [Fact]
    public void TimeListsReplaceAppendAndDropOldEntries()
    {
        // "r" replaces the list with key and value pairs, and "a" appends to it.
        var list = (ParameterDocTimeList<int>)make(ParameterType.DOCUMENTATION, VariantType.TIMELIST_INT, "TimeListInt(r|1000|5|2000|7)");
        Assert.Equal(new[] { new KeyValuePair<int, int>(1000, 5), new KeyValuePair<int, int>(2000, 7) }, list.paramValue);
        list.SetValue("TimeListInt(a|3000|8)");
        Assert.Equal(new[] { 1000, 2000, 3000 }, list.paramValue.Select(p => p.Key));
        // An entry more than two minutes older than the newest is dropped, one for each one added.
        list.SetValue("TimeListInt(a|200000|9)");
        // 200000−1000 = 199000 ms is over two minutes, so 1000 goes; 2000 is also that old but
        // stays, because only one entry is dropped for the one added.
        Assert.Equal(new[] { 2000, 3000, 200000 }, list.paramValue.Select(p => p.Key));
        list.SetValue("TimeListInt(r|5|1)");
        // "r" drops every earlier entry.
        Assert.Equal(new[] { 5 }, list.paramValue.Select(p => p.Key));

        // A key without a value is refused; a type with no time-list tag is not supported.
        Assert.Equal(0, list.SetValue("TimeListInt(a|6)"));
        Assert.Equal(new[] { 5 }, list.paramValue.Select(p => p.Key));

        // Strings arrive as UTF-8 bytes, as a single value's do.
        var names = new ParameterDocTimeList<string>(describe(ParameterType.DOCUMENTATION, VariantType.TIMELIST_INT), null);
        // The UTF-8 bytes become one char each, as text arrives from the stream.
        names.SetValue(NetDataLib.DataSerialization.DefaultEncoding.GetString(Encoding.UTF8.GetBytes("TimeListGString(r|1000|Grüße)")));
        Assert.Equal("Grüße", names.paramValue.Single().Value);
        // long has no time-list tag, so the constructor throws.
        Assert.Throws<NotSupportedException>(() => new ParameterDocTimeList<long>(describe(ParameterType.DOCUMENTATION, VariantType.TIMELIST_INT), null));
    }

    [Fact]
    public void AnEventTriggerGoesOutOnce()
    {
        var sent = new List<string>();
        var alarm = (ParameterDocEvent)make(ParameterType.DOCUMENTATION, VariantType.EVENT, "", (h, n, k, v) => sent.Add(v));
        alarm.TriggerEvent(null, EventArgs.Empty);
        Assert.Equal(new[] { "\u0001" }, sent);
        Assert.Equal("\0", alarm.Serialize());

        var local = (ParameterDocEvent)make(ParameterType.DOCUMENTATION, VariantType.EVENT);
        int triggered = 0;
        local.AddEventListener((s, e) => triggered++);
        local.TriggerEvent(null, EventArgs.Empty);
        // Without a sender, the trigger reaches the local listeners directly.
        Assert.Equal(1, triggered);
    }

    [Fact]
    public void EventBoolsAndEnumsTellListenersOnlyOfAChange()
    {
        var flag = (ParameterDocEventBool)make(ParameterType.DOCUMENTATION, VariantType.EVENT_BOOL);
        int flagChanges = 0;
        flag.AddValueListener((s, e) => flagChanges++);
        flag.paramValue = true;
        flag.SetValue("\0\u0001");
        Assert.True(flag.paramValue);
        // The same true value arriving again raises no second notification.
        Assert.Equal(1, flagChanges);

        VariantData described = describe(ParameterType.VARIABLE, VariantType.ENUM);
        described.mEnumEntriesList = new[] { new EnumData { mEnumName = "Off", mEnumValue = 0 }, new EnumData { mEnumName = "Auto", mEnumValue = 1 } };
        var mode = (ParameterVariableEnum)ParameterFactory.sGet().createParameter(described, null);
        int modeChanges = 0;
        mode.AddValueListener((s, e) => modeChanges++);
        // "Auto" maps to 1, so setting 1 next changes nothing, and ToString gives the entry's
        // name.
        mode.paramValue = mode.GetIntValueByName("Auto");
        mode.paramValue = 1;
        Assert.Equal("Auto", mode.ToString());
        Assert.Equal(1, modeChanges);
        // A name that is not in the list gives -1.
        Assert.Equal(-1, mode.GetIntValueByName("On"));
    }

    [Fact]
    public void WebApiValuesArePlainText()
    {
        // The target type int decides how the value is read, not the DOUBLE variant type, and "42"
        // is plain text.
        var web = (ParameterWebAPIValue<int>)ParameterFactory.sGet().createParameter(describe(ParameterType.WEBAPI, VariantType.DOUBLE, "42"), null, typeof(int));
        Assert.Equal(42, web.paramValue);
        int heard = 0;
        web.AddValueListener((s, e) => heard++);
        bool all = true;
        // DeserializeData reads plain UTF-8 text, and the change notifies the listener once.
        Assert.True(web.DeserializeData(new MemoryStream(Encoding.UTF8.GetBytes("17")), ref all));
        Assert.Equal(17, web.paramValue);
        Assert.Equal(1, heard);
    }

    [Fact]
    public void DoublesAreFormattedInTheNetworkCulture()
    {
        CultureInfo machine = Thread.CurrentThread.CurrentCulture;
        try
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            // The thread culture alone does not change the network format: 1.5 is still written
            // with a point.
            Assert.Equal("1.5", CultureConverter.ToString(1.5));
            Assert.Equal("1.5", CultureConverter.ToString((object)1.5));
            CultureConverter.NetworkCulture = "de-DE";
            // Setting NetworkCulture switches the format, giving a comma.
            Assert.Equal("1,5", CultureConverter.ToString(1.5));
        }
        finally
        {
            // NetworkCulture is static, so it is put back for the other tests.
            CultureConverter.NetworkCulture = "en-US";
            Thread.CurrentThread.CurrentCulture = machine;
        }
    }
}
