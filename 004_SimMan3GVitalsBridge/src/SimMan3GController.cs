/*
 * Relays vital signs and waveforms from a SimMan 3G manikin, read through the Laerdal simulator
 * API, to a VitalsBridgeController. Instantiate builds an instance. The constructor fetches each
 * manikin parameter by name, hooks a ValueChanged handler to most of them, pushes all current
 * values, and then starts an 80 ms timer. On each tick the timer pulls server data, re-fetches
 * parameters after a reconnect, detects gaps in waveform data, and automatically unpauses and
 * repauses a long-paused simulation. The wave handlers share waveformsLastSentMSAgo with the tick,
 * and the public setters change offsets and send flags that the handlers read on their next batch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;
using LaerdalSimulatorAPI;
using System.IO;
using System.ComponentModel;

namespace SimMan3GVitalsBridge {

    public class SimMan3GController {
        private VitalsBridgeController vitalsBridgeController = null;

        private ManikinConnection manikinConnection = null;

        /// <summary>
        /// Static, so it is shared by every instance. attemptReconnectManikin sets it and
        /// initializeParameters clears it. The constructor's own initializeParameters call clears
        /// it before the first tick runs.
        /// </summary>
        private static bool parametersNeedsInitializing = true;

        IParameterModelDouble spO2Var = null;
        IParameterModelDouble heartRateVar = null;
        IParameterModelDouble sapVar = null;
        IParameterModelDouble dapVar = null;
        IParameterModelDouble sPAPVar = null;
        IParameterModelDouble dPAPVar = null;
        IParameterModelDouble pcwpVar = null;
        IParameterModelDouble cvpVar = null;
        IParameterModelDouble temp1Var = null;
        IParameterModelDouble temp2Var = null;
        IParameterModelDouble respRateVar = null;
        IParameterModelDouble etCO2Var = null;
        IParameterAppValue<int> abpFlatline = null;
        IParameterAppValue<int> cvpFlatline = null;
        IParameterAppValue<int> papFlatline = null;
        IParameterAppValue<int> co2Flatline = null;
        IParameterAppTimeList<int> abpWaveVar = null;
        IParameterAppTimeList<int> papWaveVar = null;
        IParameterAppTimeList<int> cvpWaveVar = null;
        IParameterAppTimeList<int> pcwpWaveVar = null;
        IParameterAppTimeList<int> ecgWaveVar = null;
        IParameterAppTimeList<int> co2WaveVar = null;

        IParameterAppEventBool simPausedVar = null;
        IParameterAppEventBool simStartVar = null;

        IParameterAppEventBool posPressVent = null;

        IParameterModelEnum posPressVentState = null;

        /// <summary>
        /// Works out a respiratory rate from bag-mask ventilations; checkVentilations feeds it once
        /// per tick.
        /// </summary>
        PosPressVentilation posPressVentTracker = null;

        /// <summary>
        /// Send flags read by the wave handlers. With pcwp off, the PAP channel carries the PAP
        /// list rather than the wedge list.
        /// </summary>
        private bool papWaveSendEnabled = true;
        private bool pcwpWaveSendEnabled = false;
        private bool cvpWaveSendEnabled = true;
        private bool ecgWaveSendEnabled = true;
        private bool co2WaveSendEnabled = true;
        private bool abpWaveSendEnabled = true;


        /// <summary>
        /// Offsets in mmHg, passed with each IBP wave batch to the bridge.
        /// </summary>
        private int papOffsetMmhg = 0;
        private int pcwpOffsetMmhg = 0;
        private int cvpOffsetMmhg = 0;
        private int abpOffsetMmhg = 0;

        private double temp1OffsetDegC = 0.0;
        private double temp2OffsetDegC = 0.0;
        /// <summary>
        /// Tick period; every counter below advances in steps of this size.
        /// </summary>
        private const int TIMER_INTERVAL_MS = 80;
        /// <summary>
        /// Elapsed tick time, always a multiple of 80, so the modulo tests in the tick hold only at
        /// common multiples.
        /// </summary>
        private UInt64 runningTimeMS = 0;
        /// <summary>
        /// Grows by 800 every tenth tick after 3 s and is zeroed by the wave handlers, so it
        /// measures roughly how long no waveform batch arrived.
        /// </summary>
        private UInt64 waveformsLastSentMSAgo = 0;
        /// <summary>
        /// 300000 ms is five minutes of pause before the tick triggers an automatic unpause.
        /// </summary>
        private const int SIM_PAUSE_INTERVAL_MS = 300000;
        /// <summary>
        /// Counts milliseconds spent paused. A nonzero value also marks a run that followed an
        /// automatic unpause.
        /// </summary>
        private UInt32 simPausedTimeMS = 0;
        /// <summary>
        /// Static, so a second instance replaces the timer started by the first.
        /// </summary>
        private static Timer parameterUpdateTimer;

        /// <summary>
        /// The order matters. initializeParameters needs the manikin connection and pushes values
        /// to the bridge controller, so both are stored first, and the timer starts only once the
        /// parameters exist. A ManikinException propagates, so no instance is produced.
        /// </summary>
        private SimMan3GController(VitalsBridgeController vitalsBridgeController, ManikinConnection manikinConnection) {
            try {
                this.vitalsBridgeController = vitalsBridgeController;
                this.manikinConnection = manikinConnection;

                posPressVentTracker = new PosPressVentilation();

                initializeParameters();

                parameterUpdateTimer = new Timer();
                parameterUpdateTimer.Enabled = true;
                parameterUpdateTimer.Interval = TIMER_INTERVAL_MS;
                parameterUpdateTimer.Elapsed += new ElapsedEventHandler(timerIntervalHandler);
                parameterUpdateTimer.Start();



            } catch (Exception exception) {
                throw exception;
            }

        }

        /// <summary>
        /// When collected, stops the shared timer and disconnects the manikin.
        /// </summary>
        ~SimMan3GController() {
            if(parameterUpdateTimer !=null) {
                parameterUpdateTimer.Stop();
            }
            if (manikinConnection != null) {
                manikinConnection.disconnect();
            }
        }
        public bool papWaveEnabled { set { papWaveSendEnabled = value; } }
        public bool pcwpWaveEnabled { set { pcwpWaveSendEnabled = value; } }
        public bool cvpWaveEnabled { set { cvpWaveSendEnabled = value; } }
        public bool ecgWaveEnabled { set { ecgWaveSendEnabled = value; } }
        public bool co2WaveEnabled { set { co2WaveSendEnabled = value; } }
        /// <summary>
        /// The assigned value is ignored; ABP waves are always sent.
        /// </summary>
        public bool abpWaveEnabled { set { abpWaveSendEnabled = true; } } //forcibly never disabled!  

        /// <summary>
        /// Reads the pause parameter directly, so it needs initializeParameters to have run.
        /// </summary>
        public bool manikinPaused {
            get {
                return simPausedVar.Value;
            }
        }

        /// <summary>
        /// Set-only; each takes effect with the next wave batch of its channel.
        /// </summary>
        public int abpOffset { set { abpOffsetMmhg = value; } }
        public int cvpOffset { set { cvpOffsetMmhg = value; } }
        public int papOffset { set { papOffsetMmhg = value; } }
        public int pcwpOffset { set { pcwpOffsetMmhg = value; } }

        /// <summary>
        /// Stored for later temperature events and also applied at once; for example, a reading of
        /// 36.5 with an offset of 0.5 sends 37.0.
        /// </summary>
        public double temp1Offset {
            set {
                temp1OffsetDegC = value;
                vitalsBridgeController.updateTemp1(temp1Var.Value + value);
            }
        }

        public double temp2Offset {
            set {
                temp2OffsetDegC = value;
                vitalsBridgeController.updateTemp2(temp2Var.Value + value);
            }
        }

        /// <summary>
        /// Resolution is 800 ms, the step the tick adds.
        /// </summary>
        public UInt64 waveformsLastUpdated {
            get {
                return waveformsLastSentMSAgo;
            }
        }

        /// <summary>
        /// Resumes ticks after a stop, including the stop made by the tick itself when it catches a
        /// ManikinException.
        /// </summary>
        public void startRequestingSimMan3GData() {
            parameterUpdateTimer.Start();
        }

        public void stopRequestingSimMan3GData() {
            parameterUpdateTimer.Stop();
        }

        /// <summary>
        /// Clears the manikin's parameter set, then re-fetches every parameter by name and
        /// subscribes its handler to the new object, so a reconnect rebinds everything. pcwpVar and
        /// etCO2Var get no handler and are read only when polled. A ManikinException from any fetch
        /// stops the process and leaves the flag set.
        /// </summary>
        private void initializeParameters() {
            try {
                IManikin manikin = manikinConnection.manikin;
                manikin.ResetParameters();

                //reset everything in case of reconnect
                simPausedVar = null;
                simPausedVar = manikin.GetParameterAppEventBool("Pause Simulation"); // bool (AppEvent)

                simStartVar = null;
                simStartVar = manikin.GetParameterAppEventBool("Start Simulation");

                posPressVentState = null;
                posPressVentState = manikin.GetParameterModelEnum("bagMaskVentilationDirection");

                posPressVent = null;
                posPressVent = manikin.GetParameterAppEventBool("artificialVentilations");
                
                sapVar = null;
                sapVar = manikin.GetParameterModelDouble("SAP"); // mmHg
                sapVar.ValueChanged += new PropertyChangedEventHandler(npbUpdateEventHandler);

                dapVar = null;
                dapVar = manikin.GetParameterModelDouble("DAP"); // mmHg
                dapVar.ValueChanged += new PropertyChangedEventHandler(npbUpdateEventHandler);

                sPAPVar = null;
                sPAPVar = manikin.GetParameterModelDouble("PAPSystolic");
                sPAPVar.ValueChanged += new PropertyChangedEventHandler(papUpdateEventHandler);

                dPAPVar = null;
                dPAPVar = manikin.GetParameterModelDouble("PAPDiastolic");
                dPAPVar.ValueChanged += new PropertyChangedEventHandler(papUpdateEventHandler);

                pcwpVar = null;
                pcwpVar = manikin.GetParameterModelDouble("PCWP");

                cvpVar = null;
                cvpVar = manikin.GetParameterModelDouble("CVP"); // mmHg
                cvpVar.ValueChanged += new PropertyChangedEventHandler(cvpUpdateEventHandler);

                spO2Var = null;
                spO2Var = manikin.GetParameterModelDouble("SaO2"); // %
                spO2Var.ValueChanged += new PropertyChangedEventHandler(spO2EventHandler);

                temp1Var = null;
                temp1Var = manikin.GetParameterModelDouble("peripheralTemperature"); // Celcius //skin
                temp1Var.ValueChanged += new PropertyChangedEventHandler(temp1EventHandler);

                temp2Var = null;
                temp2Var = manikin.GetParameterModelDouble("temperature"); // Celcius //core
                temp2Var.ValueChanged += new PropertyChangedEventHandler(temp2EventHandler);

                heartRateVar = null;
                heartRateVar = manikin.GetParameterModelDouble("heartRate"); // bpm
                heartRateVar.ValueChanged += new PropertyChangedEventHandler(heartRateEventHandler);

                respRateVar = null;
                respRateVar = manikin.GetParameterModelDouble("RespiratoryRate"); // bpm
                respRateVar.ValueChanged += new PropertyChangedEventHandler(respRateEventHandler);

                etCO2Var = null;
                etCO2Var = manikin.GetParameterModelDouble("FeEndCO2"); // [0, 1.0]
                // value * 730 for conversion to mmHg

                co2WaveVar = null;
                co2WaveVar = manikin.GetParameterAppTimeList<int>("CO2TimeList");
                co2WaveVar.ValueChanged += new PropertyChangedEventHandler(co2WaveEventHandler);

                ecgWaveVar = null;
                ecgWaveVar = manikin.GetParameterAppTimeList<int>("EcgTimeList");
                ecgWaveVar.ValueChanged += new PropertyChangedEventHandler(ecgWaveEventHandler);

                abpWaveVar = null;
                abpWaveVar = manikin.GetParameterAppTimeList<int>("AbpTimeList");
                abpWaveVar.ValueChanged += new PropertyChangedEventHandler(abpWaveEventHandler);

                papWaveVar = null;
                papWaveVar = manikin.GetParameterAppTimeList<int>("PapTimeList");
                papWaveVar.ValueChanged += new PropertyChangedEventHandler(papWaveEventHandler);

                cvpWaveVar = null;
                cvpWaveVar = manikin.GetParameterAppTimeList<int>("CvpTimeList");
                cvpWaveVar.ValueChanged += new PropertyChangedEventHandler(cvpWaveEventHandler);

                pcwpWaveVar = null;
                pcwpWaveVar = manikin.GetParameterAppTimeList<int>("WpTimeList");
                // The wedge list drives the same handler as the PAP list; that handler uses the
                // send flags to choose which list to send.
                pcwpWaveVar.ValueChanged += new PropertyChangedEventHandler(papWaveEventHandler);

                abpFlatline = manikin.GetParameterAppValue<int>("monitorAbpFlatline");
                abpFlatline.ValueChanged += new PropertyChangedEventHandler(apbFlatlineEventHandler);

                cvpFlatline = manikin.GetParameterAppValue<int>("monitorCvpFlatline");
                cvpFlatline.ValueChanged += new PropertyChangedEventHandler(cvpFlatlineEventHandler);

                papFlatline = manikin.GetParameterAppValue<int>("monitorPapFlatline");
                papFlatline.ValueChanged += new PropertyChangedEventHandler(papFlatlineEventHandler);

                co2Flatline = manikin.GetParameterAppValue<int>("monitorCo2Flatline");
                co2Flatline.ValueChanged += new PropertyChangedEventHandler(co2FlatlineEventHandler);

                // now done initializing old values in case of reconnect
                parametersNeedsInitializing = false;

                updateAllValues();
            } catch (ManikinException manException) {
                throw manException; // to stop creation of SimMan3GControler instance
            }
        }

        /// <summary>
        /// Returns false when there is no connection object.
        /// </summary>
        public bool getManikinConnected() {
            if(manikinConnection != null) {
                return manikinConnection.connected;
            }
            return false;
        }

        /// <summary>
        /// Returns the server name, or an empty string when there is no connection object.
        /// </summary>
        public string getManikinName() {
            if(manikinConnection != null) {
                return manikinConnection.server;
            }
            return "";
        }

        /// <summary>
        /// The timer is stopped so that no tick uses the connection while it is disconnected and
        /// reconnected. Parameters are re-fetched on the next tick through the static flag. If
        /// connect throws, the timer stays stopped and the exception reaches the caller.
        /// </summary>
        public void attemptReconnectManikin() {
            parameterUpdateTimer.Stop();
            try {
                String manikinName = manikinConnection.server;
                if (manikinConnection != null && manikinConnection.connected) {
                    manikinConnection.disconnect();
                }
                
                manikinConnection.connect(manikinName);
                parametersNeedsInitializing = true; //triggers inicialization of parameters on the next Elapsed event for timer
                parameterUpdateTimer.Start();
            } catch (ManikinException manException) {
                throw manException;
            }
        }

        /// <summary>
        /// Stops the server search before disconnecting. Any exception is rethrown; the tick
        /// catches it and logs it.
        /// </summary>
        public void disconnectManikin() {
            try {
                if (manikinConnection != null) {
                    manikinConnection.stopSearchForServers();
                    manikinConnection.disconnect();
                }
            } catch {
                throw;
            }
        }

        /// <summary>
        /// Pushes the numeric vitals, with temperature offsets applied. CVP and etCO2 are not
        /// pushed here. SpO2 is skipped while the bridge has its SpO2 override set.
        /// </summary>
        public void updateAllValues() {
            if (vitalsBridgeController != null) {
                vitalsBridgeController.updateNIBP(sapVar.Value, dapVar.Value);
                vitalsBridgeController.updateTemp1(temp1Var.Value + temp1OffsetDegC);
                vitalsBridgeController.updateTemp2(temp2Var.Value + temp2OffsetDegC);
                vitalsBridgeController.updateHeartRate(heartRateVar.Value);
                vitalsBridgeController.updateRespRate(respRateVar.Value);
                vitalsBridgeController.updatePAP(sPAPVar.Value, dPAPVar.Value);
                if(!vitalsBridgeController.spO2RatioOverride) {
                    vitalsBridgeController.updateSpO2(spO2Var.Value);
                }
            }
        }

        /// <summary>
        /// While the artificial-ventilation flag is set, the tracker's rate replaces the model rate
        /// only when it is higher. For example, a tracker rate of 20 against a model rate of 12
        /// sends 20. The else branch fires only when the tracker's last update is exactly one tick
        /// behind. If that update was at 4000, the reset happens at 4080 and not again at 4160.
        /// </summary>
        private void checkVentilations() {
            if(posPressVent.Value) {
                if (posPressVentTracker.posPressRespRateUpdated(posPressVentState.Value, TIMER_INTERVAL_MS, runningTimeMS)) {
                    if(posPressVentTracker.respRate > respRateVar.Value) {
                        vitalsBridgeController.updateRespRate(posPressVentTracker.respRate);
                    }
                }
            } else if(runningTimeMS - posPressVentTracker.getLastUpdateTime == TIMER_INTERVAL_MS) {//for first update after timer was stopped, reset respRate
                posPressVentTracker.reset();
                vitalsBridgeController.updateRespRate(respRateVar.Value);
            }
        }
        /*
         * This function is called every timer->TIMER_INTERVAL
         */
        private void timerIntervalHandler(System.Object sender, EventArgs e) {
            // A tick that comes while the last one still runs waits for it, so replies are parsed
            // and commands queued by one tick at a time.
            lock (this)
                try {
                    IManikin manikin = manikinConnection.manikin;
                    // A reconnect's re-fetch runs here under the lock, so it cannot overlap a
                    // tick.
                    if (parametersNeedsInitializing) {
                        initializeParameters();
                    }
                    // Pulls the data waiting from the manikin server.
                    manikin.ProcessDataFromServer();
                    
                    // Tested before the increment, so it matches at 0, 1200, 2400, 3600 and 4800.
                    // That gives five full refreshes in the first 6 s.
                    if (runningTimeMS < 6000 && runningTimeMS % 1200 == 0) {                       
                            updateAllValues();                                               
                    }

                    runningTimeMS += TIMER_INTERVAL_MS;

                    // Matches on every tenth tick, first at 3200, so the gap counter rises 800 per
                    // 800 ms until a wave handler zeroes it.
                    if (runningTimeMS > 3000 && runningTimeMS % 800 == 0) {
                        waveformsLastSentMSAgo += 800;
                    }

                    // Running normally: the simulation is not paused and no automatic-unpause
                    // cycle is in progress.
                    if (simPausedVar != null && !simPausedVar.Value && simPausedTimeMS == 0) {
                        checkVentilations();

                        // Thresholds are crossed at 2400, 4800 and 8800 ms without a waveform
                        // batch. At the top level the manikin is disconnected; a failure to close
                        // is logged and the loss message is still written.
                        if (waveformsLastSentMSAgo > 8000 && manikin.IsConnected) {
                            try {
                                disconnectManikin();
                            } catch (Exception innerE) {
                                vitalsBridgeController.addLogData(DeviceType.VitalsBridge, "Error: cannot close manikin connection cleanly - " + innerE.Message, DataStreamDirection.Incoming);
                            }
                            vitalsBridgeController.addLogData(DeviceType.VitalsBridge, "Error: waveform data loss from SimMan 3G manikin > 8 seconds. Closing manikin connection.", DataStreamDirection.Incoming);
                        } else if (waveformsLastSentMSAgo > 4000) {
                            vitalsBridgeController.addLogData(DeviceType.VitalsBridge, "Warning: waveform data loss from SimMan 3G manikin > 4 seconds.", DataStreamDirection.Incoming);
                        } else if (waveformsLastSentMSAgo> 1600) {
                            vitalsBridgeController.addLogData(DeviceType.VitalsBridge, "Warning: waveform data loss from SimMan 3G manikin for > 1 second.", DataStreamDirection.Incoming);
                        }
                    } else if (simPausedVar != null && simStartVar != null && simPausedVar.Value) {
                        waveformsLastSentMSAgo = 0;
                        if (simPausedTimeMS > SIM_PAUSE_INTERVAL_MS && simPausedVar.Value) {
                            vitalsBridgeController.addLogData(DeviceType.VitalsBridge, "Unpausing Simulation", DataStreamDirection.Incoming);
                            simStartVar.Trigger();
                        }
                        simPausedTimeMS += TIMER_INTERVAL_MS;
                    } else if (simStartVar != null && simStartVar.Value && simPausedTimeMS > SIM_PAUSE_INTERVAL_MS) {
                        vitalsBridgeController.addLogData(DeviceType.VitalsBridge, "Repausing Simulation", DataStreamDirection.Incoming);
                        simPausedTimeMS = 0;
                        simPausedVar.Trigger();
                    } else if (simPausedVar != null && !simPausedVar.Value) {
                        // Unpaused before the automatic unpause: the pause is over.
                        simPausedTimeMS = 0;
                    }

                    if (vitalsBridgeController != null) {
                        // Runs on every tick that does not throw, paused or not.
                        vitalsBridgeController.timeIncrementMsec = TIMER_INTERVAL_MS; //has to be after all measurements are set
                    }
                } catch (ManikinException) {
                    parameterUpdateTimer.Stop();
                    vitalsBridgeController.StopDevices();
                    vitalsBridgeController.addLogData(DeviceType.VitalsBridge, "Connection lost to SimMan3G manikin.", DataStreamDirection.Incoming);
                }

        }

        /// <summary>
        /// The only way to build an instance, since the constructor is private.
        /// </summary>
        public static SimMan3GController Instantiate(VitalsBridgeController deviceController, ManikinConnection manikinConn) {

           return new SimMan3GController(deviceController, manikinConn);
        }

        /// <summary>
        /// Returns raw model values, without the temperature or pressure offsets. etCO2 is a
        /// fraction scaled by 730, so 0.05 becomes 36.5 mmHg.
        /// </summary>
        public VitalsSummary getVitalsSummary() {
            return new VitalsSummary(spO2Var.Value,
                heartRateVar.Value,
                respRateVar.Value,
                sapVar.Value,
                dapVar.Value,
                sPAPVar.Value,
                dPAPVar.Value,
                pcwpVar.Value,
                cvpVar.Value,
                temp1Var.Value,
                temp2Var.Value,
                etCO2Var.Value * 730.0);
        }

        /// <summary>
        /// Runs only when the CO2 list has more than 250 entries. It appends 21 samples, from
        /// Count-210 to Count-10 in steps of 10, to co2data2.txt in the working directory. Each
        /// sample is scaled by Co2_Scale, rounded, and clamped at 0.
        /// </summary>
        private void writeWaveToFile() {
            List<KeyValuePair<int, int>> values = new List<KeyValuePair<int, int>>(co2WaveVar.Value);
            if (values.Count > 250) {
                using (StreamWriter sw = new StreamWriter("co2data2.txt", true)) {
                    for (int i = 210; i > 0; i = i - 10) {
                        KeyValuePair<int, int> pair = values[values.Count - i];
                        double rawValue = pair.Value;
                        double offsetCal = 0.0;
                        int calVal = (int)Math.Round((VitalsBridgeController.Co2_Scale * rawValue + offsetCal));
                        if (calVal < 0) {
                            calVal = 0;
                        }
                        sw.WriteLine("i = " + (values.Count - i) + ", t= " + pair.Key + ", v=" + calVal);
                    }
                    sw.WriteLine(" ");
                }
            }

        }

        /// <summary>
        /// Only assigns valueToSet to the referenced field; the other arguments are not read.
        /// </summary>
        private void updateIbpOffset(InvasivePressureType ibpType, ref int ibpOffsetMmhg, int valueToSet, bool isCurrFlatLine) {
            
            ibpOffsetMmhg = valueToSet;
        }

        private void spO2EventHandler(System.Object sender, PropertyChangedEventArgs e) {
            vitalsBridgeController.updateSpO2(spO2Var.Value);
        }

        private void heartRateEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            vitalsBridgeController.updateHeartRate(heartRateVar.Value);
        }

        private void respRateEventHandler(System.Object sender, PropertyChangedEventArgs e) {

            // While artificial ventilation is active, checkVentilations owns the respiratory rate,
            // so model changes are held back.
            if(!posPressVent.Value) {
                vitalsBridgeController.updateRespRate(respRateVar.Value);
            }
        }

        private void npbUpdateEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            vitalsBridgeController.updateNIBP(sapVar.Value, dapVar.Value);
        }

        private void papUpdateEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            vitalsBridgeController.updatePAP(sPAPVar.Value, dPAPVar.Value);
        }

        private void cvpUpdateEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            vitalsBridgeController.updateCVP(cvpVar.Value);
        }

        private void temp1EventHandler(System.Object sender, PropertyChangedEventArgs e) {
            vitalsBridgeController.updateTemp1(temp1Var.Value + temp1OffsetDegC);
        }

        private void temp2EventHandler(System.Object sender, PropertyChangedEventArgs e) {
            vitalsBridgeController.updateTemp2(temp2Var.Value + temp2OffsetDegC);
        }

        /// <summary>
        /// When disabled, a zero wave is sent instead. The gap counter is zeroed in every case, so
        /// a disabled or failed send is not counted as data loss.
        /// </summary>
        private void co2WaveEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            if (co2WaveSendEnabled) {
                try {
                    vitalsBridgeController.updateCO2WaveSamples(co2WaveVar.Value.ToList());
                } catch (Exception error) {
                    Console.WriteLine("co2WaveEventHandler: " + error.Message);
                }
            } else {
                vitalsBridgeController.sendCO2WaveZero();
            }          
            waveformsLastSentMSAgo = 0;
        }

        private void ecgWaveEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            // When disabled, nothing is sent, but the gap counter is still zeroed.
            if (ecgWaveSendEnabled) {
                try {
                    vitalsBridgeController.updateECGWaveSamples(ecgWaveVar.Value.ToList());
                }catch (Exception error) {
                    Console.WriteLine("ecgWaveEventHandler: " + error.Message);
                }
            }
            waveformsLastSentMSAgo = 0;
        }

        private void abpWaveEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            try {
                if(abpWaveSendEnabled) {
                    // The flatline flag goes with every batch, along with the ABP offset.
                    vitalsBridgeController.updateIBPWaveSamples(abpWaveVar.Value.ToList(), InvasivePressureType.ABP, abpOffsetMmhg, abpFlatline.Value != 0);
                }
            } catch (Exception error) {
                Console.WriteLine("abpWaveEventHandler: " + error.Message);
            }
            waveformsLastSentMSAgo = 0;
        }

        private void papWaveEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            try {
                // With both flags on, the wedge list goes out on the PAP channel with the PCWP
                // offset. With only PAP on, the PAP list goes out with the PAP offset. With PAP
                // off, nothing is sent.
                if(pcwpWaveSendEnabled && papWaveSendEnabled) {
                    //PCWP
                    vitalsBridgeController.updateIBPWaveSamples(pcwpWaveVar.Value.ToList(), InvasivePressureType.PAP, pcwpOffsetMmhg, papFlatline.Value != 0);
                } else if(papWaveSendEnabled) {
                    //PAP
                    vitalsBridgeController.updateIBPWaveSamples(papWaveVar.Value.ToList(), InvasivePressureType.PAP, papOffsetMmhg, papFlatline.Value != 0);
                }
                // Unlike the other wave handlers, this reset is inside the try, so a failed send
                // leaves the gap counter growing.
                waveformsLastSentMSAgo = 0;
            } catch (Exception error) {
                if (pcwpWaveSendEnabled && papWaveSendEnabled) {
                    Console.WriteLine("pcwpWaveEventHandler: " + error.Message);
                } else {
                    Console.WriteLine("papWaveEventHandler: " + error.Message);
                }
            }
        }

        private void cvpWaveEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            if(cvpWaveSendEnabled) {
                try {
                    vitalsBridgeController.updateIBPWaveSamples(cvpWaveVar.Value.ToList(), InvasivePressureType.CVP, cvpOffsetMmhg, cvpFlatline.Value != 0);
                } catch (Exception error) {
                    Console.WriteLine("cvpWaveEventHandler: " + error.Message);
                }         
            }
            waveformsLastSentMSAgo = 0;

        }

        /*
         *  NOTE for all below NPB's:
         *  IF flatline = 0 -> output is currentOffset[i] + flatlinePressure
         *  ELSE output is 0
         *  
         *  Offset values simply add to the curve output
         */

        private void apbFlatlineEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            bool isFlatline = abpFlatline.Value != 0;// flatline signifies no pulse pressure (output is THEN only flatline pressure)
            // Flatline changes reach the bridge here at once, and again through the flag argument
            // passed with each later wave batch.
            vitalsBridgeController.sendIBPWaveZero(isFlatline, InvasivePressureType.ABP);
        }

        private void cvpFlatlineEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            bool isFlatline = cvpFlatline.Value != 0;// flatline signifies no pulse pressure (output is THEN only flatline pressure)
            vitalsBridgeController.sendIBPWaveZero(isFlatline, InvasivePressureType.CVP);
        }

        private void papFlatlineEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            bool isFlatline = papFlatline.Value != 0;// flatline signifies no pulse pressure (output is THEN only flatline pressure)
            vitalsBridgeController.sendIBPWaveZero(isFlatline, InvasivePressureType.PAP);
        }

        private void co2FlatlineEventHandler(System.Object sender, PropertyChangedEventArgs e) {
            // Overrides whatever co2WaveEnabled set last, and is itself overridden by the next
            // co2WaveEnabled set.
            co2WaveSendEnabled = co2Flatline.Value == 0; //flatline = 0 means co2 waves
            //no need to send zero co2 waves when co2WaveSendEnabled changed to false
            // as co2WaveEventHandler checks co2WaveSendEnabled on its own
        }

    }
}
