/*
 * Static helpers on the partial MyMath class, in four groups: descriptive statistics, element-wise
 * array transforms, histograms, and astronomical time and position corrections. Stdv makes two
 * passes over row or index ranges, one for the mean and one for the squared deviations, with each
 * worker adding its partial sum to a shared total under a lock. Mean_RobustClipped repeatedly
 * calls Stdv and Median to replace outliers until none remain. Median copies its input into a
 * double buffer and runs the in-place pointer quickselect nth_element on it. The radial velocity,
 * air mass and barycentric methods share the same sidereal time and solar position approximations,
 * and DateToJD turns date and time strings into Julian dates. The methods shown keep no state
 * between calls; the do_parallel flag only changes MaxDegreeOfParallelism.
 */
using System;
using System.Threading.Tasks;
using System.Collections.Concurrent;
using MathNet.Numerics;
using System.Runtime.CompilerServices;

namespace MyFITS
{
    public partial class MyMath
    {
        /// <summary>
        /// Gives the sample standard deviation over every element of the matrix in two passes: the
        /// row ranges are summed to get the mean (sum divided by the total element count), then the
        /// squared deviations are summed and divided by N - 1. For example, a 2x2 matrix {1,2,3,4}
        /// has mean 2.5 and squared deviations 2.25+0.25+0.25+2.25 = 5, so the result is sqrt(5/3)
        /// ≈ 1.291.
        /// </summary>
        public static double Stdv(double[,] data, bool do_parallel = false)
        {
            double SUM = 0.0f;
            double STD = 0.0f;
            // The lock guards both SUM and STD. Each range folds its private partial into the
            // shared total once, so the lock is taken once per range and not once per element.
            var locker = new object();
            // Splits the row indices [0, rows) into contiguous ranges; Item1 is the inclusive
            // start and Item2 the exclusive end. A matrix with zero rows makes Partitioner.Create
            // throw ArgumentOutOfRangeException.
            var rangePartitioner = Partitioner.Create(0, data.GetLength(0));
            var options = new ParallelOptions();
            // With do_parallel false, the same loop runs on one worker and the ranges are handled
            // one after another. With it true, the order in which partials reach the total varies,
            // so results can differ in the last bits from run to run.
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.ForEach(rangePartitioner, options, (range, loopState) =>
            {
                double private_sum = 0.0f;
                for (int i = range.Item1; i < range.Item2; i++)
                {
                    for (int j = 0; j < data.GetLength(1); j++)
                    {
                        private_sum += data[i, j];
                    }
                }
                lock (locker)
                {
                    SUM += private_sum;
                }
            }); // end of Parallel.ForEach for calculating the mean
            // data.Length is rows times columns, so this is the mean of every element, not a
            // per-row value.
            double MEAN = SUM / data.Length;
            // Parallel.ForEach returns only after every range is done, so MEAN is final before any
            // deviation is taken.
            Parallel.ForEach(rangePartitioner, options, (range, loopState) =>
            {
                double private_variance = 0.0f;
                double int_diffrence;
                for (int i = range.Item1; i < range.Item2; i++)
                {
                    for (int j = 0; j < data.GetLength(1); j++)
                    {
                        int_diffrence = data[i, j] - MEAN;
                        private_variance += int_diffrence * int_diffrence;
                    }
                }
                lock (locker)
                {
                    STD += private_variance;
                }
            }); // end of Parallel.ForEach
            // The N - 1 denominator makes this the sample standard deviation. A 1x1 matrix gives
            // 0/0, which is NaN.
            STD = Math.Sqrt(STD / (data.Length - 1));
            return STD;
        }
        /// <summary>
        /// Single-pass variant that skips the mean pass and measures deviations from the caller's
        /// mean. It still divides by N - 1, so {1,2,3,4} with known_mean 2.5 gives the same 1.291
        /// as the two-pass version.
        /// </summary>
        public static double Stdv(double[,] data, double known_mean, bool do_parallel = false)
        {
            double STD = 0.0f;
            var locker = new object();
            var rangePartitioner = Partitioner.Create(0, data.GetLength(0));
            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.ForEach(rangePartitioner, options, (range, loopState) =>
            {
                double private_variance = 0.0f;
                double int_diffrence;
                for (int i = range.Item1; i < range.Item2; i++)
                {
                    for (int j = 0; j < data.GetLength(1); j++)
                    {
                        int_diffrence = data[i, j] - known_mean;
                        private_variance += int_diffrence * int_diffrence;
                    }
                }
                lock (locker)
                {
                    STD += private_variance;
                }
            }); // end of Parallel.ForEach
            STD = Math.Sqrt(STD / (data.Length - 1));
            return STD;
        }
        /// <summary>
        /// One-dimensional form of the two-pass sample standard deviation, partitioned over element
        /// indices. An empty array makes Partitioner.Create throw, and a single element gives NaN.
        /// </summary>
        public static double Stdv(double[] data, bool do_parallel = false)
        {
            double SUM = 0.0f;
            double STD = 0.0f;
            var locker = new object();
            var rangePartitioner = Partitioner.Create(0, data.Length);
            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
                else
                options.MaxDegreeOfParallelism = 1;
            Parallel.ForEach(rangePartitioner, options, (range, loopState) =>
            {
                double private_sum = 0.0f;
                for (int i = range.Item1; i < range.Item2; i++)
                    private_sum += data[i];
                lock (locker)
                {
                    SUM += private_sum;
                }
            }); // end of Parallel.ForEach for calculating the mean
            // Mean over all elements; it must be complete before the second pass starts.
            double MEAN = SUM / data.Length;
            Parallel.ForEach(rangePartitioner, options, (range, loopState) =>
            {
                double private_variance = 0.0f;
                double int_diffrence;
                for (int i = range.Item1; i < range.Item2; i++)
                {
                    int_diffrence = data[i] - MEAN;
                    private_variance += int_diffrence * int_diffrence;
                }
                lock (locker)
                {
                    STD += private_variance;
                }
            }); // end of Parallel.ForEach
            // Divides by N - 1 as in the matrix overloads.
            STD = Math.Sqrt(STD / (data.Length - 1));
            return STD;
        }
        /// <summary>
        /// One-dimensional single-pass version that measures deviations from the supplied mean and
        /// still divides by N - 1.
        /// </summary>
        public static double Stdv(double[] data, double known_mean, bool do_parallel = false)
        {
            double STD = 0.0f;
            var locker = new object();
            var rangePartitioner = Partitioner.Create(0, data.Length);
            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.ForEach(rangePartitioner, options, (range, loopState) =>
            {
                double private_variance = 0.0f;
                double int_diffrence;
                for (int i = range.Item1; i < range.Item2; i++)
                {
                    int_diffrence = data[i] - known_mean;
                    private_variance += int_diffrence * int_diffrence;
                }
                lock (locker)
                {
                    STD += private_variance;
                }
            }); // end of Parallel.ForEach
            STD = Math.Sqrt(STD / (data.Length - 1));
            return STD;
        }
        /// <summary>
        /// Iterative sigma clipping. It takes the mean and the sample standard deviation (computed
        /// in parallel), replaces each entry that lies too far from the mean with the current
        /// median, and repeats until no entry exceeds the limit. It returns the mean of the last
        /// round.
        /// </summary>
        public static double Mean_RobustClipped(double[] data, double sigma)
        {
            double[] copy = data;
            double mean = Mean(copy, true);
            double std = Stdv(copy, true);
            // Find is given the absolute deviations from the mean, the limit sigma * std and the
            // '>' operator, so entries exactly at the limit are kept.
            int[] search_result = Find(Abs(VectorSubScalar(copy, mean, true), true), sigma * std, ">");
            // Every round recomputes the median, mean and deviation from the current copy, so
            // values replaced in earlier rounds feed into later thresholds.
            while (search_result.Length != 0)
            {
                // Outliers take the median of the copy as it stands before this replacement.
                copy = Replace(copy, search_result, Median(copy));
                mean = Mean(copy, true);
                std = Stdv(copy, true);
                search_result = Find(Abs(VectorSubScalar(copy, mean, true), true), sigma * std, ">");
            }
            return mean;
        }
        /// <summary>
        /// Matrix form of the clipping loop. Find reports the flagged entries as row and column
        /// index arrays through its out parameters, and Replace writes the median at those pairs.
        /// </summary>
        public static double Mean_RobustClipped(double[,] data, double sigma)
        {
            double[,] copy = data;
            double mean = Mean(copy, true);
            double std = Stdv(copy, true);
            int[] search_result_y;
            int[] search_result_x;
            Find(Abs(MatrixSubScalar(copy, mean, true), true), sigma * std, ">", true, out search_result_y, out search_result_x);
            // The length of the row-index array is used as the count of entries still above the
            // limit.
            while (search_result_y.Length != 0)
            {
                copy = Replace(copy, search_result_y, search_result_x, Median(copy), true);
                mean = Mean(copy, true);
                std = Stdv(copy, true);
                Find(Abs(MatrixSubScalar(copy, mean, true), true), sigma * std, ">", true, out search_result_y, out search_result_x);
            }
            return mean;
        }
        /// <summary>
        /// Converts any of eight numeric element types (double, float, ulong, long, uint, int,
        /// ushort, short), in one- or two-dimensional arrays, into a double buffer and returns the
        /// middle value found by quickselect. Any other element type throws.
        /// </summary>
        public static double Median(Array vectorOrArray)
        {
            // A fresh buffer, because nth_element reorders what it is given; the caller's array
            // keeps its order.
            double[] temp = new double[vectorOrArray.Length];
            // Each branch is picked by the element type code and casts the array to that concrete
            // type.
            if (System.Type.GetTypeCode(vectorOrArray.GetType().GetElementType()) == TypeCode.Double)
            {
                // Flattens row by row: element [i, k] goes to columns * i + k, so in a 2x3 array
                // [1, 2] lands at index 5.
                if (vectorOrArray.Rank == 2)
                {
                    for (int i = 0; i < vectorOrArray.GetLength(0); i++)
                    {
                        for (int k = 0; k < vectorOrArray.GetLength(1); k++)
                            temp[vectorOrArray.GetLength(1) * i + k] = ((double[,])vectorOrArray)[i, k];
                    }
                }
                else
                {
                    // Every rank other than 2 comes here and is cast to a one-dimensional array,
                    // so a rank-3 array fails the cast with InvalidCastException.
                    for (int i = 0; i < vectorOrArray.Length; i++)
                        temp[i] = ((double[])vectorOrArray)[i];
                }
            }
            else if (System.Type.GetTypeCode(vectorOrArray.GetType().GetElementType()) == TypeCode.Single)
            {
                if (vectorOrArray.Rank == 2)
                {
                    for (int i = 0; i < vectorOrArray.GetLength(0); i++)
                    {
                        for (int k = 0; k < vectorOrArray.GetLength(1); k++)
                            temp[vectorOrArray.GetLength(1) * i + k] = ((float[,])vectorOrArray)[i, k];
                    }
                }
                else
                {
                    for (int i = 0; i < vectorOrArray.Length; i++)
                        temp[i] = ((float[])vectorOrArray)[i];
                }
            }
            else if (System.Type.GetTypeCode(vectorOrArray.GetType().GetElementType()) == TypeCode.UInt64)
            {
                // 64-bit integers larger in magnitude than 2^53 are not all representable as
                // double and are rounded on conversion.
                if (vectorOrArray.Rank == 2)
                {
                    for (int i = 0; i < vectorOrArray.GetLength(0); i++)
                    {
                        for (int k = 0; k < vectorOrArray.GetLength(1); k++)
                            temp[vectorOrArray.GetLength(1) * i + k] = ((UInt64[,])vectorOrArray)[i, k];
                    }
                }
                else
                {
                    for (int i = 0; i < vectorOrArray.Length; i++)
                        temp[i] = ((UInt64[])vectorOrArray)[i];
                }
            }
            else if (System.Type.GetTypeCode(vectorOrArray.GetType().GetElementType()) == TypeCode.Int64)
            {
                if (vectorOrArray.Rank == 2)
                {
                    for (int i = 0; i < vectorOrArray.GetLength(0); i++)
                    {
                        for (int k = 0; k < vectorOrArray.GetLength(1); k++)
                            temp[vectorOrArray.GetLength(1) * i + k] = ((Int64[,])vectorOrArray)[i, k];
                    }
                }
                else
                {
                    for (int i = 0; i < vectorOrArray.Length; i++)
                        temp[i] = ((Int64[])vectorOrArray)[i];
                }
            }
            else if (System.Type.GetTypeCode(vectorOrArray.GetType().GetElementType()) == TypeCode.UInt32)
            {
                if (vectorOrArray.Rank == 2)
                {
                    for (int i = 0; i < vectorOrArray.GetLength(0); i++)
                    {
                        for (int k = 0; k < vectorOrArray.GetLength(1); k++)
                            temp[vectorOrArray.GetLength(1) * i + k] = ((UInt32[,])vectorOrArray)[i, k];
                    }
                }
                else
                {
                    for (int i = 0; i < vectorOrArray.Length; i++)
                        temp[i] = ((UInt32[])vectorOrArray)[i];
                }
            }
            else if (System.Type.GetTypeCode(vectorOrArray.GetType().GetElementType()) == TypeCode.Int32)
            {
                if (vectorOrArray.Rank == 2)
                {
                    for (int i = 0; i < vectorOrArray.GetLength(0); i++)
                    {
                        for (int k = 0; k < vectorOrArray.GetLength(1); k++)
                            temp[vectorOrArray.GetLength(1) * i + k] = ((Int32[,])vectorOrArray)[i, k];
                    }
                }
                else
                {
                    for (int i = 0; i < vectorOrArray.Length; i++)
                        temp[i] = ((Int32[])vectorOrArray)[i];
                }
            }
            else if (System.Type.GetTypeCode(vectorOrArray.GetType().GetElementType()) == TypeCode.UInt16)
            {
                if (vectorOrArray.Rank == 2)
                {
                    for (int i = 0; i < vectorOrArray.GetLength(0); i++)
                    {
                        for (int k = 0; k < vectorOrArray.GetLength(1); k++)
                            temp[vectorOrArray.GetLength(1) * i + k] = ((UInt16[,])vectorOrArray)[i, k];
                    }
                }
                else
                {
                    for (int i = 0; i < vectorOrArray.Length; i++)
                        temp[i] = ((UInt16[])vectorOrArray)[i];
                }
            }
            else if (System.Type.GetTypeCode(vectorOrArray.GetType().GetElementType()) == TypeCode.Int16)
            {
                if (vectorOrArray.Rank == 2)
                {
                    for (int i = 0; i < vectorOrArray.GetLength(0); i++)
                    {
                        for (int k = 0; k < vectorOrArray.GetLength(1); k++)
                            temp[vectorOrArray.GetLength(1) * i + k] = ((Int16[,])vectorOrArray)[i, k];
                    }
                }
                else
                {
                    for (int i = 0; i < vectorOrArray.Length; i++)
                        temp[i] = ((Int16[])vectorOrArray)[i];
                }
            }
            else
            {
                // Reached for element types such as byte, decimal or bool.
                throw new Exception("Typecode '" + System.Type.GetTypeCode(vectorOrArray.GetType().GetElementType()) + "' not supported for Median.");
            }

            // When IsEven accepts the length, the two middle ranks are averaged: for length 4, _1
            // = 2 and _2 = 1. For {4,1,3,2} those ranks hold 3 and 2, giving 2.5. For an odd
            // length such as 5, rank 2 is taken.
            if (IsEven(temp.Length))
            {
                int _1 = temp.Length / 2;
                int _2 = (temp.Length - 1) / 2;
                // C# evaluates the left operand fully first, so the first element is read before
                // the second call reorders temp. The second call only permutes the buffer, so it
                // still finds its rank correctly. An empty input reaches here with both ranks 0
                // and throws IndexOutOfRangeException.
                return (temp[nth_element(temp,_1)] + temp[nth_element(temp, _2)]) / 2.0f;
            }
            else
                return temp[nth_element(temp, temp.Length / 2)];
        }
        /// <summary>
        /// In-place quickselect. Afterwards data[nth_element] holds the value a full sort would put
        /// there, with no larger value before it and no smaller value after it. pivotIndex is
        /// always set to the requested rank, so that rank is what is returned. The rank must lie in
        /// [0, Length).
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        static unsafe int nth_element(double[] data, int nth_element)
        {
            int _1, _2, _3 = 0;
            int left = 0;
            int right = data.Length - 1;
            int pivotIndex;
            // Pinning keeps the array from moving while raw pointers into it are passed to
            // SwapElements. Ordinary indexing of data in the same block sees the same memory.
            fixed (double* pdata = data)
            {

                while (true)
                {
                    // Also reached when narrowing has crossed the bounds; the requested rank is
                    // then already in place.
                    if (right <= left)  // If the sub data has only one element
                    {
                        pivotIndex = nth_element;
                        break;  // The only entry in the sub data is the nth_elements'th Smallest one
                    }
                    // With two elements, one compare-and-swap puts both in their sorted positions.
                    if (right == left + 1)     // If the sub data has two elements
                    {
                        // If the first element is greater than the second
                        if (data[left] > data[right])
                            SwapElements(pdata + left, pdata + right);
                        pivotIndex = nth_element;
                        break;  // The nth_elements'th Smallest element is the one we want
                    }


                    // Now that the sub data has at least three elements, they should be sorted with the median chosen for the pivot
                    _1 = (left + right) / 2;
                    // The three compare-and-swaps leave the largest of left, middle and right at
                    // right, the median at left as the pivot, and the smallest at the middle.
                    // Example: left 9, middle 1, right 4 ends as left 4 (pivot), middle 1, right
                    // 9.
                    if (data[_1] > data[right])
                        SwapElements(pdata + _1, pdata + right);
                    if (data[left] > data[right])
                        SwapElements(pdata + left, pdata + right);
                    if (data[_1] > data[left])
                        SwapElements(pdata + _1, pdata + left);

                    // Now that the median is chosen, we can move half of the data out

                    // Swap median data into place
                    SwapElements(pdata + _1, pdata + (left + 1));

                    // After the smallest of the three moves to left + 1, it stops the
                    // right-to-left scan and data[right] stops the left-to-right scan, so neither
                    // scan leaves the segment. Scanning therefore starts just inside these
                    // sentinels.
                    _2 = left + 1;
                    _3 = right;

                    // Start partitioning
                    while (true) // A break is used once the partition has finished
                    {
                        // Both scans stop on values equal to the pivot, because the tests are
                        // strict. Runs of duplicates are swapped across and still split near the
                        // middle.
                        do
                            ++_2;
                        while (data[left] > data[_2]);   // Search data from the left for one that is bigger than the median
                        do
                            --_3;
                        while (data[_3] > data[left]);   // Search data from the right for one that is smaller than the median
                        // Once the indices cross, everything left of _3 is at most the pivot and
                        // everything from _2 on is at least it.
                        if (_3 < _2)     // If the search indexes cross, the partition is complete
                            break;

                        // Swap the larger and smaller data that were just found
                        SwapElements(pdata + _2, pdata + _3);
                    }

                    // Put the smaller data into the left portion of the partition, and the median data the middle spot
                    SwapElements(pdata + left, pdata + _3);

                    // The pivot is now in it's final position
                    if (_3 >= nth_element)    // If the pivot is at or past the nth_elements'th Smallest element, narrow the search to the data left of it
                        right = _3 - 1;
                    // When _3 equals the rank, both tests apply: right becomes rank - 1 and left
                    // becomes _2, which is past _3. The next pass then sees right <= left and
                    // stops.
                    if (_3 <= nth_element)    // If the pivot is at or before the nth_elements'th Smallest element, narrow the search to the data right of it
                        left = _2;
                }

                // Always the requested rank; the caller reads data at that index.
                return pivotIndex;
            } // end fixed
        } // end nth_element algo
        /// <summary>
        /// Exchanges two doubles through pointers. The caller must keep the memory pinned, as
        /// nth_element does with fixed.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        static unsafe private void SwapElements(double* p, double* q)
        {
            double temp = *p;
            *p = *q;
            *q = temp;
            return;
        } // end of SwapElements
        /// <summary>
        /// Sorts the caller's array in place, then counts values into bins of width step starting
        /// at the minimum. The bin count is the truncated (max - min) / step plus one. Example: {0,
        /// 0.5, 2.3} with step 1 gives 3 bins, edges 0,1,2,3, centers 0.5,1.5,2.5 and counts 2,0,1.
        /// An empty array throws when the last element is read.
        /// </summary>
        public static double[] Histogram_IntegerStep(double[] values, double step, out double[] bincenters)
        {
            Array.Sort(values);
            // The int cast truncates toward zero, and the extra bin keeps the maximum inside the
            // last edge. When all values are equal, the range is 0 and there is one bin.
            int Ndivisions = (int)((values[values.Length - 1] - values[0]) / step) + 1;
            // One more edge than bins; edge i is min + i * step.
            double[] bindivisions = new double[Ndivisions + 1];
            for (int i = 0; i < bindivisions.Length; i++)
            {
                bindivisions[i] = values[0] + step * i;
            }
            double[] bins = new double[Ndivisions];
            // Each center is the midpoint of its two edges.
            bincenters = new double[Ndivisions];
            for (int i = 0; i < bincenters.Length; i++)
            {
                bincenters[i] = (bindivisions[i] + bindivisions[i + 1]) / 2d;
            }
            int indx = 0;
            for (int i = 0; i < values.Length; i++)
            {
                // Values are sorted, so the bin only moves forward, past any empty bins; the
                // maximum stays in the last bin.
                while (indx < Ndivisions - 1 && values[i] >= bindivisions[indx + 1]) indx++;
                // Counts are stored as doubles so they can be returned alongside the double
                // centers.
                bins[indx] += 1;
            }
            return bins;
        }
        /// <summary>
        /// Sorts the caller's array in place and splits [min, max] into NDivs equal bins. Example:
        /// {0, 1, 4} with NDivs 2 gives step 2, edges 0,2,4, centers 1,3 and counts 2,1. If all
        /// values are equal, every edge equals the minimum and the loop moves each value to the
        /// last bin. NDivs 0 makes the first count throw IndexOutOfRangeException.
        /// </summary>
        public static double[] Histogram_IntegerDivisions(double[] values, int NDivs, out double[] bincenters)
        {
            Array.Sort(values);
            int Ndivisions = NDivs;
            double[] bindivisions = new double[Ndivisions + 1];
            // Here the maximum equals the last edge exactly; it is counted in the last of the
            // NDivs bins.
            double step = (values[values.Length - 1] - values[0]) / NDivs;
            // Edges are built from min + step * i, so the last edge equals the maximum up to
            // rounding.
            for (int i = 0; i < bindivisions.Length; i++)
            {
                bindivisions[i] = values[0] + step * i;
            }
            double[] bins = new double[Ndivisions];
            bincenters = new double[Ndivisions];
            for (int i = 0; i < bincenters.Length; i++)
            {
                bincenters[i] = (bindivisions[i] + bindivisions[i + 1]) / 2d;
            }
            int indx = 0;
            // As in the step-based version, the bin index only moves forward over the sorted
            // values and stops at the last bin.
            for (int i = 0; i < values.Length; i++)
            {
                while (indx < Ndivisions - 1 && values[i] >= bindivisions[indx + 1]) indx++;
                bins[indx] += 1;
            }
            return bins;
        }
        /// <summary>
        /// Absolute value of each element into a new array; the input is left unchanged. Each
        /// iteration writes only its own index, so no lock is needed.
        /// </summary>
        public static double[] Abs(double[] data, bool do_parallel = false)
        {
            double[] result = new double[data.Length];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.Length, options, i =>
            {
                result[i] = Math.Abs(data[i]);
            });

