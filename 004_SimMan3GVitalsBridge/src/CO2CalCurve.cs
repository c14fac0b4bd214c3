/*
 * Turns a CO2 reading into a valve flow by evaluating the polynomial fitted in the inherited
 * CalCurve.
 */
namespace SimMan3GVitalsBridge
{
    class CO2CalCurve : CalCurve
    {
        public CO2CalCurve()
        {
        }
        public double getCO2ValveFlow(double co2Val)
        {
            try
            {
                return polyEvalFct(co2Val);
            }
            catch (CalException e)
            {
                throw e;
            }
        }
    }
}
