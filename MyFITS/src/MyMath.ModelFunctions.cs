/*
 * Evaluates 1-D and 2-D Moffat profiles and 2-D Gaussian profiles, either single or summed over
 * several components, with hand-derived analytic gradients. Every method is a static callback that
 * takes a parameter array and a point and writes a value, plus a gradient in parameter order where
 * one is requested. The layout of the parameters is chosen from p.Length for the single 2-D
 * Moffat, or from an int pair {n_multi, n_comp} passed through obj for the compound forms. One
 * routine instead sums the statistic 2(m − z·ln m) over a whole image grid. No state is shared
 * between methods; each result depends only on its arguments.
 */
using System;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;



namespace MyFITS
{
    public partial class MyMath
    {
        /// <summary>
        /// Sums 2m − 2z·ln(m) over every (xdata[i], ydata[j]) grid node, where z is zdata[i, j] and
        /// m is the Moffat model at that node. It also builds the gradient of that sum in the same
        /// order as p. obj must be an object[] holding the double[,] image, the x coordinates and
        /// the y coordinates, in that order.
        /// </summary>
        public static void alglib_Moffat_2d_LM_LS_CSTAT_grad(double[] p, ref double f, double[] grad, object obj)
        {
            int i, NX, NY;
            double alpha, beta, I1, I2, I3, rtmp1, rtmp2, rtmp3, rtmp4, I1alpha, I2alpha;
            f = 0;
            // f and grad are accumulators, so they are cleared first. If p.Length is neither 6 nor
            // 8, both are returned as zero.
            for(i=0; i<grad.Length; i++)
                grad[i] = 0;

            // zdata is indexed [x index, y index]. Its first dimension must be at least
            // xdata.Length and its second at least ydata.Length.
            double[,] zdata = (double[,])((object[])obj)[0];
            double[] xdata = (double[])((object[])obj)[1];
            double[] ydata = (double[])((object[])obj)[2];
            
            // Round model, p = {A, x0, y0, width, power, C}.
            if (p.Length == 6)
            {

                // alpha is width², and beta is power + 1, the exponent that every centre and width
                // derivative puts in its denominator.
                alpha = p[3] * p[3];
                beta = p[4] + 1;

                // X0 and Y0 are twice the centre, so X0 − 2x equals 2(x0 − x), the derivative of
                // the squared offset. I0 = A·power is the chain-rule factor, and alpha3 = width³
                // is used by the width derivative.
                double X0 = 2 * p[1], Y0 = 2 * p[2], I0 = p[0] * p[4], alpha3 = alpha * p[3];

                // The x offset and its squared value depend only on the column, so they are
                // computed once per column.
                for (NX = 0; NX < xdata.Length; NX++)
                {
                    rtmp1 = p[1] - xdata[NX];
                    rtmp4 = rtmp1 * rtmp1;
                    rtmp2 = 2 * xdata[NX];
                    double X0x1 = X0 - rtmp2;

                    for (NY = 0; NY < ydata.Length; NY++)
                    {
                        rtmp1 = p[2] - ydata[NY];
                        double aux = rtmp1 * rtmp1;
                        rtmp2 = aux + rtmp4;

                        // rtmp3 = 1 + r²/width² is at least 1, so its log is non-negative.
                        // Example: r² = 4 and width = 2 give 2.
                        rtmp3 = rtmp2 / alpha + 1;
                        I1 = System.Math.Log(rtmp3);

                        // The model is m = A/I2 + C. I3 = rtmp3^(power+1) appears in the x0, y0
                        // and width derivatives.
                        I2 = System.Math.Pow(rtmp3, p[4]);
                        I3 = System.Math.Pow(rtmp3, beta);

                        I1alpha = p[5] - zdata[NX, NY] + p[0] / I2;

                        // I2alpha is the model value m. If m ≤ 0, Math.Log returns NaN or
                        // −Infinity, and the sum stops being finite.
                        I2alpha = p[5] + p[0] / I2;

                        // The derivative of 2m − 2z·ln m with respect to any parameter is (2 −
                        // 2z/m)·∂m/∂p. Each grad line below is that product written out.
                        f = f + (2 * p[5] - 2 * zdata[NX, NY] * System.Math.Log( I2alpha ) + 2 * p[0] / I2);

                        // ∂m/∂A = 1/I2.
                        grad[0] += 2 / I2 - 2 * zdata[NX, NY] / (I2alpha * I2);
                        // ∂m/∂x0 = −A·power·2(x0 − x)/(width²·I3). The y0 line is the same with y
                        // in place of x.
                        grad[1] += 2 * zdata[NX, NY] * I0 * X0x1 / (alpha * I2alpha * I3) - 2 * I0 * X0x1 / (alpha * I3);
                        grad[2] += 2 * zdata[NX, NY] * I0 * (Y0 - 2 * ydata[NY]) / (alpha * I2alpha * I3) - 2 * I0 * (Y0 - 2 * ydata[NY]) / (alpha * I3);
                        rtmp1 = alpha3 * I3;
                        // ∂m/∂width = 2·A·power·r²/(width³·I3), so the factor 2 from (2 − 2z/m)
                        // gives the 4 here.
                        grad[3] += 4 * I0 * rtmp2 / rtmp1 - 4 * zdata[NX, NY] * I0 * rtmp2 / (alpha3 * I2alpha * I3);
                        // ∂m/∂power = −A·ln(rtmp3)/I2.
                        grad[4] += 2 * zdata[NX, NY] * p[0] * I1 / (I2alpha * I2) - 2 * p[0] * I1 / I2;
                        // ∂m/∂C = 1, leaving just 2 − 2z/m.
                        grad[5] += 2 - 2 * zdata[NX, NY] / I2alpha;

                    }
                }

            }
            else if (p.Length == 8)
            {
                

                // Rotated elliptical model, p = {A, x0, y0, angle in radians, width along u, width
                // along v, power, C}. The sine and cosine are computed once per call.
                double cosinus = System.Math.Cos(p[3]);
            double sinus = System.Math.Sin(p[3]);

            alpha = p[4] * p[4];
            beta = p[5] * p[5];
            double delta = p[6] + 1;

            double alpha3 = p[4] * alpha;
            double beta3 = p[5] * beta;
            // I0alpha = A·power is the chain-rule factor shared by the centre, angle and width
            // derivatives.
            double I0alpha = p[0] * p[6];

            for (NX = 0; NX < xdata.Length; NX++)
            {

                // Cache calculations using NX only
                double X_m_X0 = (p[1] - xdata[NX]);
                double cos_X_m_X0 = cosinus * X_m_X0;
                double sin_X_m_X0 = sinus * X_m_X0;

                for (NY = 0; NY < ydata.Length; NY++)
                {

                    // Cache calculations using NX and NY
                    double Y_m_Y0 = (p[2] - ydata[NY]);
                    double cos_Y_m_Y0 = cosinus * Y_m_Y0;
                    double sin_Y_m_Y0 = sinus * Y_m_Y0;
                    // term1 (u) and term2 (v) are the centre-minus-point offsets rotated by the
                    // angle; the sign does not matter once squared. At angle 0 they reduce to x0 −
                    // x and y0 − y.
                    double term1 = cos_X_m_X0 + sin_Y_m_Y0;
                    double term2 = cos_Y_m_Y0 - sin_X_m_X0;
                    double term1_2 = term1 * term1;
                    double term2_2 = term2 * term2;

                    // rtmp2 = 1 + u²/p4² + v²/p5². I3 = I2·rtmp2 equals rtmp2^(power+1) without a
                    // second Pow call.
                    rtmp2 = term1_2 / alpha + term2_2 / beta + 1;
                    I1 = System.Math.Log(rtmp2);
                    
                    I2 = System.Math.Pow(rtmp2, p[6]);
                    I3 = I2 * rtmp2;

                    // In this branch I1alpha is the model value m, and it is used as the log
                    // argument and divisor.
                    I1alpha = p[7] + p[0] / I2;

                    double doubleZ = 2 * zdata[NX, NY];

                        f = f + (2 * p[7] - doubleZ * System.Math.Log(I1alpha)  + 2 * p[0] / I2);

                    grad[0] += 2 / I2 - doubleZ / (I1alpha * I2);
                    // ∂(u²/p4² + v²/p5²)/∂x0 = 2cos·u/p4² − 2sin·v/p5². Multiplying by −A·power/I3
                    // gives ∂m/∂x0, which is then scaled by (2 − 2z/m).
                    grad[1] += doubleZ * I0alpha * (2 * cosinus * term1 / alpha - 2 * sinus* term2 / beta) / (I1alpha * I3) - 2 * I0alpha * (2 * cosinus * term1 / alpha - 2 * sinus * term2 / beta) / I3;
                    grad[2] += doubleZ * I0alpha * (2 * cosinus * term2 / beta + 2 * sinus * term1 / alpha) / (I1alpha * I3) - 2 * I0alpha * (2 * cosinus * term2 / beta + 2 * sinus * term1 / alpha) / I3;
                    // Because ∂u/∂angle = v and ∂v/∂angle = −u, the angle term is 2uv(1/p4² −
                    // 1/p5²). It vanishes when both widths are equal, since rotation then has no
                    // effect.
                    grad[3] += doubleZ * I0alpha * (2 * term1 * term2 / alpha - 2 * term1 * term2 / beta) / (I1alpha * I3) - 2 * I0alpha * (2 * term1 * term2 / alpha - 2 * term1 * term2 / beta) / I3;
                    // ∂m/∂p4 = 2·A·power·u²/(p4³·I3), and the width-along-v line mirrors it with v
                    // and p5.
                    grad[4] += 4 * I0alpha * term1_2 / (alpha3 * I3) - 4 * zdata[NX, NY] * I0alpha * term1_2 / (alpha3 * I1alpha * I3);
                    grad[5] += 4 * I0alpha * term2_2 / (beta3 * I3) - 4 * zdata[NX, NY] * I0alpha * term2_2 / (beta3 * I1alpha * I3);
                    grad[6] += doubleZ * p[0] * I1 / (I1alpha * I2) - 2 * p[0] * I1 / I2;
                    // The constant's derivative is 1, so only 2 − 2z/m is added.
                    grad[7] += 2 - doubleZ / I1alpha;
                }
            }
        }
        }

