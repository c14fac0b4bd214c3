/*
 * Records one message to or from a device with the time it was created and its direction. Device
 * sets its read state as it hands entries out.
 */
using System;

namespace SimMan3GVitalsBridge
{
    public class DataLogEntry
    {
        private string data;
        private DateTime date;
        private DataStreamDirection dir;
        private DataLogEntryState state;
        public DataLogEntry(string dataFromDevice, DataStreamDirection direction)
        {
            this.date = DateTime.Now;
            this.dir = direction;
            this.data = dataFromDevice;
        }
        public string getDataLogEntry()
        {
            string dirChar;
            // Any direction other than Incoming is shown as outgoing.
            if (this.dir.Equals(DataStreamDirection.Incoming))
                dirChar = " << ";
            else
                dirChar = " >> ";
            // Gives the local timestamp, then " << " for incoming or " >> " for outgoing, then the
            // raw data.
            return "" + date + dirChar + data;
        }
        public DataLogEntryState entryState { get { return this.state; } set { this.state = value; } }
    }
}
