using System;
using System.Xml;
using System.Linq;
using System.Collections.Generic;
using vbc = SimMan3GVitalsBridge.Common;

namespace SimMan3GVitalsBridge
{
    /// <summary>
    /// Class to manage all 3G style Vitals Bridge connected devices (Masimo Rad-8, Nonin Xpod8000, and the vbLib controller)
    /// </summary>
    public class VitalsBridgeController
    {
        private Dictionary<DeviceType, Device> deviceMap;

        //VitalsBridgeController helps manage deriving how much time has elapsed since last waveform data to vitalsBridge
        private long time_msec;
        private long timer_interval;

        //Based on vbi waveform specification msg #8, 9, and 10 as of spec version 3.3:
        // SCG-IBP-ABP has a sampling period of 20ms (range is 20-250ms)
        // SCG-IBP-PAP has a sampling period of 20ms
        // SCG-IBP-CVP has a sampling period of 40ms
        //Note that PAP waveform uses same time stamp as ABP waveform, and should be sent first if data is ready
        private int abpLastTimeStamp;
        private int papLastTimeStamp;
        private int cvpLastTimeStamp;
        //Based on vbi waveform specification msg #3 and #4
        private int co2LastTimeStamp;

        // Keep track of "time" since last waveform data sent, doesn't have to be exact but usually sent within 5-10 ms of sampling period
        private int abpSampleTimer;
        private int papSampleTimer;
        private int cvpSampleTimer;
        private int co2SampleTimer;

        // ... and ECG
        private int ecgLastTimeStamp = -1;
        private int ecgSampleTimer;