        /// <summary>
        /// Computes A·(1 + r²/width²)^(−power) + C for 6 parameters, or the rotated elliptical form
        /// for 8 parameters. For any other length, val is left as passed. Example: p = {10, 0, 0,
        /// 2, 1, 1} at (2, 0) gives 1 + 4/4 = 2, then 10·0.5 + 1 = 6.
        /// </summary>
        public static void alglib_Moffat_2d(double[] p, double[] x, ref double val, object obj)
        {
            if (p.Length == 6)
                val = p[0] * System.Math.Pow(1 + (System.Math.Pow((x[0] - p[1]), 2) + System.Math.Pow((x[1] - p[2]), 2)) / p[3] / p[3], -p[4]) + p[5];

            // The offsets are rotated by p[3] and then scaled separately by p[4] and p[5].
            if (p.Length == 8)
                val = p[0] * System.Math.Pow(1 + (System.Math.Pow((x[0] - p[1]) * System.Math.Cos(p[3]) + (x[1] - p[2]) * System.Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (System.Math.Pow(-(x[0] - p[1]) * System.Math.Sin(p[3]) + (x[1] - p[2]) * System.Math.Cos(p[3]), 2)) / (p[5] * p[5]), -p[6]) + p[7];
        }

        /// <summary>
        /// Writes the same value as alglib_Moffat_2d and the gradient in parameter order. grad
        /// needs at least p.Length slots. Each derivative is recomputed in full from p and x, so no
        /// step depends on an earlier one.
        /// </summary>
        public static void alglib_Moffat_2d_grad(double[] p, double[] x, ref double val, double[] grad, object obj)
        {
            // With the example p = {10, 0, 0, 2, 1, 1} at (2, 0), the gradient is A: 0.5, x0:
            // 40/16 = 2.5, y0: 0, width: 80/32 = 2.5, power: −10·ln2/2 ≈ −3.47, C: 1.
            if (p.Length == 6)
            {
                val = p[0] * System.Math.Pow(1 + (System.Math.Pow((x[0] - p[1]), 2) + System.Math.Pow((x[1] - p[2]), 2)) / p[3] / p[3], -p[4]) + p[5];

                //derivative by A
                grad[0] = System.Math.Pow((System.Math.Pow((p[1] - x[0]), 2) + System.Math.Pow((p[2] - x[1]), 2)) / (p[3] * p[3]) + 1, -p[4]);
                //derivative by x0
               
                grad[1] = -(p[0] * p[4] * (2 * p[1] - 2 * x[0])) / (p[3] * p[3] * System.Math.Pow((System.Math.Pow((p[1] - x[0]), 2) + System.Math.Pow((p[2] - x[1]), 2)) / (p[3] * p[3]) + 1, p[4] + 1 ));
                
                //derivative by y0
                grad[2] = -(p[0] * p[4] * (2 * p[2] - 2 * x[1])) / (p[3] * p[3] * System.Math.Pow((System.Math.Pow((p[1] - x[0]), 2) + System.Math.Pow((p[2] - x[1]), 2)) / (p[3] * p[3]) + 1, p[4] + 1));
                
                //derivative by alpha
                grad[3] = (2 * p[0] * p[4] * (System.Math.Pow((p[1] - x[0]), 2) + System.Math.Pow((p[2] - x[1]), 2))) / (p[3] * (p[3] * p[3]) * System.Math.Pow((System.Math.Pow((p[1] - x[0]), 2) + System.Math.Pow((p[2] - x[1]), 2)) / (p[3] * p[3]) + 1, p[4] + 1));
                
                //derivative by beta
                grad[4] = -(p[0] * System.Math.Log((System.Math.Pow((p[1] - x[0]), 2) + System.Math.Pow((p[2] - x[1]), 2)) / (p[3] * p[3]) + 1)) / System.Math.Pow((System.Math.Pow((p[1] - x[0]), 2) + System.Math.Pow((p[2] - x[1]), 2)) / (p[3] * p[3]) + 1, p[4]);

                //derivative by C
                grad[5] = 1;
            }

            // The rotated-form derivatives follow the same pattern as the round form. The angle
            // derivative again carries the factor (1/p4² − 1/p5²) and is zero for equal widths.
            if (p.Length == 8)
            {
                // Apart from A, power and C, each derivative divides by the base raised to the
                // power p[6] + 1.
                val = p[0] * Math.Pow(1 + (Math.Pow((x[0] - p[1]) * Math.Cos(p[3]) + (x[1] - p[2]) * Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (Math.Pow(-(x[0] - p[1])  * Math.Sin(p[3]) + (x[1] - p[2]) * Math.Cos(p[3]), 2)) / (p[5] * p[5]), -p[6]) + p[7];

                //derivative by A
                grad[0] = Math.Pow((Math.Pow(Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (Math.Pow(Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0]), 2)) / (p[5] * p[5]) + 1, -p[6]);
                //derivative by x0
                grad[1] = -(p[0] * p[6] * (2 * Math.Cos(p[3]) * (Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3])) / (p[4] * p[4]) - 2 * Math.Sin(p[3]) * (Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0])) / (p[5] * p[5]))) / Math.Pow((Math.Pow(Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (Math.Pow(Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0]), 2)) / (p[5] * p[5]) + 1, p[6] + 1);
                //derivative by y0
                grad[2] = -(p[0] * p[6] * (2 * Math.Cos(p[3]) * (Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0])) / (p[5] * p[5]) + 2 * Math.Sin(p[3]) * (Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3])) / (p[4] * p[4]))) / Math.Pow((Math.Pow(Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (Math.Pow(Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0]), 2)) / (p[5] * p[5]) + 1, p[6] + 1);
                //derivative by theta
                grad[3] = -(p[0] * p[6] * (2 * (Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3])) * (Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0])) / (p[4] * p[4]) - 2 * (Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3])) * (Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0])) / (p[5] * p[5]))) / Math.Pow((Math.Pow(Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (Math.Pow(Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0]), 2)) / (p[5] * p[5]) + 1, p[6] + 1);
                //derivative by alphax
                grad[4] = 2 * p[0] * p[6] * Math.Pow(Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3]), 2) / (p[4] * p[4] * p[4] * Math.Pow((Math.Pow(Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (Math.Pow(Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0]), 2)) / (p[5] * p[5]) + 1, p[6] + 1));
                //derivative by alphay
                grad[5] = 2 * p[0] * p[6] * Math.Pow(Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0]), 2) / (p[5] * p[5] * p[5] * Math.Pow((Math.Pow(Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (Math.Pow(Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0]), 2)) / (p[5] * p[5]) + 1, p[6] + 1));
                //derivative by beta
                grad[6] = -(p[0] * Math.Log((Math.Pow(Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (Math.Pow(Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0]), 2)) / (p[5] * p[5]) + 1)) / Math.Pow((Math.Pow(Math.Cos(p[3]) * (p[1] - x[0]) + (p[2] - x[1]) * Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (Math.Pow(Math.Cos(p[3]) * (p[2] - x[1]) - Math.Sin(p[3]) * (p[1] - x[0]), 2)) / (p[5] * p[5]) + 1, p[6]);

                //derivative by C
                grad[7] = 1;

            }
        }
        

        /// <summary>
        /// Sums n_comp Gaussians plus one constant stored in the last slot of p. obj is an int[]
        /// {n_multi, n_comp}, and each component takes n_multi − 1 consecutive slots. With n_multi
        /// = 5 a component is {A, x0, y0, sigma}; any other n_multi uses the rotated form {A, x0,
        /// y0, angle, sigma u, sigma v}. With n_comp = 0 the value is just the constant.
        /// </summary>
        public static void alglib_Gauss_2d_compound(double[] p, double[] x, ref double val, object obj)
        {
            // Read extra parameters
            int n_multi = ((int[])obj)[0];
            int n_comp = ((int[])obj)[1];

            // Check type of function
            if (n_multi == 5)
            {
                // Loop on multi-Gaussian
                val = p[p.Length - 1];
                // Example: n_multi = 5 and n_comp = 2 use p[0..3] and p[4..7], with the constant
                // in p[8], so p.Length is n_comp·(n_multi − 1) + 1.
                for (int i = 0; i < n_comp; i++)
                {
                    // Additional offset
                    int offset = i * (n_multi - 1);
                    // Function evaluation
                    val += p[0 + offset] * System.Math.Exp(-(System.Math.Pow(x[0] - p[1 + offset], 2) + System.Math.Pow(x[1] - p[2 + offset], 2)) / (2 * p[3 + offset] * p[3 + offset]));
                }
            }
            else
            {
                // Loop on multi-Gaussian
                val = p[p.Length - 1];
                // This branch reads up to offset + 5, so the stride n_multi − 1 must be at least 6
                // to keep components in separate slots.
                for (int i = 0; i < n_comp; i++)
                {
                    // Additional offset
                    int offset = i * (n_multi - 1);
                    // Function evaluation
                    val += p[0 + offset] * System.Math.Exp(-System.Math.Pow((x[0] - p[1 + offset]) * System.Math.Cos(p[3 + offset]) + (x[1] - p[2 + offset]) * System.Math.Sin(p[3 + offset]), 2) / (2 * p[4 + offset] * p[4 + offset]) - System.Math.Pow(-(x[0] - p[1 + offset]) * System.Math.Sin(p[3 + offset]) + (x[1] - p[2 + offset]) * System.Math.Cos(p[3 + offset]), 2) / (2 * p[5 + offset] * p[5 + offset]));
                }
            }
        }

        /// <summary>
        /// Same sum as alglib_Gauss_2d_compound, with the gradient filled per component. The
        /// constant's slot gets 1 before the loop, and each component writes only its own slots.
        /// </summary>
        public static void alglib_Gauss_2d_compound_grad(double[] p, double[] x, ref double val, double[] grad, object obj)
        {
            // Read extra parameters
            int n_multi = ((int[])obj)[0];
            int n_comp = ((int[])obj)[1];

            val = p[p.Length - 1];
            grad[p.Length - 1] = 1;

            // Check type of function
            if (n_multi == 5)
            {
                // With g = A·exp(−r²/(2σ²)), ∂/∂x0 = −g(x0 − x)/σ² and ∂/∂σ = g·r²/σ³. Example: A
                // = 1, centre (0, 0), σ = 1 at (1, 0) gives g ≈ 0.607; the x0 derivative is ≈
                // 0.607 and the σ derivative is ≈ 0.607.
                for (int i = 0; i < n_comp; i++)
                {
                    // Additional offset
                    int offset = i * (n_multi - 1);
                    // function evaluation
                    val += p[0 + offset] * System.Math.Exp(-(System.Math.Pow(x[0] - p[1 + offset], 2) + System.Math.Pow(x[1] - p[2 + offset], 2)) / (2 * p[3 + offset] * p[3 + offset]));

                    // A
                    grad[0 + offset] = System.Math.Exp(-(System.Math.Pow(p[1 + offset] - x[0], 2) + System.Math.Pow(p[2 + offset] - x[1], 2)) / (2 * p[3 + offset] * p[3 + offset]));

                    // X0
                    grad[1 + offset] = -(p[0 + offset] * System.Math.Exp(-(System.Math.Pow(p[1 + offset] - x[0], 2) + System.Math.Pow(p[2 + offset] - x[1], 2)) / (2 * p[3 + offset] * p[3 + offset])) * (2 * p[1 + offset] - 2 * x[0])) / (2 * p[3 + offset] * p[3 + offset]);

                    // Y0
                    grad[2 + offset] = -(p[0 + offset] * System.Math.Exp(-(System.Math.Pow(p[1 + offset] - x[0], 2) + System.Math.Pow(p[2 + offset] - x[1], 2)) / (2 * p[3 + offset] * p[3 + offset])) * (2 * p[2 + offset] - 2 * x[1])) / (2 * p[3 + offset] * p[3 + offset]);

                    // ALPHA
                    grad[3 + offset] = p[0 + offset] * System.Math.Exp(-(System.Math.Pow(p[1 + offset] - x[0], 2) + System.Math.Pow(p[2 + offset] - x[1], 2)) / (2 * p[3 + offset] * p[3 + offset])) * (System.Math.Pow(p[1 + offset] - x[0], 2) + System.Math.Pow(p[2 + offset] - x[1], 2)) / (p[3 + offset] * p[3 + offset] * p[3 + offset]);
                }
            }
            else
            {
                // Each rotated derivative is the Gaussian times the derivative of its exponent.
                // The angle term is −g·uv(1/σu² − 1/σv²) because ∂u/∂angle = v and ∂v/∂angle = −u.
                for (int i = 0; i < n_comp; i++)
                {
                    // Additional offset
                    int offset = i * (n_multi - 1);
                    // function evaluation
                    val += p[0 + offset] * System.Math.Exp(-System.Math.Pow((x[0] - p[1 + offset]) * System.Math.Cos(p[3 + offset]) + (x[1] - p[2 + offset]) * System.Math.Sin(p[3 + offset]), 2) / (2 * p[4 + offset] * p[4 + offset]) - System.Math.Pow(-(x[0] - p[1 + offset]) * System.Math.Sin(p[3 + offset]) + (x[1] - p[2 + offset]) * System.Math.Cos(p[3 + offset]), 2) / (2 * p[5 + offset] * p[5 + offset]));

                    // A
                    grad[0 + offset] = System.Math.Exp(-System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1]), 2) / (2 * p[4 + offset] * p[4 + offset]) - System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0]), 2) / (2 * p[5 + offset] * p[5 + offset]));

                    // X0
                    grad[1 + offset] = -p[0 + offset] * System.Math.Exp(-System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1]), 2) / (2 * p[4 + offset] * p[4 + offset]) - System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0]), 2) / (2 * p[5 + offset] * p[5 + offset])) * (System.Math.Cos(p[3 + offset]) * (System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1])) / (p[4 + offset] * p[4 + offset]) - System.Math.Sin(p[3 + offset]) * (System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0])) / (p[5 + offset] * p[5 + offset]));

                    // Y0
                    grad[2 + offset] = -p[0 + offset] * System.Math.Exp(-System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1]), 2) / (2 * p[4 + offset] * p[4 + offset]) - System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0]), 2) / (2 * p[5 + offset] * p[5 + offset])) * (System.Math.Cos(p[3 + offset]) * (System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0])) / (p[5 + offset] * p[5 + offset]) + System.Math.Sin(p[3 + offset]) * (System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1])) / (p[4 + offset] * p[4 + offset]));

                    // Angle
                    grad[3 + offset] = -p[0 + offset] * System.Math.Exp(-System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1]), 2) / (2 * p[4 + offset] * p[4 + offset]) - System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0]), 2) / (2 * p[5 + offset] * p[5 + offset])) * ((System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1])) * (System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0])) / (p[4 + offset] * p[4 + offset]) - (System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1])) * (System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0])) / (p[5 + offset] * p[5 + offset]));

                    // alphax
                    grad[4 + offset] = p[0 + offset] * System.Math.Exp(-System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1]), 2) / (2 * p[4 + offset] * p[4 + offset]) - System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0]), 2) / (2 * p[5 + offset] * p[5 + offset])) * System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1]), 2) / (p[4 + offset] * p[4 + offset] * p[4 + offset]);

                    // alphay
                    grad[5 + offset] = p[0 + offset] * System.Math.Exp(-System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[1 + offset] - x[0]) + System.Math.Sin(p[3 + offset]) * (p[2 + offset] - x[1]), 2) / (2 * p[4 + offset] * p[4 + offset]) - System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0]), 2) / (2 * p[5 + offset] * p[5 + offset])) * System.Math.Pow(System.Math.Cos(p[3 + offset]) * (p[2 + offset] - x[1]) - System.Math.Sin(p[3 + offset]) * (p[1 + offset] - x[0]), 2) / (p[5 + offset] * p[5 + offset] * p[5 + offset]);
                }
            }
        }

        /// <summary>
        /// Computes A·(1 + (x − x0)²/width²)^(−power) + C with p = {A, x0, width, power, C}.
        /// Example: p = {10, 0, 2, 1, 1} at x = 2 gives 6.
        /// </summary>
        public static void alglib_Moffat_1d(double[] p, double[] x, ref double val, object obj)
        {
            val = p[0] * System.Math.Pow(1 + (System.Math.Pow((x[0] - p[1]), 2))/p[2] / p[2], -p[3]) + p[4];
        }

        /// <summary>
        /// The gradient is the round 2-D Moffat gradient without the y terms. For the example above
        /// it is {0.5, 2.5, 2.5, ≈ −3.47, 1}.
        /// </summary>
        public static void alglib_Moffat_1d_grad(double[] p, double[] x, ref double val, double[] grad, object obj)
        {

            val = p[0] * System.Math.Pow(1 + (System.Math.Pow((x[0] - p[1]), 2)) / p[2] / p[2], -p[3]) + p[4];

            grad[0] = System.Math.Pow((System.Math.Pow((p[1] - x[0]), 2)) / (p[2] * p[2]) + 1, -p[3]);

            grad[1] = -(p[0] * p[3] * (2 * p[1] - 2 * x[0])) / (p[2] * p[2] * System.Math.Pow((System.Math.Pow((p[1] - x[0]), 2)) / (p[2] * p[2]) + 1, p[3] + 1));

            grad[2] = (2 * p[0] * p[3] * (System.Math.Pow((p[1] - x[0]), 2))) / (p[2] * (p[2] * p[2]) * System.Math.Pow((System.Math.Pow((p[1] - x[0]), 2)) / (p[2] * p[2]) + 1, p[3] + 1));

            grad[3] = -(p[0] * System.Math.Log((System.Math.Pow((p[1] - x[0]), 2)) / (p[2] * p[2]) + 1)) / System.Math.Pow((System.Math.Pow((p[1] - x[0]), 2)) / (p[2] * p[2]) + 1, p[3]);

            grad[4] = 1;
        }

        /// <summary>
        /// Sums n_comp Moffat components plus a constant in the last slot of p, using obj = int[]
        /// {n_multi, n_comp} with a stride of n_multi − 1. n_multi = 6 gives round components {A,
        /// x0, y0, width, power}; for any n_multi other than 6 or 8, only the constant is returned.
        /// Example: n_multi = 6 and n_comp = 2 give an 11-entry p with the constant in p[10].
        /// </summary>
        public static void alglib_Moffat_2d_compound(double[] p, double[] x, ref double val, object obj)
        {
            // Read extra parameters
            int n_multi = ((int[])obj)[0];
            int n_comp = ((int[])obj)[1];

            val = p[p.Length - 1];

            // Check type of function
            if (n_multi == 6)
            {
                // Loop on multi-Moffat
                for (int i = 0; i < n_comp; i++)
                {
                    // Additional offset
                    int offset = i * (n_multi - 1);
                    // Function evaluation
                    val += p[0 + offset] * System.Math.Pow(1 + (System.Math.Pow((x[0] - p[1 + offset]), 2) + System.Math.Pow((x[1] - p[2 + offset]), 2)) / p[3 + offset] / p[3 + offset], -p[4 + offset]) ;
                }
            }

            // n_multi = 8 gives rotated components {A, x0, y0, angle, width u, width v, power},
            // each occupying 7 slots.
            if (n_multi == 8)
            {
                // Loop on multi-Moffat
                for (int i = 0; i < n_comp; i++)
                {
                    // Additional offset
                    int offset = i * (n_multi - 1);
                    // Function evaluation

                    val += p[0 + offset] * Math.Pow(1 + (Math.Pow((x[0] - p[1 + offset]) * Math.Cos(p[3 + offset]) + (x[1] - p[2 + offset]) * Math.Sin(p[3 + offset]), 2)) / (p[4 + offset] * p[4 + offset]) + (Math.Pow(-(x[0] - p[1 + offset]) * Math.Sin(p[3 + offset]) + (x[1] - p[2 + offset]) * Math.Cos(p[3 + offset]), 2)) / (p[5 + offset] * p[5 + offset]), -p[6 + offset]);
                }
            }
        }
    }
}
