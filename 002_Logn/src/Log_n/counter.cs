/*
 * Keeps four stopwatch slots over the Windows high-resolution performance counter. Each slot holds
 * start and stop tick values and an optional offset slot whose elapsed ticks are subtracted on
 * read. Calls report errors through integer status codes instead of exceptions. initCounters runs
 * first to reset the slots and report the tick resolution; start, lap or stopStart calls then
 * record ticks, and the read methods turn a slot's elapsed ticks into hours, minutes, seconds and
 * sub-second parts. log2File drives slot 0 for its profiler column and slot 1 for its global
 * counter column.
 */
using System;

namespace Log_n
{
    public class counter_c
    {

        private const int MAX_COUNTERS = 4;
        private const int QPT_OK = 0;
        private const int QPT_ERROR_COUNTER_UNSUPPORTED = 9001;
        private const int QPT_ERROR_INVALID_COUNTER = 9002;
        private const int QPT_ERROR_BUFFER = 9100;

        /// <summary>
        /// Array elements are structs changed in place. Before initCounters each offsetCounterIdx
        /// is 0, not -1, so every slot would subtract slot 0's elapsed time.
        /// </summary>
        private myCounter_s[] Counters = new myCounter_s[MAX_COUNTERS];

        [System.Runtime.InteropServices.DllImport("Kernel32.dll")]
        private static extern bool QueryPerformanceCounter(out long lpPerformanceCount);

        [System.Runtime.InteropServices.DllImport("Kernel32.dll")]
        private static extern bool QueryPerformanceFrequency(out long lpFrequency);

        public counter_c()
        {

        }

        private bool bCheckIdx(int counterIdx)
        {
            // Valid slots are 0 to 3.
            return counterIdx >= 0 && counterIdx < MAX_COUNTERS;
        }

        /// <summary>
        /// Resets every slot before querying the frequency, so slots are cleared even when the
        /// counter is unsupported. The tick length is reported as pResolutionM times ten to the
        /// power pResolutionE seconds.
        /// </summary>
        public int initCounters(out int pResolutionM, out int pResolutionE, out int pQt)
        {
            pResolutionM = pResolutionE = 0;
            pQt = MAX_COUNTERS;

            long frq;
            int i;
            for (i = 0; i < MAX_COUNTERS; i++)
            {
                Counters[i].start = Counters[i].stop = 0;
                Counters[i].offsetCounterIdx = -1;
            }

            if (!QueryPerformanceFrequency(out frq))
            {
                return QPT_ERROR_COUNTER_UNSUPPORTED;
            }

            if (frq >= 1000000000)
            {
                frq = 1000000000000 / frq;
                pResolutionM = (int)(frq & 0xffffffff);
                pResolutionE = -12;
            }
            else if (frq >= 1000000)
            {
                // Example: 10,000,000 ticks per second falls here, giving 1,000,000,000 /
                // 10,000,000 = 100 with exponent -9, a 100 ns tick. Integer division truncates, so
                // 3,579,545 ticks per second gives 279.
                frq = 1000000000 / frq;
                pResolutionM = (int)(frq & 0xffffffff);
                pResolutionE = -9;
            }
            else if (frq >= 1000)
            {
                frq = 1000000 / frq;
                pResolutionM = (int)(frq & 0xffffffff);
                pResolutionE = -6;
            }
            else
            {
                frq = 1000 / frq;
                pResolutionM = (int)(frq & 0xffffffff);
                pResolutionE = -3;
            }
            return QPT_OK;
        }

        public int startCounter(int counterIdx)
        {
            if (!bCheckIdx(counterIdx))
            {
                return QPT_ERROR_INVALID_COUNTER;
            }

            bool res = QueryPerformanceCounter(out Counters[counterIdx].start);
            // Setting stop equal to start makes the slot read zero until a lap.
            Counters[counterIdx].stop = Counters[counterIdx].start;

            if (!res)
            {
                return QPT_ERROR_COUNTER_UNSUPPORTED;
            }
            return QPT_OK;
        }

        /// <summary>
        /// Moves only stop, so successive laps give the cumulative time since the last start.
        /// </summary>
        public int lapCounter(int counterIdx)
        {
            if (!bCheckIdx(counterIdx))
            {
                return QPT_ERROR_INVALID_COUNTER;
            }

            bool res = QueryPerformanceCounter(out Counters[counterIdx].stop);

            if (!res)
            {
                return QPT_ERROR_COUNTER_UNSUPPORTED;
            }
            return QPT_OK;
        }

        /// <summary>
        /// The previous stop becomes the new start, so the reading covers the span since the last
        /// lap or stopStart. Example: start 100, stop 250, now 400 gives start 250, stop 400, or
        /// 150 ticks. The slot is shifted even when the query fails.
        /// </summary>
        public int stopStartCounter(int counterIdx)
        {
            if (!bCheckIdx(counterIdx))
            {
                return QPT_ERROR_INVALID_COUNTER;
            }

            bool res;
            long tmp;

            res = QueryPerformanceCounter(out tmp);

            Counters[counterIdx].start = Counters[counterIdx].stop;
            Counters[counterIdx].stop = tmp;

            if (!res)
            {
                return QPT_ERROR_COUNTER_UNSUPPORTED;
            }
            return QPT_OK;
        }

        public int setOffsetCounter(int counterIdx, int offsetCounterIdx)
        {
            if (!bCheckIdx(counterIdx))
            {
                return QPT_ERROR_INVALID_COUNTER;
            }

            // Any negative offset index turns the offset off; a non-negative one must name a valid
            // slot.
            if (offsetCounterIdx >= 0 && !bCheckIdx(offsetCounterIdx))
            {
                return QPT_ERROR_INVALID_COUNTER;
            }
            Counters[counterIdx].offsetCounterIdx = offsetCounterIdx;
            return QPT_OK;
        }

