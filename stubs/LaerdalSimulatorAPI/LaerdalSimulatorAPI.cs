// Stand-in for the manikin and its simulator SDK (not the vendor's library): only the types and
// members the SimMan 3G VitalsBridge program calls. It "discovers" one manikin on this machine's
// loopback address and reads its values from a text file, one name=value a line: the file named
// by the environment variable MANIKIN_VALUES, else manikin.txt in the working folder.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;

namespace LaerdalSimulatorAPI
{
    public static class Tools
    {
        public static IManikin CreateManikin()
        {
            return new Manikin();
        }
    }

    public class ManikinException : Exception
    {
        public ManikinException(string message) : base(message) { }
    }

    public class ManikinInfo
    {
        public string Version { get; set; }
        public string ComputerName { get; set; }
        public List<Tuple<IPAddress>> AddressList { get; set; }
    }

    public interface IParameterModelDouble
    {
        double Value { get; }
        event PropertyChangedEventHandler ValueChanged;
    }

    public interface IParameterModelEnum
    {
        int Value { get; }
    }

    public interface IParameterAppValue<T>
    {
        T Value { get; }
        event PropertyChangedEventHandler ValueChanged;
    }

    public interface IParameterAppTimeList<T>
    {
        IEnumerable<KeyValuePair<int, T>> Value { get; }
        event PropertyChangedEventHandler ValueChanged;
    }

    public interface IParameterAppEventBool
    {
        bool Value { get; }
        void Trigger();
    }

    public interface IManikin
    {
        void Initialize();
        void StartDiscovery();
        void StopDiscovery();
        string GetVersion();
        IEnumerable<ManikinInfo> GetDiscoveryList();
        void ReportException(Exception e, string message);
        bool Connect(string uri, Action<bool> connectionLost);
        void Disconnect();
        bool IsConnected { get; }
        void ResetParameters();
        void ProcessDataFromServer();
        IParameterModelDouble GetParameterModelDouble(string name);
        IParameterModelEnum GetParameterModelEnum(string name);
        IParameterAppValue<T> GetParameterAppValue<T>(string name);
        IParameterAppTimeList<T> GetParameterAppTimeList<T>(string name);
        IParameterAppEventBool GetParameterAppEventBool(string name);
    }

    /// <summary>One named value; it serves every parameter interface.</summary>
    class Parameter<T> : IParameterModelDouble, IParameterModelEnum, IParameterAppValue<T>, IParameterAppEventBool
    {
        public readonly string Name;
        public T Current;

        public Parameter(string name) { Name = name; }

        public event PropertyChangedEventHandler ValueChanged;

        public void Set(T value)
        {
            if (EqualityComparer<T>.Default.Equals(value, Current))
                return;
            Current = value;
            ValueChanged?.Invoke(this, new PropertyChangedEventArgs("Value"));
        }


        double IParameterModelDouble.Value { get { return Convert.ToDouble(Current); } }
        int IParameterModelEnum.Value { get { return Convert.ToInt32(Current); } }
        T IParameterAppValue<T>.Value { get { return Current; } }
        bool IParameterAppEventBool.Value { get { return Convert.ToDouble(Current) != 0; } }

        public void Trigger()
        {
            Console.WriteLine("Trigger: " + Name);
            Current = (T)Convert.ChangeType(1, typeof(T));
        }
    }

    /// <summary>A time list: samples keyed by elapsed milliseconds, all at the list's level.</summary>
    class TimeList<T> : IParameterAppTimeList<T>
    {
        public readonly List<KeyValuePair<int, T>> Samples = new List<KeyValuePair<int, T>>();
        public T Level;

        public IEnumerable<KeyValuePair<int, T>> Value { get { return Samples; } }

        public event PropertyChangedEventHandler ValueChanged;

        public void Append(int fromMs, int toMs)
        {
            for (int t = fromMs + SamplePeriodMs; t <= toMs; t += SamplePeriodMs)
                Samples.Add(new KeyValuePair<int, T>(t, Level));
            if (Samples.Count > MaxSamples)
                Samples.RemoveRange(0, Samples.Count - MaxSamples);
            ValueChanged?.Invoke(this, new PropertyChangedEventArgs("Value"));
        }

        public const int SamplePeriodMs = 10;
        private const int MaxSamples = 1000;
    }

