/*
 * Estimates respiration rate from breath states sampled at intervals. A breath is counted after
 * two changes between nonzero states. Its accumulated duration gives breaths per minute, averaged
 * with the previous estimate.
 */
using System;

namespace SimMan3GVitalsBridge
{
    public class PosPressVentilation
    {
        // Info related to calculation of respiration rate from pressure estimates
        private UInt64 runningTimeMS;
        private int prevState;
        private int currState;
        private UInt32 breathTime;
        private UInt32 stateTransitionCnt;
        private double rr;

        public PosPressVentilation() { this.reset(); }
        public void reset()
        {
            this.prevState = this.currState = 0;
            this.breathTime = 0;
            this.stateTransitionCnt = 0;
            this.rr = 0;
        }

        public bool posPressRespRateUpdated(int breathState, UInt32 intervalMS, UInt64 totalTimeMS)
        {
            this.prevState = this.currState;
            this.currState = breathState;
            this.breathTime += intervalMS;
            this.runningTimeMS = totalTimeMS;
            // Only changes between two different nonzero states count; a move to or from 0 does
            // not, though intervals spent in state 0 still add to breathTime.
            if (this.prevState != 0 && this.currState != 0 && (this.currState != this.prevState))
            {
                this.stateTransitionCnt++;
            }

            if (this.stateTransitionCnt == 2 && this.breathTime > 0)
            {
                // Converts milliseconds per breath to breaths per minute: 4000 ms gives 15, and
                // with a previous estimate of 12 the result is 13.5.
                double rr = 60000.0 / this.breathTime;
                // Averages with the previous estimate; the first breath after reset stands alone.
                if (this.rr == 0) { this.rr = rr; }
                this.rr = (this.rr + rr) / 2.0;
                this.stateTransitionCnt = 0;
                this.breathTime = 0;
                return true;
            }
            return false;
        }

        public UInt64 getLastUpdateTime { get { return this.runningTimeMS; } }
        public double respRate { get { return this.rr; } }
    }
}
