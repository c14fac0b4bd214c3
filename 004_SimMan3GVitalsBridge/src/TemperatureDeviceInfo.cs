/*
 * Temperature variant of DeviceInfo, whose CalPoints use Set_Deg_C as x and Meas_Deg_C as y.
 * buildCalList reads the names and the selected calibration, and calCurveFit sorts, densifies and
 * fits the points. getCorrectedTemperature evaluates the fit for a set temperature.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SimMan3GVitalsBridge.Common;

namespace SimMan3GVitalsBridge
{
    class TemperatureDeviceInfo : DeviceInfo
    {
        private TemperatureCalCurve tempCalCurve;
        /// <summary>
        /// Last value from getCorrectedTemperature or setTemperatureTarget; it starts at 37.0.
        /// </summary>
        private double correctedTemperature = 37.0;

        public TemperatureDeviceInfo(string devName, string deviceConfigURL)
            : base(devName, deviceConfigURL, "Temperature", "Set_Deg_C", "Meas_Deg_C")
        {

        }

        protected override void buildCalList()
        {
            // refreshCalList clears this new model before filling it, since it is no longer null.
            this.calList = new CalListModel("Default");
            this.refreshCalList();
            parseInfoFromXML();
        }

        protected override void calCurveFit()
        {
            if (this.cal != null && this.cal.calData.Count > 0)
            {
                this.tempCalCurve = new TemperatureCalCurve();
                // Works on a sorted copy so that cal's stored order is untouched; each gap gets
                // four interpolated points before fitting with numCoeffs coefficients.
                var calCopy = new List<NumericPair<double>>(this.cal.calData.ToArray());
                calCopy.Sort();
                calCopy = this.addLinearPoints(calCopy, 5);
                this.tempCalCurve.fitCalData(calCopy, this.numCoeffs);
            }
            else
            {
                throw new CalException(
                    "error: TemperatureDeviceInfo - calCurveFit(): null value encountered");
            }
        }

        public double getCorrectedTemperature(double setTemperatureDeg_C)
        {
            try
            {
                this.correctedTemperature = tempCalCurve.getCorrectedTemperature(setTemperatureDeg_C);
                return this.correctedTemperature;
            }
            catch (CalException e)
            {
                throw e;
            }
        }

        public void setTemperatureTarget(double tgt) { this.correctedTemperature = tgt; }
        public double getCorrectedTemperature() { return this.correctedTemperature; }
        
        public override string calCoeffs
        {
            get { return this.tempCalCurve == null ? "" : "Temperature: " + this.tempCalCurve.ToString(); }
        }
    }
    
    /// <summary>
    /// Evaluates the fitted polynomial, giving the curve's Meas_Deg_C value for a Set_Deg_C input.
    /// </summary>
    class TemperatureCalCurve : CalCurve
    {
        public TemperatureCalCurve() { }

        public double getCorrectedTemperature(double setTemperature)
        {
            try
            {
                var corrected = this.polyEvalFct(setTemperature);
                return corrected;
            }
            catch (CalException e) { throw e; }
        }
    }
}