        /// <summary>
        /// Instantiate this controller
        /// </summary>
        private VitalsBridgeController()
        {
            // The bridge device must be in the map before vbComm is read, because the vitalsBridge
            // property indexes the map directly and throws if it is absent.
            deviceMap = new Dictionary<DeviceType, Device>();
            try
            {
                deviceMap.Add(DeviceType.VitalsBridge, new VitalsBridgeDevice());
                vbComm = vitalsBridge.vitalsBridgeComm;
                InitializeDevices();
                // This runs after the devices are initialized; it sends only when the device
                // reports that it is initializing or started.
                resendSpO2ScaleFactor();
            }
            catch (SimMan3GVitalsBridgeDeviceException ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Retrieve a new instance of this controller.
        /// </summary>
        /// <returns>New instance of a vitals bridge controller.</returns>
        public static VitalsBridgeController Instantiate()
        {
            try
            {
                return new VitalsBridgeController();
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Return a specific device name that is being managed by this controller by its device type.
        /// </summary>
        /// <param name="deviceType">Specific device type to search for.</param>
        /// <returns>String with device name.</returns>
        /// <exception cref="SimMan3GVitalsBridgeDeviceException">If a device type is not found or cannot be initialized throw exception</exception>
        public string getDeviceName(DeviceType deviceType)
        {
            Device device;
            if (deviceMap.TryGetValue(deviceType, out device))
            {
                return device.deviceName;
            }
            throw new SimMan3GVitalsBridgeDeviceException("Device " + deviceType.ToString() + " not found.");
        }

        /// <summary>
        /// Return a specific device state that is being managed by this controller by its device type.
        /// </summary>
        /// <param name="deviceType">Specific device type to search for.</param>
        /// <returns>Device state for device type given</returns>
        public DeviceState getDeviceState(DeviceType deviceType)
        {
            Device device;
            if (deviceMap.TryGetValue(deviceType, out device))
            {
                return device.getDeviceState();
            }
            return DeviceState.Invalid;
        }

        /// <summary>
        /// Open/initialize devices that are being managed by this controller 
        /// </summary>
        public void InitializeDevices()
        {

            foreach (Device device in deviceMap.Values)
            {
                InitializeDevice(device);
            }
        }

        /// <summary>
        /// Re/open/initialize a specific device that is being managed by this controller by its device type.
        /// </summary>
        /// <param name="deviceType">Specific device type to search for.</param>
        /// <exception cref="SimMan3GVitalsBridgeDeviceException">If a device type is not found or cannot be initialized throw exception</exception>
        public void InitializeDevice(DeviceType deviceType)
        {
            Device device;
            if (deviceMap.TryGetValue(deviceType, out device))
            {
                InitializeDevice(device);
                return;
            }
            throw new SimMan3GVitalsBridgeDeviceException("Device " + deviceType.ToString() + " not found.");
        }

        /// <summary>
        /// Open/initialize a specific device
        /// </summary>
        /// <param name="device">Device to re/initialize.</param>
        /// <exception cref="SimMan3GVitalsBridgeDeviceException">If a device type is not found or cannot be initialized throw exception</exception>
        private static void InitializeDevice(Device device)
        {
            try
            {
                device.initialize();
            }
            catch (SimMan3GVitalsBridgeDeviceException ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Restart/reinitialize devices that are being managed by this controller 
        /// </summary>
        public void RestartDevices()
        {
            // Stop runs on every device before any is initialized again.
            StopDevices();
            InitializeDevices();
        }

        /// <summary>
        /// Stop devices that are being managed by this controller 
        /// </summary>
        public void StopDevices()
        {
            foreach (Device device in deviceMap.Values)
            {
                StopDevice(device);
            }
        }

        /// <summary>
        /// Start/open/intialize a specific device that is being managed by this controller by its device type.
        /// </summary>
        /// <param name="deviceType">Specific device type to search for.</param>
        /// <exception cref="SimMan3GVitalsBridgeDeviceException">If a device type is not found or cannot be started throw exception</exception>
        public void StartDevice(DeviceType deviceType)
        {
            Device device;
            if (deviceMap.TryGetValue(deviceType, out device))
            {
                // A started device is stopped first, so the start always runs through a fresh
                // initialize.
                if (device.getDeviceState().Equals(DeviceState.Started))
                {
                    StopDevice(device);
                }
                InitializeDevice(device);
                return;
            }
            throw new SimMan3GVitalsBridgeDeviceException("Device " + deviceType.ToString() + " not found.");
        }

        /// <summary>
        /// Stop a specific device that is being managed by this controller by its device type.
        /// </summary>
        /// <param name="deviceType">Specific device type to search for.</param>
        /// <exception cref="SimMan3GVitalsBridgeDeviceException">If a device type is not found or cannot be stopped throw exception</exception>
        public void StopDevice(DeviceType deviceType)
        {
            Device device;
            if (deviceMap.TryGetValue(deviceType, out device))
            {
                StopDevice(device);
                return;
            }
            throw new SimMan3GVitalsBridgeDeviceException("Device " + deviceType.ToString() + " not found.");
        }

        /// <summary>
        /// Stop/close a specific device
        /// </summary>
        /// <param name="device">Device to stop/close</param>
        private static void StopDevice(Device device)
        {
            device.stop();
        }

        /// <summary>
        /// Enable or disable logging for a specific device.
        /// </summary>
        /// <param name="deviceType">Device type to set</param>
        /// <param name="log">True to enable logging data, false to disable logging data.</param>
        public void setDeviceDataLogging(DeviceType deviceType, bool log)
        {
            Device device;
            if (deviceMap.TryGetValue(deviceType, out device))
            {
                device.logDeviceData = log;
                return;
            }
            throw new SimMan3GVitalsBridgeDeviceException("Device " + deviceType.ToString() + " not found.");
        }

        /// <summary>
        /// Retreive logging enable or disable state for a specific device
        /// </summary>
        /// <param name="deviceType">Device to check</param>
        /// <returns>True to indicate a device is set to log data, and false to indicate SimMan3GVitalsBridgeDevice is not set to log data.</returns>
        public bool getDeviceDataLogging(DeviceType deviceType)
        {
            Device device;
            return deviceMap.TryGetValue(deviceType, out device) && device.logDeviceData;
        }

        /// <summary>
        /// Flush log buffer for all devices
        /// </summary>
        public void purgeLogs()
        {
            foreach (Device device in deviceMap.Values)
            {
                device.flushDataLogBuffer();
            }
        }

        /// <summary>
        /// Add an incoming message to log
        /// </summary>
        /// <param name="data">Message to log</param>
        private void logDataIn(string data)
        {
            try
            {
                addLogData(DeviceType.VitalsBridge, data, DataStreamDirection.Incoming);
            }
            catch
            {
                // Ignore any possible exception, otherwise, it will recurrsively throw exceptions when failing to open com port.
            }
        }

        /// <summary>
        /// Add an outgoing message to log
        /// </summary>
        /// <param name="data">Message to log</param>
        private void logDataOut(string data)
        {
            try
            {
                addLogData(DeviceType.VitalsBridge, data, DataStreamDirection.Outgoing);
            }
            catch
            {
                // Ignore any possible exception, otherwise, it will recurrsively throw exceptions when failing to open com port.
            }
        }

        /// <summary>
        /// Add data to a specific device's log
        /// </summary>
        /// <param name="deviceType">Type of device to add data to log for</param>
        /// <param name="data">String of the data to add</param>
        /// <param name="dir">The direction of the data</param>
        /// <exception cref="SimMan3GVitalsBridgeDeviceException">If a device type is not found, exception is thrown</exception>
        public void addLogData(DeviceType deviceType, string data, DataStreamDirection dir)
        {
            Device device;
            if (deviceMap.TryGetValue(deviceType, out device))
            {
                device.addNewDataToLog(data, dir);
                return;
            }
            throw new SimMan3GVitalsBridgeDeviceException("Device " + deviceType.ToString() + " not found.");
        }

        /// <summary>
        /// Retrieve data log from a specific device
        /// </summary>
        /// <param name="deviceType">Type of device to obtain log data for</param>
        /// <returns>Log data retrieved</returns>
        /// <exception cref="SimMan3GVitalsBridgeDeviceException">If a device type is not found, exception is thrown</exception>
        public List<string> getReadLogData(DeviceType deviceType)
        {
            Device device;
            if (deviceMap.TryGetValue(deviceType, out device))
            {
                return device.getReadDataLog();
            }
            throw new SimMan3GVitalsBridgeDeviceException("Device " + deviceType.ToString() + " not found.");
        }

        /// <summary>
        /// Retrieve all new log data from a specific device
        /// </summary>
        /// <param name="deviceType">Type of device to obtain log data for</param>
        /// <returns>Log data retrieved</returns>
        /// <exception cref="SimMan3GVitalsBridgeDeviceException">If a device type is not found, exception is thrown</exception>
        public List<string> getAllNewLogData(DeviceType deviceType)
        {
            Device device;
            if (deviceMap.TryGetValue(deviceType, out device))
            {
                return device.getAllNewDataFromDataLog();
            }
            throw new SimMan3GVitalsBridgeDeviceException("Device " + deviceType.ToString() + " not found.");
        }

        /// <summary>
        /// Clear current log data and start new log with no history for a specific device type
        /// </summary>
        /// <param name="deviceType">Type of device to set</param>
        /// <exception cref="SimMan3GVitalsBridgeDeviceException">If a device type is not found, exception is thrown</exception>
        public void flushLogData(DeviceType deviceType)
        {
            Device device;
            if (deviceMap.TryGetValue(deviceType, out device))
            {
                device.flushDataLogBuffer();
                return;
            }
            throw new SimMan3GVitalsBridgeDeviceException("Device " + deviceType.ToString() + " not found.");
        }

        /// <summary>
        /// Check if a specific device is valid/exists for a given device type.
        /// </summary>
        /// <param name="deviceType">Type of device to check is valid</param>
        /// <returns>True if device is valid, or false if deivce is not valid</returns>
        public bool isDeviceValid(DeviceType deviceType)
        {
            Device device;
            return deviceMap.TryGetValue(deviceType, out device) && device.isValid;
        }

        /// <summary>
        /// Update VitalsBridge device with a NIBP value.
        /// </summary>
        /// <param name="sys">NIBP systoli pressure.</param>
        /// <param name="dia">NIBP diastoli pressure.</param>
        public void updateNIBP(double sys, double dia)
        {
            if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
            {
                // Mean pressure is diastolic plus a third of the pulse pressure. For 120/80, that
                // is 80 + 40/3 = 93.3, rounded to 93.
                int mean = Convert.ToInt32(Math.Round(dia + ((sys - dia) / 3.0)));
                vitalsBridge.setNIBP(Convert.ToInt32(Math.Round(sys)), Convert.ToInt32(Math.Round(dia)), mean);
            }
        }

        /// <summary>
        /// Update VitalsBridge device with a PAP value.
        /// </summary>
        /// <param name="sys">PAP systoli pressure.</param>
        /// <param name="dia">PAP diastoli pressure.</param>
        public void updatePAP(double sys, double dia)
        {
            if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
            {
                vitalsBridge.setPAP(Convert.ToInt32(Math.Round(sys)), Convert.ToInt32(Math.Round(dia)));
            }
        }

        /// <summary>
        /// Update VitalsBridge device with a CVP value.
        /// </summary>
        /// <param name="val">CVP pressure value.</param>
        public void updateCVP(double val)
        {
            if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
            {
                vitalsBridge.setCVP(Convert.ToInt32(Math.Round(val)));
            }
        }

        /// <summary>
        /// Get or update VitalsBridge device with a spO2 value.
        /// </summary>
        /// <param name="spO2Val">spO2 pressure value.</param>
        public int spO2
        {
            get
            {
                return vitalsBridge.spO2;
            }
            set
            {
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
                {
                    vitalsBridge.spO2 = value;
                }
            }
        }

        /// <summary>
        /// Update VitalsBridge device with a spO2 value.
        /// </summary>
        /// <param name="spO2Val">spO2 pressure value.</param>
        public void updateSpO2(double spO2Val)
        {
            // Convert.ToInt32 rounds to the nearest value and sends ties to even, so 97.5 becomes
            // 98 and 96.5 becomes 96.
            spO2 = Convert.ToInt32(spO2Val);
        }

        /// <summary>
        /// Update VitalsBridge device with a HR value.
        /// </summary>
        /// <param name="heartRate">HR rate value.</param>
        public void updateHeartRate(double heartRate)
        {
            if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
            {
                int hr = Convert.ToInt32(Math.Round(heartRate));
                vitalsBridge.hr = hr;
            }
        }

        /// <summary>
        /// Update VitalsBridge device with a RR value.
        /// </summary>
        /// <param name="respRate">RR rate value.</param>
        public void updateRespRate(double respRate)
        {
            if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
            {
                int rr = Convert.ToInt32(Math.Round(respRate));
                // The rate is assigned only when the rounded value changes, so repeated equal
                // updates cause no write to the device.
                if (vitalsBridge.rr != rr)
                {
                    vitalsBridge.rr = rr;
                }
            }
        }

        /// <summary>
        /// Update VitalsBridge device with a T1 value.
        /// </summary>
        /// <param name="temp1DegC">T1 value in degrees Celsius.</param>
        public void updateTemp1(double temp1DegC)
        {
            if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
            {
                vitalsBridge.t1 = temp1DegC;
            }
        }

        /// <summary>
        /// Update VitalsBridge device with a T2 value.
        /// </summary>
        /// <param name="temp2DegC">T2 value in degrees Celsius.</param>
        public void updateTemp2(double temp2DegC)
        {
            if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
            {
                vitalsBridge.t2 = temp2DegC;
            }
        }

        /// <summary>
        /// Retrieves position in samples list to start evaluating samples going forward
        /// </summary>
        /// <param name="samples">List of time-stamp/wave-data samples</param>
        /// <param name="lastTimeStamp">Last wave sample's time stamp (there can be multiple samples across in samples list with same time stamp</param>
        /// <returns> Index into sample list</returns>
        private int getWaveIndex(List<KeyValuePair<int, int>> samples, int lastTimeStamp)
        {
            // Rule: returns the last index whose time stamp is at or below lastTimeStamp. If every
            // sample is newer, it returns 0.
            if (samples.Count == 0)
            {
                return 0;
            }
            
            int index = samples.Count - 1;
            try
            {
                bool lastTimeStampFound = false;
                while (!lastTimeStampFound && index >= 0)
                {
                    if (samples[index].Key > lastTimeStamp)
                    {
                        index--;
                    }
                    else
                    {
                        lastTimeStampFound = true;
                    }
                }
                
                // When every sample is newer than lastTimeStamp, all of them are examined. For
                // stamps {10,20,30} and last = 5, index becomes 0.
                if (!lastTimeStampFound)
                {
                    index = 0;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("getWaveIndex Exception: " + ex.Message);
            }

            return index;
        }
        
        /// <summary>
        /// Appends wave form samples from controller to list of samples send to VitalsBridge
        /// </summary>
        /// <param name="samples">Wave form samples from controller to write to waveformXml</param>
        /// <param name="lastTimeStamp">Last time stamp used on wave form samples</param>
        /// <param name="timeMS">Time in msec since last waveform sample was sent - used to determine when it is time to sample next waveform sample</param>
        /// <param name="samplePeriodMS">Wave sample rate</param>
        /// <param name="source">Source of samples - used for debug messages</param>
        /// <returns>Wave form samples from controller to write to waveformXml</returns>
        private List<int> prepareWaveData(List<KeyValuePair<int, int>> samples, ref int lastTimeStamp, ref int timeMS, int samplePeriodMS, string source)
        {
            List<int> pressedToSend = new List<int>();
            try
            {
                int sampleCount = 0;
                // localTimeStamp advances through every newer sample, but lastTimeStamp moves only
                // when a sample is actually sent.
                int localTimeStamp = lastTimeStamp;
                string dtStr = "";
                int index = getWaveIndex(samples, lastTimeStamp);
                if (debugWave)
                {
                    dtStr = source + " dt: ";
                    Console.WriteLine("# wave samples to evaluate in " + source + ": " + (samples.Count - index));
                }
                for (int i = index; i < samples.Count; i++)
                {
                    KeyValuePair<int, int> waveSample = samples[i];

                    // Only strictly newer stamps count. Duplicate stamps and stamps at or before
                    // lastTimeStamp add no time and are never sent.
                    if (waveSample.Key > localTimeStamp && waveSample.Key > lastTimeStamp)
                    {
                        // Accumulate time since last wave sample was sent
                        timeMS += (waveSample.Key - localTimeStamp);
                        localTimeStamp = waveSample.Key;
                        if (timeMS >= samplePeriodMS)
                        {
                            // Send this wave sample because we're exceeding the sample rate
                            if (debugWave)
                            {
                                dtStr += timeMS.ToString() + ",";
                            }
                            // Subtracting the period instead of zeroing it keeps the leftover
                            // time, so the average send rate matches the period even when the
                            // stamps are uneven.
                            timeMS -= samplePeriodMS;
                            pressedToSend.Add(waveSample.Value);

                            lastTimeStamp = waveSample.Key;
                            sampleCount++;
                        }
                        // A gap of more than 250 ms clears the accumulated time so one long pause
                        // does not trigger a burst of catch-up sends. 250 is the top of the ABP
                        // sampling range noted above.
                        if (timeMS > 250)
                        {
                            // Reset our counter of how many ms since last wave sample, because 250 ms has elapsed since last wave sample was written from queue
                            timeMS = 0;
                            Console.WriteLine("Wrn: > 250 ms after last wave sample.");
                        }
                    }
                }

                // Only the newest 40 values are kept; older ones are dropped from the front of the
                // list. For 55 collected samples, the first 15 are removed.
                if (sampleCount > MaxSamplesToTransfer)
                {
                    // If we accumulated more samples to send than we allow, then reduce number.
                    // Else we have no other choice but to remove aged wave samples that will not be used to send out to VBi in time.
                    Console.WriteLine("Wrn: " + sampleCount + " " + source + " samples to send. Only sending latest " + MaxSamplesToTransfer);
                    pressedToSend.RemoveRange(0, sampleCount - MaxSamplesToTransfer);
                }
                if (debugWave)
                {
                    Console.WriteLine(dtStr);
                }

                // When nothing was sent, the stamp jumps to the newest sample, so the same backlog
                // is not evaluated again on the next call; the time gathered so far counts toward
                // the next send.
                if (sampleCount == 0 && samples.Count > 0)
                {
                    lastTimeStamp = samples.Last().Key;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error " + source + ": " + ex.Message);
            }
            return pressedToSend;
        }

        /// <summary>
        /// Get/Set SpO2 calibration target
        /// </summary>
        public int spo2CalTarget
        {
            get
            {
                // This returns -1 whenever SpO2 calibration is not active, not the SpO2 value.
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted && vitalsBridge.spo2Calibrating)
                {
                    return vitalsBridge.spO2;
                }
                else
                {
                    return -1;
                }
            }
            set
            {
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted && vitalsBridge.spo2Calibrating)
                {
                    vitalsBridge.spO2 = value;
                }
            }
        }

        /// <summary>
        /// Set SpO2 calibration state, false to stop sending calibration targets, true to begin sending calibration targets
        /// </summary>
        /// <param name="calibrating">If calibrating is true, then calibration data will be swtiched to spo2CalTarget instead of sending default existing spO2 value</param>
        public void setSpO2CalibrationState(bool calibrating)
        {
            if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
            {
                vitalsBridge.spo2Calibrating = calibrating;
            }
        }

        /// <summary>
        /// Get/Set CO2 calibration target
        /// </summary>
        public double co2CalTarget
        {
            get
            {
                // This returns -1 whenever CO2 calibration is not active.
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted && vitalsBridge.co2Calibrating)
                {
                    return vitalsBridge.co2Target;
                }
                else
                {
                    return -1;
                }
            }
            set
            {
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted && vitalsBridge.co2Calibrating)
                {
                    vitalsBridge.co2Target = value;
                }
            }
        }

        /// <summary>
        /// Set CO2 calibration state, false to stop sending calibration targets, true to begin sending calibration targets
        /// </summary>
        /// <param name="calibrating">If calibrating is true, then calibration data will be swtiched to co2CalTarget instead of sending default existing co2 value</param>
        public void setCO2CalibrationState(bool calibrating)
        {
            if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
            {
                vitalsBridge.co2Calibrating = calibrating;
            }
        }

        /// <summary>
        /// Get/Set Temperature calibration target
        /// </summary>
        public double temperatureCalTarget
        {
            get
            {
                // This returns -1 whenever temperature calibration is not active.
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted && vitalsBridge.temperatureCalibrating)
                {
                    return vitalsBridge.temperatureTarget;
                }
                else
                {
                    return -1;
                }
            }
            set
            {
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted && vitalsBridge.temperatureCalibrating)
                {
                    vitalsBridge.temperatureTarget = value;
                }
            }
        }

        /// <summary>
        /// Set Temperature calibration state, false to stop sending calibration targets, true to begin sending calibration targets
        /// </summary>
        /// <param name="calibrating">If calibrating is true, then calibration data will be swtiched to temperatureCalTarget instead of sending default existing temperature value</param>
        public void setTemperatureCalibrationState(bool calibrating)
        {
            if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
            {
                vitalsBridge.temperatureCalibrating = calibrating;
            }
        }

        /// <summary>
        /// Update Waveform shape samples of ECG 
        /// </summary>
        /// <param name="samples">List of waveform samples to display where each KeyValuePair is time stamp (significant digits of six, e.g 214705 is 21:47:05) and waveform sample</param>
        public void updateECGWaveSamples(List<KeyValuePair<int, int>> samples)
        {
            try
            {
                // ECG samples are not sent while CO2 calibration is running, the same gate as the
                // CO2 waveform.
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted && !vitalsBridge.co2Calibrating)
                {
                    List<int> pressedToSend = prepareWaveData(samples, ref ecgLastTimeStamp, ref ecgSampleTimer, ECGSamplingRate, "updateECGWaveSamples");
                    List<int> scaledSample = new List<int>(pressedToSend.Count);
                    string logStr = "ECG: ";
                    foreach (int ecgdata in pressedToSend)
                    {
                        // Send ECG waveform
                        double sample = ECGScale * ecgdata + ECGOffset;
                        if (debugWave)
                        {
                            logStr += Convert.ToInt32(sample) + ",";
                        }
                        if (sample < ECGScaleMin)
                        {
                            sample = ECGScaleMin;
                        }

                        if (sample > ECGScaleMax)
                        {
                            sample = ECGScaleMax;
                        }

                        scaledSample.Add((int)sample);
                    }

                    if (scaledSample.Count > 0)
                    {
                        vitalsBridge.setECGWaveform(scaledSample);
                    }

                    if (debugWave)
                    {
                        Console.WriteLine(logStr);
                    }
                }
            }
            catch (Exception ex)
            {
                logDataOut("Warning, cannot send a segment of ECG waveform data.");
                Console.WriteLine("updateECGWaveSamples: " + ex.Message);
            }
        }

        /// <summary>
        /// Update Waveform shape samples of Co2.
        /// </summary>
        /// <param name="samples">List of waveform samples to display where each KeyValuePair is time stamp (significant digits of six, e.g 214705 is 21:47:05) and waveform sample</param>
        public void updateCO2WaveSamples(List<KeyValuePair<int, int>> samples)
        {
            try
            {
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted && !vitalsBridge.co2Calibrating)
                {
                    List<int> pressedToSend = prepareWaveData(samples, ref co2LastTimeStamp, ref co2SampleTimer, PointOfCareSamplingRate, "updateCO2WaveSamples");
                    List<double> scaledSample = new List<double>(pressedToSend.Count);
                    string logStr = "CO2: ";
                    foreach (int sample in pressedToSend)
                    {
                        double co2 = Co2_Scale * sample; // Convert pressure to co2 mmHg
                        if (co2 < 0)
                        {
                            // CO2 is clamped to the range 0 to 80 mmHg.
                            co2 = 0;
                        }
                        else if (co2 > 80)
                        {
                            co2 = 80;
                        }
                        scaledSample.Add(co2);
                        if (debugWave)
                        {
                            logStr += Convert.ToInt32(co2) + ",";
                        }
                    }

                    if (scaledSample.Count > 0)
                    {
                        vitalsBridge.setCO2Waveform(scaledSample);
                    }

                    if (debugWave)
                    {
                        Console.WriteLine(logStr);
                    }
                }
            }
            catch (Exception ex)
            {
                logDataOut("Warning, cannot send a segment of CO2 waveform data.");
                Console.WriteLine("updateCO2WaveSamples: " + ex.Message);
            }
        }

