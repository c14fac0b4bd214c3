/*
 * Adapts the shared device info to SpO2 by setting up a default calibration list and fitting a
 * curve from the stored calibration pairs plus one fixed anchor pair. getSpO2Ratio and calCoeffs
 * read the curve that calCurveFit builds, so they depend on a successful fit having run first.
 */
using System;
using System.Collections.Generic;
using SimMan3GVitalsBridge.Common;


namespace SimMan3GVitalsBridge
{
    class SpO2DeviceInfo : DeviceInfo
    {
        private SpO2CalCurve spo2CalCurve;
        private const double MAX_SPO2_RATIO = 400.0;

        public SpO2DeviceInfo(string devName, string deviceConfigURL)
            : base(devName, deviceConfigURL, "SPO2", "SpO2", "Ratio")
        { }

        protected override void buildCalList()
        {
            calList = new CalListModel("Default (Nellcor generic)");
            refreshCalList();
            parseInfoFromXML();
        }

        protected override void calCurveFit()
        {
            if (cal.calData != null)
            {
                spo2CalCurve = new SpO2CalCurve();
                // Copies the calibration pairs into a new list, so adding the anchor below leaves
                // cal.calData unchanged.
                List<NumericPair<double>> myCal = new List<NumericPair<double>>(cal.calData.ToArray());
                // Adds the fixed anchor pair (0, 400) to the user's points before fitting.
                myCal.Add(new NumericPair<double>(0, MAX_SPO2_RATIO));
                // Sorting after the add places the anchor among the points before they are
                // extended and fitted.
                myCal.Sort();

                myCal = addLinearPoints(myCal, 10);
                spo2CalCurve.fitCalData(myCal, numCoeffs);
            }
            else
            {
                throw new CalException("error: SpO2DeviceInfo - calCurveFit(): null value encountered");
            }
        }

        public double getSpO2Ratio(double spO2)
        {
            try
            {
                // spo2CalCurve stays null until calCurveFit has fitted data.
                return spo2CalCurve.getRatio(spO2);
            }
            catch (CalException calEx)
            {
                throw calEx;
            }
        }

        // Convenient accessors to access stored information
        public override string calCoeffs
        {
            get
            {
                // Yields an empty string before any fit, rather than failing.
                string output = (spo2CalCurve != null) ? "SpO2: " + spo2CalCurve.ToString() : "";
                return output;
            }
        }

        public int spO2ScaleFactor
        {
            get
            {
                // Accepts 1 through 10 inclusive; an unset value such as 0 makes the getter throw.
                if ((scalingFactor >= 1) && (scalingFactor <= 10))
                {
                    return scalingFactor;
                }
                else
                {
                    throw new ArgumentOutOfRangeException("SpO2 scaling factor not set: " + scalingFactor);
                }
            }
            set
            {
                if ((value >= 1) && (value <= 10))
                {
                    scalingFactor = value;
                }
                else
                {
                    throw new ArgumentOutOfRangeException("SpO2 scaling factor out of range: " + value);
                }
            }
        }
    }
}