        /// <summary>
        /// Splits ticks into whole seconds and a remainder. Example at 10,000,000 ticks per second:
        /// 37,255,000,000 ticks leave a remainder of 5,000,000, which is 500,000 us, and 3725 s,
        /// which is 1 h, 2 min, 5 s. The frequency query result is not checked, and QPT_OK is
        /// always returned.
        /// </summary>
        public int readCounter_Vu(long counterValue, out int pHours, out int pMinutes, out int pSeconds, out int pMicrosec)
        {
            long frq;

            QueryPerformanceFrequency(out frq);

            long tmp, tmp2, hours, mins, secs, microsecs;

            tmp = counterValue;
            tmp2 = tmp % frq;
            microsecs = tmp2 * 1000000 / frq;
            pMicrosec = (int)(microsecs & 0xffffffff);
            tmp = tmp / frq;
            hours = tmp / 3600;
            pHours = (int)(hours & 0xffffffff);
            tmp = tmp - hours * 3600;
            mins = tmp / 60;
            pMinutes = (int)(mins & 0xffffffff);
            secs = tmp - mins * 60;
            pSeconds = (int)(secs & 0xffffffff);

            return QPT_OK;
        }

        public int readCounter_V(long counterValue, out int pHours, out int pMinutes, out int pSeconds, out int pMillisec, out int pMicrosec)
        {
            pMillisec = 0;
            pMicrosec = 0;

            int res = readCounter_Vu(counterValue, out pHours, out pMinutes, out pSeconds, out pMicrosec);
            if (res == QPT_OK)
            {
                // Example: 123,456 us becomes 123 ms and 456 us.
                pMillisec = pMicrosec / 1000;
                pMicrosec = pMicrosec % 1000;
            }

            return res;
        }

        public int readCounter_I(int counterIdx, out int pHours, out int pMinutes, out int pSeconds, out int pMillisec, out int pMicrosec)
        {
            pHours = pMinutes = pSeconds = pMillisec = pMicrosec = 0;

            if (!bCheckIdx(counterIdx))
            {
                return QPT_ERROR_INVALID_COUNTER;
            }

            long counterValue = Counters[counterIdx].stop - Counters[counterIdx].start;
            // With an offset slot, that slot's own elapsed ticks are subtracted. If those exceed
            // this slot's, every part comes out negative or zero, because integer division and
            // remainder truncate toward zero.
            if (Counters[counterIdx].offsetCounterIdx >= 0)
            {
                counterValue -= Counters[Counters[counterIdx].offsetCounterIdx].stop - Counters[Counters[counterIdx].offsetCounterIdx].start;
            }
            
            return readCounter_V(counterValue, out pHours, out pMinutes, out pSeconds, out pMillisec, out pMicrosec);
        }

        public int readCounter_Iu(int counterIdx, out int pHours, out int pMinutes, out int pSeconds, out int pMicrosec)
        {
            pHours = pMinutes = pSeconds = pMicrosec = 0;

            if (!bCheckIdx(counterIdx))
            {
                return QPT_ERROR_INVALID_COUNTER;
            }

            long counterValue = Counters[counterIdx].stop - Counters[counterIdx].start;
            if (Counters[counterIdx].offsetCounterIdx >= 0)
            {
                counterValue -= Counters[Counters[counterIdx].offsetCounterIdx].stop - Counters[Counters[counterIdx].offsetCounterIdx].start;
            }

            return readCounter_Vu(counterValue, out pHours, out pMinutes, out pSeconds, out pMicrosec);
        }

        /// <summary>
        /// Each field is right-aligned in width 2 or 3 and padded with spaces rather than zeros. So
        /// 2 minutes shows as a space and 2, and 0 us shows as two spaces and 0.
        /// </summary>
        public int strCounter(int hours, int minutes, int seconds, int millisec, int microsec, out string strTimeLog)
        {
            strTimeLog = String.Format("{0,2:0}:{1,2:0}:{2,2:0}.{3,3:0}\'{4,3:0}", hours, minutes, seconds, millisec, microsec);

            return QPT_OK;
        }

        public int PcOnSince(out int pHours, out int pMinutes, out int pSeconds, out int pMillisec, out int pMicrosec)
        {
            pHours = pMinutes = pSeconds = pMillisec = pMicrosec = 0;
            long counterValue;

            // Converts the raw counter value itself, measured from the counter's zero point rather
            // than from any slot.
            if (!QueryPerformanceCounter(out counterValue))
            {
                return QPT_ERROR_COUNTER_UNSUPPORTED;
            }

            return readCounter_V(counterValue, out pHours, out pMinutes, out pSeconds, out pMillisec, out pMicrosec);
        }

        public int PcOnSince_u(out int pHours, out int pMinutes, out int pSeconds, out int pMicrosec)
        {
            pHours = pMinutes = pSeconds = pMicrosec = 0;
            long counterValue;

            if (!QueryPerformanceCounter(out counterValue))
            {
                return QPT_ERROR_COUNTER_UNSUPPORTED;
            }

            return readCounter_Vu(counterValue, out pHours, out pMinutes, out pSeconds, out pMicrosec);
        }

    };

    /// <summary>
    /// Value type: start and stop hold raw ticks, and offsetCounterIdx is negative when no offset
    /// applies.
    /// </summary>
    public struct myCounter_s
    {
        public long start;
        public long stop;
        public int offsetCounterIdx;
    }

}
