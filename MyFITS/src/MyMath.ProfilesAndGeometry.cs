using System;
using System.Linq;
using System.Threading.Tasks;
using System.Runtime.CompilerServices;

namespace MyFITS
{
    public partial class MyMath
    {
        /// <summary>
        /// Returns True if year is a leap-year.
        /// </summary>
        /// <param name="year"></param>
        /// <returns></returns>
        public static bool YearIsLeap(double year)
        {
            if (Math.IEEERemainder(year, 4d) != 0d)
                return false;
            else if (Math.IEEERemainder(year, 100d) != 0d)
                return true;

            else if (Math.IEEERemainder(year, 400d) != 0d)
                return false;
            else
                return true;
        }// end func YearIsLeap   

        /// <summary>
        /// Returns the Arc-tangent of the angle, [-pi..pi], between a line along (x,y) = (0,0) to (run, rise).
        /// </summary>
        /// <param name="run"> Change in x</param>
        /// <param name="rise">Change in y</param>
        public static double aTanAbsoluteAngle(double run, double rise)
        {
            // first, find  arctangent of the angle.
            return Math.Atan2(y: rise, x: run);

        }// end func aTanAbsoluteAngle

        /// <summary>
        /// Returns TRUE if X can be divided by two with no remainder.  So, zero returns true.  
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        public static bool IsEven(int x)
        {
            if (Math.IEEERemainder(x, 2) == 0d)
                return true;
            return false;
        }// end func isEven Int

        /// <summary>
        /// Returns true if the input is a number.  
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        public static bool IsNumeric(string x)
        {
            try
            {
                double num;
                if (!double.TryParse(x, out num))
                {
                    return false;
                }

                Convert.ToDouble(x);
                return true;
            }
            catch
            {
                return false;
            }
        }//End IsNumeric

        public static bool IsInteger(double x)
        {
            if (System.Math.Truncate(x) == x)
                return true;
            return false;
        }

        public static bool IsInteger(string x)
        {
            return IsInteger(Convert.ToDouble(x));
        }

        public static double[] CosineBell(int length)
        {
            double[] cb = new double[length];
            double length_d = length;
            for (int i = 0; i < (int)length_d; i++)
                cb[i] = -(1 + Math.Cos(i / (length_d - 1.0D) * 2 * Math.PI)) * 0.5 + 1;
            return cb;
        }// end Cosine Bell

        /// <summary>
        /// Returns an hanning filtered 1D array of the input data
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public static double[] Hanning(double[] data)
        {
            double[] output = new double[data.Length];
            double MaxVal = data.Length;

            double qWindow;
            for (int i = 0; i < (int)MaxVal; i++)
            {
                qWindow = -(1 + Math.Cos(i / (MaxVal - 1.0D) * 2 * Math.PI)) * 0.5 + 1;
                output[i] = data[i] * qWindow;
            }//end i-loop

            return output;
        }

        /// <summary>
        /// Returns a 2D hanning filter array of the input dataset.  The input data must be rectangular or else errors will ensue.
        /// </summary>
        /// <param name="data"></param>
        /// <param name="do_parallel"></param>
        /// <returns></returns>
        public static double[,] Hanning(double[,] data, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];
            double HL = data.GetLength(0);
            double VL = data.GetLength(1);

            // the hanning filter is a equal to a two cosine bells along orthogonal directions.  So, just do one set and use the other set as the "unit" of the parallel subroutine,
            // since we really are just doing addition, addition, subtraction, and multiplcation there.
            ParallelOptions UseMultipleThreads = new ParallelOptions();
            if (do_parallel)
                UseMultipleThreads.MaxDegreeOfParallelism = Environment.ProcessorCount; // this was too slow on my old computer.  Parallel helps in other functions, which take -forever- to complete.
            else
                UseMultipleThreads.MaxDegreeOfParallelism = 1; // no parallel...

