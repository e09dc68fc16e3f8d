using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace nsMicroTimer
{
    /// <summary>
    /// Only the differences between readings from one instance are meaningful. Callers may subtract
    /// GetOverhead once from a measured difference, after all other processing.
    /// </summary>
    public class clsMicroTimer
    {
        // Windows timer function declarations
        [DllImport("kernel32.dll", EntryPoint = "QueryPerformanceCounter")]
        private static extern Int16 QueryPerformanceCounter(ref UInt64 lpPerformanceCount);

        [DllImport("kernel32.dll", EntryPoint = "QueryPerformanceFrequency")]
        private static extern Int16 QueryPerformanceFrequency(ref UInt64 lpFrequency);

        // Class constants
        const int LoopCount = 50000000;

        // Class variables - available to all class methods
        // Note: These values must be left at the class level.
        // They do not change after the constructor is called
        // and they are needed by several of this class methods.
        private double QPF;           // Frequency
        private double LSB;           // microsec per count
        private double OVHD;          // Overhead in microseconds
                                      // Note there are four major components to the
                                      // overhead. They are as follows:
                                      //
                                      //  1. Overhead of the loop in the CalcOverhead method
                                      //  2. Overhead of the calls to the GetMicroTime method
                                      //  3. Overhead of the math calculations in the GetMicroTime method
                                      //  4. The resolution of the clock. While the processor is using
                                      //     clock updates to update the counter, it cannot update it
                                      //     to read it at the same time.
                                      //
                                      // When the user calls the GetMicroTime method, if he needs some
                                      // portion of the overhead correction, he needs to subtract the
                                      // OVHD value (see GetOverhead) AFTER all other processing is
                                      // complete.

        // The constructor is class initialization
        public clsMicroTimer()
        {
            Int16 retVal;
            UInt64 PerfVal = 0;

            // Is the hardware is capable of supporting a high performance counter?
            // If the hardware supports a high performance counter, then store the
            // frequency and calculate the overhead.
            retVal = QueryPerformanceFrequency(ref PerfVal);

            // If the frequency query fails, QPF, LSB and OVHD all stay 0. GetMicroTime then always
            // returns 0, and GetFrequency and GetOverhead return 0.
            if (retVal != 0)
            {
                // Freq Counts/Second, convert to Microseconds/Count
                QPF = PerfVal;
                // LSB is microseconds per count. For example, a frequency of 10,000,000 counts per
                // second gives an LSB of 0.1 microseconds.
                LSB = 1e6 / QPF;
                // This must come after LSB is set, because CalcOverhead reads the clock through
                // GetMicroTime. The constructor therefore blocks for the one second sleep plus the
                // whole measurement loop.
                OVHD = CalcOverhead();
            }
        }//end constructor

        // GetMicroTime function
        public double GetMicroTime()
        {
            // Returns the current counter value converted to microseconds.
            // Returns 0 if the counter cannot be read.
            double TimeOfDay = 0;
            UInt64 cycles = 0;
            Int16 retVal;

            retVal = QueryPerformanceCounter(ref cycles);
            if (retVal != 0)
            {
                // Convert to microseconds
                TimeOfDay = cycles * LSB;
            }
            return TimeOfDay;
        }//END: GetMicroTime function

        // GetMilliTime function
        public double GetMilliTime()
        {
            // Just return the microsecond time divided by 1000.
            return GetMicroTime() * 1e-3;
        }//END: GetMilliTime function

        // GetFrequency method
        // Useful for calculation of the resolution of the timer.
        public double GetFrequency()
        {
            // This is in counts per second, and it is 0 when the counter is unsupported.
            return QPF;
        }//END: GetFrequency method

        // GetOverhead method
        // Returns the average overhead in microseconds of a single call
        // to GetMicroTime, as calculated when the instance was created.
        public double GetOverhead()
        {
            // This is fixed at construction, and it is 0 when the counter is unsupported.
            return OVHD;
        }//END: GetOverhead method

        // CalcOverhead method
        // This routine will define the overhead of the call to
        // GetMicroTime in this system.
        // NOTE: This routine is relatively accurate.
        // NOTE: The accuracy increases with the number of LoopCount iterations.
        // NOTE: Overhead does not include any processing to the timer value
        //       after the return point.
        private double CalcOverhead()
        {
            double t1;
            double TOH;
            double TOL;

            // The loop overwrites this, provided LoopCount is at least 2.
            TOL = 0;

            // Sleeping for a second here puts the system resource use into
            // an identifiable state that the processor can anticipate. For a
            // 50 million loop calculation, sleeping for a second will
            // conserve system resources prior to the calculation and will
            // keep the processor from going to another thread during the
            // calculation.
            Thread.Sleep(1000);

            t1 = GetMicroTime();
            for (int i = 0; i < LoopCount - 1; ++i)
            {
                TOL = GetMicroTime();
            }
            // TOL now holds the last reading, so this is the time spanned by the t1 reading plus
            // the LoopCount - 1 loop readings, LoopCount readings in all.
            TOL -= t1;

            // This gives the average cost per reading. For example, if 50,000,000 readings span
            // 1,000,000 microseconds, TOH is 0.02 microseconds.
            TOH = TOL / LoopCount;
            return TOH;
        }//END: CalcOverhead method
    }//END: clsMicroTimer class
}//END: nsMicroTimer namespace
