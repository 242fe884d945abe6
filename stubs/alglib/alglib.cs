// Stand-in for the ALGLIB numerical library, which no package registry here serves.
// It holds only the members MyFITS's MyMath calls. Inversion, moving average and the 1-D splines
// are handed to MathNet.Numerics; LRMA, EMA, the Catmull-Rom slopes and the 2-D bicubic spline
// are computed here. The xparams argument only selects ALGLIB's threading and is not used.
using System;
using System.Linq;
using MathNet.Numerics;
using MathNet.Numerics.Interpolation;
using MathNet.Numerics.LinearAlgebra;

public static class alglib
{
    public class xparams
    {
        public xparams(ulong flags) { }
    }

    public static xparams parallel = new xparams(1);

    public class matinvreport
    {
        public double r1;
        public double rinf;
    }

    /// <summary>Inverts a in place; info 1 on success, -3 and a zero matrix when a is singular.</summary>
    public static void rmatrixinverse(ref double[,] a, out int info, out matinvreport rep)
    {
        rep = new matinvreport();
        Matrix<double> m = Matrix<double>.Build.DenseOfArray(a);
        double cond = m.ConditionNumber();
        if (double.IsNaN(cond) || double.IsInfinity(cond) || cond > 1e15)
        {
            info = -3;
            a = new double[a.GetLength(0), a.GetLength(1)];
            return;
        }
        a = m.Inverse().ToArray();
        rep.r1 = 1 / cond;
        rep.rinf = rep.r1;
        info = 1;
    }

    /// <summary>Simple moving average over the last k points (fewer at the start).</summary>
    public static void filtersma(ref double[] x, int k, xparams _params)
    {
        x = MathNet.Numerics.Statistics.Statistics.MovingAverage(x, k).ToArray();
    }

    /// <summary>Value at the last point of the least-squares line through the last k points (fewer at the start).</summary>
    public static void filterlrma(ref double[] x, int k, xparams _params)
    {
        double[] result = new double[x.Length];
        for (int i = 0; i < x.Length; i++)
        {
            int m = Math.Min(k, i + 1);
            if (m < 3) { result[i] = x[i]; continue; }
            double[] t = Enumerable.Range(0, m).Select(j => (double)j).ToArray();
            double[] y = new double[m];
            Array.Copy(x, i - m + 1, y, 0, m);
            var line = Fit.Line(t, y);
            result[i] = line.A + line.B * (m - 1);
        }
        x = result;
    }

    /// <summary>Exponential moving average with smoothing factor alpha in (0, 1].</summary>
    public static void filterema(ref double[] x, double alpha, xparams _params)
    {
        for (int i = 1; i < x.Length; i++) x[i] = alpha * x[i] + (1 - alpha) * x[i - 1];
    }

    public class spline1dinterpolant
    {
        internal IInterpolation spline;
    }

    public static void spline1dbuildlinear(double[] x, double[] y, out spline1dinterpolant c, xparams _params)
    {
        c = new spline1dinterpolant { spline = LinearSpline.Interpolate(x, y) };
    }

    /// <summary>Cubic spline with parabolically terminated ends.</summary>
    public static void spline1dbuildcubic(double[] x, double[] y, out spline1dinterpolant c, xparams _params)
    {
        c = new spline1dinterpolant
        {
            spline = CubicSpline.InterpolateBoundaries(x, y, SplineBoundaryCondition.ParabolicallyTerminated, 0, SplineBoundaryCondition.ParabolicallyTerminated, 0)
        };
    }

    public static void spline1dbuildmonotone(double[] x, double[] y, out spline1dinterpolant c, xparams _params)
    {
        c = new spline1dinterpolant { spline = CubicSpline.InterpolatePchip(x, y) };
    }

    /// <summary>Hermite spline whose slopes are the centred differences of the neighbours (one-sided at the ends).</summary>
    public static void spline1dbuildcatmullrom(double[] x, double[] y, out spline1dinterpolant c, xparams _params)
    {
        int n = x.Length;
        double[] slopes = new double[n];
        for (int i = 0; i < n; i++)
        {
            int lo = Math.Max(0, i - 1), hi = Math.Min(n - 1, i + 1);
            slopes[i] = (y[hi] - y[lo]) / (x[hi] - x[lo]);
        }
        c = new spline1dinterpolant { spline = CubicSpline.InterpolateHermite(x, y, slopes) };
    }

    public static void spline1dbuildakima(double[] x, double[] y, out spline1dinterpolant c, xparams _params)
    {
        c = new spline1dinterpolant { spline = CubicSpline.InterpolateAkima(x, y) };
    }

    public static double spline1dcalc(spline1dinterpolant c, double x)
    {
        return c.spline.Interpolate(x);
    }

    public class spline2dinterpolant
    {
        internal double[] y;
        internal CubicSpline[] rows;
    }

    /// <summary>
    /// Bicubic spline over an n by m grid, f flattened with x fastest (index j*n + i); only d = 1.
    /// Built as the tensor product of natural cubic splines: one along x for each grid row, then one
    /// along y through the row values at the asked x.
    /// </summary>
    public static void spline2dbuildbicubicv(double[] x, int n, double[] y, int m, double[] f, int d, out spline2dinterpolant c, xparams _params)
    {
        c = new spline2dinterpolant { y = y.Take(m).ToArray(), rows = new CubicSpline[m] };
        double[] xs = x.Take(n).ToArray();
        for (int j = 0; j < m; j++)
            c.rows[j] = CubicSpline.InterpolateNatural(xs, f.Skip(j * n).Take(n).ToArray());
    }

    public static double spline2dcalc(spline2dinterpolant c, double x, double y)
    {
        double[] column = c.rows.Select(r => r.Interpolate(x)).ToArray();
        return CubicSpline.InterpolateNatural(c.y, column).Interpolate(y);
    }
}