            if (HL > 1 && VL > 1)
            {
                // both are greater than 1 pixel.  Use x and y.
                Parallel.For(0, data.GetLength(0), UseMultipleThreads, delegate (int x) {
                    double qWindow;
                    for (int y = 0; y < data.GetLength(1); y++)
                    {
                        qWindow = -(1 + Math.Cos(x / (HL - 1.0D) * 2 * Math.PI)) * 0.5 + 1;
                        qWindow *= -(1 + Math.Cos(y / (VL - 1.0D) * 2 * Math.PI)) * 0.5 + 1;
                        result[x, y] = data[x, y] * qWindow;
                    } // end looop y
                });// end x-loop
            }
            if(HL == 1)
            {
                // window in Y only
                Parallel.For(0, data.GetLength(1), UseMultipleThreads, delegate (int y) {


                    double qWindow = -(1 + Math.Cos(y / (VL - 1.0D) * 2 * Math.PI)) * 0.5 + 1;
                    result[0, y] = data[0, y] * qWindow;

                });
            }

            if (VL == 1)
            {
                // window in X only
                Parallel.For(0, data.GetLength(0), UseMultipleThreads, delegate (int x) {


                    double qWindow = -(1 + Math.Cos(x / (HL - 1.0D) * 2 * Math.PI)) * 0.5 + 1;
                    result[x, 0] = data[x, 0] * qWindow;

                });
            }

            return result;
        }// end Hanning 2D


        /// <summary>
        /// Parametric Gaussian for the PSF of a source.   Returns an 2d array at FWHM in width of halfwidth pixels.
        /// </summary>
        /// <param name="Amplitude"></param>
        /// <param name="FWHM"></param>
        /// <param name="HalfWidth"></param>
        /// <param name="do_parallel"></param>
        /// <returns></returns>
        public static double[,] Gaussian(double Amplitude, double FWHM, int HalfWidth, bool do_parallel = false)
        {
            double sigma = FWHM / (2.0D * Math.Sqrt(2.0 * Math.Log(2.0)));
            int width = HalfWidth * 2 + 1;
            double[,] result = new double[width, width];

            double twosigsq = 2.0D * sigma * sigma;
            ParallelOptions UseMultipleThreads = new ParallelOptions();
            if (do_parallel)
                UseMultipleThreads.MaxDegreeOfParallelism = Environment.ProcessorCount; // this was too slow on my old computer.  Parallel helps in other functions, which take -forever- to complete.
            else
                UseMultipleThreads.MaxDegreeOfParallelism = 1;
            Parallel.For(0, width, UseMultipleThreads, delegate (int i) {
                double offset_x = (double)i - (double)HalfWidth;
                for (int j = 0; j < width; j++)
                {
                    double offset_y = (double)j - (double)HalfWidth;
                    // this could be turbo sped up with a LookUp Table data store...or maybe a directly copy of a higher-quality PNG.

                    result[i, j] = Amplitude * Math.Exp(-((offset_x * offset_x) + (offset_y * offset_y)) / (twosigsq));

                }
                });

            return result;
        }//End Gaussian

        public static double[,] Sersic(double Effective_Radius_Re_PIXELS, double Effective_Radius_Io, double SersicFactor_n, int CalculationRadius_NRe)
        {
            int fov = (int)(CalculationRadius_NRe * Effective_Radius_Re_PIXELS) * 2 + 1;
            double[,] sersic = new double[fov, fov];

            int centerPoint = (fov - 1) / 2;
            double b_n = MathNet.Numerics.SpecialFunctions.GammaLowerRegularizedInv(2 * SersicFactor_n, 0.5);
            for (int x = 0; x < fov; x++)
                for (int y = 0; y < fov; y++)
                {
                    double r = Math.Sqrt((x - centerPoint) * (x - centerPoint) + (y - centerPoint) * (y - centerPoint));
                    sersic[x, y] = Effective_Radius_Io * Math.Exp(-b_n * (Math.Pow(r / Effective_Radius_Re_PIXELS, 1 / SersicFactor_n) - 1));
                }
            return sersic;

        }// end Sersic



