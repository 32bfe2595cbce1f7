// Streams a waveform to the simulated IO-Link device:
// dotnet run --project 002_IOLinkSignalGenerator/example -- <shape> <min> <max> <frequency> <seconds>
using System;
using System.Globalization;
using System.Threading;
using IOLink_SignalGenerator;
using NLog;
using TMGIOLUSBIF20_DOTNET;

// Parses shape, minimum, maximum, frequency and run time using the invariant culture, so a dot is
// the decimal mark. It starts a SignalGenerator and prints its connection flags and first four
// output bytes every 500 ms until the time is up, then pauses it and prints once more. Bad
// arguments give exit code 1 and a finished run gives 0.
if (args.Length != 5 || !Enum.TryParse(args[0], out SignalShape shape) || !Enum.IsDefined(shape))
{
    Console.Error.WriteLine($"unknown shape or arguments: {string.Join(' ', args)}\n" +
                            "usage: <shape> <min> <max> <frequency> <seconds>; shape is one of " +
                            string.Join(", ", Enum.GetNames<SignalShape>()));
    return 1;
}
LogManager.Setup().LoadConfiguration(c => c.ForLogger().WriteToConsole());

var inv = CultureInfo.InvariantCulture;
var generator = new SignalGenerator
{
    OutputShape = shape,
    Minimum = double.Parse(args[1], inv),
    Maximum = double.Parse(args[2], inv),
    Frequency = double.Parse(args[3], inv)
};
generator.Initialize();

void Print()
{
    var sent = new clsTMGIOLUSBIF20().GetUSBMaster();
    // With no master found the array is empty, and a dash is printed instead of bytes.
    string bytes = sent.Length == 0 ? "-" : BitConverter.ToString(sent[0].Port[0].Outputs.Data, 0, 4);
    Console.WriteLine($"master {generator.IsMasterConnected} device {generator.IsSlaveDeviceConnected} output {bytes}");
}

var end = DateTime.Now.AddSeconds(double.Parse(args[4], inv));
while (DateTime.Now < end)
{
    Print();
    Thread.Sleep(500);
}
generator.Pause();
// Gives the generator a moment after Pause before the last print.
Thread.Sleep(100);
Print();
return 0;
