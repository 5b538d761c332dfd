/*
 * Finds where a temperature lies on an ascending axis and gives the two bracketing indices and
 * temperatures, plus a linear weight C. Outside the axis, both indices clamp to the edge and
 * ThetaH itself becomes one bound.
 */
namespace T5_LORMEVEX_PAC_TS.interne.elementbase
{
    internal class PointInterpolationTheta
    {
        public PointInterpolationTheta(double[] ipTableauValTheta, double ipThetaH)
        {
            this.ThetaH = ipThetaH;
            // Below the first value both indices are 0, and C = 0 because Theta1 equals ThetaH.
            if (ipThetaH < ipTableauValTheta[0])
            {
                this.I1 = 0;
                this.I2 = 0;
                this.Theta1 = this.ThetaH;
                this.Theta2 = ipTableauValTheta[0];
            }
            else if (ipThetaH > ipTableauValTheta[ipTableauValTheta.Length - 1])
            {
                // Above the last value both indices are the last one, and C = 1 because Theta2
                // equals ThetaH.
                this.I1 = ipTableauValTheta.Length - 1;
                this.I2 = ipTableauValTheta.Length - 1;
                this.Theta1 = ipTableauValTheta[ipTableauValTheta.Length - 1];
                this.Theta2 = this.ThetaH;
            }
            else
            {
                // Picks the first point at or above ThetaH. On the axis {−7, 2, 7} with ThetaH 4,
                // this gives I1 = 1, I2 = 2 and C = (4 − 2) / 5 = 0.4.
                for (int i = 1; i < ipTableauValTheta.Length; i++)
                {
                    if (ipThetaH <= ipTableauValTheta[i])
                    {
                        this.I1 = i - 1;
                        this.I2 = i;
                        this.Theta1 = ipTableauValTheta[this.I1];
                        this.Theta2 = ipTableauValTheta[this.I2];
                        break;
                    }
                }
            }
        }

        public double ThetaH { get; private set; }
        public int I1 { get; private set; }
        public double Theta1 { get; private set; }
        public int I2 { get; private set; }
        public double Theta2 { get; private set; }
        public double C
        {
            get
            {
                // C runs from 0 at Theta1 to 1 at Theta2.
                return (this.ThetaH - this.Theta1) / (this.Theta2 - this.Theta1);
            }
        }
    }
}