            return result;
        }
        /// <summary>
        /// Matrix form; the parallel loop is over rows, and each worker fills a whole row of the
        /// new array.
        /// </summary>
        public static double[,] Abs(double[,] data, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    result[i, k] = Math.Abs(data[i, k]);
            });

            return result;
        }
        /// <summary>
        /// Math.Round(double, int) rounds midpoints to even by default: 2.5 with 0 digits gives 2,
        /// and 3.5 gives 4. digits outside 0..15 throws ArgumentOutOfRangeException.
        /// </summary>
        public static double[,] Round(double[,] data, int digits, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    result[i, k] = Math.Round(data[i, k], digits);
            });

            return result;
        }
        /// <summary>
        /// Rounds toward negative infinity: -1.5 becomes -2 and 1.5 becomes 1.
        /// </summary>
        public static double[,] Floor(double[,] data, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    result[i, k] = Math.Floor(data[i, k]);
            });

            return result;
        }
        /// <summary>
        /// Raises values below clip_floor to clip_floor and copies the rest, with no rounding. {-3,
        /// 2} with clip_floor 0 gives {0, 2}. NaN fails the comparison and is copied through.
        /// </summary>
        public static double[,] Floor(double[,] data, double clip_floor, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                {
                    if (data[i, k] < clip_floor)
                        result[i, k] = clip_floor;
                    else
                        result[i, k] = data[i, k];
                }
            });

            return result;
        }
        /// <summary>
        /// Rounds toward positive infinity: -1.5 becomes -1 and 1.2 becomes 2.
        /// </summary>
        public static double[,] Ceil(double[,] data, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    result[i, k] = Math.Ceiling(data[i, k]);
            });

            return result;
        }
        /// <summary>
        /// Math.Pow per element. A negative base with a fractional exponent gives NaN, and 0 with a
        /// negative exponent gives infinity.
        /// </summary>
        public static double[,] Power(double[,] data, double exponent, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    result[i, k] = Math.Pow(data[i, k], exponent);
            });

            return result;
        }
        /// <summary>
        /// Math.Sqrt per element; negative inputs become NaN.
        /// </summary>
        public static double[,] Sqrt(double[,] data, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    result[i, k] = Math.Sqrt(data[i, k]);
            });

            return result;
        }
        /// <summary>
        /// Base-10 logarithm. Zero and negative inputs are written as 0, so they cannot be told
        /// apart from an input of 1. NaN fails the test and stays NaN.
        /// </summary>
        public static double[,] Log(double[,] data, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    if (data[i, k] <= 0.0f)
                        result[i, k] = 0.0d;
                    else
                        result[i, k] = Math.Log10(data[i, k]);
            });

            return result;
        }
        /// <summary>
        /// Logarithm in the given base through Math.Log(value, base): 8 in base 2 gives 3.
        /// Non-positive inputs again map to 0.
        /// </summary>
        public static double[,] Log(double[,] data, double logbase, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    if (data[i, k] <= 0.0f)
                        result[i, k] = 0.0d;
                    else
                        result[i, k] = Math.Log(data[i, k], logbase);
            });

            return result;
        }
        /// <summary>
        /// Natural logarithm with the same rule that non-positive inputs become 0.
        /// </summary>
        public static double[,] Ln(double[,] data, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    if (data[i, k] <= 0.0f)
                        result[i, k] = 0.0d;
                    else
                        result[i, k] = Math.Log(data[i, k]);
            });

            return result;
        }
        /// <summary>
        /// Raises e to each element.
        /// </summary>
        public static double[,] Exp(double[,] data, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    result[i, k] = Math.Exp(data[i, k]);
            });

            return result;
        }

        /// <summary>
        /// Raises logbase to each element, which inverts Log(data, logbase) for positive inputs
        /// apart from rounding. Entries that Log set to 0 come back as 1.
        /// </summary>
        public static double[,] Exp(double[,] data, double logbase, bool do_parallel = false)
        {
            double[,] result = new double[data.GetLength(0), data.GetLength(1)];

            var options = new ParallelOptions();
            if (do_parallel == true)
                options.MaxDegreeOfParallelism = Environment.ProcessorCount;
            else
                options.MaxDegreeOfParallelism = 1;
            Parallel.For(0, data.GetLength(0), options, i =>
            {
                for (int k = 0; k < data.GetLength(1); k++)
                    result[i, k] = Math.Pow(logbase, data[i, k]);
            });

            return result;
        }
        /// <summary>
        /// Returns a velocity correction in m/s: the projected rotation speed of the observing site
        /// plus the projection of the Earth's orbital velocity on the target direction. Every angle
        /// is passed in degrees, and julianDate is a Julian date.
        /// </summary>
        public static double RadialVelocityCorrection(double julianDate,
                                                      double longitude,
                                                      double latitude,
                                                      double rightAscension,
                                                      double declination)
        {
            //Get the radial velocity modifier based on a heliocentric correciton
            const double B1 = 465.1d; // Equatorial rotation velocity of Earth, in m/s
            // Multiplying by this length and dividing by the seconds in a day turns AU/day into
            // m/s.
            const double AU = 1.4959787e11; // 1 AU, in meters.
            // Convert from deg->rad
            latitude = latitude * Math.PI / 180;
            // Latitude and declination are now in radians. rightAscension stays in degrees for
            // now, because the hour angle below divides it by 15 to get hours.
            declination = declination * Math.PI / 180;
            // Calculate local apparent time
            double localTime = longitude / 15;
            // Sidereal time in hours. Math.IEEERemainder returns a value in [-12, 12], not [0,
            // 24); that is enough here because the hour angle is only used through sin.
            double localSiderealTime = Math.IEEERemainder(+18.697374558 + 24.06570982441908 * (julianDate - 2451545.0), 24);
            // The longitude in hours is subtracted, so a positive longitude puts local sidereal
            // time behind the Greenwich value.
            double t = localSiderealTime - localTime;
            // Calculate hour angle
            var h = t - rightAscension / 15;
            // Convert to radians
            h = h * Math.PI / 12;
            // Calculate number of days since J2000
            double d = julianDate - 2451545;
            // Find mean solar anomaly
            double g = Math.IEEERemainder((357.528 + 0.9856003 * d) * Math.PI / 180, 2 * Math.PI);
            // Find mean solar longitude, in radians
            localTime = Math.IEEERemainder((280.46 + 0.9856474 * d) * Math.PI / 180, 2 * Math.PI);
            // Find the ecliptic longitude of the Sun with a second-order approximation
            double q = localTime + 0.033423055175691406 * Math.Sin(g) + 0.00034906585039886593 * Math.Sin(2 * g);
            // Calculate the ecliptic obliquity of Earth
            double oblE = 0.40908772337495086 - 0.0000000069813170079773 * d;
            double R = 1.00014 - 0.01671 * Math.Cos(g) - 0.00014 * Math.Cos(2 * g);
            double X = -R * Math.Cos(q);
            double Y = -R * Math.Cos(oblE) * Math.Sin(q);
            double Z = -R * Math.Sin(oblE) * Math.Sin(q);
            // Earth orbital velocity components in AU per day, driven by the ecliptic longitude q.
            // The amplitude 0.0172 AU/day is about 0.0172 * 1.4959787e11 / 86400 ≈ 29,800 m/s.
            double VBx1 = 0.0172 * Math.Sin(q);
            double VBy1 = -0.0158 * Math.Cos(q);
            double VBz1 = -0.0068 * Math.Cos(q);
            // Rotation term: cos(latitude) * cos(declination) * sin(hour angle) * B1. A site on
            // the equator looking at declination 0 at a 6-hour hour angle gets the full 465.1 m/s.
            double HCRV = Math.Cos(latitude) * Math.Cos(declination) * Math.Sin(h) * B1;
            // Converted only now, after the hour angle has used the degree value.
            rightAscension = rightAscension * Math.PI / 180;
            // Negative projection of the orbital velocity onto the unit vector toward the target,
            // still in AU/day.
            double DCRV = (-VBx1 * Math.Cos(rightAscension) * Math.Cos(declination)) - (VBy1 * Math.Sin(rightAscension) * Math.Cos(declination)) - (VBz1 * Math.Sin(declination));
            // Convert from AU/day to meters/sec
            DCRV = DCRV * AU / 86400;
            // Both terms are now in m/s.
            double RV = HCRV + DCRV;
            return RV;
        }

        /// <summary>
        /// Air mass from the zenith angle. The hour angle is computed the same way as in
        /// RadialVelocityCorrection, the altitude comes from the spherical-astronomy sine formula,
        /// and a rational function of cos(zenith) gives the result. At the zenith, cos H = 1,
        /// giving 1.1604647 / 1.160464278 ≈ 1.0000004.
        /// </summary>
        public static double AirMass(double julianDate,
                                     double longitude,
                                     double latitude,
                                     double rightAscension,
                                     double declination)
        {
            var lhour = longitude / 15;
            var tsidereal = Math.IEEERemainder(+18.697374558 + 24.06570982441908 * (julianDate - 2451545.0), 24);
            var t = tsidereal - lhour;
            var ha = t - rightAscension / 15;
            //convert to radians
            ha = ha * Math.PI / 12;
            var lat = latitude * Math.PI / 180;
            var dec = declination * Math.PI / 180;
            // Sine of the altitude; Asin of it gives the altitude and π/2 minus that gives the
            // zenith angle H.
            var esinalt = (Math.Sin(lat) * Math.Sin(dec)) + (Math.Cos(lat) * Math.Cos(dec) * Math.Cos(ha));
            var H = Math.PI / 2 - Math.Asin(esinalt);
            // H is capped, so targets near or below the horizon are evaluated at this fixed angle
            // instead of growing further.
            if (H > 1.5393804002589986)
                H = 1.5393804002589986;
            // Both polynomials use the same cos(H), so the ratio depends only on the capped zenith
            // angle.
            var AM = ((1.002432 * Math.Pow(Math.Cos(H), 2)) + (0.148386 * Math.Cos(H)) + 0.0096467) / (Math.Pow(Math.Cos(H), 3) + (0.149864 * Math.Pow(Math.Cos(H), 2)) + (0.0102963 * Math.Cos(H)) + 0.000303978);
            return AM;
        }
        /// <summary>
        /// Light-travel-time correction in days. The same low-order solar longitude, obliquity and
        /// distance model gives the Earth's position as the negated Sun direction scaled by R (in
        /// AU), which is then projected on the unit vector to the target and divided by the speed
        /// of light in AU/day.
        /// </summary>
        public static double BarycentricJulianDayCorrection(double julianDate, double RightAscension_deg, double Declination_deg, bool returnCorrectionOnly)
        {
            double speedOfLightInAUDay = 173.14463348;
            double daysSinceJ2000 = julianDate - 2451545.0;
            // Mean anomaly and mean longitude are reduced with IEEERemainder into [-π, π], which
            // is fine because they only feed sin and cos.
            double M = Math.IEEERemainder((357.528 + 0.9856003 * daysSinceJ2000) * Math.PI / 180, 2 * Math.PI);
            double L = Math.IEEERemainder((280.46 + 0.9856474 * daysSinceJ2000) * Math.PI / 180, 2 * Math.PI);
            double lambda = L + 0.033423055175691406 * Math.Sin(M) + 0.00034906585039886593 * Math.Sin(2 * M);
            double e = 0.40908772337495086 - 0.0000000069813170079773 * daysSinceJ2000;
            double R = 1.00014 - 0.01671 * Math.Cos(M) - 0.00014 * Math.Cos(2 * M);
            double X = -R * Math.Cos(lambda);
            double Y = -R * Math.Cos(e) * Math.Sin(lambda);
            double Z = -R * Math.Sin(e) * Math.Sin(lambda);
            // Math.Cos and Math.Sin expect radians.
            double RightAscension = RightAscension_deg * Math.PI / 180, Declination = Declination_deg * Math.PI / 180;
            // With R near 1 AU, the correction is at most about 1 / 173.14 ≈ 0.00578 days, roughly
            // 499 seconds, either earlier or later.
            double barycentricCorrection = (1.0 / speedOfLightInAUDay) * (X * Math.Cos(RightAscension) * Math.Cos(Declination)
                                                                        + Y * Math.Sin(RightAscension) * Math.Cos(Declination)
                                                                        + Z * Math.Sin(Declination));
            // Either the correction alone, for adding later, or the corrected date.
            if (returnCorrectionOnly)
                return barycentricCorrection;
            else
                return julianDate + barycentricCorrection;
        }
        /// <summary>
        /// Applies one target position to every date; the output has the same length as julianDate.
        /// </summary>
        public static double[] BarycentricJulianDayCorrection(double[] julianDate, double RightAscension_deg, double Declination_deg, bool returnCorrectionOnly)
        {
            double[] barycentricCorrection = new double[julianDate.Length];
            for (int i = 0; i < julianDate.Length; i++)
                barycentricCorrection[i] = BarycentricJulianDayCorrection(julianDate[i], RightAscension_deg, Declination_deg, returnCorrectionOnly);
            return barycentricCorrection;
        }
        /// <summary>
        /// Per-date target positions. RightAscension_deg and Declination_deg must be at least as
        /// long as julianDate, or indexing throws IndexOutOfRangeException.
        /// </summary>
        public static double[] BarycentricJulianDayCorrection(double[] julianDate, double[] RightAscension_deg, double[] Declination_deg, bool returnCorrectionOnly)
        {
            double[] barycentricCorrection = new double[julianDate.Length];
            for (int i = 0; i < julianDate.Length; i++)
                barycentricCorrection[i] = BarycentricJulianDayCorrection(julianDate[i], RightAscension_deg[i], Declination_deg[i], returnCorrectionOnly);
            return barycentricCorrection;
        }
        /// <summary>
        /// Converts paired date and time strings; utime must be at least as long as date. The
        /// year-fraction output of each call is discarded.
        /// </summary>
        public static double[] DateToJD(string[] date, string[] utime)
        {
            double[] returnvalue = new double[date.Length];
            double temp1 = 0.0d;
            for (int i = 0; i < date.Length; i++)
                returnvalue[i] = DateToJD(date[i], utime[i], out temp1);
            return returnvalue;
        }
        /// <summary>
        /// Same conversion, but it also collects each element's decimal year into yearpointyear,
        /// which has the same length as date.
        /// </summary>
        public static double[] DateToJD(string[] date, string[] utime, out double[] yearpointyear)
        {
            double[] returnvalue = new double[date.Length];
            yearpointyear = new double[date.Length];
            double temp1 = 0.0d;
            for (int i = 0; i < date.Length; i++)
            {
                returnvalue[i] = DateToJD(date[i], utime[i], out temp1);
                yearpointyear[i] = temp1;
            }
            return returnvalue;
        }
        /// <summary>
        /// Counts whole days from the start of 1583, adds the days of the current year and the
        /// fraction of the day, and offsets the total by the Julian date of that start. At the same
        /// time it builds the year plus the elapsed fraction of the year as yearpointyear.
        /// </summary>
        public static double DateToJD(string date, string utime, out double yearpointyear)
        {
            // Index 0 is 0 and index i (1..11) is the length of month i. The month loop therefore
            // adds only the months before the given one.
            double[] leap = new double[12] { 0, 31, 29, 31, 30, 31, 30, 31, 31, 30, 31, 30 };
            double[] noleap = new double[12] { 0, 31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30 };
            // 1583-01-01 00:00:00 adds zero days and returns this value unchanged.
            double result = 2299238.5d; // Julian date at the start of 1583
            // "1583-03-01" splits into year, month and day. These three fields are parsed with the
            // current culture, which matters only if they are not plain integers.
            string[] thisTime = date.Split(new string[] { "-", ":" }, StringSplitOptions.RemoveEmptyEntries);
            double year = Convert.ToDouble(thisTime[0]);
            double month = Convert.ToDouble(thisTime[1]);
            double day = Convert.ToDouble(thisTime[2]);
            double leapyears = 0;
            double noleapyears = 0;
            double yearamount = 365; // default is no leap year
            double[] daysinmonth = noleap;
            // YearIsLeap picks both the month table and the year length used for the decimal year.
            if (YearIsLeap(year))
            {
                daysinmonth = leap;
                yearamount = 366;
            }
            // do it this way (to not use DateTIme) ( faster for bulk )
            // counting of full years starts at 1583
            for (int i = 1583; i < year; i++)
            {
                // Counts every full year from 1583 up to the year before. A year of 1583 or
                // earlier adds none, and the loop length grows with the year.
                if (YearIsLeap(i))
                    leapyears = leapyears + 1;
                else
                    noleapyears = noleapyears + 1;
            }
            // Whole days from the start of 1583 to the start of the given day, before the month
            // lengths are added.
            double days = (366 * leapyears) + (365 * noleapyears) + day - 1;
            yearpointyear = year + (day - 1) / yearamount;
            // For month 3 this adds 0 + 31 + 28 = 59 in a year YearIsLeap rejects. A month above
            // 12 would read past the table.
            for (int i = 0; i < month; i++)
            {
                days = days + daysinmonth[i];
                yearpointyear = yearpointyear + daysinmonth[i] / yearamount;
            }

            // Now for time of day
            string[] thisTimeDayFraction = utime.Split(new string[] { "-", ":" }, StringSplitOptions.RemoveEmptyEntries);
            // The time is written with a dot, whatever the culture.
            double dayFraction = Convert.ToDouble(thisTimeDayFraction[0], System.Globalization.CultureInfo.InvariantCulture) / 24 + Convert.ToDouble(thisTimeDayFraction[1], System.Globalization.CultureInfo.InvariantCulture) / 24 / 60 + Convert.ToDouble(thisTimeDayFraction[2], System.Globalization.CultureInfo.InvariantCulture) / 24 / 3600;
            // The time string must have hour, minute and second parts. For 06:00:00 the day
            // fraction is 0.25, so 1583-03-01 06:00:00 gets yearpointyear = 1583 + 59.25 / 365 ≈
            // 1583.1623.
            yearpointyear = yearpointyear + dayFraction / yearamount;
            // Continuing that example: 2299238.5 + 59 + 0.25 = 2299297.75.
            result = result + days + dayFraction;
            return result;
        }
        /// <summary>
        /// Same conversion with the decimal-year output discarded.
        /// </summary>
        public static double DateToJD(string date, string utime)
        {
            return DateToJD(date, utime, out _);
        }
    }
}
