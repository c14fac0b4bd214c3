/*
 * Fits a polynomial to calibration pairs through an external least-squares routine and evaluates
 * it. fitCalData must succeed before subclasses call polyEvalFct, because coeff stays null until
 * then; coeffs and ToString report the stored coefficients.
 */
using System;
using System.Collections.Generic;
using MathLibX;

namespace SimMan3GVitalsBridge
{
    class CalCurve
    {
        private LeastSqX leastSqX = new LeastSqX();
        /// <summary>
        /// Coefficients in ascending power order: entry i multiplies x to the i-th power.
        /// </summary>
        protected List<double> coeff;
        protected double stdev;

        /// <summary>
        /// Sums coeff[i] * x^i; for coefficients 1, 2, 3 and x = 2 this gives 1 + 4 + 12 = 17.
        /// </summary>
        protected double polyEvalFct(double x)
        {
            var coeffCpy = coeff.ToArray();
            var val = 0.0;
            for (var ii = 0; ii < coeffCpy.Length; ++ii)
            {
                val += (coeffCpy[ii] * Math.Pow(x, ii));
            }
            return val;
        }

        public void fitCalData(List<Common.NumericPair<double>> calData, int nCoeffs)
        {
            if (calData != null)
            {
                var fitCoeffs = new double[nCoeffs];
                var nPts = calData.Count;
                var xVals = new double[nPts];
                var yVals = new double[nPts];
                var ii = 0;
                foreach (var pt in calData)
                {
                    xVals[ii] = pt.item1;
                    yVals[ii] = pt.item2;
                    ii++;
                }
                // coeff is replaced only when polyfit returns zero or more; a negative result
                // becomes a CalException.
                if (leastSqX.polyfit(
                    nPts,
                    nCoeffs,
                    ref xVals,
                    ref yVals,
                    ref fitCoeffs,
                    ref this.stdev) >= 0)
                {
                    this.coeff = new List<double>(fitCoeffs);
                }
                else
                {
                    throw new CalException("error with leastSqX.FitData");
                }
            }
            else
            {
                throw new NullReferenceException("calData is null");
            }
        }

        public override string ToString()
        {
            var ret = "Cal. Polynomial Coefficients: ";
            var ii = 0;
            foreach (var cc in this.coeff)
            {
                ret += "k" + ii + "=" + this.coeff[ii].ToString("e3") + " ";
                ii++;
            }
            return ret;
        }

        public List<double> coeffs 
        { 
            get 
            { 
                // Before any fit this hands back a new empty list; afterwards it returns the
                // stored list itself.
                if (this.coeff == null) { return new List<double>(); }
                return this.coeff;
            }
        }
    }
}