        /// <summary>
        /// Provides a 1D discrete integrated Gaussian Function 
        /// </summary>
        /// <param name="xdata">TIMES.  If null, xdata values will start at 0, and have a Maxval = P.Length-1, with half-valeus at (P.Length-1)/2. 
        /// This function will also dynamically adjust G to be the same size as xdata if xdata is a larger array than the Flux datapoints array. </param>
        /// <param name="G">FLuX values</param>
        /// <param name="p"> amplitude, center offset, sigma, yintercept</param>
        public static void Gaussian1d(double[] xdata, ref double[] G, double[] p)
        {
            int maxval = G.Length;
            double middleval = (maxval - 1) / 2.0d;

            if (xdata == null)
            {
                xdata = new double[maxval];
                for (int i2 = 0; i2 < maxval; i2++)
                    xdata[i2] = i2 - middleval;
            }

            for (int i = 0; i < maxval; i++)
                G[i] = p[0] * Math.Exp(-((xdata[i] - p[1]) * (xdata[i] - p[1])) / (2.0d * p[2] * p[2])) + p[3];


        }// end GAUSSIAN1D

        public static void Moffat1d(double[] xdata, ref double[] M, double[] p)
        {
            int maxval = M.Length;
            double middleval = (M.Length - 1) / 2.0d;

            if (xdata == null)
            {
                xdata = new double[maxval];
                for (int i2 = 0; i2 < xdata.GetLength(0); i2++)
                    xdata[i2] = i2 - middleval;

            }

            for (int i = 0; i < maxval; i++)
            {
                // I modified this function with extra terms
                // p[0] = amplitude factor
                // p[1] = center offset
                // p[2] = profile uniform width term (or first approximation of sigma under a normal context)
                // p[4] = yintercept of the envelope
                // p[3] = profile fall-off functinon
                M[i] = p[0] * Math.Pow(1 + ((xdata[i] - p[1]) * (xdata[i] - p[1]) / p[2] / p[2]), (-p[3])) + p[4];

            }
        }// end MOFFAT 1D

        /// <summary>
        /// Provides a 2D discrete integrated Gaussian Function. p.length=5 => simple circular psdf no rotation and no slope.  p.length=7, rotatable property.
        /// </summary>
        /// <param name="xdata"></param>
        /// <param name="ydata"></param>
        /// <param name="p"></param>
        /// <param name="do_parallel"></param>
        /// <returns></returns>
        public static double[,] Gaussian2d(int[] xdata, int[] ydata, double[] p, bool do_parallel = false)
        {
            double[,] G = new double[xdata.GetLength(0), ydata.GetLength(0)];

            ParallelOptions UseMultipleThreads = new ParallelOptions();
            if (do_parallel)
                UseMultipleThreads.MaxDegreeOfParallelism = Environment.ProcessorCount; // this was too slow on my old computer.  Parallel helps in other functions, which take -forever- to complete.
            else
                UseMultipleThreads.MaxDegreeOfParallelism = 1;
            if (p.Length == 5)
            {

                Parallel.For(0, G.GetLength(0), UseMultipleThreads, delegate (int x) {
                    for (int y = 0; y < G.GetLength(1); y++)
                        G[x, y] = p[0] * Math.Exp(-((xdata[x] - p[1]) * (xdata[x] - p[1]) + (ydata[y] - p[2]) * (ydata[y] - p[2])) / (2.0d * p[3] * p[3])) + p[4];

                });// end X-loop
            }




            if (p.Length == 7)
            {
                Parallel.For(0, G.GetLength(0), UseMultipleThreads, delegate (int x) {
                    for (int y = 0; y < G.GetLength(1); y++)
                        G[x, y] = p[0] * Math.Exp(-(Math.Pow((xdata[x] - p[1]) * Math.Cos(p[3]) + (ydata[y] - p[2]) * Math.Sin(p[3]), 2)) / (2.0d * p[4] * p[4]) - (Math.Pow(-(xdata[x] - p[1]) * Math.Sin(p[3]) + (ydata[y] - p[2]) * Math.Cos(p[3]), 2)) / (2.0d * p[5] * p[5])) + p[6];

                });// end X-loop
            }

            return G;
        }// end function Gaussian2d

