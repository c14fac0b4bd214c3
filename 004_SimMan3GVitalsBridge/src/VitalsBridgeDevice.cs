/*
 * Connects a patient-simulator session to a VitalsBridge unit over the serial or UDP link chosen
 * in settings, and turns simulated vital signs into "[TAG]value@" text commands. Setters and
 * waveform methods clamp or convert their values, then hand each command to sendCommand.
 * sendCommand queues it only in an allowed state, and sendCmdsToVitalsBridge later sends the queue
 * in batches. Handshake and stop commands (ENABLE, DISABLE, ASSOC, STATUS, VER, GET_BATT) skip the
 * queue and go straight to vbComm.Send. Replies come back through processResponse, which moves
 * deviceState through Invalid, Initializing, Started and Stopped; pings refill vbPingOK, which
 * checkIfOK counts down to detect lost contact. Calibration objects for CO2, SpO2 and temperature,
 * loaded from the device configuration, convert physical values to device targets.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Configuration;

using SimMan3GVitalsBridge.Common;
using SimMan3GVitalsBridge.Properties;

using LaerdalSimulatorAPI;

namespace SimMan3GVitalsBridge
{
    /// <summary>
    /// Device state, name, configuration URL and the log buffer live in the Device base type. This
    /// class drives them from both directions: setters on the way out, processResponse on the way
    /// in.
    /// </summary>
    class VitalsBridgeDevice : Device
    {
        // communication
        VitalsBridgeComm vbComm;
        /// <summary>
        /// Holds "[TAG]value@" strings until sendCmdsToVitalsBridge joins and sends them. The flush
        /// only runs in Started, so commands queued earlier wait until then.
        /// </summary>
        protected Queue<string> outgoingCommandBuffer;

        // co2, spo2, and temp device configurations
        private CO2DeviceInfo co2Info;
        /// <summary>
        /// Each of these stays null until its config method finishes building it; the matching
        /// *Valid flag is what the CO2 and temperature paths check before use.
        /// </summary>
        private SpO2DeviceInfo spo2Info;
        private TemperatureDeviceInfo temperatureInfo;

        // calibration variables
        private bool co2Calibrate;
        /// <summary>
        /// co2Calibrate changes the shape of the co2Target command. temperatureCalibrate stops
        /// sendNonWaveFormVitals from resending temperatures. spo2Calibrate is only logged.
        /// </summary>
        private bool spo2Calibrate;
        private bool temperatureCalibrate;

        // are configurations valid?
        private bool co2Valid;
        /// <summary>
        /// Set to true only after the matching info object was built without an exception; nothing
        /// in this class sets them back to false.
        /// </summary>
        private bool spo2Valid;
        private bool temperatureValid;

        // override spo2 to ratio conversion
        private bool spO2RatioDirect;

        // global sim. variables
        private bool checkCuffOrCO2Supply;
        /// <summary>
        /// Both come from ping payloads in processResponse and keep their last value between pings.
        /// </summary>
        private bool checkSpO2;

        // disable requested
        private bool disableRequested;

        // monitoring
        private int vbPingOK;
        /// <summary>
        /// vbPingOK is refilled to 3 by every ping and by [enabled], and counted down by checkIfOK.
        /// errCount counts sendCommand calls refused in a row.
        /// </summary>
        private int errCount;

        // led level read from firmware
        private int red;
        /// <summary>
        /// Second and third ping fields; both being zero sets checkSpO2.
        /// </summary>
        private int ir;

        // vital signs
        private int SpO2 = 100;
        /// <summary>
        /// Starting values that sendNonWaveFormVitals pushes to the unit when it first reports
        /// [enabled]. After that, the setters below replace them.
        /// </summary>
        private int heartRate = 80;
        private int respRate = 12;
        private int sysBP = 120;
        private int diaBP = 80;
        private int meanBP = 93;

        // PAP
        private int sysPAP = 25;
        /// <summary>
        /// PAP and CVP values are stored here, but they go out only when firmwareVer contains
        /// "2.2.17".
        /// </summary>
        private int diaPAP = 25;

        // CVP
        private int cvp = 5;

        // temperature
        private double temp1 = 37.0;
        /// <summary>
        /// These keep the uncorrected input; sendTemp applies the calibration and the clamp again
        /// on every send.
        /// </summary>
        private double temp2 = 37.0;

        // for SimMan3G+ emulation
        private bool legacyZeroing = true;

        // Maximum number of bytes to of cmds to send at once so we don't
        // overload the device
        private const int MAX_BYTES_TO_SEND = 200;

        // Counter for how many times a command must be truncated to send due to
        // the byte limit
        private int truncatedSends;

        // fw stats
        private int battCounts = -1;
        /// <summary>
        /// -1 means no [get_batt] reply has been parsed yet: getBattLvl then returns -1 and
        /// getOnPwr returns false.
        /// </summary>
        private int pwrCounts = -1;
        /// <summary>
        /// -1 until a ping carries a RAM field, which keeps logAvailMem silent.
        /// </summary>
        private int vbRAM = -1;
        /// <summary>
        /// Filled from the [ver] reply. Until then, the firmware-gated PAP and CVP commands are
        /// held back.
        /// </summary>
        private string firmwareVer = "";

        /// <summary>
        /// Builds the comm link from saved settings. If the link reports it is associated, the
        /// device moves to Initializing and loads all three calibrations; otherwise it stays
        /// Invalid and logs why.
        /// </summary>
        public VitalsBridgeDevice()
        {
            // Starting as Invalid means any exception below leaves the device unusable until a
            // ping or reset moves it on.
            deviceState = DeviceState.Invalid;

            try
            {
                // create communication resource with VitalsBridge
                string comPort = Settings.Default.VBConnInfoComPort;
                int baud = Settings.Default.VBComPortBaudRate;
                string ipAddr = Settings.Default.VBConnInfoIP;
                int port = Settings.Default.VitalsBridgeUDPPort;
                string serverName = Settings.Default.VBConnInfoName;
                // The saved setting is an integer and is cast straight to the comm type that
                // selects serial or UDP.
                VitalsBridgeCommType commType =
                    (VitalsBridgeCommType)Settings.Default.VBConnInfoSource;
                vbComm = new VitalsBridgeComm(comPort, baud, ipAddr, port,
                    serverName, commType);
                // The calibration loaders below look up their data by this name together with
                // deviceConfigURL.
                deviceName = vbComm.connectionInfo.serverName;

                outgoingCommandBuffer = new Queue<string>();

                // associate this device if the communication resource is
                // available. Move into INIT state if ping is received
                if (vbComm.isAssociated)
                {
                    addNewDataToLog(vbComm.connectionInfo.serverName + " is connected via " +
                        vbComm.connectionInfo.commSource.ToString(), DataStreamDirection.Incoming);
                    // This must be set before the config calls. sendPlethScalingFactor only queues
                    // its command when isStarted or isInitializing, and sendCommand accepts
                    // [SPO2_SCALE] in Initializing.
                    deviceState = DeviceState.Initializing;

                    // configure CO2
                    configCO2Info();

                    // configure SpO2
                    configSpO2Info();

                    // configure Temperature
                    configTemperatureInfo();
                }

                // Reached when the link is not associated, because the state is then still
                // Invalid.
                if (deviceState != DeviceState.Initializing)
                {
                    addNewDataToLog("Error: Cannot instantiate " +
                        deviceName + ": No response from VitalsBridge.",
                        DataStreamDirection.Incoming);
                }
            }
            catch (CalException e)
            {
                // Calibration failures get their own message; other failures fall through to the
                // general handler below.
                addNewDataToLog("Calibration Error: " + e.Message, DataStreamDirection.Incoming);
            }
            catch (Exception exception)
            {
                addNewDataToLog("Error: Cannot instantiate " +
                    deviceName + ": " + exception.Message, DataStreamDirection.Incoming);
            }
        }

        /// <summary>
        /// If the device is live, the finalizer sends DISABLE directly, then always closes the
        /// link. Exceptions only go to the console, so nothing escapes from finalization.
        /// </summary>
        ~VitalsBridgeDevice() {
            try {
                if (deviceState != DeviceState.Invalid
                            && deviceState != DeviceState.Stopped) {
                    vbComm.Send("[DISABLE]@");
                    disableRequested = true;

                    bool sent = vbComm.dataHasBeenSent;
                }
                // Runs whatever the state, so the link is closed even when the device never
                // started.
                vbComm.Close();
            }
            catch (Exception exception) {
                Console.WriteLine(exception.Message);
            }
        }

        /// <summary>
        /// Moves a Stopped device back to Initializing and sends ENABLE at once. It also queues a
        /// copy, which the first flush after reaching Started sends again.
        /// </summary>
        public override void initialize()
        {
            try
            {
                if (deviceState == DeviceState.Stopped)
                {
                    if (vbComm.isAssociated)
                    {
                        addNewDataToLog("Initializing...", DataStreamDirection.Outgoing);
                    }
                    deviceState = DeviceState.Initializing;
                }

                // Clears any pending disable so that processResponse stops treating replies as
                // late answers to DISABLE.
                disableRequested = false;
                string cmdStr = "[ENABLE]@";
                vbComm.Send(cmdStr);
                // store the command so that we can check the response from the VitalsBridge
                outgoingCommandBuffer.Enqueue(cmdStr);
            }
            catch (Exception exception)
            {
                addNewDataToLog("Error - Cannot initialize: " + exception.Message,
                    DataStreamDirection.Incoming);
            }
        }

        /// <summary>
        /// Sends DISABLE straight to the link and sets Stopped without waiting for [disabled]. The
        /// flag makes processResponse resend DISABLE until [disabled] arrives.
        /// </summary>
        public override void stop()
        {
            vbComm.Send("[DISABLE]@");
            disableRequested = true;

            deviceState = DeviceState.Stopped;
        }


        /// <summary>
        /// Joins queued commands into batches and sends a batch once its total length reaches
        /// MAX_BYTES_TO_SEND. For example, commands of 90, 90 and 30 characters total 210 after the
        /// third, so they go out as one 210-character send and truncatedSends becomes 1. A batch
        /// can therefore exceed 200 by up to one command's length.
        /// </summary>
        public void sendCmdsToVitalsBridge() {
            try {
                if (deviceState == DeviceState.Started && outgoingCommandBuffer.Count > 0) {

                    int bytesToSend = 0;
                    StringBuilder output = new StringBuilder();
                    // Drops the oldest commands, one log line each. For example, 25 queued
                    // commands lose the first 5 and keep the newest 20.
                    while (outgoingCommandBuffer.Count > 20) {
                        outgoingCommandBuffer.Dequeue();
                        addNewDataToLog("Wrn: too many cmds in out queue, clearing", DataStreamDirection.Outgoing);
                    }
                    while (outgoingCommandBuffer.Count > 0) {
                        string command = outgoingCommandBuffer.Dequeue();
                        output.Append(command);
                        // Counts characters of each command string, not encoded bytes.
                        bytesToSend += command.Length;
                        if (bytesToSend >= MAX_BYTES_TO_SEND) {
                            string toSend = output.ToString();
                            vbComm.Send(toSend);
                            output.Clear();
                            bytesToSend = 0;
                            truncatedSends++;
                        }
                    }
                    // Whatever remains below the limit goes out as the final batch, so the queue
                    // is empty afterwards.
                    if (output.Length > 0) {
                        string toSend = output.ToString();
                        vbComm.Send(toSend);
                    }
                }
            } catch (Exception ex) {
                // clear the buffer just in case
                outgoingCommandBuffer = new Queue<string>();
                // The queue was replaced above, so the commands that failed are not tried again on
                // the next flush.
                addNewDataToLog("Error Sending Cmds: " + ex.Message, DataStreamDirection.Outgoing);
            }
        }

        // send data if enabled or while vital signs are being enabled when the command is an enable signal or a setting signal
        protected void sendCommand(string commandStr) {
            try {
                // In Started, every command is accepted. In Initializing, only ENABLE and
                // SPO2_SCALE are accepted, so the scale factor from configSpO2Info can wait in the
                // queue for the start.
                if (this.deviceState == DeviceState.Started
                    || (this.deviceState == DeviceState.Initializing &&
                        (commandStr.Contains("[ENABLE]") || commandStr.Contains("[SPO2_SCALE]")))) {
                    this.outgoingCommandBuffer.Enqueue(commandStr);

                    // A queued DISABLE marks the disable as pending, the same way stop() does.
                    if(commandStr.Contains("[DISABLE]")) {
                        disableRequested = true;
                    }
                    // reset count
                    this.errCount = 0;
                } else {
                    // Logs the first nine refusals in a row, then only every 15th (15, 30, 45).
                    // More than 50 in a row makes the device Invalid. Any accepted command resets
                    // the count to zero.
                    this.errCount++;
                    if (errCount < 10 || errCount % 15 == 0) {
                        // Started never reaches this branch, so the else case covers only Invalid.
                        if (this.deviceState == DeviceState.Stopped || this.deviceState == DeviceState.Initializing) {
                            this.dataLogBuffer.Add(new DataLogEntry("Err: Cannot send cmd " + commandStr + " device stopped.",
                                DataStreamDirection.Incoming));
                        } else { // device must be invalid
                            this.dataLogBuffer.Add(new DataLogEntry("Err: Cannot send cmd " + commandStr + " device is invalid" +
                                " (restart vitalsBridge).", DataStreamDirection.Incoming));
                        }
                    }
                    if (this.errCount > 50) {
                        this.deviceState = DeviceState.Invalid;
                    }
                }
            } catch (Exception ex) {
                // Any exception while queuing makes the device Invalid. A later ping sets it back
                // to Started.
                this.dataLogBuffer.Add(new DataLogEntry("Err: Cannot send cmd " + commandStr + ", " + ex.Message,
                    DataStreamDirection.Incoming));
                this.deviceState = DeviceState.Invalid;
            }
        }

        /// <summary>
        /// Loads CO2 calibration by device name and configuration URL. co2Valid turns true only if
        /// that succeeds. On failure, the ?. lets the log line be built even when co2Info was never
        /// assigned.
        /// </summary>
        public void configCO2Info() {
            try {
                // create a new VBCO2Info
                co2Info = new CO2DeviceInfo(this.deviceName, this.deviceConfigURL);
                co2Valid = true;
                logIncomingMessage("    " + co2Info.calCoeffs);
                logIncomingMessage("    from " + deviceConfigURL);
                logIncomingMessage(co2Info.selectedCal + " CO2 cal data");
            } catch(Exception co2Ex) {
                logIncomingMessage("Cannot configure " + co2Info?.selectedCal +
                    " CO2 cal data from Devices.xml: " + co2Ex.Message);
            }
        }

        /// <summary>
        /// Loads the SpO2 calibration and queues its pleth scale factor. sendPlethScalingFactor
        /// catches its own errors, so spo2Valid still becomes true after a bad scale factor.
        /// </summary>
        public void configSpO2Info() {
            try
            {
                // create a new VBSpO2Info
                spo2Info = new SpO2DeviceInfo(deviceName, deviceConfigURL);
                // send the scaling factor to the firmware
                sendPlethScalingFactor();

                spo2Valid = true;
                logIncomingMessage("    " + spo2Info.calCoeffs);
                logIncomingMessage("    from " + deviceConfigURL);
                logIncomingMessage(spo2Info.selectedCal + " SpO2 cal data");
            }
            catch (Exception spo2ex)
            {
                logIncomingMessage("Cannot configure " + spo2Info?.selectedCal +
                    " SpO2 cal data from Devices.xml: " + spo2ex.Message);
            }
        }

        /// <summary>
        /// Same load pattern as the CO2 loader. When this fails, sendTemp sends uncorrected values
        /// and temperatureTarget is ignored.
        /// </summary>
        public void configTemperatureInfo() {
            try {
                temperatureInfo = new TemperatureDeviceInfo(deviceName, deviceConfigURL);
                temperatureValid = true;
                logIncomingMessage("    " + temperatureInfo.calCoeffs);
                logIncomingMessage("    from " + deviceConfigURL);
                logIncomingMessage(temperatureInfo.selectedCal + " temperature cal data");
            } catch (Exception temperatureEx) {
                logIncomingMessage("Cannot configure " + temperatureInfo?.selectedCal +
                    " temperature cal data from Devices.xml: " + temperatureEx.Message);
            }
        }

        // handle responses from the VB
        public override void processResponse(string data)
        {

            // Replies are checked in a fixed order. Ping, battery and version replies are handled
            // in any state; then the Initializing handshake; then a pending disable; then
            // [disabled]; and the rest is logged.
            char[] charsToTrim = {'@', ' '};

            // TrimEnd removes any trailing run of '@' and spaces, for example "[vb]512,30,40@ "
            // becomes "[vb]512,30,40".
            data = data.TrimEnd(charsToTrim);

            // log pings at low frequency as there are lots

            if(data.StartsWith("[vb]")) {
                // A ping moves the device to Started from any state, including Stopped and
                // Invalid.
                if(deviceState == DeviceState.Stopped) {
                    logIncomingMessage("VitalsBridge communication resumed.");
                }
                deviceState = DeviceState.Started;

                vbPingOK = 3;

                try {
                    // The ping payload after "[vb]" holds RAM, red, ir and an optional supply
                    // flag. For example, "[vb]1024,0,0,1" gives vbRAM 1024 and sets both checkSpO2
                    // and checkCuffOrCO2Supply. Two fields match neither branch, and parse errors
                    // are swallowed after any fields already assigned.
                    string[] vbState = data.Substring(4).Split(',');
                    if (vbState.Length >= 3) {
                        vbRAM = Convert.ToInt32(vbState[0]);
                        red = Convert.ToInt32(vbState[1]);
                        ir = Convert.ToInt32(vbState[2]);
                        if (red == 0 && ir == 0) {
                            checkSpO2 = true;
                        } else {
                            checkSpO2 = false;
                        }
                        if (vbState.Length == 4) {
                            checkCuffOrCO2Supply = Convert.ToInt32(vbState[3]) > 0;
                        }
                    } else if (vbState.Length == 1) {
                        vbRAM = Convert.ToInt32(data.Substring(4));
                    }
                } catch { }
            }

            // batt lvl response
            else if(data.StartsWith("[get_batt]")) {

                // "[get_batt]" is 10 characters long, so the payload starts at index 10. For
                // example, "[get_batt]700,60" gives battCounts 700 and pwrCounts 60.
                try {
                    // parse as long
                    if (data.Contains(",")) {
                        string[] statusMsg = data.Substring(10).Split(',');
                        battCounts = Convert.ToInt32(statusMsg[0]);
                        pwrCounts = Convert.ToInt32(statusMsg[1]);
                    } else {
                        battCounts = Convert.ToInt32(data.Substring(10));
                    }
                }
                catch {
                    logIncomingMessage("Warning, malformed battery message: " +
                        data.Substring(10));
                }
            }

            else if (data.StartsWith("[ver]")) {

                // since firmware does not echo cmd, parse as string
                firmwareVer = data.Substring(5);
                // "[ver]" is 5 characters long, so the version text starts at index 5.
                logIncomingMessage("VitalsBridge Firmware version: " + firmwareVer);
                // Legacy zeroing only if firmware is up to date
                if(firmwareVer.Contains("2.161127") || firmwareVer.Contains("2.17")) {
                    // Once either substring has matched, legacyZeroing stays false; nothing here
                    // sets it back to true.
                    legacyZeroing = false;
                }
                if(legacyZeroing) {
                    logIncomingMessage("Using legacy Invasive BP zeroing.");
                }
            }

            else if(deviceState == DeviceState.Initializing) {

                // Verify that firmware is enabled and override to started,
                // reset ping counter just in case
                if(data.Contains("[enabled]")) {
                    // The handshake is complete. Refilling the ping counter stops checkIfOK from
                    // timing out while the first real ping is still pending.
                    deviceState = DeviceState.Started;
                    vbPingOK = 3;

                    logIncomingMessage("VitalsBridge communication started...");
                    // These requests go out directly. Their replies are parsed on later
                    // processResponse calls, so the vitals pushed next can include the
                    // firmware-gated values only if firmwareVer was set by an earlier reply.
                    requestBattLvl();
                    requestFirmwareVer();
                    sendNonWaveFormVitals();
                }

                else if(data.Contains("[ready_for_assoc]")) {
                    // Association handshake: [ready_for_assoc] is answered with ASSOC, and then
                    // [assoc] with ENABLE, until [enabled] arrives.
                    vbComm.Send("[ASSOC]@");
                }

                else if(data.Contains("[assoc]")) {
                    vbComm.Send("[ENABLE]@");
                }

                else {
                    logIncomingMessage("Unexpected response during initialization: " + data);
                    // Any other reply during startup asks the unit for its status, so the
                    // handshake can pick up again from its next reply.
                    vbComm.Send("[STATUS]@");
                }

            }

            // in the event SimMan is prematurely terminated, it may 
            // try to disable but some command must be received before the 
            // response. 
            else if(disableRequested && (!data.Contains("[disabled]"))) {
                // While a disable is pending, every reply other than [disabled] (except pings,
                // battery and version replies, handled above) triggers another DISABLE.
                logIncomingMessage("Unexpected response from VitalsBridge to a disable command: " + data);
                vbComm.Send("[DISABLE]@");
            }

            else if(data.Contains("[disabled]")) {

                // The disable is confirmed, so further replies are no longer answered with
                // DISABLE.
                disableRequested = false;

                if(deviceState == DeviceState.Stopped) {
                    logIncomingMessage("VitalsBridge communication already stopped.");
                } else {
                    deviceState = DeviceState.Stopped;
                    logIncomingMessage("Stopping VitalsBridge communication.");
                }
            }

            // this method is invoked when a reponse is sent before a ping
            // will occur, meaning the two commands are tied together,
            // not that there was a response to a ping
            else if (deviceState == DeviceState.Started) {
                // An [enabled] echo, such as the answer to the queued ENABLE from initialize, is
                // accepted silently here.
                if(!data.Contains("[enabled]")) {
                    logIncomingMessage("Unexpected response from VitalsBridge: " + data);
                }

            }
            else {
                // Fallback for Stopped and Invalid states, once no branch above matched.
                logIncomingMessage("Unexpected response: " + data);
            }
        }

        // resets comm - server for udp, opens port for detecting arrival of udp data for async
        public void resetComm() {
            // Reads the settings again, so changed connection settings take effect. The existing
            // comm object is reset, not replaced.
            logIncomingMessage("Resetting Communication");

            // recreate VBComm
            string comPort = Settings.Default.VBConnInfoComPort;
            int baud = Settings.Default.VBComPortBaudRate;
            string ipAddr = Settings.Default.VBConnInfoIP;
            int port = Settings.Default.VitalsBridgeUDPPort;
            string serverName = Settings.Default.VBConnInfoName;
            VitalsBridgeCommType commType =
            (VitalsBridgeCommType)Settings.Default.VBConnInfoSource;
            vbComm.Reset(comPort, baud, ipAddr, port, serverName, commType);
        }

        /// <summary>
        /// Meant to be called periodically, with each ping refilling the counter to 3. Calls
        /// without a ping count down 2, 1, 0: a warning at 0 if Started, then a reset when the
        /// count passes below zero. After a reset, the next timeout finds Stopped and calls
        /// initialize once; later timeouts in Initializing do nothing.
        /// </summary>
        public void checkIfOK()
        {
            vbPingOK--;

            // these are received every 1 second from VitalsBridge
            // requestStatusUpdate() invoked every 1 SECOND!  . . .
            // if no status check in 3 seconds, check up on it -- possible problem
            if (vbPingOK >= 0) {
                if (vbPingOK == 0 && deviceState == DeviceState.Started) {
                    logIncomingMessage("Possible loss of communication with VitalsBridge.");
                }
            }

            // if no status check in 4 seconds reset conn w/ VitalsBridge - definite problem
            else {
                // Setting it back to 0 means one more call without a ping lands in this branch
                // again.
                vbPingOK = 0; //set back to 0

                if (this.deviceState == DeviceState.Started) {
                    logIncomingMessage("Lost communication with VitalsBridge.");

                    this.deviceState = DeviceState.Stopped;

                    resetComm();

                // in case communication was reset while still active.
                } else if (deviceState == DeviceState.Stopped) {
                    // A device found Stopped here gets ENABLE sent again and moves to
                    // Initializing.
                    initialize();
                }

            }
        }

        /// <summary>
        /// Stays silent until a ping has reported RAM.
        /// </summary>
        public void logAvailMem() {
            if (vbRAM >= 0) {
                logIncomingMessage("RAM Avail: " + vbRAM);
            }
        }

        /// <summary>
        /// Values from the latest full ping; both zero is what sets checkSpO2Probe.
        /// </summary>
        public void logSpO2LEDLevels() {
            logIncomingMessage("SpO2 Lvls,  red: " + red + ", ir: " + ir);
        }

        /// <summary>
        /// Counts batches that sendCmdsToVitalsBridge sent early because they reached the length
        /// limit.
        /// </summary>
        public void logLongCmds() {
            if(this.truncatedSends > 0) {
                logIncomingMessage("# long cmds: " + this.truncatedSends);
            }
        }

        ///////////////////////  Hemodynamics /////////////////////

        public void setPAP(int sys, int dia) {
            // Without a matching firmware version, nothing is stored or sent. A value is sent only
            // when it differs from the stored one and is clamped to 0–100 first. Because the
            // stored value is the clamped one, a repeated input of 130 compares unequal to 100 and
            // resends 100 each call.
            if(!firmwareVer.Contains("2.2.17")) return;
            // leading edge check - value being set is in range
            if(this.sysPAP != sys) {
                this.sysPAP = sys > 100 ? 100 : sys;
                this.sysPAP = this.sysPAP < 0 ? 0 : this.sysPAP;

                // When not started, the new value is still stored, so sendNonWaveFormVitals sends
                // it after the next start.
                if (this.isStarted) {
                    this.sendCommand("[PAP_SYS]" + this.sysPAP.ToString() + "@");
                }
            }

            // leading edge check - value being set is in range
            if(this.diaPAP != dia) {
                this.diaPAP = dia > 100 ? 100 : dia;
                this.diaPAP = this.diaPAP < 0 ? 0 : this.diaPAP;

                if (this.isStarted) {
                    this.sendCommand("[PAP_DIA]" + this.diaPAP.ToString() + "@");
                }
            }
        }

        public void setCVP(int cvpVal) {
            // Same firmware gate, change check and 0–100 clamp as setPAP.
            if(!firmwareVer.Contains("2.2.17")) return;
            // leading edge check - value being set is in range
            if(this.cvp != cvpVal) {
                this.cvp = cvpVal > 100 ? 100 : cvpVal;
                this.cvp = this.cvp < 0 ? 0 : this.cvp;

                if (this.isStarted) {
                    sendCommand("[CVP_VAL]" + this.cvp.ToString() + "@");
                }
            }
        }

        // NIBP -- Invasive sent through set pleth wave
        public void setNIBP(int sys, int dia, int mean) {

            // leading edge check - value being set is in range
            if(this.sysBP != sys) {
                // Each pressure is clamped to 0–300 and sent only when it changed. While the
                // device is not started, it is only stored.
                this.sysBP = sys > 300 ? 300 : sys;
                this.sysBP = this.sysBP < 0 ? 0 : this.sysBP;

                if (this.isStarted) {
                    this.sendCommand("[SBP]" + this.sysBP.ToString() + "@");
                }
            }

            // leading edge check - value being set is in range
            if(this.diaBP != dia) {
                this.diaBP = dia > 300 ? 300 : dia;
                this.diaBP = this.diaBP < 0 ? 0 : this.diaBP;

                if (this.isStarted) {
                    this.sendCommand("[DBP]" + this.diaBP.ToString() + "@");
                }
            }

            // leading edge check - value being set is in range
            if(this.meanBP != mean) {
                this.meanBP = mean > 300 ? 300 : mean;
                this.meanBP = this.meanBP < 0 ? 0 : this.meanBP;

                if (this.isStarted) {
                    this.sendCommand("[MBP]" + this.meanBP.ToString() + "@");
                }
            }
        }

        public int getSysBP() {
            return this.sysBP;
        }

        public int getDiaBP() {
            return this.diaBP;
        }

        public int getMeanBP() {
            return this.meanBP;
        }

        ///////////////////////  SpO2 /////////////////////

        private int spO2ToRatio() {
            try {

                // Worked trace: SpO2 100 becomes 99 before the lookup, and the calibrated ratio is
                // then lowered by 5 if it is 35 or less, else by 10. So a ratio of 30 for 99 goes
                // out as 25. An input of 0 is raised to 1. Convert.ToInt32 rounds to the nearest
                // integer.
                double spO2Selection = this.SpO2;

                // Oximeters use an internal conversion from LED ratio to saturation with
                // a limit of 100, but based on datasheet suggests 98
                if(this.spO2 >= 100) {
                    spO2Selection = 99;
                }

                // SpO2 cannot be less than 1
                if (spO2Selection < 1) {
                    spO2Selection = 1;
                }

                // If the SpO2 calibration was never loaded, spo2Info is null, this throws
                // NullReferenceException, and the fallback 40 is returned.
                double spO2ToSend = this.spo2Info.getSpO2Ratio(spO2Selection);

                // prevent erratic behavior at max
                if (this.spO2 >= 100) {
                    if (spO2ToSend <= 35) {
                        spO2ToSend -= 5;
                    } else {
                        spO2ToSend -= 10;
                    }
                }

                return Convert.ToInt32(spO2ToSend);
            }
            catch (NullReferenceException) {
                logIncomingMessage("SpO2 not initialized yet, waiting to send SpO2.");
                return 40;
            }
            catch (Exception e) {
                logIncomingMessage("SpO2ToRatio Error: " + e.Message);
                return 40;
            }
        }

        /// <summary>
        /// When true, the spO2 setter passes values to the firmware as ratios unchanged, and
        /// sendNonWaveFormVitals skips SpO2.
        /// </summary>
        public bool spO2RatioOverride {
            get {
                return spO2RatioDirect;
            }
            set {
                spO2RatioDirect = value;
            }
        }

        /// <summary>
        /// In direct mode the value is sent as given, with no range check and without being stored;
        /// if the device is not started, nothing happens at all. Otherwise values from 0 to 100 are
        /// stored and sent through spO2ToRatio.
        /// </summary>
        public int spO2 {
            get {
                return this.SpO2;
            }
            set {

                if (this.spO2RatioDirect && this.isStarted) {
                    this.sendCommand("[SPO2]" + value + "@");
                } else {
                    if(value < 0 || value > 100) {
                        dataLogBuffer.Add(new DataLogEntry("Error: SpO2 setting = " + value + " is invalid " +
                            "(must be in range 0 to 100).", DataStreamDirection.Incoming));
                        return;
                    }
                    this.SpO2 = value;

                    if (this.isStarted) {
                        this.sendCommand("[SPO2]" + spO2ToRatio().ToString() + "@");
                    }
                }
            }
        }

        /// <summary>
        /// The scale factor is an integer in tenths: 4 is logged as "0.4". Outside Started and
        /// Initializing nothing is queued. If reading the factor throws, the fallback command with
        /// 4 is queued.
        /// </summary>
        public void sendPlethScalingFactor() {
            try {
                // Only valid if it is a 0.1 < x < 1
                int newScaleFactor = this.spo2Info.spO2ScaleFactor;

                if (this.isStarted || this.isInitializing) {
                    this.sendCommand("[SPO2_SCALE]" + newScaleFactor.ToString() + "@");
                    this.dataLogBuffer.Add(new DataLogEntry("Setting pleth scale factor to: " +
                        String.Format("{0:0.#}", Convert.ToDouble(newScaleFactor) / 10), DataStreamDirection.Outgoing));
                }
            }
            catch (Exception e) {
                this.dataLogBuffer.Add(new DataLogEntry("Warning: Bad SpO2 scale factor detected, using default of 0.4, (" +
                    e.Message + ")", DataStreamDirection.Outgoing));
                this.sendCommand("[SPO2_SCALE]4@");
            }
        }

        ///////////////////////  ECG /////////////////////

        public void setECGWaveform(List<int> ecgWaveData) {
            //set the wave
            if(this.isStarted) {
                // Samples are comma-joined, so [1, 2, 3] becomes "[ECG]1,2,3@" and an empty list
                // becomes "[ECG]@".
                string ecgWaveformStr = "";

                //form a string that includes the ECG data - comma-delimited
                for(int i = 0; i < ecgWaveData.Count; i++) {
                    ecgWaveformStr = ecgWaveformStr + ecgWaveData[i];

                    if(i != ecgWaveData.Count - 1) {
                        ecgWaveformStr = ecgWaveformStr + ",";
                    }
                }

                this.sendCommand("[ECG]" + ecgWaveformStr + "@");
            }
        }


        ///////////////////////  HR /////////////////////

        public int hr {
            get {
                return this.heartRate;
            }
            set {

                // A value outside 20–300 is rejected before anything is stored. A valid value is
                // stored whether or not it was sent, so a later restart sends it.
                if(value < 20 || value > 300) {
                    dataLogBuffer.Add(new DataLogEntry("Error: heart rate setting = " + value + " is invalid " +
                        "(must be in range 20 to 300).", DataStreamDirection.Incoming));
                    return;
                }
                // is the simulator running?  if so, send the command
                if(this.isStarted) {
                    this.sendCommand("[HR]" + value.ToString() + "@");
                }
                this.heartRate = value;
            }
        }


        ///////////////////////  RR /////////////////////

        public int rr {
            get {
                return this.respRate;
            }
            set {
                // Same pattern as hr, but with a 0–100 range.
                if(value < 0 || value > 100) {
                    dataLogBuffer.Add(new DataLogEntry("Error: respiratory rate setting = " + value + " is invalid " +
                        "(must be in range 0 to 100).", DataStreamDirection.Incoming));
                    return;
                }
                // is the simulator running?  if so, send the command
                if(this.isStarted) {
                    this.sendCommand("[RR]" + value.ToString() + "@");
                }

                this.respRate = value;
            }
        }

        /// <summary>
        /// Channel 1 or 2 picks which field stores the raw input; any other channel number stores
        /// nothing but still sends when started.
        /// </summary>
        private void sendTemp(double value, string temperatureStr, int tempChannel) {
            // The clamp applies only to the corrected value that is sent. temp1 and temp2 keep the
            // uncorrected input, which is corrected again on every resend.
            // Without a temperature calibration the value goes out uncorrected.
            double correctedTempVal = temperatureValid ? temperatureInfo.getCorrectedTemperature(value) : value;
            double minTempVal = 16;
            double maxTempVal = 55;
            // Example: a corrected value of 60 logs the range error and sends 55, while the field
            // keeps the uncorrected input. "0.#" keeps at most one decimal, so 37.0 goes out as
            // "37" and 36.54 as "36.5".
            if(correctedTempVal < minTempVal || correctedTempVal > maxTempVal) {
                dataLogBuffer.Add(new DataLogEntry("Error: corrected temp " + tempChannel + " of " +
                    String.Format("{0:0.#}", correctedTempVal) + " is out of" +
                    " range (must be in range " + minTempVal + " to " + maxTempVal + ").",
                    DataStreamDirection.Incoming));
            }
            if(correctedTempVal  < minTempVal) {
                correctedTempVal = minTempVal;
            } else if (correctedTempVal > maxTempVal) {
                correctedTempVal = maxTempVal;
            }
            if (tempChannel == 1) {
                this.temp1 = value;
            } else if (tempChannel == 2) {
                this.temp2 = value;
            }

            // is the simulator running?  if so, send the command
            if (this.isStarted) {
                this.sendCommand(temperatureStr + String.Format("{0:0.#}", correctedTempVal) + "@");
            }
        }


        ///////////////////////  temp1 /////////////////////
        public double t1 {
            get {
                return this.temp1;
            }
            set {
                sendTemp(value, "[T1]", 1);
            }
        }

        ///////////////////////  temp2 /////////////////////
        public double t2 {
            get {
                return this.temp2;
            }
            set {
                sendTemp(value, "[T2]", 2);
            }
        }

        /// <summary>
        /// Queues every stored vital, then flushes at once, so the values go out even when the
        /// batch is below the length limit. sendCommand only accepts these in Started, which
        /// processResponse sets just before calling this.
        /// </summary>
        public void sendNonWaveFormVitals() {
            // call all sim's vital signs
            this.sendCommand("[HR]" + this.heartRate.ToString() + "@");
            this.sendCommand("[RR]" + this.respRate.ToString() + "@");
            if (!spO2RatioDirect) {
                this.sendCommand("[SPO2]" + this.spO2ToRatio().ToString() + "@");
            }
            this.sendCommand("[SBP]" + this.sysBP.ToString() + "@");
            this.sendCommand("[MBP]" + this.meanBP.ToString() + "@");
            this.sendCommand("[DBP]" + this.diaBP.ToString() + "@");

            if(this.firmwareVer.Contains("2.2.17")) {
                this.sendCommand("[PAP_SYS]" + this.sysPAP.ToString() + "@");
                this.sendCommand("[PAP_DIA]" + this.diaPAP.ToString() + "@");

                this.sendCommand("[CVP_VAL]" + this.cvp.ToString() + "@");
            }

            // this is usually done in the temperature calibration function,
            // but if one has never pressed it, we should still send values

            if (!temperatureCalibrate) {
                sendTemp(this.temp1, "[T1]", 1);
                sendTemp(this.temp2, "[T2]", 2);
            }

            // send out all of the buffered commands
            this.sendCmdsToVitalsBridge();
        }

        ///////////////////////  CO2  /////////////////////

        public void setCO2Zero() {
            // Needs a loaded CO2 calibration and a started device; otherwise the call does
            // nothing.
            if (this.co2Valid && this.isStarted) {
                this.sendCommand("[CO2]0.0@");
            }
        }

        // Takes list of CO2 waveform in mmHg
        // Converts to ADC counts via calibration curve then send to VitalsBridge
        public void setCO2Waveform(List<double> co2waveData_mmHg) {
            // Each mmHg sample goes through the CO2 calibration and is formatted with up to three
            // decimals, so 1.23456 becomes "1.235". There is no start check here: when not
            // started, sendCommand refuses the command and errCount rises.
            if(this.co2Valid) {

                //form a string that includes the waveform data - comma-delimited
                string co2WaveformStr = "";

                for(int i = 0; i < co2waveData_mmHg.Count; i++) {

                    double co2Target = this.co2Info.getCO2Target(co2waveData_mmHg[i]);

                    co2WaveformStr = co2WaveformStr + String.Format("{0:0.###}", co2Target);

                    if(i != co2waveData_mmHg.Count - 1) {
                        co2WaveformStr = co2WaveformStr + ",";
                    }
                }
                this.sendCommand("[CO2]" + co2WaveformStr + "@");
            }
        }

        ///////////////////////  Misc  /////////////////////

        public void requestBattLvl() {
            // Sent directly, not through the queue or the state gate; the reply is parsed by the
            // "[get_batt]" branch.
            vbComm.Send("[GET_BATT]@");
        }

        public void requestFirmwareVer() {
            // Sent directly; the reply is parsed by the "[ver]" branch, which may turn off
            // legacyZeroing.
            vbComm.Send("[VER]@");
        }

        /// <summary>
        /// Converts counts to volts linearly, clamps to 12.75–15.7 and scales to a 0–1 fraction.
        /// Example: 900 counts gives 21.33 − 7.2496 = 14.0804 V, and (14.0804 − 12.75) / 2.95 ≈
        /// 0.451.
        /// </summary>
        public double getBattLvl() {
            if (battCounts < 0) {
                return -1;
            } else {
                //VB firmware now adds 0.5V to both f battery & min Vpwr counts to bias low.  Subtracting that back out here.
                double max = 15.7;
                double min = 12.75;
                double battVolt = battCounts * 0.0237 - 7.2496;
                Console.WriteLine("Batt: " + battVolt + " V, " + battCounts);
                if (battVolt > max) {
                    battVolt = max;
                }
                if (battVolt < min) {
                    battVolt = min;
                }
                return (battVolt - min) / (max - min);
            }
        }

        /// <summary>
        /// True only when the last battery reply carried a power field above 50; the default of -1
        /// gives false.
        /// </summary>
        public bool getOnPwr() {
            return pwrCounts > 50;
        }

        ///////////////////////  CO2 Target  /////////////////////

        public double co2Target
        {
            get
            {
                // Without a loaded CO2 calibration this reports 0, not a stored target.
                if (co2Valid)
                {
                    return this.co2Info.getCO2Target();
                }
                else
                {
                    return 0;
                }
            }
            set
            {
                // Stores the target in the CO2 calibration and sends it with up to three decimals.
                // During calibration the value is repeated five times, so 2.5 becomes
                // "[CO2]2.5,2.5,2.5,2.5,2.5@". The command is also written to the console.
                if (this.co2Valid)
                {
                    co2Info.setCO2Target(value);
                    string co2Val = "[CO2]" + String.Format("{0:0.###}", value) + "@";

                    // print the command to console for calibration to watch
                    if(this.co2Calibrating) {
                        co2Val = "[CO2]";
                        for(int caliIter = 0; caliIter < 4; caliIter++) {
                            co2Val = co2Val + String.Format("{0:0.###}", value) + ",";
                        }
                        co2Val = co2Val + String.Format("{0:0.###}", value) + "@";
                    }

                    Console.WriteLine(co2Val);
                    this.sendCommand(co2Val);
                }
            }
        }

        ///////////////////////  Temperature Target  /////////////////////

        public double temperatureTarget
        {
            get {
                // Reports the corrected temperature from the calibration object, or 0 when no
                // temperature calibration loaded.
                if (temperatureValid) {
                    return temperatureInfo.getCorrectedTemperature();
                } else {
                    return 0;
                }
            }
            set {
                // Sends the same uncorrected value to both channels. It bypasses sendTemp's clamp
                // and leaves temp1 and temp2 unchanged.
                if (this.temperatureValid) {
                    this.temperatureInfo.setTemperatureTarget(value);
                    this.sendCommand("[T1]" + String.Format("{0:0.#}", value) + "@");
                    this.sendCommand("[T2]" + String.Format("{0:0.#}", value) + "@");
                    // Send command to both temperatures for consistency.
                    Console.WriteLine("Sent " + String.Format("{0:0.#}", value) + " to T1 and T2");
                }
            }
        }
        ///////////////////////  Invasive Pressure  /////////////////////

        // dependent on firmware revision
        public void setZeroPressureOverride(bool zeroOverride,
            InvasivePressureType pressureType) {

            string pressureVal = null;
            // Only ABP, CVP and PAP have a zero command; any other type leaves pressureVal null
            // and sends nothing.
            switch(pressureType) {
                case InvasivePressureType.ABP: {
                    pressureVal = "[ABP_ZERO]";
                    break;
                }
                case InvasivePressureType.CVP: {
                    pressureVal = "[CVP_ZERO]";
                    break;
                }
                case InvasivePressureType.PAP: {
                    pressureVal = "[PAP_ZERO]";
                    break;
                }
            }

            if (pressureVal != null) {
                if(zeroOverride) {
                    pressureVal = pressureVal + "1@";
                } else {
                    pressureVal = pressureVal + "0@";
                }
                // The same command is queued twice. For example, a PAP override produces
                // "[PAP_ZERO]1@" two times.
                this.sendCommand(pressureVal);
                this.sendCommand(pressureVal);
            }
        }

        /// <summary>
        /// Applies a cubic correction, clamps to 0–350 and rounds. Example: 100 gives 105 − 5.137 +
        /// 0.2463 ≈ 100.11, which becomes 100; 200 gives 210 − 20.548 + 1.9704 ≈ 191.42, which
        /// becomes 191.
        /// </summary>
        private int getCorrectedABP(int desiredABPValOnMonitor) {
            double desiredABPDbl = Convert.ToDouble(desiredABPValOnMonitor);
            // careful - values close to 350 or above could go beyond 100% duty cycle
            double correctedABPVal = 0.0000002463 * desiredABPDbl * desiredABPDbl * desiredABPDbl - 0.0005137 * desiredABPDbl *
                desiredABPDbl + 1.05 * desiredABPDbl;
            if (correctedABPVal < 0)
            {
                correctedABPVal = 0;
            }
            if (correctedABPVal > 350)
            {
                correctedABPVal = 350;
            }
            return Convert.ToInt32(correctedABPVal);
        }

        public void setPressureWaveform(InvasivePressureType pressureType, List<int> pressVals_mmHg) {
            //set the wave
            string pressureVal = null;
            // ICP has a waveform tag here but no zero command in setZeroPressureOverride.
            switch(pressureType) {
                case InvasivePressureType.ABP: {
                    pressureVal = "[ABP]";
                    break;
                }
                case InvasivePressureType.CVP: {
                    pressureVal = "[CVP]";
                    break;
                }
                case InvasivePressureType.PAP: {
                    pressureVal = "[PAP]";
                    break;
                }
                case InvasivePressureType.ICP: {
                    pressureVal = "[ICP]";
                    break;
                }
            }

            // Only ABP samples are corrected; the others are sent as given. For example, ABP [100,
            // 200] becomes "[ABP]100,191@". There is no start check here; sendCommand does the
            // gating.
            if(pressureVal != null) {
                //form a string that includes the pressure data - comma-delimited
                string pressureValStr = "";
                for (int i = 0; i < pressVals_mmHg.Count; i++)
                {
                    // correct the pressure if ABP
                    if(pressureType.Equals(InvasivePressureType.ABP)) {
                        pressureValStr = pressureValStr + getCorrectedABP(pressVals_mmHg[i]);
                    } else {
                        pressureValStr = pressureValStr + pressVals_mmHg[i];
                    }

                    if (i != pressVals_mmHg.Count - 1)
                    {
                        pressureValStr = pressureValStr + ",";
                    }
                }

                this.sendCommand(pressureVal + pressureValStr + "@");
            }
        }

        /// <summary>
        /// Builds "[DBG_" + name + "]" followed by "1@" or "0@"; the name is inserted without any
        /// check.
        /// </summary>
        public void setDebug(string componentToDebug, bool dbgVal) {
            string dbgStr = "0@";
            if(dbgVal) {
                dbgStr = "1@";
            }
            sendCommand("[DBG_" + componentToDebug + "]" + dbgStr);
        }

        public string firmwareVersion {
            get {
                return this.firmwareVer;
            }
        }

        ///////////////////////  co2CalData  /////////////////////
        public CalData co2CalData
        {
            get
            {
                return this.co2Info.calibrationData;
            }
            set
            {
                // Applies only when CO2 calibration loaded. If the new data is rejected, the
                // selection falls back to "Default", and a second failure is only logged.
                if (this.co2Valid)
                {
                    try
                    {
                        this.co2Info.calibrationData = value;
                        logIncomingMessage("CO2 calibration set to: " + this.co2Info.selectedCal);
                        logIncomingMessage(this.co2Info.calCoeffs);
                    }
                    catch (Exception ex)
                    {
                        logIncomingMessage("Cannot set CO2 calibration data: " + ex.Message);
                        logIncomingMessage("Reverting to default CO2 calibration");
                        try
                        {
                            this.co2Info.selectedCal = "Default";
                        }
                        catch (Exception ex2)
                        {
                            logIncomingMessage("ERROR - cannot set default co2 calibration data: " + ex2.Message);
                        }
                    }
                }
            }
        }

        ///////////////////////  spo2CalData  /////////////////////
        public CalData spo2CalData {
            get {
                return this.spo2Info.calibrationData;
            }
            set {
                // Same fallback to "Default" as co2CalData.
                if (this.spo2Valid) {
                    try {
                        this.spo2Info.calibrationData = value;
                        logIncomingMessage("SpO2 calibration set to: " + this.spo2Info.selectedCal);
                        logIncomingMessage(this.spo2Info.calCoeffs);
                    }
                    catch (Exception ex) {
                        logIncomingMessage("Cannot set SpO2 calibration to " + value.calName + ": " + ex.Message);
                        logIncomingMessage("Reverting to default SpO2 calibration");
                        try {
                            this.spo2Info.selectedCal = "Default";
                        }
                        catch (Exception ex2) {
                            logIncomingMessage("ERROR - cannot set default SpO2 calibration data: " + ex2.Message);
                        }
                    }
                }
            }
        }

        ///////////////////////  temperatureCalData  /////////////////////
        public CalData temperatureCalData {
            get {
                return temperatureInfo.calibrationData;
            }
            set {
                // Same fallback to "Default" as co2CalData.
                if (temperatureValid) {
                    try {
                        temperatureInfo.calibrationData = value;
                        logIncomingMessage("temperature calibration set to: " + this.temperatureInfo.selectedCal);
                        logIncomingMessage(this.temperatureInfo.calCoeffs);
                    }
                    catch (Exception ex) {
                        logIncomingMessage("Cannot set temperature calibration to " + value.calName + ": " + ex.Message);
                        logIncomingMessage("Reverting to default temperature calibration");
                        try {
                            temperatureInfo.selectedCal = "Default";
                        }
                        catch (Exception ex2) {
                            logIncomingMessage("ERROR - cannot set default temperature calibration data: " + ex2.Message);
                        }
                    }
                }
            }
        }

        public List<string> spo2CustomCalNames {
            get {
                return spo2Info.customCalNames;
            }
        }

        public List<string> co2CustomCalNames {
            get {
                return co2Info.customCalNames;
            }
        }

        public List<string> temperatureCustomCalNames {
            get {
                return temperatureInfo.customCalNames;
            }
        }

        public List<string> co2AllCalNames {
            get {
                return co2Info.allCalNames;
            }
        }

        public List<string> spo2AllCalNames {
            get {
                return spo2Info.allCalNames;
            }
        }

        public List<string> temperatureAllCalNames {
            get {
                return temperatureInfo.allCalNames;
            }
        }

        private string getSelectedCal(DeviceInfo devInfo) {
            return devInfo.selectedCal;
        }

        // remove a calibration from either SpO2 or CO2
        private void removeCal(DeviceInfo devInfo, string calName) {
            try {
                // Errors are logged, not thrown, so the calling UI keeps running after a failed
                // removal.
                devInfo.removeCalibration(calName);
            } catch (Exception ex) {
                logIncomingMessage("Cannot remove cal " + calName +
                    ", " + ex.Message);
            }

        }

        public void removeCO2Cal(string calName) {
            removeCal(co2Info, calName);
        }

        public void removeSpO2Cal(string calName) {
            removeCal(this.spo2Info, calName);
        }

        public void removeTemperatureCal(string calName) {
            removeCal(temperatureInfo, calName);
        }

        // set a selected cal for SpO2 or CO2 (the default)
        private void selectCal(DeviceInfo devInfo, string calType, string selectedCal) {
            try {
                // The calibration object is changed first. If it throws, the saved setting below
                // is left unchanged. calType must be exactly "SpO2", "CO2" or "Temperature" to
                // update a setting.
                devInfo.selectedCal = selectedCal;

                if (calType.Equals("SpO2")) {
                    Settings.Default.SpO2Selection = selectedCal;
                } else if (calType.Equals("CO2")) {
                    Settings.Default.CO2Selection = selectedCal;
                } else if (calType.Equals("Temperature")) {
                    Settings.Default.TemperatureSelection = selectedCal;
                }
                logIncomingMessage(calType + " calibration set to: " + devInfo.selectedCal);
                logIncomingMessage(devInfo.calCoeffs);
            } catch (Exception ex) {
                logIncomingMessage("Cannot set " + devInfo.devType + " calibration to " + selectedCal +
                    ": " + ex.Message);
            }
        }

        ///////////////////////  co2SelectedCal  /////////////////////
        public string co2SelectedCal
        {
            get
            {
                return getSelectedCal(this.co2Info);
            }
            set
            {
                selectCal(this.co2Info, "CO2", value);
            }
        }

        ///////////////////////  spo2SelectedCal  /////////////////////
        public string spo2SelectedCal
        {
            get
            {
                return getSelectedCal(this.spo2Info);
            }
            set
            {
                selectCal(this.spo2Info, "SpO2", value);
            }
        }

        ///////////////////////  temperatureSelectedCal  /////////////////////
        public string temperatureSelectedCal {
            get {
                return getSelectedCal(temperatureInfo);
            }
            set {
                selectCal(temperatureInfo, "Temperature", value);
            }
        }

        public int spO2ScaleFactor {
            get {
                return this.spo2Info.spO2ScaleFactor;
            }
            set {
                try {
                    // This only changes the stored factor. The firmware receives it when
                    // sendPlethScalingFactor runs, for example from configSpO2Info.
                    this.spo2Info.spO2ScaleFactor = value;
                }
                catch {
                    this.addNewDataToLog("Warning: cannot set scale factor to " + value,
                        DataStreamDirection.Outgoing);
                }
            }

        }

        ///////////////////////  co2Calibrating  /////////////////////
        public bool co2Calibrating
        {
            get
            {
                return this.co2Calibrate;
            }
            set
            {
                // While true, co2Target sends its value as five repeated samples.
                this.co2Calibrate = value;

                if (this.co2Calibrate)
                {
                    this.addNewDataToLog("CO2 Calibration procedure started.",
                    DataStreamDirection.Outgoing);
                }
                else
                {
                    this.addNewDataToLog("CO2 Calibration procedure terminated.",
                    DataStreamDirection.Outgoing);
                }
            }
        }

        ///////////////////////  spO2Calibrating  /////////////////////
        public bool spo2Calibrating {
            get {
                return this.spo2Calibrate;
            }
            set {
                // This flag is only logged; no send path in this class reads it.
                this.spo2Calibrate = value;

                if (this.spo2Calibrate) {
                    this.addNewDataToLog("SpO2 Calibration procedure started.",
                    DataStreamDirection.Outgoing);
                } else {
                    this.addNewDataToLog("SpO2 Calibration procedure terminated.",
                    DataStreamDirection.Outgoing);
                }
            }
        }

        ///////////////////////  temperatureCalibrating  /////////////////////
        public bool temperatureCalibrating {
            get {
                return temperatureCalibrate;
            }
            set {
                // While true, sendNonWaveFormVitals skips resending T1 and T2.
                temperatureCalibrate = value;

                if(temperatureCalibrate) {
                    addNewDataToLog("Temperature Calibration procedure started.",
                        DataStreamDirection.Outgoing);
                } else {
                    addNewDataToLog("Temperature Calibration procedure terminated.",
                        DataStreamDirection.Outgoing);
                }
            }
        }
        ///////////////////////  checkNIBPCuffOrCO2Supply  ////////////////////
        public bool checkNIBPCuffOrCO2Supply
        {
            get
            {
                // Taken from the fourth ping field. Pings with fewer fields leave the previous
                // value in place.
                return checkCuffOrCO2Supply;
            }
        }

        ///////////////////////  checkSpO2Probe  ////////////////////
        public bool checkSpO2Probe
        {
            get
            {
                // True when the last full ping reported both LED levels as zero.
                return this.checkSpO2;
            }
        }

        ///////////////////////  vitalsBridgeComm  ////////////////////
        public VitalsBridgeComm vitalsBridgeComm
        {
            get
            {
                return this.vbComm;
            }
        }

        ///////////////////////  legacyZeroing  ////////////////////
        public bool useLegacyZeroing
        {
            get
            {
                // True until a [ver] reply contains one of the two version substrings checked in
                // processResponse.
                return this.legacyZeroing;
            }
        }
    }
}
