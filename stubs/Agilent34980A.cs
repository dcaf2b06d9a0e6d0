// Stand-in for the switch mainframe's driver interop library (Agilent.Agilent34980A.Interop) in simulation
// mode: the real library and the switch cannot be had here. Its scan closes each channel in turn and
// triggers the armed meter stand-in, which reads the resistance that SIM_LOADS wires to that channel.
// See README.md.
using System;
using System.Collections.Generic;
using System.Linq;
using Agilent.Agilent34410.Interop;
using Ivi.Driver.Interop;
using Ivi.Visa.Interop;

namespace Agilent.Agilent34980A.Interop;

public class Agilent34980AClass : SimulatedDriver
{
    public Agilent34980AClass() : base("Switch", null, "Stand-in,Simulated switch,SIM-SW-0001,1.0")
    {
        System = new SwitchSystem(this);
        Measurement = new SwitchMeasurement(this);
    }

    public SwitchSystem System { get; }
    public SwitchRoute Route { get; } = new SwitchRoute();
    public SwitchScan Scan { get; } = new SwitchScan();
    public SwitchMeasurement Measurement { get; }

    // Channel lists such as "3001:3010" or "3001,3005".
    internal static IEnumerable<int> Channels(string channelList) => channelList.Split(',').SelectMany(item =>
    {
        int[] ends = item.Split(':').Select(int.Parse).ToArray();
        return Enumerable.Range(ends[0], ends[^1] - ends[0] + 1);
    });
}

public class SwitchSystem : DriverSystem
{
    internal SwitchSystem(SimulatedDriver driver) : base(driver) { }

    public bool DMMInstalled => true;
    public bool DMMEnabled { get; set; } = true;

    // The instrument's formatted I/O session.
    public object IO { get; } = new Session();

    class Session : IFormattedIO488, IMessage
    {
        public IMessage IO => this;
        public void WriteString(string data) => throw new InvalidOperationException($"The switch stand-in has no instrument to send \"{data}\" to.");
    }
}

public class SwitchRoute
{
    internal readonly HashSet<int> Closed = new();
    readonly Dictionary<int, bool> fourWire = new();

    public void Close(string channelList) => Closed.UnionWith(Agilent34980AClass.Channels(channelList));

    public void set_FWire(string channelList, bool enabled)
    {
        foreach (int channel in Agilent34980AClass.Channels(channelList)) fourWire[channel] = enabled;
    }
}

public class SwitchScan { public string ScanList { get; set; } }

public class SwitchMeasurement
{
    readonly Agilent34980AClass switch_;
    internal SwitchMeasurement(Agilent34980AClass switch_) => this.switch_ = switch_;

    // Scans the list in order: closes each channel, sends one trigger, opens it.
    public void Initiate()
    {
        switch_.Check();
        Dictionary<int, double> loads = Loads();
        foreach (int channel in Agilent34980AClass.Channels(switch_.Scan.ScanList))
        {
            switch_.Route.Closed.Add(channel);
            if (Agilent34410Class.Armed is { Initialized: true } meter) meter.Measurement.Trigger(loads.TryGetValue(channel, out double ohms) ? ohms : 9.9E+37);
            switch_.Route.Closed.Remove(channel);
        }
    }

    // The resistance that SIM_LOADS wires to each channel; a channel with nothing listed reads open.
    static Dictionary<int, double> Loads() => SimulatedDriver.Setting("SIM_LOADS", "").Split(',', StringSplitOptions.RemoveEmptyEntries).Select(entry => entry.Split('='))
        .ToDictionary(pair => pair.Length == 2 && int.TryParse(pair[0], out int wired) ? wired
            : throw new FormatException($"SIM_LOADS: '{string.Join("=", pair)}' is not channel=ohms."),
            pair => SimulatedDriver.Number("SIM_LOADS", pair[1]));
}