        /// <summary>
        /// Provides a 2D discrete integrated Moffat Function. p.length=6 => simple circular psdf no rotation -  no slope. p.length=8, rotatable property.
        /// </summary>
        /// <param name="xdata"></param>
        /// <param name="ydata"></param>
        /// <param name="p"></param>
        /// <param name="do_parallel"></param>
        /// <returns></returns>
        public static double[,] Moffat2d(int[] xdata, int[] ydata, double[] p, bool do_parallel = false)
        {
            // I modified this function with extra terms, for elliptical psf profile. For the circular case:
            // p[0] = amplitude factor
            // p[1], p[2] = center offsets
            // p[3] = profile uniform width term (or first approximation of sigma under a normal context)
            // p[4] = profile fall-off functinon
            // p[5] = yintercept 
            double[,] M = new double[xdata.GetLength(0), ydata.GetLength(0)];
            ParallelOptions UseMultipleThreads = new ParallelOptions();
            if (do_parallel)
                UseMultipleThreads.MaxDegreeOfParallelism = Environment.ProcessorCount; // this was too slow on my old computer.  Parallel helps in other functions, which take -forever- to complete.
            else
                UseMultipleThreads.MaxDegreeOfParallelism = 1;
            if (p.Length == 6)
            {
                Parallel.For(0, M.GetLength(0), UseMultipleThreads, delegate (int i) {
                    for (int j = 0; j < M.GetLength(1); j++)
                        M[i, j] = p[0] * Math.Pow(1 + ((((xdata[i] - p[1]) * (xdata[i] - p[1])) + ((ydata[j] - p[2]) * (ydata[j] - p[2]))) / p[3] / p[3]), (-p[4])) + p[5];

                });// end x-loop

            }

            if (p.Length == 8)
            {
                Parallel.For(0, M.GetLength(0), UseMultipleThreads, delegate (int i) {
                    for (int j = 0; j < M.GetLength(1); j++)
                        M[i, j] = p[0] * Math.Pow(1 + ((Math.Pow((xdata[i] - p[1]) * Math.Cos(p[3]) + (ydata[j] - p[2]) * Math.Sin(p[3]), 2)) / (p[4] * p[4]) + (Math.Pow(-(xdata[i] - p[1]) * Math.Sin(p[3]) + (ydata[j] - p[2]) * Math.Cos(p[3]), 2)) / (p[5] * p[5])), (-p[6])) + p[7];
                });// end x-loop
            }
            return M;
        }// end function Moffat2d 

        public static double[] FourierPolynomial(double[] xdata, double[] p)
        {
            double[] y = new double[xdata.GetLength(0)];
            for (int i = 0; i < xdata.GetLength(0); i++)
            {
                // since it is an odd polynomial, start with the radius
                y[i] = p[p.GetLength(0) - 2];
                for (int j = 0; j < (p.GetLength(0) - 2) / 2; j++)
                {
                    y[i] += (p[j * 2] * Math.Cos((j + 1) * xdata[i] * p[p.GetLength(0) - 1] / 2 / Math.PI) + p[j * 2 + 1] * Math.Sin((j + 1) * xdata[i] * p[p.GetLength(0) - 1] / 2 / Math.PI));

                }
            }

            return y;
        }// end FOURIERPOLYNOMIAL


        public class PointD
        {


            private double POINTX;
            private double POINTY;
            private double POINTVAL;
            private double POINTXOLD;
            private double POINTYOLD;


            public PointD(double x, double y, double value)
            {
                POINTX = x;
                POINTY = y;
                POINTVAL = value;


            }// end constructor

