/*
 * Provides the base for devices. It sets the path of the device XML configuration, holds a bounded
 * log of device traffic and shows the lifecycle state as properties. Subclasses supply initialize,
 * stop and processResponse and set deviceState. Log entries move from New to Read as the getNew
 * methods hand them out. getDataLog and getReadDataLog only read the log and change no state.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Configuration;

namespace SimMan3GVitalsBridge
{
    public abstract class Device
    {
        protected string name = "invalid device";
        protected bool logData = false;
        protected DeviceState deviceState = DeviceState.Stopped;
        protected String deviceConfigURL = @"";
        protected DeviceClassType _deviceClassType = DeviceClassType.Unknown;
        /// <summary>
        /// Used as a cap on the log: an entry that brings the count to this value makes the oldest
        /// one drop.
        /// </summary>
        private const int DATA_LOG_BUFFER_SIZE = 500;
        protected List<DataLogEntry> dataLogBuffer = new List<DataLogEntry>();
        protected bool newDataInLog = false;
        protected Device()
        {
            // A user copy under ApplicationData, in the configured log folder, is preferred. The
            // file in the current directory is used only when that copy does not exist.
            string xmlFileURL = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData),
                ConfigurationManager.AppSettings["UserAppDataLogFolder"]);
            xmlFileURL = Path.Combine(xmlFileURL, ConfigurationManager.AppSettings["DevicesXMLFileName"]);
            string defaultXMLFileURL = Path.Combine(Environment.CurrentDirectory, 
                ConfigurationManager.AppSettings["DevicesXMLFileName"]);
            deviceConfigURL = defaultXMLFileURL;
            if (File.Exists(xmlFileURL))
            {
                deviceConfigURL = xmlFileURL;
            }
        }
        public abstract void initialize();
        public abstract void stop();
        public abstract void processResponse(string data);
        public void flushDataLogBuffer()
        {
            this.dataLogBuffer.Clear();
        }
        public void addNewDataToLog(string data, DataStreamDirection dir)
        {
            this.dataLogBuffer.Add(new DataLogEntry(data, dir));
            // Removal follows the insert, so after each call the buffer holds at most 499 entries,
            // dropping the oldest first.
            if (this.dataLogBuffer.Count >= DATA_LOG_BUFFER_SIZE)
            {
                this.dataLogBuffer.RemoveAt(0);
            }
        }
        public bool isNewDataAvailableInLog()
        {
            foreach (DataLogEntry entry in this.dataLogBuffer)
            {
                if (entry.entryState == DataLogEntryState.New)
                {
                    return true;
                }
            }
            return false;
        }
        protected void logIncomingMessage(string msg)
        {
            this.addNewDataToLog(msg, DataStreamDirection.Incoming);
        }
        public string getNewDataEntryFromDataLog()
        {
            // Every New entry is marked Read in one pass, but only the text of the last one in
            // buffer order is returned.
            if (this.dataLogBuffer.Count != 0)
            {
                String data = null;
                foreach (DataLogEntry entry in this.dataLogBuffer)
                {
                    if (entry.entryState == DataLogEntryState.New)
                    {
                        entry.entryState = DataLogEntryState.Read;
                        data = entry.getDataLogEntry();
                    }
                }
                if (data != null)
                {
                    return data;
                }
                else
                {
                    // The log has entries, but none is still New.
                    throw new SimMan3GVitalsBridgeDataLogException("All data has been read in data log");
                }
            }
            else
            {
                // An empty log is reported differently from a log whose entries are all read.
                throw new IndexOutOfRangeException("Data Log is Empty");
            }
        }
        public List<String> getAllNewDataFromDataLog()
        {
            List<String> data = new List<string>();
            // Entries come out oldest first. Each New entry is echoed to the console and then
            // marked Read, so a second call returns only entries added since.
            foreach (DataLogEntry entry in this.dataLogBuffer)
            {
                if (entry.entryState == DataLogEntryState.New)
                {
                    entry.entryState = DataLogEntryState.Read;
                    System.Console.WriteLine(entry.getDataLogEntry());
                    data.Add(entry.getDataLogEntry());
                }
            }
            return data;
        }
        public List<String> getDataLog()
        {
            List<String> data = new List<string>();
            foreach (DataLogEntry entry in this.dataLogBuffer)
            {
                data.Add(entry.getDataLogEntry());
            }
            return data;
        }
        public List<String> getReadDataLog()
        {
            List<String> data = new List<string>();
            foreach (DataLogEntry entry in this.dataLogBuffer)
            {
                if (entry.entryState == DataLogEntryState.Read)
                {
                    data.Add(entry.getDataLogEntry());
                }
            }
            return data;
        }

        public DeviceState getDeviceState()
        {
            return deviceState;
        }
        public DeviceClassType deviceClassType
        {
            get { return this._deviceClassType; }
            set { this._deviceClassType = value; }
        }
        public string deviceName
        {
            get { return this.name; }
            set { this.name = value; }
        }
        public bool isValid
        {
            get
            {
                // True for every state except Invalid, including Stopped and Initializing.
                return !(deviceState == DeviceState.Invalid);
            }
        }
        public bool isStopped
        {
            get
            {
                return deviceState == DeviceState.Stopped;
            }
        }
        public bool isStarted
        {
            get
            {
                return deviceState == DeviceState.Started;
            }
        }
        public bool isInitializing
        {
            get
            {
                return deviceState == DeviceState.Initializing;
            }
        }
        public bool logDeviceData
        {
            get
            {
                return this.logData;
            }
            set
            {
                this.logData = value;
            }
        }
    }
}
