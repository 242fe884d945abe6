/*
 * Runs a loop body once per index from start up to end, exclusive, in order on the calling thread.
 */
using System;
using System.Threading.Tasks;

namespace MyFITS
{
    public static class CustomForMethods
    {
        public static void CustomFor(int start, int end, Action<int> body)
        {
            for (Int32 i = start; i < end; ++i)
                body(i);
        }

        public static void CustomForParallelLoopState(Int32 start, Int32 end, Action<Int32, ParallelLoopState> body)
        {
            // The body always receives a null loop state.
            for (Int32 i = start; i < end; ++i)
                body(i, null);
        }
    }
}
