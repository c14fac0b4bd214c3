/*
 * Maps an SpO2 value to a ratio by evaluating the polynomial fitted in CalCurve; evaluating before
 * any fit fails.
 */
namespace SimMan3GVitalsBridge
{
    class SpO2CalCurve : CalCurve
    {
        public SpO2CalCurve() { }

        public double getRatio(double spO2Val)
        {
            try
            {
                var ratio = this.polyEvalFct(spO2Val);
                return ratio;
            }
            catch (CalException e) { throw e; }
        }
    }
}