        /// <summary>
        /// Update Waveform shape samples of ABP.
        /// </summary>
        /// <param name="samples">List of waveform samples to display where each KeyValuePair is time stamp (significant digits of six, e.g 214705 is 21:47:05) and waveform sample</param>
        public void updateIBPWaveSamples(List<KeyValuePair<int, int>> samples, InvasivePressureType ibpType, int offsetMmhg, bool isFlatline)
        {
            try
            {
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
                {
                    // With legacy zeroing and a flatline, two zero samples are sent in place of
                    // the real samples. The sample timers and last stamps for that pressure are
                    // left unchanged.
                    if (vitalsBridge.useLegacyZeroing && isFlatline)
                    {
                        List<int> zeroSample = new List<int>();
                        zeroSample.Add(0);
                        zeroSample.Add(0);
                        vitalsBridge.setPressureWaveform(ibpType, zeroSample);
                    }
                    else
                    {
                        List<int> pressedToSend;                        
                        int maxMMHG;
                        // Raw pressure samples are multiplied by IBPWaveScaleFactor to obtain pressure in mmHg
                        if (ibpType == InvasivePressureType.ABP)
                        {
                            pressedToSend = prepareWaveData(samples, ref abpLastTimeStamp, ref abpSampleTimer, IBPSamplingRate, "update" + ibpType.ToString() + "WaveSamples");
                            maxMMHG = IBPArterialMaxMMHG;
                        }
                        else if (ibpType == InvasivePressureType.CVP)
                        {
                            pressedToSend = prepareWaveData(samples, ref cvpLastTimeStamp, ref cvpSampleTimer, IBPCVPSamplingRate, "update" + ibpType.ToString() + "WaveSamples");
                            maxMMHG = IBPCVPMaxMMHG;
                        }
                        else //(ibpType == InvasivePressureType.PAP)
                        {
                            pressedToSend = prepareWaveData(samples, ref papLastTimeStamp, ref papSampleTimer, IBPSamplingRate, "update" + ibpType.ToString() + "WaveSamples");
                            maxMMHG = IBPPulmMaxMMHG;
                        }
                        string logStr = ibpType.ToString() + ": ";
                        List<int> scaledSample = new List<int>(pressedToSend.Count);
                        foreach (int sample in pressedToSend)
                        {
                            // The mmHg offset is added after rounding, and only the upper limit is
                            // capped, so a negative pressure passes through unchanged.
                            int pressure = (int)Math.Round(IBPWaveScaleFactor * sample) + offsetMmhg;
                            if (pressure > maxMMHG)
                            {
                                pressure = maxMMHG;
                            }
                            scaledSample.Add(pressure);
                            if (debugWave)
                            {
                                logStr += pressure + ",";
                            }
                        }

                        if (scaledSample.Count > 0)
                        {
                            vitalsBridge.setPressureWaveform(ibpType, scaledSample);
                        }

                        if (debugWave)
                        {
                            Console.WriteLine(logStr);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                logDataOut("Warning, cannot send a segment of IBP waveform data.");
                Console.WriteLine("updateIBPWaveSamples: " + ex.Message);
            }
        }

        /// <summary>
        /// This sends the zero-pressure override only when legacy zeroing is off. In legacy mode,
        /// zeroing is done by the flatline samples in updateIBPWaveSamples.
        /// </summary>
        public void sendIBPWaveZero(bool sendZeroOverride, InvasivePressureType ibpType)
        {
            if (!vitalsBridge.useLegacyZeroing)
            {
                vitalsBridge.setZeroPressureOverride(sendZeroOverride, ibpType);
            }
        }

        /// <summary>
        /// Member to send command to zero out existing co2 waveform
        /// </summary>
        public void sendCO2WaveZero()
        {
            vitalsBridge.setCO2Zero();
        }

        /// <summary>
        /// If particular device has new data available to retrieve from its log
        /// </summary>
        /// <param name="deviceType">Type of device to check for</param>
        /// <returns>Turn if new data is available, else false</returns>
        public bool newLogDataAvailable(DeviceType deviceType)
        {
            Device device;
            return deviceMap.TryGetValue(deviceType, out device) && device.isNewDataAvailableInLog();
        }

        /// <summary>
        /// Used to re-send vitals that only are updated when they change, such as changes in the ECG Label, RR labels, or temperature labels.
        /// This is used when an abrupt change is detected, even if it does not come from the file, to force updating the vitals as soon as
        /// possible rather than wait for recorded variation in the file.  
        /// </summary>
        public void resendNonwaveVitals()
        {
            if(vitalsBridge.isStarted)
            {
                vitalsBridge.sendNonWaveFormVitals();
            }
        }

        /// <summary>
        /// Request spO2 session info, e.g. calibration status, and2 scale factor
        /// </summary>
        public void requestSpO2Calibration()
        {
            vitalsBridge.configSpO2Info();
        }

        /// <summary>
        /// Used to re-send the spo2 scale factor because spo2 calibration status can be reset after a calibration process, or re-sending can be forced with this set.
        /// This is used when an abrupt change is detected, even if it does not come from the file, to force updating the vitals as soon as
        /// possible rather than wait for recorded variation in the file.  
        /// </summary>
        public void resendSpO2ScaleFactor()
        {
            if(vitalsBridge.isInitializing || vitalsBridge.isStarted)
            {
                vitalsBridge.sendPlethScalingFactor();
            }
        }

        /// <summary>
        /// Set spO2 calibration data for a Masimo Rad-87 tool
        /// </summary>
        /// <param name="calData">Calibration data to use for Masimo Rad-87</param>
        public void setSpO2CalData(CalData calData)
        {
            if (isDeviceValid(DeviceType.VitalsBridge))
            {
                vitalsBridge.spo2CalData = calData;
            }
        }

        /// <summary>
        /// Get spO2 calibration data currently being used for a Masimo Rad-87 tool
        /// </summary>
        /// <returns>Calibration data being used for Masimo Rad-87</returns>
        public CalData getSpO2CalData()
        {
            return vitalsBridge.spo2CalData;
        }

        /// <summary>
        /// Request CO2 session info, e.g. calibration status, and2 scale factor
        /// </summary>
        public void requestCO2Calibration()
        {
            vitalsBridge.configCO2Info();
        }

        /// <summary>
        /// Set co2 calibration data for a Masimo Rad-87 tool
        /// </summary>
        /// <param name="calData">Calibration data to use for Masimo Rad-87</param>
        public void setCO2CalData(CalData calData)
        {
            if (isDeviceValid(DeviceType.VitalsBridge))
            {
                vitalsBridge.co2CalData = calData;
            }
        }

        /// <summary>
        /// Get CO2 calibration data currently being used for a Masimo Rad-87 tool
        /// </summary>
        /// <returns>Calibration data being used for Masimo Rad-87</returns>
        public CalData getCO2CalData()
        {
            return vitalsBridge.co2CalData;
        }

        /// <summary>
        /// Get Temperature calibration data currently being used for a TempTroll
        /// </summary>
        /// <returns>Calibration data being used for TempTroll</returns>
        public CalData getTemperatureCalData()
        {
            return vitalsBridge.temperatureCalData;
        }

        /// <summary>
        /// Set Temperature calibration data for a TempTroll
        /// </summary>
        /// <param name="calData">Calibration data to use for TempTroll</param>
        public void setTemperatureCalData(CalData calData)
        {
            if (isDeviceValid(DeviceType.VitalsBridge))
            {
                vitalsBridge.temperatureCalData = calData;
            }
        }

        /// <summary>
        /// Member to set VitalsBridge device debugging state
        /// </summary>
        /// <param name="device">Device to adjust</param>
        /// <param name="setDebug">True to enable debugging or false to disable debugging for this device</param>
        public void vbDebug(string device, bool setDebug)
        {
            vitalsBridge.setDebug(device, setDebug);
        }

        /// <summary>
        /// Member to set debug information shown when writing waveforms
        /// </summary>
        /// <param name="setDebug">True to enable debugging information to be shown from analyzing waveform timestamps</param>
        public void debugOutgoingWaveforms(bool setDebug)
        {
            debugWave = setDebug;
        }

        /// <summary>
        /// Check for and parse/process all messages coming from vitalsBridge
        /// </summary>
        private void parseIncomingMessages()
        {
            // Receive runs before the connection check, so a read is tried on every call even when
            // the link is down.
            vbComm.Receive();
            if (vbComm.isConnected)
            {
                if (vbComm.dataHasBeenReceived)
                {
                    dataRecvd += vbComm.dataReceived;

                    // Any bytes ahead of the first '[' are dropped so the buffer starts on a
                    // message boundary.
                    if (!dataRecvd.StartsWith("[") && dataRecvd.Contains("["))
                    {
                        dataRecvd = dataRecvd.Substring(dataRecvd.IndexOf("["));
                        Console.WriteLine("Cleaned Data Recv: " + dataRecvd);
                    }
                    else if (!dataRecvd.Contains("["))
                    {
                        // Data does not contain any response message args, e.g. [Challenge=<...>, so toss the remaining data.
                        dataRecvd = "";
                    }

                    // A buffer that starts with '[' and has an '@' but no ']' is thrown away whole
                    // as malformed; one with no '@' yet waits for the rest of its reply.
                    if (dataRecvd.StartsWith("[") && dataRecvd.Contains("@") && !dataRecvd.Contains("]"))
                    {
                        // Pop this message, because it is incomplete
                        dataRecvd = "";
                    }

                    // Messages end at '@'. Each pass hands everything before the first '@' to the
                    // device and keeps the rest. For example, "[A]@[B]@" gives "[A]" and then
                    // "[B]".
                    while (dataRecvd.StartsWith("[") && dataRecvd.Contains("]") && dataRecvd.Contains("@"))
                    {
                        int idx = dataRecvd.IndexOf("@");
                        string msg = dataRecvd.Substring(0, idx);

                        vitalsBridge.processResponse(msg);

                        // idx comes from IndexOf on this same string, so this test is always true
                        // and Substring(idx + 1) is at most the empty string.
                        if (idx < dataRecvd.Length)
                        {
                            dataRecvd = dataRecvd.Substring(idx + 1);
                            if (vbComm.dataHasBeenReceived)
                            {
                                dataRecvd += vbComm.dataReceived;
                            }
                        }
                    }

                    // A message left unfinished after the loop is kept for the next read to
                    // complete; anything else is discarded.
                    dataRecvd = dataRecvd.StartsWith("[") ? dataRecvd : "";
                }
            }
        }

        /// <summary>
        /// Properties used in VitalsBridgeController class
        /// </summary>
        private VitalsBridgeDevice vitalsBridge
        {
            get
            {
                // The direct indexer throws KeyNotFoundException when no bridge device is in the
                // map. It is not a TryGetValue lookup.
                return ((VitalsBridgeDevice)deviceMap[DeviceType.VitalsBridge]);
            }
        }

        public bool spO2RatioOverride
        {
            get
            {
                return vitalsBridge.spO2RatioOverride;
            }
            set
            {
                vitalsBridge.spO2RatioOverride = value;
            }
        }

        /// <summary>
        /// Member to check current vitalsBridge Device connection state (either valid IP Address, valid comm port, or Connected))
        /// </summary>
        private vbc.VitalsBridgeComm vbComm;
        public string ipAddrOrComPortName
        {
            get
            {
                vbc.VitalsBridgeCommType commSource = vbComm.connectionInfo.commSource;
                if (commSource.Equals(vbc.VitalsBridgeCommType.Serial))
                {
                    return vbComm.connectionInfo.serialPort;
                }
                else if (commSource.Equals(vbc.VitalsBridgeCommType.Eth) || commSource.Equals(vbc.VitalsBridgeCommType.Wifi))
                {
                    return vbComm.connectionInfo.ipAddress.ToString();
                }
                // Comm types other than serial, Ethernet or WiFi give an empty string.
                return "";
            }
        }

        /// <summary>
        /// Member to get the telemetry communication type (serial, WiFi, or Ethernet)
        /// </summary>
        public vbc.VitalsBridgeCommType dataCommSource
        {
            get
            {
                return vbComm.connectionInfo.commSource;
            }
        }

        /// <summary>
        /// Member to retrive the current battery level
        /// </summary>
        public double battLvl
        {
            get
            {
                if (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted)
                {
                    return vitalsBridge.getBattLvl();
                }
                else
                {
                    // -1 means the device is invalid or not started, not a battery reading.
                    return -1;
                }
            }
        }

        /// <summary>
        /// Member to retrive the current power state
        /// </summary>
        public Boolean onPwr
        {
            get
            {
                return (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted && vitalsBridge.getOnPwr());
            }
        }

        /// <summary>
        /// Member to check if an NIBP Cuff is in use, used to determine if CO2 needs to be zeroed (termination NIPB cuff)
        /// </summary>
        public Boolean cuffCO2Alert
        {
            get
            {
                return (isDeviceValid(DeviceType.VitalsBridge) && vitalsBridge.isStarted && vitalsBridge.checkNIBPCuffOrCO2Supply);
            }
        }

        /// <summary>
        /// Member to read and set the current calibration tool type selected in the VitalsBridge Service and Setup UI
        /// </summary>
        private SelectedCalType selCalType;
        public SelectedCalType selectedCalType
        {
            get
            {
                return selCalType;
            }
            set
            {
                selCalType = value;
            }
        }

        /// <summary>
        /// Member to check for the presence of valid and attached SpO2 sensor cabling (RAD-8 or RAD-87)
        /// </summary>
        public Boolean checkSpO2Probe
        {
            get
            {
                return vitalsBridge.checkSpO2Probe;
            }
        }

        /// <summary>
        /// Member to check for VitalsBridge firmware support of ECG (firmware version must be 2.2.16 or 2.2.17)
        /// </summary>
        public ECGCompatiblityState ecgCompatibility
        {
            get
            {
                // An empty version means it has not been reported yet. It is requested and the
                // state is Unknown until a reply arrives.
                if (string.IsNullOrEmpty(vitalsBridge.firmwareVersion))
                {
                    // requests for this come on a scheduled cycle every 5 seconds.
                    // thus, we don't need to poll it at high frequency
                    if (vitalsBridge.isStarted)
                    {
                        vitalsBridge.requestFirmwareVer();
                    }
                    return ECGCompatiblityState.Unknown;
                }
                else if (vitalsBridge.firmwareVersion.Contains("2.2.16") || vitalsBridge.firmwareVersion.Contains("2.2.17"))
                {
                    return ECGCompatiblityState.Compatible;
                }
                return ECGCompatiblityState.Incompatible;
            }
        }


        /// <summary>
        /// Member to check for VitalsBridge firmware support of automatic streaming mode when enabling the serial comm port
        /// </summary>
        public bool autoStreamingAvailable
        {
            get
            {
                // This reads firmwareVersion with no empty check, unlike ecgCompatibility.
                return vitalsBridge.firmwareVersion.Contains("2.2.17");
            }
        }
        
        /// <summary>
        /// Member to set and get the SpO2 scale factor in the VitalsBridge DGG
        /// </summary>
        public int spo2ScaleFactor
        {
            get
            {
                return vitalsBridge.spO2ScaleFactor;
            }
            set
            {
                vitalsBridge.spO2ScaleFactor = value;
            }
        }

        /// <summary>
        /// SpO2 calibrations stored only in the controller, returns any of the four defualt calibrations or a calibration retreived from the RAD-87 sensor, excluding any calibrations sent by the ApolloPro system
        /// </summary>
        public List<string> spo2CustomCalNames
        {
            get
            {
                return vitalsBridge.spo2CustomCalNames;
            }
        }

        /// <summary>
        /// SpO2 calibrations stored only in the controller, returns any of the defualt calibrations, retreived from the RAD-87, or sent by the ApolloPro system
        /// </summary>
        public List<string> spo2AllCalNames
        {
            get
            {
                return vitalsBridge.spo2AllCalNames;
            }
        }

        /// <summary>
        /// CO2 calibrations stored only in the controller, returns any of the four defualt calibrations or a calibration retreived from the RAD-87 sensor, excluding any calibrations sent by the ApolloPro system
        /// </summary>
        public List<string> co2CustomCalNames
        {
            get
            {
                return vitalsBridge.co2CustomCalNames;
            }
        }

        /// <summary>
        /// CO2 calibrations stored only in the controller, returns any of the defualt calibrations, retreived from the RAD-87, or sent by the ApolloPro system
        /// </summary>
        public List<string> co2AllCalNames
        {
            get
            {
                return vitalsBridge.co2AllCalNames;
            }
        }

        /// <summary>
        /// Temperature calibrations stored only in the controller, returns any of the four defualt calibrations or a calibration retreived from the RAD-87 sensor, excluding any calibrations sent by the ApolloPro system
        /// </summary>
        public List<string> temperatureCustomCalNames
        {
            get
            {
                return vitalsBridge.temperatureCustomCalNames;
            }
        }

        /// <summary>
        /// Temperature calibrations stored only in the controller, returns any of the defualt calibrations, retreived from the RAD-87, or sent by the ApolloPro system
        /// </summary>
        public List<string> temperatureAllCalNames
        {
            get
            {
                return vitalsBridge.temperatureAllCalNames;
            }
        }

        /// <summary>
        /// CO2, SpO2, and Temperature selecting calibration by its string name, e.g. Adult
        /// If the controller obtains new spo2/co2 calibrations from the RAD-87, it will automatically assign selectedSpO2Cal to "Current", the calibration with the most recent data starting at the RAD-87's base address
        /// This will also configure the Masimo Rad-87 meter to reflect the current calibration name should this call precede a call to setSpO2CalData()
        /// </summary>
        /// <seealso cref="spo2CustomCalNames"/>
        /// <seealso cref="spo2AllCalNames"/>
        public string selectedCal
        {
            get
            {
                // Which device field this reads or writes depends on selectedCalType, which must
                // be set first. With None it only logs a message.
                if (selectedCalType.Equals(SelectedCalType.CO2))
                {
                    return vitalsBridge.co2SelectedCal;
                }
                else if(selectedCalType.Equals(SelectedCalType.SpO2))
                {
                    return vitalsBridge.spo2SelectedCal;
                }
                else if (selectedCalType.Equals(SelectedCalType.Temperature))
                {
                    return vitalsBridge.temperatureSelectedCal;
                }
                else
                {
                    logDataOut("Cannot return a selected calibration, because the calibration type is set to None.");
                    return String.Empty;
                }
            }
            set
            {
                try
                {
                    if (selectedCalType.Equals(SelectedCalType.CO2))
                    {
                        vitalsBridge.co2SelectedCal = value;
                    }
                    else if(selectedCalType.Equals(SelectedCalType.SpO2))
                    {
                        vitalsBridge.spo2SelectedCal = value;
                    }
                    else if (selectedCalType.Equals(SelectedCalType.Temperature))
                    {
                        vitalsBridge.temperatureSelectedCal = value;
                    }
                    else
                    {
                        logDataOut("Cannot set selected calibration to " + value + ", because the calibration type is set to None.");
                    }
                }
                catch(Exception ex)
                {
                    logDataOut("Cannot return a selected calibration, to " + value + ", " + ex.Message);
                    return;
                }
            }
        }

        /// <summary>
        /// Remove a calibration from the list of avaialble SpO2 and CO2 calibrations stored in the controller (should not be one of the default calibrations nor sent from the ApolloPro simulator)
        /// </summary>
        /// <param name="calName">Name of the calibration to remove</param>
        public void removeCal(string calName)
        {
            // The calibration list used is chosen by selectedCalType; with None, nothing is
            // removed.
            if (selectedCalType.Equals(SelectedCalType.CO2))
            {
                vitalsBridge.removeCO2Cal(calName);
            }
            else if(selectedCalType.Equals(SelectedCalType.SpO2))
            {
                vitalsBridge.removeSpO2Cal(calName);
            }
            else if (selectedCalType.Equals(SelectedCalType.Temperature))
            {
                vitalsBridge.removeTemperatureCal(calName);
            }
            else
            {
                logDataOut("Cannot remove selected calibration " + calName + ", because the calibration type is set to None.");
                return;
            }

        }

        /// <summary>
        /// Member that is driven with an external ticking clock (@1ms typically) primarily to figure out how much time has elapsed since last waveform was sent to enable sending next waveform at sampling rate
        /// </summary>
        public long timeIncrementMsec
        {
            set
            {
                // The total never resets, so every periodic check below is measured from the first
                // increment this controller received, not from when the device started.
                time_msec += value;
                timer_interval = value; // used for debug purposes, to figure out what interval we read values in and setting sample timer

                if (isDeviceValid(DeviceType.VitalsBridge))
                {

                    // Queued commands are sent before replies are parsed on the same tick, so a
                    // reply to something sent now is read on a later tick.
                    vitalsBridge.sendCmdsToVitalsBridge();
                    parseIncomingMessages();

                    // Need to trigger every 5 secs to not timeout on VitalsBridge C151.
                    if (time_msec % (NonWaveformDataSendPeriod * 1000) == 0) // Every 5 secs, send nonwaveform vitals
                    {
                        // checkIfOK runs whether or not the device is started; the vitals and
                        // firmware steps below need it started.
                        vitalsBridge.checkIfOK();

                        if (vitalsBridge.isStarted)
                        {
                            vitalsBridge.sendNonWaveFormVitals();
                        
                            // The firmware version is asked for again on every 5 second cycle
                            // until it is no longer empty.
                            if (vitalsBridge.firmwareVersion.Equals(""))
                            {
                                vitalsBridge.requestFirmwareVer();
                            }

                            // Battery level is also requested here only while the total is under
                            // 10000 ms. That gives early readings at 5000 ms, before the 10 second
                            // battery period below first fires at 10000 ms.
                            if (time_msec < 10000)
                            {
                                vitalsBridge.requestBattLvl();
                            }
                        }
                    }

                    if (vitalsBridge.isStarted)
                    {
                        // Battery level is requested every 10000 ms; at 10000 ms this and the
                        // early request above both fire.
                        if (time_msec % (BatteryRequestPeriod * 1000) == 0) // Every 10 secs, request battery status
                        {
                            vitalsBridge.requestBattLvl();
                        }

                        if (time_msec % (LogIntervalSeconds * 1000) == 0) // Log SpO2 LED usage every 2.5 minutes (or 150000 msecs)
                        {
                            vitalsBridge.logSpO2LEDLevels();
                            vitalsBridge.logLongCmds();
                        }

                        // This is true only at 10000 and 20000 ms, so available memory is logged
                        // twice per controller lifetime.
                        if (time_msec <= 20000 && time_msec % 10000 == 0) // Log available memory on controller only at times 10 seconds and 20 seconds after starting
                        {
                            vitalsBridge.logAvailMem();
                        }

                        // Every 600000 ms, which is 10 minutes at 1 ms ticks, the comm link is
                        // reset while the device is started.
                        if (time_msec % 600000 == 0) // Every 10 minutes (600,000 msecs), actively re-open and close (every 10 min) comm ports) for VitalsBridge, because VBi team discovered bug in DGG device where it doesn't recognize serial com port when it goes from low power state to normal state (e.g. gap in sending messages to it), must send data to reset it back to normal state where it can properly accept incoming msgs from comm port again
                        {
                            vitalsBridge.resetComm();
                        }
                    }
                }
            }
        }


        /************************* PRIVATE MEMBERS *************************/
        private string dataRecvd = "";

        /// <summary> 
        /// Constants
        /// </summary>
        // All of the sampling rates depend on timeIncrementMsec being incremented every 1 ms
        private const int PointOfCareSamplingRate = 40; // ms, sampling rate for co2/spO2 in mindray MD9, per waveform spec doc
        private const int IBPSamplingRate = 20; // ms
        /// <summary>
        /// CVP is sampled at twice the IBP period: 2 × 20 = 40 ms.
        /// </summary>
        private const int IBPCVPSamplingRate = (IBPSamplingRate * 2); // ms
        private const int ECGSamplingRate = 10; // ms, sampling rate VitalsBridge expects for ECG samples

        private const int IBPArterialMaxMMHG = 300;
        private const int IBPPulmMaxMMHG = 100;
        private const int IBPCVPMaxMMHG = 100;
        private const double IBPWaveScaleFactor = 0.0002447175673768642; // Raw IBP sample to mmHg
        private const double ECGScale = 0.11067567567567567; // ECG scale for value pulled from "Ax + B" conversion.
        private const double ECGOffset = -795; // ECG offset for constant value pulled from "Ax + B" conversion.
        private const int ECGScaleMax = 4095;
        private const int ECGScaleMin = 0;
        private const int NonWaveformDataSendPeriod = 5; // Send non-wave vitals vbi #3 every 5 seconds

        // Max samples that can be sent at one time for latest data resend:
        private const int MaxSamplesToTransfer = 40;
        private const int BatteryRequestPeriod = 10; // Request battery info from DGG every 10 seconds to adjust
        private const int LogIntervalSeconds = 150; // Every 2.5 minutes, log spO2 LED levels of the DGG
        internal const double Co2_Scale = 0.00017803410230692076; // mmHg

        /// <summary>
        /// This is set by debugOutgoingWaveforms and gates all the per-sample debug strings.
        /// </summary>
        private bool debugWave = false;
    }

    public static class XMLHelper
    {

        /// <summary>
        /// Returns a string value for a given node given the XMLTextReader
        /// </summary>
        /// <param name="reader">vitalsBridge xml reader to get string for node</param>
        /// <returns>XML node value retrieved</returns>
        /// <exception cref="ArgumentNullException">If reader provides invalid XML value, exception will be thron.</exception>
        public static string getXMLText(XmlTextReader reader)
        {
            // This reads forward until a Text node, or to the end of input, where the throw below
            // reports it.
            while (reader.NodeType != XmlNodeType.Text && !reader.EOF)
            {
                reader.Read();
            }

            if (reader.NodeType == XmlNodeType.Text)
            {
                return reader.Value;
            }
            else
            {
                throw new ArgumentNullException("Invalid XML value");
            }
        }

        /// <summary>
        /// Returns an int value for a given node given the XMLTextReader
        /// </summary>
        /// <param name="reader">vitalsBridge xml reader to get int for node</param>
        /// <returns>XML node value retrieved</returns>
        /// <exception cref="System.ArgumentException">If reader provides invalid XML value, exception will be thron.</exception>
        public static int getXMLIntVal(XmlTextReader reader)
        {
            while (reader.NodeType != XmlNodeType.Text && !reader.EOF)
            {
                reader.Read();
            }

            if (reader.NodeType == XmlNodeType.Text)
            {
                try
                {
                    // Invariant culture makes the parse independent of the machine's regional
                    // settings. A non-numeric value throws FormatException.
                    return Convert.ToInt32(reader.Value, System.Globalization.CultureInfo.InvariantCulture);
                }
                catch (Exception ex)
                {
                    throw ex;
                }
            }
            else
            {
                throw new ArgumentNullException("Invalid XML value");
            }
        }

        /// <summary>
        /// Returns an double value for a given node given the XMLTextReader
        /// </summary>
        /// <param name="reader">vitalsBridge xml reader to get double for node</param>
        /// <returns>XML node value retrieved</returns>
        /// <exception cref="System.ArgumentException">If reader provides invalid XML value, exception will be thron.</exception>
        public static double getXMLDoubleVal(XmlTextReader reader)
        {
            while (reader.NodeType != XmlNodeType.Text && !reader.EOF)
            {
                reader.Read();
            }

            if (reader.NodeType == XmlNodeType.Text)
            {
                try
                {
                    // Invariant culture means '.' is always the decimal separator, whatever the
                    // regional settings.
                    return Convert.ToDouble(reader.Value, System.Globalization.CultureInfo.InvariantCulture);
                }
                catch (Exception ex)
                {
                    throw ex;
                }
            }
            else
            {
                throw new ArgumentNullException("Invalid XML value");
            }

        }
    }
}
