/*
 * Confirms that frequency and overhead are positive. Then it sleeps 50 ms between paired readings
 * and checks that both spans lie between the sleep length and a hundred times it.
 */
using System.Threading;
using nsMicroTimer;
using Xunit;

public class clsMicroTimerTests
{
    [Fact]
    public void SleepMeasuresAtLeastItsLength()
    {
        clsMicroTimer timer = new clsMicroTimer();
        Assert.True(timer.GetFrequency() > 0);
        Assert.True(timer.GetOverhead() > 0);

        double startUs = timer.GetMicroTime();
        double startMs = timer.GetMilliTime();
        Thread.Sleep(50);
        double us = timer.GetMicroTime() - startUs;
        double ms = timer.GetMilliTime() - startMs;

        Assert.InRange(us, 50000, 5000000);
        Assert.InRange(ms, 50, 5000);
    }
}
