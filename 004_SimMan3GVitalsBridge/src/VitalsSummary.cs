/*
 * Holds a snapshot of patient vitals. Pressures, rates, SpO2 and etCO2 are converted to integers,
 * and the mean arterial and pulmonary pressures are derived from systolic and diastolic values.
 * The constructor assigns every field, so the -1 initializers are always replaced, while both
 * temperatures stay as doubles.
 */
namespace SimMan3GVitalsBridge
{
    public class VitalsSummary
    {
        public int SpO2 = -1, heartRate = -1, respRate = -1,
            sysBP = -1, diaBP = -1, meanBP = -1,
            sysPAP = -1, diaPAP = -1, meanPAP = -1,
            pcwp = -1, cvp = -1;
        public double temp1 = -1, temp2 = -1;
        public int etCO2 = -1;
        public VitalsSummary(double spO2, double hr, double rr,
            double sBP, double dBP, double sPAP, double dPAP, double pcwp, double cvp,
            double t1, double t2, double etCO2)
        {
            // Convert.ToInt32 rounds doubles to the nearest integer, sending halves to the even
            // number, so 97.5 gives 98 and 96.5 gives 96.
            this.SpO2 = System.Convert.ToInt32(spO2);
            this.heartRate = System.Convert.ToInt32(hr);
            this.respRate = System.Convert.ToInt32(rr);

            this.sysBP = System.Convert.ToInt32(sBP);
            this.diaBP = System.Convert.ToInt32(dBP);
            // The mean is diastolic plus a third of the pulse pressure. For 120/80 that is 80 +
            // 13.33 = 93.33, stored as 93.
            this.meanBP = System.Convert.ToInt32(dBP + ((sBP - dBP) / 3));

            this.sysPAP = System.Convert.ToInt32(sPAP);
            this.diaPAP = System.Convert.ToInt32(dPAP);
            this.meanPAP = System.Convert.ToInt32(dPAP + ((sPAP - dPAP) / 3));

            this.pcwp = System.Convert.ToInt32(pcwp);
            this.cvp = System.Convert.ToInt32(System.Math.Round(cvp));

            this.etCO2 = System.Convert.ToInt32(etCO2);

            this.temp1 = t1;
            this.temp2 = t2;
        }
    }
}
