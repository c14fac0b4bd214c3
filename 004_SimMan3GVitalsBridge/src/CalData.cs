/*
 * Holds a named calibration: a name plus its list of numeric x/y point pairs. The constructor and
 * setters keep the given list reference as is, without copying it.
 */
using System;
using System.Collections.Generic;
using SimMan3GVitalsBridge.Common;

namespace SimMan3GVitalsBridge
{
    public class CalData
    {
        private List<NumericPair<Double>> data;
        private string name;

        public CalData(string calName, List<NumericPair<Double>> calData)
        {
            this.name = calName;
            this.data = calData;
        }

        public string calName
        {
            get { return this.name; }
            set { this.name = value; }
        }

        public List<NumericPair<Double>> calData
        {
            get { return this.data; }
            set { this.data = value; }
        }
    }
}
