/*
 * Prints the timer's frequency and call overhead, then times one Thread.Sleep of the length given
 * on the command line. It reads both the microsecond and the millisecond clock and prints each
 * elapsed span.
 */
using System;
using System.Threading;
using nsMicroTimer;

// Usage: MicroTimerExample.exe [milliseconds]; times a sleep of that length (default 100).
class Program
{
    static void Main(string[] args)
    {
        int sleepMs = args.Length > 0 ? int.Parse(args[0]) : 100;
        clsMicroTimer timer = new clsMicroTimer();
        Console.WriteLine("Frequency: {0} counts/s", timer.GetFrequency());
        Console.WriteLine("Overhead:  {0} us", timer.GetOverhead());

        double startUs = timer.GetMicroTime();
        double startMs = timer.GetMilliTime();
        Thread.Sleep(sleepMs);
        double endUs = timer.GetMicroTime();
        double endMs = timer.GetMilliTime();
        Console.WriteLine("Sleep({0}): {1:F1} us, {2:F3} ms", sleepMs, endUs - startUs, endMs - startMs);
    }
}
