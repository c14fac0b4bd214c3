/*
 * Builds and holds a CO2 calibration for one device, then turns CO2 waveform values in mmHg into
 * valve flow targets. calCurveFit copies and sorts the measured points, extends them toward zero
 * CO2 with synthetic points, adds linear points and fits a polynomial. Only calCurveFit creates
 * the curve, so it must run before getCO2Target(double). That method also stores its result, which
 * the parameterless getter and setCO2Target share.
 */
using System;
using System.Collections.Generic;

namespace SimMan3GVitalsBridge
{
    class CO2DeviceInfo : DeviceInfo
    {
        private CO2CalCurve co2CalCurve;
        private double co2Target;
        public CO2DeviceInfo(string devName, string deviceConfigURL)
            : base(devName, deviceConfigURL, "CO2", "Val_mmHg", "FlowVal")
        {
        }
        protected override void buildCalList()
        {
            calList = new CalListModel("Default");
            refreshCalList();
            parseInfoFromXML();
        }
        protected override void calCurveFit()
        {
            if (cal != null && cal.calData.Count > 0)
            {
                co2CalCurve = new CO2CalCurve();
                // The copy is sorted and extended, so the measured data in cal is left as it was.
                List<Common.NumericPair<double>> co2Data =
                    new List<Common.NumericPair<double>>(this.cal.calData.ToArray());
                co2Data.Sort();
                // Synthetic points step down 5 units of CO2 and 0.03 of flow from the first sorted
                // point. For example, a first point of (20, 0.15) adds (15, 0.12), (10, 0.09) and
                // (5, 0.06). The loop then stops at CO2 0, and (0, 0.03) is added below.
                double co2 = co2Data[0].item1 - 5;
                double co2Flow = co2Data[0].item2 - .03;
                // If the first point is already at or below zero, the loop adds nothing and no
                // zero point is appended.
                bool done = co2Data[0].item1 <= 0;
                while (co2Flow > .005 && co2 > 0)
                {
                    if (co2Flow < .005)
                    {
                        co2Flow = 0.005;
                    }
                    if (co2 < 0)
                    {
                        co2 = 0;
                        done = true;
                    }
                    Console.WriteLine("CO2 = " + co2 + ", flow = " + co2Flow);
                    co2Data.Add(new Common.NumericPair<double>(co2, co2Flow));
                    co2 = co2 - 5; co2Flow = co2Flow - 0.03;
                }
                // Unless the lowest measured point is already at zero CO2, a zero-CO2 point is
                // added, its flow held at the 0.005 floor.
                if (!done)
                {
                    co2Flow = Math.Max(co2Flow, 0.005);
                    co2Data.Add(new Common.NumericPair<double>(0, co2Flow));
                    Console.WriteLine("CO2 = 0, flow = " + co2Flow);
                }
                co2Data.Sort();
                // The sort is repeated so the synthetic points fall into order before linear
                // points are added and the curve is fitted.
                co2Data = addLinearPoints(co2Data, 10);
                co2CalCurve.fitCalData(co2Data, this.numCoeffs);
            }
            else
            {
                // Raised when there is no calibration or it has no points, which leaves any
                // earlier curve in place.
                throw new CalException("error: CO2DeviceInfo - calCurveFit(): null value encountered");
            }
        }
        public double getCO2Target(double co2WaveformVal_mmHg)
        {
            try
            {
                // The result is cached so the parameterless getCO2Target returns the last computed
                // flow.
                co2Target = co2CalCurve.getCO2ValveFlow(co2WaveformVal_mmHg);
                return co2Target;
            }
            catch (CalException e)
            {
                throw e;
            }
        }
        public void setCO2Target(double tgt)
        {
            this.co2Target = tgt;
        }
        public double getCO2Target()
        {
            return co2Target;
        }
        public override string calCoeffs
        {
            get
            {
                // Before the first successful fit this returns an empty string, not the curve's
                // text.
                if (co2CalCurve != null)
                {
                    return ("CO2: " +  co2CalCurve);
                }
                else
                    return "";
            }
        }
    }
}
