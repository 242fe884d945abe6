/*
 * Computes the cost and gradient of fitting 2‑D Gaussian models to a grid of samples, in the
 * callback shapes used by the ALGLIB fitting and minimization routines. Five parameters give a
 * circular Gaussian (amplitude, x centre, y centre, width, offset). Seven give a rotated
 * elliptical one (amplitude, x centre, y centre, angle in radians, x width, y width, offset).
 * alglib_Gauss_2d_grad evaluates the model and its parameter derivatives at one point. The other
 * methods sum squared residuals over a whole grid, either unweighted, weighted by the sample value
 * or by its square root, and, in the compound forms, for several Gaussians that share one offset.
 * Each call is self‑contained: the cost and gradient are rebuilt from zero, so no state is carried
 * between calls.
 */
using System;

namespace MyFITS
{

    public partial class MyMath
    {
        /// <summary>
        /// Writes the model value at point x into val and its partial derivative with respect to
        /// each parameter into grad, which must be at least as long as p. Only lengths 5 and 7 are
        /// handled; any other length leaves val and grad unchanged. obj is ignored. Example with p
        /// = {10, 0, 0, 1, 2} and x = {1, 0}: the squared distance is 1, exp(-0.5) ≈ 0.6065, so val
        /// ≈ 10·0.6065 + 2 = 8.065.
        /// </summary>
        public static void alglib_Gauss_2d_grad(double[] p, double[] x, ref double val, double[] grad, object obj)
        {
            // Circular model A·exp(-r²/(2σ²)) + offset, where r² is the squared distance from
            // (p[1], p[2]) and σ is p[3].
            if (p.Length == 5)
            {
                val = p[0] * Math.Exp(-0.5 * (Math.Pow(x[0] - p[1], 2) + Math.Pow(x[1] - p[2], 2)) / (p[3] * p[3])) + p[4];
                // The derivatives write the distances as p − x rather than x − p; because they are
                // squared, the exponent is the same as in val.
                grad[0] = Math.Exp(-0.5 * (Math.Pow(p[1] - x[0], 2) + Math.Pow(p[2] - x[1], 2)) / (p[3] * p[3]));
                // Derivative with respect to the x centre: -A·E·(p1 − x0)/σ². For the example
                // above, -10·0.6065·(0 − 2)/2 ≈ 6.065, positive because moving the centre towards
                // x raises the value there.
                grad[1] = -1.0 * p[0] * Math.Exp(-0.5 * (Math.Pow(p[1] - x[0], 2) + Math.Pow(p[2] - x[1], 2)) / (p[3] * p[3])) * (2.0 * p[1] - 2.0 * x[0]) / (2.0 * p[3] * p[3]);
                grad[2] = -1.0 * p[0] * Math.Exp(-0.5 * (Math.Pow(p[1] - x[0], 2) + Math.Pow(p[2] - x[1], 2)) / (p[3] * p[3])) * (2.0 * p[2] - 2.0 * x[1]) / (2.0 * p[3] * p[3]);
                // Derivative with respect to the width: A·E·r²/σ³; in the example this is
                // 10·0.6065·1/1 ≈ 6.065.
                grad[3] = p[0] * Math.Exp(-0.5 * (Math.Pow(p[1] - x[0], 2) + Math.Pow(p[2] - x[1], 2)) / (p[3] * p[3])) * (Math.Pow(p[1] - x[0], 2) + Math.Pow(p[2] - x[1], 2)) / (p[3] * p[3] * p[3]);
                // The offset enters linearly, so its derivative is 1 at every point.
                grad[4] = 1.0;
            }
            // This is a separate if rather than an else, but the two lengths exclude each other,
            // so at most one branch runs.
            if (p.Length == 7)
            {
                // The point is rotated by the angle p[3] into the Gaussian's own axes: u = (x −
                // x0)cos θ + (y − y0)sin θ along the p[4] width and v = (y − y0)cos θ − (x −
                // x0)sin θ along the p[5] width.
                val = p[0] * Math.Exp(-0.5 * (Math.Pow((x[0] - p[1]) * Math.Cos(p[3]) + (x[1] - p[2]) * Math.Sin(p[3]), 2.0) / (p[4] * p[4])
                    + Math.Pow((x[1] - p[2]) * Math.Cos(p[3]) - (x[0] - p[1]) * Math.Sin(p[3]), 2.0) / (p[5] * p[5]))) + p[6];

                // Here u and v are built from p − x, which flips the sign of both; only their
                // squares enter the exponent, so the result matches val without the offset.
                grad[0] = Math.Exp(-0.5 * (Math.Pow((p[1] - x[0]) * Math.Cos(p[3]) + (p[2] - x[1]) * Math.Sin(p[3]), 2.0) / (p[4] * p[4])
        + Math.Pow((p[2] - x[1]) * Math.Cos(p[3]) - (p[1] - x[0]) * Math.Sin(p[3]), 2.0) / (p[5] * p[5])));
                // Derivative with respect to the x centre, by the chain rule through both rotated
                // coordinates: -A·E·(cos θ·u/σx² − sin θ·v/σy²).
                grad[1] = -1.0 * p[0] * Math.Exp(-0.5 * (Math.Pow((p[1] - x[0]) * Math.Cos(p[3]) + (p[2] - x[1]) * Math.Sin(p[3]), 2.0) / (p[4] * p[4])
        + Math.Pow((p[2] - x[1]) * Math.Cos(p[3]) - (p[1] - x[0]) * Math.Sin(p[3]), 2.0) / (p[5] * p[5]))) * (Math.Cos(p[3])
        * ((p[1] - x[0]) * Math.Cos(p[3]) + (p[2] - x[1]) * Math.Sin(p[3])) / (p[4] * p[4])
        - Math.Sin(p[3]) * ((p[2] - x[1]) * Math.Cos(p[3]) - (p[1] - x[0]) * Math.Sin(p[3])) / (p[5] * p[5]));
                grad[2] = -1.0 * p[0] * Math.Exp(-0.5 * (Math.Pow((p[1] - x[0]) * Math.Cos(p[3]) + (p[2] - x[1]) * Math.Sin(p[3]), 2.0) / (p[4] * p[4])
        + Math.Pow((p[2] - x[1]) * Math.Cos(p[3]) - (p[1] - x[0]) * Math.Sin(p[3]), 2.0) / (p[5] * p[5]))) * (Math.Sin(p[3])
        * ((p[1] - x[0]) * Math.Cos(p[3]) + (p[2] - x[1]) * Math.Sin(p[3])) / (p[4] * p[4])
        + Math.Cos(p[3]) * ((p[2] - x[1]) * Math.Cos(p[3]) - (p[1] - x[0]) * Math.Sin(p[3])) / (p[5] * p[5]));
                // Derivative with respect to the angle. Turning the axes mixes u into v and back,
                // giving -A·E·u·v·(1/σx² − 1/σy²), which is zero when the two widths are equal.
                grad[3] = -1.0 * p[0] * Math.Exp(-0.5 * (Math.Pow((p[1] - x[0]) * Math.Cos(p[3]) + (p[2] - x[1]) * Math.Sin(p[3]), 2.0) / (p[4] * p[4])
        + Math.Pow((p[2] - x[1]) * Math.Cos(p[3]) - (p[1] - x[0]) * Math.Sin(p[3]), 2.0) / (p[5] * p[5]))) * (((p[1] - x[0]) * Math.Cos(p[3])
        + (p[2] - x[1]) * Math.Sin(p[3])) * ((p[2] - x[1]) * Math.Cos(p[3]) - (p[1] - x[0]) * Math.Sin(p[3])) / (p[4] * p[4])
        - ((p[1] - x[0]) * Math.Cos(p[3]) + (p[2] - x[1]) * Math.Sin(p[3])) * ((p[2] - x[1]) * Math.Cos(p[3]) - (p[1] - x[0]) * Math.Sin(p[3])) / (p[5] * p[5]));
                // Width derivatives follow the circular case per axis: A·E·u²/σx³ here and
                // A·E·v²/σy³ for grad[5].
                grad[4] = p[0] * Math.Exp(-0.5 * (Math.Pow((p[1] - x[0]) * Math.Cos(p[3]) + (p[2] - x[1]) * Math.Sin(p[3]), 2.0) / (p[4] * p[4])
        + Math.Pow((p[2] - x[1]) * Math.Cos(p[3]) - (p[1] - x[0]) * Math.Sin(p[3]), 2.0) / (p[5] * p[5]))) * Math.Pow((p[1] - x[0]) * Math.Cos(p[3])
        + (p[2] - x[1]) * Math.Sin(p[3]), 2.0) / (p[4] * p[4] * p[4]);
                grad[5] = p[0] * Math.Exp(-0.5 * (Math.Pow((p[1] - x[0]) * Math.Cos(p[3]) + (p[2] - x[1]) * Math.Sin(p[3]), 2.0) / (p[4] * p[4])
        + Math.Pow((p[2] - x[1]) * Math.Cos(p[3]) - (p[1] - x[0]) * Math.Sin(p[3]), 2.0) / (p[5] * p[5]))) * Math.Pow((p[2] - x[1]) * Math.Cos(p[3])
        - (p[1] - x[0]) * Math.Sin(p[3]), 2.0) / (p[5] * p[5] * p[5]);
                grad[6] = 1.0;
            }

        }
        /// <summary>
        /// Least-squares cost over a grid: f = Σ (model(xpos[i], ypos[j]) − vals[i, j])², with grad
        /// the exact derivative of f with respect to each parameter of p. The parameter layout is
        /// the same as in alglib_Gauss_2d_grad. For any p length other than 5 or 7, f and grad are
        /// left at zero.
        /// </summary>
        public static void alglib_Gauss_2d_LM_LS_grad(double[] p, ref double f, double[] grad, object obj)
        {
            // definitions, model based on:
            // Numerical Recipies, Third edition, Section 15.5

            f = 0.0;
            double[,] vals;
            double[] xpos, ypos;

            // grad is only ever added to inside the loops, so it must start at zero on every call;
            // otherwise results from the previous call would leak in.
            for (int k = 0; k < grad.Length; k++)
                grad[k] = 0.0;

            // obj must be an object array holding the sample grid, the x coordinates and the y
            // coordinates, in that order; a different layout makes these casts throw
            // InvalidCastException. vals[i, j] pairs xpos[i] with ypos[j], so its dimensions must
            // be at least xpos.Length by ypos.Length.
            vals = (double[,])((object[])obj)[0];
            xpos = (double[])((object[])obj)[1];
            ypos = (double[])((object[])obj)[2];

            if (p.Length == 5)
            {

                double sigma3;
                double terms, gauss_val, gauss_err;
                double xpar;
                double num00, mm, two_mm;
                double dum00, dum01, dum02, dum03, dum10;

                // Quantities that depend only on p are computed once outside the grid loops:
                // sigma3 is σ³, dum00 is 2σ² for the exponent, dum03 is σ², and dum01 and dum02
                // are twice each centre coordinate.
                sigma3 = p[3] * p[3] * p[3];
                // One-off values that do not need to be recalculated
                dum00 = 2.0 * p[3] * p[3];
                dum01 = 2.0 * p[1];
                dum02 = 2.0 * p[2];
                dum03 = p[3] * p[3];
                for (int i = 0; i < xpos.Length; i++)
                {
                    // One time values
                    dum10 = p[1] - xpos[i];
                    // The x part of the squared distance depends only on i, so it is computed once
                    // per row and reused for every j.
                    num00 = dum10 * dum10;
                    for (int j = 0; j < ypos.Length; j++)
                    {
                        two_mm = p[2] - ypos[j];

                        mm = num00 + two_mm * two_mm;
                        // All terms precalulated 
                        terms = -1.0 * mm / dum00;

                        gauss_val = Math.Exp(terms);
                        xpar = p[0] * gauss_val;

                        // Gaussian deviation
                        gauss_err = p[4] - vals[i, j] + xpar;

                        // gauss_err is the signed residual (model − sample), and f accumulates its
                        // square. An empty xpos or ypos leaves f at 0 and the gradient at zero.
                        f += gauss_err * gauss_err;

                        // Each gradient entry is 2·residual·∂model/∂parameter, the derivative of
                        // the squared residual. The factor 2 appears either explicitly or through
                        // the (2p − 2x) terms in the centre entries.
                        grad[0] += 2.0 * gauss_val * gauss_err;
                        // (dum01 − 2·xpos[i])/dum03 equals 2(x0 − x)/σ², so this term adds
                        // 2·residual·A·E·(x − x0)/σ².
                        grad[1] += -1.0 * xpar * (dum01 - 2.0 * xpos[i]) * gauss_err / dum03;
                        grad[2] += -1.0 * xpar * (dum02 - 2.0 * ypos[j]) * gauss_err / dum03;
                        // Width derivative: 2·residual·A·E·r²/σ³, with sigma3 = σ³ computed before
                        // the loops.
                        grad[3] += 2.0 * xpar * mm * gauss_err / sigma3;
                        grad[4] += 2.0 * gauss_err;
                    }
                }
            }
            else if (p.Length == 7)
            {
                // Rotated elliptical branch; p[3] is the angle, p[4] and p[5] the widths along the
                // rotated axes, and p[6] the offset.
                double dum, sine3, cos3, sigma3, y2sigma3;
                double num10, num11, mm, xxyy2, yyxx2;
                double gauss_val, gauss_err, second_deriv, terms;
                double dum00, dum01, dum02, dum03, dum10, dum11, dum12, dum20;

                cos3 = Math.Cos(p[3]);
                sine3 = Math.Sin(p[3]);
                // sigma3 and y2sigma3 hold the squared widths p[4]² and p[5]², the same values as
                // dum00 and dum02. dum10 and dum11 are the cubes.
                sigma3 = p[4] * p[4];
                y2sigma3 = p[5] * p[5];

                // One-off values
                dum00 = p[4] * p[4];
                dum01 = 2.0 * dum00;
                dum02 = p[5] * p[5];
                dum03 = 2.0 * dum02;
                dum10 = p[4] * p[4] * p[4];
                dum11 = p[5] * p[5] * p[5];
                // Twice the offset, used so that grad[6] can be built as 2·(offset − sample +
                // model).
                dum12 = 2.0 * p[6];

                for (int i = 0; i < xpos.Length; i++)
                {
                    // One time value
                    dum20 = p[1] - xpos[i];
                    // sin θ·(x0 − x) depends only on the row, so it is computed once here and
                    // subtracted inside the column loop.
                    num11 = sine3 * dum20;

                    for (int j = 0; j < ypos.Length; j++)
                    {
                        // num10 and mm are the rotated coordinates u and v of the centre relative
                        // to the sample; xxyy2 and yyxx2 are their squares.
                        num10 = (cos3 * dum20) + (sine3 * (p[2] - ypos[j]));
                        mm = (cos3 * (p[2] - ypos[j])) - num11;

                        xxyy2 = num10 * num10;
                        yyxx2 = mm * mm;

                        // All terms precalulated
                        terms = (-1.0 * xxyy2 / dum01) - (yyxx2 / dum03);
                        gauss_val = Math.Exp(terms);
                        dum = p[0] * gauss_val;

                        second_deriv = dum - vals[i, j];
                        // The residual is model − sample, split as (A·E − sample) + offset.
                        gauss_err = p[6] + second_deriv;

                        f += gauss_err * gauss_err;

                        grad[0] += 2.0 * gauss_val * gauss_err;
                        // Derivative of the squared residual with respect to the x centre. The
                        // inner expressions recompute num10 and mm in expanded form.
                        grad[1] += -2.0 * dum * ((cos3 * ((cos3 * dum20) + (sine3 * (p[2] - ypos[j])))) / sigma3
                            - (sine3 * ((cos3 * (p[2] - ypos[j])) - (sine3 * dum20))) / y2sigma3) * gauss_err;
                        grad[2] += -2.0 * dum * ((cos3 * ((cos3 * (p[2] - ypos[j])) - (sine3 * dum20))) / y2sigma3
                            + (sine3 * ((cos3 * dum20) + (sine3 * (p[2] - ypos[j])))) / sigma3) * gauss_err;
                        // Angle derivative: -2·A·E·u·v·(1/σx² − 1/σy²)·residual. It vanishes when
                        // the widths are equal, because rotation then has no effect.
                        grad[3] += -2.0 * dum * (num10 * mm / dum00 - num10 * mm / dum02) * gauss_err;
                        grad[4] += 2.0 * dum * xxyy2 * gauss_err / dum10;
                        grad[5] += 2.0 * dum * yyxx2 * gauss_err / dum11;
                        // dum12 − 2·sample + 2·A·E equals 2·residual, the same quantity grad[4]
                        // receives in the circular branch.
                        grad[6] += dum12 - (2.0 * vals[i, j]) + 2.0 * dum;
                    }
                }
            }
        }
        /// <summary>
        /// Least-squares cost for a sum of ngauss Gaussians sharing one offset. obj[3] is an int
        /// array {nterms, ngauss}, where nterms (5 or 7) selects the single-Gaussian shape. Each
        /// Gaussian takes nterms − 1 consecutive entries of p, and the shared offset is the last
        /// entry, so p needs ngauss·(nterms − 1) + 1 entries. Example: nterms 5 and ngauss 2 give 9
        /// parameters, the second Gaussian at p[4..7] and the offset at p[8]. Any other nterms
        /// leaves f and grad at zero.
        /// </summary>
        public static void alglib_Gauss_2d_LM_LS_grad_compound(double[] p, ref double f, double[] grad, object obj)
        {
            // definitions, model based on:
            // Numerical Recipies, Third edition, Section 15.5

            f = 0.0;
            double[] gterm;
            double[,] vals;
            double[] xpos, ypos;
            int nterms, nconsts, ngauss;

            for (int k = 0; k < grad.Length; k++)
                grad[k] = 0.0;
            // gterm is per-sample scratch. For each Gaussian it holds that Gaussian's derivative
            // factors at the current sample. It is filled in the summing loop and consumed after
            // the residual is known, because the gradient needs the residual of the whole sum.
            gterm = new double[grad.Length];

            vals = (double[,])((object[])obj)[0];
            xpos = (double[])((object[])obj)[1];
            ypos = (double[])((object[])obj)[2];
            // The sizes are read from obj instead of being derived from p, so they must agree with
            // p.Length. A mismatch indexes the wrong parameters or runs past the end of p.
            nterms = ((int[])((object[])obj)[3])[0];
            ngauss = ((int[])((object[])obj)[3])[1];

            if (nterms == 5)
            {
                double[] sigma3 = new double[ngauss];
                double[] twosigma2 = new double[ngauss];
                double[] sigma2 = new double[ngauss];
                double[] twoxpos = new double[ngauss];
                double[] twoypos = new double[ngauss];
                double dum, terms, gauss_val, f_temp;
                double[] dx;

                for (int j = 0; j < ngauss; j++)
                {
                    // nconsts is the first index of Gaussian j in p; with nterms 5 this is 0, 4,
                    // 8, …
                    nconsts = j * (nterms - 1);
                    // sigma3[j] holds σ² and sigma2[j] holds σ³ of Gaussian j; twosigma2 is 2σ²
                    // for the exponent.
                    sigma3[j] = p[nconsts + 3] * p[nconsts + 3];
                    twosigma2[j] = 2.0 * sigma3[j];
                    sigma2[j] = sigma3[j] * p[nconsts + 3];
                    twoxpos[j] = 2.0 * p[nconsts + 1];
                    twoypos[j] = 2.0 * p[nconsts + 2];
                }
            
                // dx[j] caches the squared x distance from each Gaussian's centre to the current
                // row, so it is not recomputed for every column.
                dx = new double[ngauss];
                for (int i = 0; i < xpos.Length; i++)
                {

                    for (int j = 0; j < ngauss; j++)
                    {
                        nconsts = j * (nterms - 1);
                        dx[j] = p[nconsts + 1] - xpos[i];
                        dx[j] *= dx[j];
                    }
                    for (int j = 0; j < ypos.Length; j++)
                    {
                        f_temp = 0.0;

                        // Sums the amplitude-weighted Gaussians into f_temp and records each
                        // Gaussian's partial derivatives. The centre entries already include the
                        // factor 2 from the (2x0 − 2x) terms.
                        for (int k = 0; k < ngauss; k++)
                        {
                            nconsts = k * (nterms - 1);
                            dum = p[nconsts + 2] - ypos[j];
                            dum *= dum;
                            terms = -1.0 * (dx[k] + dum) / twosigma2[k];

                            gauss_val = Math.Exp(terms);
                            f_temp += p[nconsts] * gauss_val;

                            gterm[nconsts] = gauss_val;
                            // -(2x0 − 2x)/σ²·A·E is twice the model's derivative with respect to
                            // this x centre.
                            gterm[nconsts + 1] = -1.0 * (twoxpos[k] - (2.0 * xpos[i])) / (sigma3[k]) * p[nconsts] * gauss_val;
                            gterm[nconsts + 2] = -1.0 * (twoypos[k] - (2.0 * ypos[j])) / (sigma3[k]) * p[nconsts] * gauss_val;
                            // r²/σ³·A·E is the model's derivative with respect to this width,
                            // without the factor 2; that is applied during accumulation.
                            gterm[nconsts + 3] = (dx[k] + dum) / (sigma2[k]) * p[nconsts] * gauss_val;
                        }
                        // Gaussian deviation
                        dum = p[p.Length - 1] - vals[i, j] + f_temp;

                        // dum is now the residual of the whole sum plus the shared offset, and f
                        // accumulates its square.
                        f += dum * dum;

                        // iterate through constants
                        grad[grad.Length - 1] += 2.0 * dum;
                        // Amplitude and width terms get their factor 2 here, while the centre
                        // terms already carry it. The shared offset's gradient, 2·residual, was
                        // added to the last grad entry just before this loop.
                        for (int k = 0; k < ngauss; k++)
                        {
                            nconsts = k * (nterms - 1);
                            
                            grad[nconsts] += 2.0 * gterm[nconsts] * dum;
                            grad[nconsts + 1] += gterm[nconsts + 1] * dum;
                            grad[nconsts + 2] += gterm[nconsts + 2] * dum;
                            grad[nconsts + 3] += 2.0 * gterm[nconsts + 3] * dum;
                        }
                    }
                }
            }
            else if (nterms == 7)
            {
                // Per-Gaussian constants for the rotated model: the sine and cosine of the angle,
                // squared widths (xsigma3, ysigma3), twice those for the exponent, and cubed
                // widths (sigmax3, sigmay3).
                double[] sine3 = new double[ngauss];
                double[] cos3 = new double[ngauss];
                double[] xsigma3 = new double[ngauss];
                double[] ysigma3 = new double[ngauss];
                double[] term2xsigma = new double[ngauss];
                double[] term2ysigma = new double[ngauss];
                double[] sigmax3 = new double[ngauss];
                double[] sigmay3 = new double[ngauss];
                double dum00, dum02, dum03, dum10, dum12, dum13;
                double num10, mm, xxyy2, yyxx2;
                double gauss_val, f_temp, terms;
                double dum10two;
                double dum11two;
                for (int j = 0; j < ngauss; j++)
                {
                    nconsts = j * (nterms - 1);
                    cos3[j] = Math.Cos(p[nconsts + 3]);
                    sine3[j] = Math.Sin(p[nconsts + 3]);
                    xsigma3[j] = p[nconsts + 4] * p[nconsts + 4];
                    term2xsigma[j] = 2.0 * xsigma3[j];
                    ysigma3[j] = p[nconsts + 5] * p[nconsts + 5];
                    term2ysigma[j] = 2.0 * ysigma3[j];
                    sigmax3[j] = xsigma3[j] * p[nconsts + 4];
                    sigmay3[j] = ysigma3[j] * p[nconsts + 5];
                }
                // In this branch j runs over xpos, k over ypos and i over the Gaussians; the
                // sample is vals[j, k].
                for (int j = 0; j < xpos.Length; j++)
                {
                    for (int k = 0; k < ypos.Length; k++)
                    {
                        f_temp = 0;
                        for (int i = 0; i < ngauss; i++)
                        {
                            nconsts = i * (nterms - 1);

                            // Rotated coordinates per Gaussian: num10 = cos θ·dx + sin θ·dy and mm
                            // = cos θ·dy − sin θ·dx, with dx and dy taken as centre − sample.
                            dum00 = p[nconsts + 1] - xpos[j];
                            dum02 = cos3[i] * dum00;
                            dum03 = sine3[i] * dum00;


                            dum10 = p[nconsts + 2] - ypos[k];
                            dum12 = sine3[i] * dum10;
                            num10 = dum02 + dum12;
                            
                            dum13 = cos3[i] * dum10;
                            mm = dum13 - dum03;

                            dum10two = num10 * num10;
                            dum11two = mm * mm;
                            xxyy2 = dum10two / term2xsigma[i];
                            yyxx2 = dum11two / term2ysigma[i];

                            terms = -xxyy2 - yyxx2;
                            gauss_val = Math.Exp(terms);
                            f_temp += p[nconsts] * gauss_val;

                            // Unlike the circular branch, every entry here already includes the
                            // factor 2. The centre and angle entries are stored with the opposite
                            // sign and are negated when accumulated.
                            gterm[nconsts] = 2.0 * gauss_val;
                            gterm[nconsts + 1] = (cos3[i] * num10 / xsigma3[i] - sine3[i] * mm / ysigma3[i]) * 2.0 * p[nconsts] * gauss_val;
                            gterm[nconsts + 2] = (cos3[i] * mm / ysigma3[i] + sine3[i] * num10 / xsigma3[i]) * 2.0 * p[nconsts] * gauss_val;
                            gterm[nconsts + 3] = (num10 * mm / xsigma3[i] - num10 * mm / ysigma3[i]) * 2.0 * p[nconsts] * gauss_val;
                            gterm[nconsts + 4] = dum10two / sigmax3[i] * 2.0 * p[nconsts] * gauss_val;
                            gterm[nconsts + 5] = dum11two / sigmay3[i] * 2.0 * p[nconsts] * gauss_val;
                        }
                        // dum02 is reused to hold the residual of the summed model plus the shared
                        // offset.
                        dum02 = p[p.Length - 1] - vals[j, k] + f_temp;

                        f += dum02 * dum02;

                        grad[grad.Length - 1] += 2.0 * dum02;
                        // Multiplies each stored factor by the residual. The centre and angle
                        // entries are negated to restore the sign left out when gterm was filled.
                        for (int m = 0; m < ngauss; m++)
                        {
                            nconsts = m * (nterms - 1);
                            grad[nconsts] += gterm[nconsts] * dum02;
                            grad[nconsts + 1] += -1.0 * gterm[nconsts + 1] * dum02;
                            grad[nconsts + 2] += -1.0 * gterm[nconsts + 2] * dum02;
                            grad[nconsts + 3] += -1.0 * gterm[nconsts + 3] * dum02;
                            grad[nconsts + 4] += dum02 * gterm[nconsts + 4];
                            grad[nconsts + 5] += dum02 * gterm[nconsts + 5];
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Weighted least-squares cost: each squared residual is divided by max(sample, 1), so
        /// samples below 1 get weight 1. Example: a residual of 3 at a sample of 9 adds 9/9 = 1 to
        /// f, and at a sample of 0.5 adds 9/1 = 9. The gradient entries are divided by the same
        /// weight. Parameter layout, obj layout and the zero result for other p lengths are as in
        /// alglib_Gauss_2d_LM_LS_grad.
        /// </summary>
        public static void alglib_Gauss_2d_LM_LS_CHISQ_grad(double[] p, ref double f, double[] grad, object obj)
        {
            f = 0.0;
            double[,] vals;
            double[] xpos, ypos;
            double minval;

            for (int k = 0; k < grad.Length; k++)
                grad[k] = 0.0;

            vals = (double[,])((object[])obj)[0];
            xpos = (double[])((object[])obj)[1];
            ypos = (double[])((object[])obj)[2];
            if (p.Length == 5)
            {
                double sigma2, sigma3, two_sigma2;
                double xpos2, ypos2;
                double dum2, num00, mm;
                double gauss_err, gauss_term_val, xpar;
                double dum02, dum03, dum00, dum01;

                sigma2 = p[3] * p[3];
                sigma3 = p[3] * p[3] * p[3];
                two_sigma2 = 2.0 * p[3] * p[3];

                xpos2 = 2.0 * p[1];
                ypos2 = 2.0 * p[2];

                for (int i = 0; i < xpos.Length; i++)
                {
                    dum00 = p[1] - xpos[i];
                    num00 = dum00 * dum00;

                    dum03 = 2.0 * xpos[i];

                    for (int j = 0; j < ypos.Length; j++)
                    {
                        // Clamping the divisor to at least 1 keeps zero, negative or tiny samples
                        // from dividing by zero or blowing up the weight.
                        if (vals[i, j] < 1.0)
                            minval = 1.0;
                        else
                            minval = vals[i, j];
                        dum01 = p[2] - ypos[j];
                        dum2 = dum01 * dum01;                       
                        mm = num00 + dum2;

                        // All terms precalulated
                        dum02 = -1.0 * mm / two_sigma2;
                        gauss_term_val = Math.Exp(dum02);
                        xpar = p[0] * gauss_term_val;

                        // Gaussian deviation
                        gauss_err = (p[4] - vals[i, j]) + xpar;

                        // sigma2 is σ², sigma3 is σ³ and two_sigma2 is 2σ², as their assignments
                        // show.
                        f += gauss_err * gauss_err / minval;

                        // One-off values in order of equations
                        grad[0] += 2.0 * gauss_term_val * gauss_err / minval;
                        grad[1] += -1.0 * xpar * (xpos2 - dum03) * gauss_err / (minval * sigma2);
                        grad[2] += -1.0 * xpar * (ypos2 - 2.0 * ypos[j]) * gauss_err / (minval * sigma2);
                        grad[3] += 2.0 * xpar * mm * gauss_err / (minval * sigma3);
                        // (2·offset − 2·sample + 2·model)/weight equals 2·residual/weight, the
                        // offset derivative of the weighted term.
                        grad[4] += (2.0 * p[4] - 2.0 * vals[i, j] + 2.0 * xpar) / minval;
                    }
                }
            }
            else if (p.Length == 7)
            {
                // xsigmas and ysigmas are the squared widths, xsigma3 and ysigma3 twice those for
                // the exponent, and sigmax3 and sigmay3 the cubes.
                double sin3, cos3, xsigmas, ysigmas, xsigma3, ysigma3, sigmax3, sigmay3;
                double num10, num11;
                double dum;
                double dum20, dum22, dum24, dum10, dum00, dum02, dum01, dum03, dum30;
                double yy2, xx2;

                cos3 = Math.Cos(p[3]);
                sin3 = Math.Sin(p[3]);
                xsigmas = p[4] * p[4];
                ysigmas = p[5] * p[5];
                xsigma3 = 2.0 * xsigmas;
                ysigma3 = 2.0 * ysigmas;
                sigmax3 = xsigmas * p[4];
                sigmay3 = ysigmas * p[5];
                
                for (int i = 0; i < xpos.Length; i++)
                {
                    dum30 = p[1] - xpos[i];
                    num11 = cos3 * dum30;

                    for (int j = 0; j < ypos.Length; j++)
                    {
                        // dum22 is the weight max(sample, 1) for this sample.
                        if (vals[i, j] < 1.0)
                            dum22 = 1.0;
                        else
                            dum22 = vals[i, j];

                        // num10 and dum are the rotated coordinates u and v; yy2 and xx2 are their
                        // squares. num11 holds the row-only part cos θ·(x0 − x).
                        dum20 = p[2] - ypos[j];
                        dum10 = sin3 * dum20;
                        num10 = num11 + dum10;

                        dum00 = cos3 * dum20;
                        dum = dum00 - sin3 * dum30;

                        yy2 = num10 * num10;
                        xx2 = dum * dum;
  
                        dum24 = 2.0 * p[6];

                        dum10 = -1.0 * yy2 / xsigma3 - xx2 / ysigma3;
                        dum00 = Math.Exp(dum10);
                        // dum02 is the residual model − sample. dum00 is reused here: it first
                        // held cos θ·dy for the rotation and now holds the exponential.
                        dum02 = p[6] - vals[i, j] + p[0] * dum00;



                        // dum03 = 2·A·E appears in every non-amplitude gradient term.
                        dum01 = p[0] * dum00;           // Helper variable
                        dum03 = 2.0 * dum01;            // Helper variable


                        // Each squared residual is divided by its weight before being added.
                        f += dum02 * dum02 / dum22;

                        grad[0] += 2.0 * dum00 * dum02 / dum22;
                        // These are the same derivatives as in the unweighted rotated branch, each
                        // scaled by dum02/dum22.
                        grad[1] += -1.0 * dum03 * (cos3 * num10 / xsigmas - sin3 * dum / ysigmas) * dum02 / dum22;
                        grad[2] += -1.0 * dum03 * (cos3 * dum / ysigmas + sin3 * num10 / xsigmas) * dum02 / dum22;
                        grad[3] += -1.0 * dum03 * (num10 * dum / xsigmas - num10 * dum / ysigmas) * dum02 / dum22;
                        grad[4] += dum03 * yy2 * dum02 / (dum22 * sigmax3);
                        grad[5] += dum03 * xx2 * dum02 / (dum22 * sigmay3);
                        // dum24 − 2·sample + dum03 equals 2·residual, divided by the weight.
                        grad[6] += (dum24 - 2.0 * vals[i, j] + dum03) / dum22;
                    }
                }
            }

        }
        /// <summary>
        /// Compound version of the weighted cost: a sum of ngauss Gaussians sharing one offset, as
        /// in alglib_Gauss_2d_LM_LS_grad_compound, with each squared residual and its gradient
        /// divided by max(sample, 1). It has the same obj layout with {nterms, ngauss} at index 3,
        /// and the same requirement that p have ngauss·(nterms − 1) + 1 entries.
        /// </summary>
        public static void alglib_Gauss_2d_LM_LS_CHISQ_grad_compound(double[] p, ref double f, double[] grad, object obj)
        {
            // definitions, model based on:
            // Numerical Recipies, Third edition, Section 15.5

            f = 0.0;
            double[] gterm;
            double[,] vals;
            double[] xpos, ypos;
            int nterms, nconsts, ngauss;
            double minval;

            for (int k = 0; k < grad.Length; k++)
                grad[k] = 0.0;
            gterm = new double[grad.Length];

            vals = (double[,])((object[])obj)[0];
            xpos = (double[])((object[])obj)[1];
            ypos = (double[])((object[])obj)[2];
            nterms = ((int[])((object[])obj)[3])[0];
            ngauss = ((int[])((object[])obj)[3])[1];

            if (nterms == 5)
            {
                double[] twosigma2 = new double[ngauss];
                double[] sigma3 = new double[ngauss];
                double[] sigma2 = new double[ngauss];
                double[] twoxpos = new double[ngauss];
                double[] twoypos = new double[ngauss];
                double dum, terms, gauss_val, f_temp;
                double[] dx;

                for (int j = 0; j < ngauss; j++)
                {
                    nconsts = j * (nterms - 1);
                    sigma3[j] = p[nconsts + 3] * p[nconsts + 3];
                    twosigma2[j] = 2.0 * sigma3[j];
                    sigma2[j] = sigma3[j] * p[nconsts + 3];
                    twoxpos[j] = 2.0 * p[nconsts + 1];
                    twoypos[j] = 2.0 * p[nconsts + 2];
                }

                dx = new double[ngauss];
                for (int i = 0; i < xpos.Length; i++)
                {

                    for (int j = 0; j < ngauss; j++)
                    {
                        nconsts = j * (nterms - 1);
                        dx[j] = p[nconsts + 1] - xpos[i];
                        dx[j] *= dx[j];
                    }
                    for (int j = 0; j < ypos.Length; j++)
                    {
                        f_temp = 0.0;
                        // The weight depends only on the sample, so it is chosen once per sample
                        // before summing the Gaussians.
                        if (vals[i, j] < 1.0)
                            minval = 1.0;
                        else
                            minval = vals[i, j];
                        for (int k = 0; k < ngauss; k++)
                        {
                            nconsts = k * (nterms - 1);
                            dum = p[nconsts + 2] - ypos[j];
                            dum *= dum;
                            terms = -1.0 * (dx[k] + dum) / twosigma2[k];

                            gauss_val = Math.Exp(terms);
                            f_temp += p[nconsts] * gauss_val;

                            gterm[nconsts] = gauss_val;
                            gterm[nconsts + 1] = -1.0 * (twoxpos[k] - (2.0 * xpos[i])) / sigma3[k] * p[nconsts] * gauss_val;
                            gterm[nconsts + 2] = -1.0 * (twoypos[k] - (2.0 * ypos[j])) / sigma3[k] * p[nconsts] * gauss_val;
                            gterm[nconsts + 3] = (dx[k] + dum) / sigma2[k] * p[nconsts] * gauss_val;
                        }
                        // Gaussian deviation
                        dum = p[p.Length - 1] - vals[i, j] + f_temp;

                        // The residual of the summed model is squared and divided by the weight,
                        // as in the single-Gaussian weighted cost.
                        f += dum * dum / minval;

                        // iterate through constants
                        grad[grad.Length - 1] += 2.0 * dum / minval;
                        for (int k = 0; k < ngauss; k++)
                        {
                            nconsts = k * (nterms - 1);
                            // The factors 2 for amplitude and width are applied here, as in the
                            // unweighted compound branch; every entry is divided by the same
                            // weight.
                            grad[nconsts] += 2.0 * gterm[nconsts] * dum / minval;
                            grad[nconsts + 1] += gterm[nconsts + 1] * dum / minval;
                            grad[nconsts + 2] += gterm[nconsts + 2] * dum / minval;
                            grad[nconsts + 3] += 2.0 * gterm[nconsts + 3] * dum / minval;
                        }
                    }
                }
            }
            else if (nterms == 7)
            {
                double[] sine3 = new double[ngauss];
                double[] cos3 = new double[ngauss];
                double[] xsigma3 = new double[ngauss];
                double[] ysigma3 = new double[ngauss];
                double[] term2xsigma = new double[ngauss];
                double[] term2ysigma = new double[ngauss];
                double[] sigmax3 = new double[ngauss];
                double[] sigmay3 = new double[ngauss];
                double dum00, dum02, dum03, dum10, dum12, dum13;
                double num10, mm, xxyy2, yyxx2;
                double gauss_val, f_temp, terms;
                double xx2, yy2;

                for (int j = 0; j < ngauss; j++)
                {
                    nconsts = j * (nterms - 1);
                    cos3[j] = Math.Cos(p[nconsts + 3]);
                    sine3[j] = Math.Sin(p[nconsts + 3]);
                    xsigma3[j] = p[nconsts + 4] * p[nconsts + 4];
                    term2xsigma[j] = 2.0 * xsigma3[j];
                    ysigma3[j] = p[nconsts + 5] * p[nconsts + 5];
                    term2ysigma[j] = 2.0 * ysigma3[j];
                    sigmax3[j] = xsigma3[j] * p[nconsts + 4];
                    sigmay3[j] = ysigma3[j] * p[nconsts + 5];
                }
                for (int j = 0; j < xpos.Length; j++)
                {
                    for (int k = 0; k < ypos.Length; k++)
                    {
                        f_temp = 0;
                        // Same clamp as the other weighted branches: samples below 1 use weight 1.
                        if(vals[j, k] < 1.0)
                            minval = 1.0;
                        else
                            minval = vals[j, k];
                        for (int i = 0; i < ngauss; i++)
                        {
                            nconsts = i * (nterms - 1);

                            dum00 = p[nconsts + 1] - xpos[j];
                            dum02 = cos3[i] * dum00;
                            dum03 = sine3[i] * dum00;


                            dum10 = p[nconsts + 2] - ypos[k];
                            dum12 = sine3[i] * dum10;
                            num10 = dum02 + dum12;
                            
                            dum13 = cos3[i] * dum10;
                            mm = dum13 - dum03;

                            // yy2 and xx2 are the squared rotated coordinates along the x and y
                            // widths. They are kept separately because the width derivatives in
                            // gterm[nconsts+4] and gterm[nconsts+5] need them undivided.
                            yy2 = num10 * num10;
                            xx2 = mm * mm;
                            xxyy2 = yy2 / term2xsigma[i];
                            yyxx2 = xx2 / term2ysigma[i];

                            terms = -xxyy2 - yyxx2;
                            gauss_val = Math.Exp(terms);
                            f_temp += p[nconsts] * gauss_val;

                            gterm[nconsts] = 2.0 * gauss_val;
                            gterm[nconsts + 1] = (cos3[i] * num10 / xsigma3[i] - sine3[i] * mm / ysigma3[i]) * 2.0 * p[nconsts] * gauss_val;
                            gterm[nconsts + 2] = (cos3[i] * mm / ysigma3[i] + sine3[i] * num10 / xsigma3[i]) * 2.0 * p[nconsts] * gauss_val;
                            gterm[nconsts + 3] = (num10 * mm / xsigma3[i] - num10 * mm / ysigma3[i]) * 2.0 * p[nconsts] * gauss_val;
                            gterm[nconsts + 4] = yy2 / sigmax3[i] * 2.0 * p[nconsts] * gauss_val;
                            gterm[nconsts + 5] = xx2 / sigmay3[i] * 2.0 * p[nconsts] * gauss_val;
                        }
                        dum02 = p[p.Length - 1] - vals[j, k] + f_temp;

                        // dum02 holds the residual of the summed model here; f takes its square
                        // divided by the weight.
                        f += dum02 * dum02 / minval;

                        grad[grad.Length - 1] += 2.0 * dum02 / minval;
                        for (int m = 0; m < ngauss; m++)
                        {
                            nconsts = m * (nterms - 1);
                            // The signs follow the unweighted rotated compound branch: the centre
                            // and angle entries are negated here, and every entry is divided by
                            // the weight.
                            grad[nconsts] += gterm[nconsts] * dum02 / minval;
                            grad[nconsts + 1] += -1.0 * gterm[nconsts + 1] * dum02 / minval;
                            grad[nconsts + 2] += -1.0 * gterm[nconsts + 2] * dum02 / minval;
                            grad[nconsts + 3] += -1.0 * gterm[nconsts + 3] * dum02 / minval;
                            grad[nconsts + 4] += dum02 * gterm[nconsts + 4] / minval;
                            grad[nconsts + 5] += dum02 * gterm[nconsts + 5] / minval;
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Like alglib_Gauss_2d_LM_LS_CHISQ_grad, but divides each squared residual by the square
        /// root of the sample when the sample is at least 1, and by 1 otherwise. Example: a
        /// residual of 3 at a sample of 16 adds 9/4 = 2.25 to f, where the value-weighted cost
        /// would add 9/16. The parameter layout and the obj layout are the same as in the other
        /// single-Gaussian costs.
        /// </summary>
        public static void alglib_Gauss_2d_LM_LS_ROBUST_grad(double[] p, ref double f, double[] grad, object obj)
        {
            f = 0.0;
            double[,] vals;
            double[] xpos, ypos;
            // The initial value is never used, because every sample sets minval before it is read.
            double minval = 1;
            for (int k = 0; k < grad.Length; k++)
                grad[k] = 0.0;

            vals = (double[,])((object[])obj)[0];
            xpos = (double[])((object[])obj)[1];
            ypos = (double[])((object[])obj)[2];
            if (p.Length == 5)
            {

                double sigma3;
                double terms, gauss_val, gauss_err;
                double xpar;
                double num00, mm, two_mm;
                double dum00, dum01, dum02, dum03, dum10;

                sigma3 = p[3] * p[3] * p[3];
                // One-off values that do not need to be recalculated
                dum00 = 2.0 * p[3] * p[3];
                dum01 = 2.0 * p[1];
                dum02 = 2.0 * p[2];
                dum03 = p[3] * p[3];
                for (int i = 0; i < xpos.Length; i++)
                {
                    // One time values
                    dum10 = p[1] - xpos[i];
                    num00 = dum10 * dum10;
                    for (int j = 0; j < ypos.Length; j++)
                    {
                        // Samples below 1 use weight 1; otherwise the weight is the square root of
                        // the sample. At a sample of exactly 1 both rules give 1.
                        if (vals[i, j] < 1.0)
                            minval = 1.0;
                        else
                            minval = Math.Sqrt(vals[i, j]);

                        two_mm = p[2] - ypos[j];

                        mm = num00 + two_mm * two_mm;
                        // All terms precalulated 
                        terms = -1.0 * mm / dum00;

                        gauss_val = Math.Exp(terms);
                        xpar = p[0] * gauss_val;

                        // Gaussian deviation
                        gauss_err = p[4] - vals[i, j] + xpar;

                        // The residual and derivatives are those of alglib_Gauss_2d_LM_LS_grad,
                        // with every contribution divided by the square-root weight.
                        f += gauss_err * gauss_err / minval;

                        grad[0] += 2.0 * gauss_val * gauss_err / minval;
                        grad[1] += -1.0 * xpar * (dum01 - 2.0 * xpos[i]) * gauss_err / (minval * dum03);
                        grad[2] += -1.0 * xpar * (dum02 - 2.0 * ypos[j]) * gauss_err / (minval * dum03);
                        grad[3] += 2.0 * xpar * mm * gauss_err / (minval * sigma3);
                        // (2·offset − 2·sample + 2·model)/minval equals 2·residual/minval.
                        grad[4] += (2.0 * p[4] - 2.0 * vals[i, j] + 2.0 * xpar) / minval;
                    }


                }
            }
            else if (p.Length == 7)
            {
                double sin3, cos3, xsigmas, ysigmas, xsigma3, ysigma3, sigmax3, sigmay3;
                double num10, num11;
                double dum;
                double dum20, dum10, dum00, dum02, dum01, dum03, dum30;
                double yy2, xx2;

                cos3 = Math.Cos(p[3]);
                sin3 = Math.Sin(p[3]);
                xsigmas = p[4] * p[4];
                ysigmas = p[5] * p[5];
                xsigma3 = 2.0 * xsigmas;
                ysigma3 = 2.0 * ysigmas;
                sigmax3 = xsigmas * p[4];
                sigmay3 = ysigmas * p[5];
                for (int i = 0; i < xpos.Length; i++)
                {
                    dum30 = p[1] - xpos[i];
                    num11 = cos3 * dum30;

                    for (int j = 0; j < ypos.Length; j++)
                    {
                        // Same square-root weighting as the circular branch, chosen per sample
                        // before the model is evaluated.
                        if (vals[i, j] < 1.0)
                            minval = 1.0;
                        else
                            minval = Math.Sqrt(vals[i, j]);

                        dum20 = p[2] - ypos[j];
                        dum10 = sin3 * dum20;
                        num10 = num11 + dum10;

                        dum00 = cos3 * dum20;
                        dum = dum00 - sin3 * dum30;

                        yy2 = num10 * num10;
                        xx2 = dum * dum;

                        dum10 = -1.0 * yy2 / xsigma3 - xx2 / ysigma3;
                        dum00 = Math.Exp(dum10);
                        // dum02 is the residual model − sample. dum00 has been reused to hold the
                        // exponential, and dum01 and dum03 hold A·E and 2·A·E.
                        dum02 = p[6] - vals[i, j] + p[0] * dum00;



                        dum01 = p[0] * dum00;           // Helper variable
                        dum03 = 2.0 * dum01;            // Helper variable


                        // The squared residual is divided by the square-root weight; the gradient
                        // lines below use the same divisor.
                        f += dum02 * dum02 / minval;

                        grad[0] += 2.0 * dum00 * dum02 / minval;
                        grad[1] += -1.0 * dum03 * (cos3 * num10 / xsigmas - sin3 * dum / ysigmas) * dum02 / minval;
                        grad[2] += -1.0 * dum03 * (cos3 * dum / ysigmas + sin3 * num10 / xsigmas) * dum02 / minval;
                        grad[3] += -1.0 * dum03 * (num10 * dum / xsigmas - num10 * dum / ysigmas) * dum02 / minval;
                        grad[4] += dum03 * yy2 * dum02 / (minval * sigmax3);
                        grad[5] += dum03 * xx2 * dum02 / (minval * sigmay3);
                        // 2·offset − 2·sample + dum03 equals 2·residual, so the offset gradient is
                        // 2·residual/minval.
                        grad[6] += (2.0 * p[6] - 2.0 * vals[i, j] + dum03) / minval;
                    }
                }
            }

        }


    }

}
