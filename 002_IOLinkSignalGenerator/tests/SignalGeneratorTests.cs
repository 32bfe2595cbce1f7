/*
 * Checks the values SignalGenerator computes for each shape and the link between Frequency and
 * Period. It also runs the generator against the simulated master, whose port 0 output bytes the
 * tests read back and which static flags can unplug. Finally it starts the example program as a
 * separate process. Timed polling lets the tests wait for the generator's output without fixed
 * sleeps.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using IOLink_SignalGenerator;
using TMGIOLUSBIF20_DOTNET;
using Xunit;

// The simulated master is one per process, so these tests run one after another in one class.
public class SignalGeneratorTests
{
    /// <summary>
    /// Reads the first four output bytes of port 0. With the master unplugged the array is empty,
    /// and indexing it throws.
    /// </summary>
    private static byte[] Sent()
    {
        return new clsTMGIOLUSBIF20().GetUSBMaster()[0].Port[0].Outputs.Data.Take(4).ToArray();
    }

    /// <summary>
    /// Polls every 5 ms and returns true as soon as the condition holds, or false once the deadline
    /// passes without it.
    /// </summary>
    private static bool WaitFor(Func<bool> condition, int seconds = 20)
    {
        var end = DateTime.Now.AddSeconds(seconds);
        while (!condition())
        {
            if (DateTime.Now > end) return false;
            Thread.Sleep(5);
        }
        return true;
    }

    /// <summary>
    /// Position is a fraction of one period, the range is 0 to 10, and results are compared to 9
    /// decimals. The square wave turns from 10 to 0 at half a period, and the triangle gives 5 at
    /// 0.25 and 2 at 0.9.
    /// </summary>
    [Theory]
    [InlineData(SignalShape.Constant, 0.3, 5)]
    [InlineData(SignalShape.Sinusoidal, 1.0 / 6, 7.5)]
    [InlineData(SignalShape.TriangularWave, 0.25, 5)]
    [InlineData(SignalShape.TriangularWave, 0.9, 2)]
    [InlineData(SignalShape.SquareWave, 0.49, 10)]
    [InlineData(SignalShape.SquareWave, 0.5, 0)]
    public void ShapesGiveTheirValues(SignalShape shape, double position, double expected)
    {
        var generator = new SignalGenerator { OutputShape = shape, Minimum = 0, Maximum = 10 };
        Assert.Equal(expected, generator.CalculateValue(position), 9);
    }

    [Fact]
    public void FrequencyAndPeriodFollowEachOther()
    {
        // Period is the inverse of Frequency: 4 Hz gives 0.25, and a period of 0.5 gives 2 Hz.
        var generator = new SignalGenerator { Frequency = 4 };
        Assert.Equal(0.25, generator.Period);
        generator.Period = 0.5;
        Assert.Equal(2, generator.Frequency);
    }

    [Fact]
    public void RunningGeneratorDrivesTheDevice()
    {
        var generator = new SignalGenerator { OutputShape = SignalShape.Constant, Minimum = 1, Maximum = 1, Frequency = 1 };
        generator.Initialize();
        byte[] running = { 0x00, 0x03, 0x27, 0x10 };
        Assert.True(WaitFor(() => Sent().SequenceEqual(running)));
        Assert.True(generator.IsMasterConnected && generator.IsSlaveDeviceConnected);

        // Pausing brings every output byte to zero, and Resume brings the constant bytes back.
        generator.Pause();
        Assert.True(WaitFor(() => Sent().All(b => b == 0)));
        generator.Resume();
        Assert.True(WaitFor(() => Sent().SequenceEqual(running)));
        generator.Pause();
    }

    [Fact]
    public void UnpluggedMasterIsNotConnected()
    {
        // The plug flags are static and shared by the whole process, so finally restores them for
        // the tests that follow.
        clsTMGIOLUSBIF20.MasterPlugged = false;
        var generator = new SignalGenerator { Frequency = 1 };
        try
        {
            generator.Initialize();
            Assert.False(WaitFor(() => generator.IsMasterConnected, 2));
        }
        finally
        {
            generator.Pause();
            clsTMGIOLUSBIF20.MasterPlugged = true;
        }
    }

    [Fact]
    public void UnpluggedDeviceIsNoLongerConnected()
    {
        var generator = new SignalGenerator { Frequency = 1 };
        try
        {
            generator.Initialize();
            Assert.True(WaitFor(() => generator.IsSlaveDeviceConnected));
            clsTMGIOLUSBIF20.DevicePlugged = false;
            Assert.True(WaitFor(() => !generator.IsSlaveDeviceConnected));
        }
        finally
        {
            generator.Pause();
            clsTMGIOLUSBIF20.DevicePlugged = true;
        }
    }

    [Fact]
    public void ExampleEndsWhenItsTimeIsUp()
    {
        string example = Path.Combine(AppContext.BaseDirectory, "IOLinkSignalGeneratorExample.dll");
        // Runs the built example for half a second. If it is still running after 10 s it is
        // killed, so a hung run fails instead of lingering.
        using var run = Process.Start(new ProcessStartInfo("dotnet", $"\"{example}\" Constant 0 10 1 0.5") { RedirectStandardOutput = true });
        bool ended = run.WaitForExit(10000);
        if (!ended) run.Kill();
        Assert.True(ended);
        Assert.Equal(0, run.ExitCode);
    }
}