            public PointD(double x, double y, double value, double x_old, double y_old)
            {
                POINTX = x;
                POINTY = y;
                POINTVAL = value;
                POINTXOLD = x_old;
                POINTYOLD = y_old;


            }// end constructor


            public double X
            {
                get
                {
                    return POINTX;
                }
                set
                {
                    POINTX = value;
                }

            }// end prop X

            public double Y
            {
                get
                {
                    return POINTY;

                }
                set
                {

                    POINTY = value;
                }
            }// end prop Y


            public double Value
            {
                get
                {
                    return POINTVAL;
                }
                set
                {
                    POINTVAL = value;
                }

            }// end prop Value

            public double X_Old
            {
                get
                {
                    return POINTXOLD;
                }
                set
                {
                    POINTXOLD = value;
                }

            }// end prop X_Old

            public double Y_Old
            {
                get
                {
                    return POINTYOLD;

                }
                set
                {

                    POINTYOLD = value;
                }
            }// end prop Y_Old



            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            public double DistanceTo(MyMath.PointD other_point)
            {
                double Xdistsq = POINTX - other_point.X;
                double Ydistsq = POINTY - other_point.Y;
                return Math.Sqrt(Xdistsq * Xdistsq + Ydistsq * Ydistsq);
            }// end func distance to

            /// <summary>
            /// Point in polygon testing using a winding number technique.
            /// Input:  P = a point,
            ///         V[] = vertex points of a polygon V[n+1] with V[n+1] = V[0]
            /// </summary>
            /// <param name="P"></param>
            /// <param name="V"></param>
            /// <returns></returns>
            public static bool PointInPoly(MyMath.PointD P, PointD[]  V, int n)
            {
                int wn = 0;
                //Loop through all edges of the polygon
                for (int i = 0; i < n; i++)
                {   // edge from V[i] to  V[i+1]
                    if (V[i].Y <= P.Y)
                    {         // start y <= P.y
                        if (V[i + 1].Y > P.Y)      // an upward crossing
                            if (PointD.ISLEFT(V[i], V[i + 1], P) > 0)  // P left of  edge
                                ++wn;            // have  a valid up intersect
                    }
                    else
                    {                       // start y > P.y (no test needed)
                        if (V[i + 1].Y <= P.Y)     // a downward crossing
                            if (PointD.ISLEFT(V[i], V[i + 1], P) < 0)  // P right of  edge
                                wn--;            // have  a valid down intersect                        
                    }

                }
                    if (wn == 0)
                            return false;
                        else
                            return true;

            }// end func PointInPoly
                [MethodImpl(MethodImplOptions.AggressiveInlining)]
            public static double ISLEFT(PointD P0, PointD P1, PointD P2)
            {
                return ((P1.X - P0.X) * (P2.Y - P0.Y) -
                        (P2.X - P0.X) * (P1.Y - P0.Y));
            }// end func ISLEFT

            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            public static bool[,] PolygonInteriorPointsRegion(int regionXSize, int regionYSize, MyMath.PointD[] polygon, int Xmin, int Ymin, int Xmax, int Ymax)
            {


                if (Xmin < 0)
                    throw new Exception("Xmin is less than 0: " + Xmin.ToString());
                if (Xmax >= regionXSize)
                    throw new Exception("Xmax (0-based: " + (Xmax).ToString() + ") is greater than the x-region size " + regionXSize.ToString() + " ");
                if (Ymin < 0)
                    throw new Exception("Ymin is less than 0: " + Ymin.ToString());
                if (Ymax >= regionYSize)
                    throw new Exception("Ymax (0-based: " + (Ymax).ToString() + ") is greater than the y-region size " + regionYSize.ToString() + " ");

                bool[,] region = new bool[regionXSize, regionYSize];

                Parallel.For(Xmin, Xmax + 1, delegate (int x) {
                    for (int y = Ymin; y <= Ymax; y++)  // this is in bounds guaranteed.  They were preset to be limited to image region by my earlier functions
                    {
                        MyMath.PointD P = new MyMath.PointD(x, y, 0);
                        int wn = 0;
                        //Loop through all edges of the polygon
                        for (int i = 0; i < polygon.Length - 1; i++)
                        {   // edge from V[i] to  V[i+1]
                            if (polygon[i].Y <= P.Y)
                            {         // start y <= P.y
                                if (polygon[i + 1].Y > P.Y)      // an upward crossing
                                    if (ISLEFT(polygon[i], polygon[i + 1], P) > 0)  // P left of  edge
                                        ++wn;            // have  a valid up intersect
                            }
                            else
                            {                       // start y > P.y (no test needed)
                                if (polygon[i + 1].Y <= P.Y)     // a downward crossing
                                    if (ISLEFT(polygon[i], polygon[i + 1], P) < 0)  // P right of  edge
                                        wn--;            // have  a valid down intersect                        
                            }

                        }
                        // this single point is interior.  Repeat for the other points.
                        if (wn != 0)
                            region[x, y] = true;


                    }// end y loop
                }); // end x-loop

                return region;
            }// end function PolygonInterirorPointsRegion


        }// end PointD class