    class Manikin : IManikin
    {
        private const string StandInVersion = "7.0.0";
        private readonly Dictionary<string, object> parameters = new Dictionary<string, object>();
        private Dictionary<string, string> values = new Dictionary<string, string>();
        private DateTime valuesWritten;
        private readonly DateTime started = DateTime.UtcNow;
        private int lastSampleMs;
        private bool connected;

        private static string valuesPath
        {
            get { return Environment.GetEnvironmentVariable("MANIKIN_VALUES") ?? "manikin.txt"; }
        }

        public void Initialize() { readValues(); }
        public void StartDiscovery() { }
        public void StopDiscovery() { }
        public string GetVersion() { return StandInVersion; }

        public IEnumerable<ManikinInfo> GetDiscoveryList()
        {
            string version;
            return new[] { new ManikinInfo
            {
                Version = values.TryGetValue("Version", out version) ? version : StandInVersion,
                ComputerName = "SimMan 3G",
                AddressList = new List<Tuple<IPAddress>> { Tuple.Create(IPAddress.Loopback) }
            } };
        }

        public void ReportException(Exception e, string message) { Console.WriteLine(message); }

        public bool Connect(string uri, Action<bool> connectionLost)
        {
            connected = uri == IPAddress.Loopback.ToString();
            return connected;
        }

        public void Disconnect() { connected = false; }
        public bool IsConnected { get { return connected; } }
        public void ResetParameters() { parameters.Clear(); }

        public IParameterModelDouble GetParameterModelDouble(string name) { return parameter<double>(name); }
        public IParameterModelEnum GetParameterModelEnum(string name) { return parameter<int>(name); }
        public IParameterAppValue<T> GetParameterAppValue<T>(string name) { return parameter<T>(name); }
        public IParameterAppEventBool GetParameterAppEventBool(string name) { return parameter<int>(name); }

        public IParameterAppTimeList<T> GetParameterAppTimeList<T>(string name)
        {
            object found;
            if (!parameters.TryGetValue(name, out found))
            {
                parameters[name] = found = new TimeList<T> { Level = valueOf<T>(name) };
            }
            return (TimeList<T>)found;
        }

        private Parameter<T> parameter<T>(string name)
        {
            object found;
            if (!parameters.TryGetValue(name, out found))
            {
                parameters[name] = found = new Parameter<T>(name) { Current = valueOf<T>(name) };
            }
            return (Parameter<T>)found;
        }

        private T valueOf<T>(string name)
        {
            string text;
            if (!values.TryGetValue(name, out text))
                return default(T);
            return (T)Convert.ChangeType(double.Parse(text, CultureInfo.InvariantCulture), typeof(T), CultureInfo.InvariantCulture);
        }

        private bool readValues()
        {
            if (!File.Exists(valuesPath) || File.GetLastWriteTimeUtc(valuesPath) == valuesWritten)
                return false;
            valuesWritten = File.GetLastWriteTimeUtc(valuesPath);
            values = new Dictionary<string, string>();
            foreach (string[] pair in File.ReadAllLines(valuesPath).Select(line => line.Split(new[] { '=' }, 2)))
            {
                // A later line for the same name wins.
                if (pair.Length == 2)
                    values[pair[0].Trim()] = pair[1].Trim();
            }
            return true;
        }

        /// <summary>
        /// Takes in a changed values file, then adds to each time list its samples since the last call.
        /// </summary>
        public void ProcessDataFromServer()
        {
            if (!connected)
                throw new ManikinException("The manikin is not connected.");
            if (readValues())
            {
                foreach (var p in parameters.ToList())
                {
                    if (p.Value is Parameter<double> number)
                        number.Set(valueOf<double>(p.Key));
                    else if (p.Value is Parameter<int> whole)
                        whole.Set(valueOf<int>(p.Key));
                    else if (p.Value is TimeList<int> list)
                        list.Level = valueOf<int>(p.Key);
                }
            }
            int nowMs = (int)(DateTime.UtcNow - started).TotalMilliseconds;
            nowMs -= nowMs % TimeList<int>.SamplePeriodMs;
            foreach (TimeList<int> list in parameters.Values.OfType<TimeList<int>>().ToList())
                list.Append(lastSampleMs, nowMs);
            lastSampleMs = nowMs;
        }
    }
}