        /// <summary>
        /// Triangle class
        /// </summary>
        public class Triangle
        {
            private double[] VERTEXANGLES = new double[0]; // blank. populated after points provided
            private MyMath.PointD[] POINTS;
            private double[] SIDELENGTHS = new double[0];
            private MyMath.PointD FIELDVECTOR = new MyMath.PointD(0, 0, 0);
            private double FIELDVECTORRADANGLE;
            private double TOTALVERTEXPOINTVALUESUM;

            public Triangle(MyMath.PointD point0, MyMath.PointD point1, MyMath.PointD point2)
            {
                // we want the VERTEX POINTS placed into our object in sequential order by the smallest side to the largest side, so do this first:
                POINTS = new PointD[] { point0, point1, point2 };
                // SortTriangle sorts points (ABC) into an array of lengths where [0] is the smallest side opposite its corresponding sorted POINTS[I]
                SORTTRIANGLE();
                MAKEVERTEXANGLES();
                MAKEFIELDVECTORS();
                TOTALVERTEXPOINTVALUESUM = POINTS[0].Value + POINTS[1].Value + POINTS[2].Value;

            }// end sub new

            public Triangle(MyMath.PointD[] points)
            {
                // we want the VERTEX POINTS placed into our object in sequential order by the smallest side to the largest side, so do this first:
                POINTS = new PointD[] { points[0], points[1], points[2] };
                // SortTriangle sorts points (ABC) into an array of lengths where [0] is the smallest side opposite its corresponding sorted POINTS[I]
                SORTTRIANGLE();
                MAKEVERTEXANGLES();
                MAKEFIELDVECTORS();
                TOTALVERTEXPOINTVALUESUM = POINTS[0].Value + POINTS[1].Value + POINTS[2].Value;

            }// end sub new


            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            private void SORTTRIANGLE()
            {
                // sorts the 3 vertex points of the triangle into an organized system ranking each vertex point by the smallest, largest, or middle sized line opposite each point
                // in term of X lengths.  [0] is the smallest, [2] is the largest.


                MyMath.PointD[] points = new MyMath.PointD[] { POINTS[0], POINTS[1], POINTS[2] };
                double dist01;
                double dist02;
                double dist12;

                dist01 = points[0].DistanceTo(points[1]);

                dist02 = points[0].DistanceTo(points[2]);

                dist12 = points[1].DistanceTo(points[2]);

                SIDELENGTHS = new double[] { dist01, dist02, dist12 };
                // sort the array and the corresponsing points
                int[] sortedindexes = new int[] { 0, 1, 2 };
                Array.Sort(SIDELENGTHS, sortedindexes); // sorts smallest to largest
                                                        // also make a matched set of vertex points...


                int thirdindex = -1;
                switch (sortedindexes[0])
                {
                    case 0:
                        if (sortedindexes[1] == 1)
                            thirdindex = 0;
                        else
                            thirdindex = 1;
                        break;
                    case 1:
                        if (sortedindexes[1] == 0)
                            thirdindex = 0;
                        else
                            thirdindex = 2;
                        break;
                    case 2:
                        if (sortedindexes[1] == 1)
                            thirdindex = 2;
                        else
                            thirdindex = 1;
                        break;
                }

                int opposite_secondsmallest = -1;
                int opposite_largest = -1;
                switch (thirdindex)
                {
                    case 0:
                        if (sortedindexes[0] == 0)
                        {
                            opposite_secondsmallest = 1;
                            opposite_largest = 2;
                        }
                        else
                        {
                            opposite_secondsmallest = 2;
                            opposite_largest = 1;
                        }
                        break;
                    case 1:
                        if (sortedindexes[0] == 0)
                        {
                            opposite_secondsmallest = 0;
                            opposite_largest = 2;
                        }
                        else
                        {
                            opposite_secondsmallest = 2;
                            opposite_largest = 0;
                        }
                        break;
                    case 2:
                        if (sortedindexes[0] == 1)
                        {
                            opposite_secondsmallest = 0;
                            opposite_largest = 1;
                        }
                        else
                        {
                            opposite_secondsmallest = 1;
                            opposite_largest = 0;
                        }
                        break;
                }// end thirdindex switch

                POINTS = new PointD[] { points[thirdindex], points[opposite_secondsmallest], points[opposite_largest] };


            }// end func SortTriangle

            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            private void MAKEVERTEXANGLES()
            {
                VERTEXANGLES = new double[3];

                double a = SIDELENGTHS[0];
                double b = SIDELENGTHS[1];
                double c = SIDELENGTHS[2];

                VERTEXANGLES[0] = Math.Acos(-(c * c - a * a - b * b) / (2 * a * b));
                VERTEXANGLES[1] = Math.Acos(-(b * b - a * a - c * c) / (2 * a * c));
                VERTEXANGLES[2] = Math.Acos(-(a * a - b * b - c * c) / (2 * b * c));
            }

            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            private void MAKEFIELDVECTORS()
            {
                FIELDVECTOR = new PointD((POINTS[2].X - POINTS[1].X), (POINTS[2].Y - POINTS[1].Y), SIDELENGTHS[2]);
                FIELDVECTORRADANGLE = Math.Atan2(FIELDVECTOR.Y, FIELDVECTOR.X);
            }

            public PointD GetVertex(int i)
            {
                // returns a vertex points XYV object
                return POINTS[i];
            }

            public double GetVertexAngle(int i)
            {
                // returns the vertex angles array for each vertex point; [0] corresponds to POINTS[0]
                return VERTEXANGLES[i];
            }

            public PointD[] Points
            {
                get
                {
                    return POINTS;
                }
                set
                {
                    POINTS = value;
                }
            }// end func Points (getter)

            public double GetSideLength(int i)
            {
                // [0] is opposite POINTS[0]
                return SIDELENGTHS[i];
            }

            public PointD FieldVector
            {
                get
                {
                    return FIELDVECTOR;
                }
            }

            public double FieldVectorRadAngle
            {
                get
                {
                    return FIELDVECTORRADANGLE;
                }
            }

            public double VertexPointSum
            {
                get
                {
                    return TOTALVERTEXPOINTVALUESUM;
                }
            }

            public double Area_Triangle(double[] x, double[] y)
            {
                double TriangleArea = 0.5;
                TriangleArea *= y[0] * (x[1] - x[2]) + y[1] * (x[2] - x[0]) + y[2] * (x[0] - x[1]);

                return Math.Abs(TriangleArea);

            }// end func area_Triangle



        }// end class Triangle




    }// end MyMath Class
}
