// Stand-in for the IVI driver interop library (Ivi.Driver.Interop) in simulation
// mode: the real driver library and its instruments cannot be had here. This is what every simulated
// driver shares; it contacts no instrument. See README.md.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Ivi.Driver.Interop;

public interface IIviDriver { DriverUtility Utility { get; } }

public abstract class SimulatedDriver : IIviDriver
{
    readonly string idnSetting, idnDefault;
    internal string SerialNumber;

    // idnSetting: the variable holding the simulated *IDN? reply, if any.
    protected SimulatedDriver(string name, string idnSetting, string idnDefault)
    {
        (this.idnSetting, this.idnDefault) = (idnSetting, idnDefault);
        Identity = new DriverIdentity { Identifier = name + "StandIn", Description = name + " driver stand-in, simulation only" };
        Utility = new DriverUtility(Status);
    }

    public bool Initialized { get; private set; }
    public DriverIdentity Identity { get; }
    public DriverOperation DriverOperation { get; } = new DriverOperation();
    public DriverStatus Status { get; } = new DriverStatus();
    public DriverUtility Utility { get; }

    public void Initialize(string resourceName, bool idQuery, bool reset, string optionString)
    {
        var options = optionString.Replace(" ", "").Split(',', StringSplitOptions.RemoveEmptyEntries).Select(o => o.Split('='))
            .ToDictionary(o => o[0], o => o.Length > 1 ? o[1] : "", StringComparer.OrdinalIgnoreCase);
        // A real IVI driver opens a session to the instrument when Simulate is missing or false,
        // but this stub throws; bool.Parse also throws on any value other than true or false.
        if (!options.TryGetValue("Simulate", out string simulate) || !bool.Parse(simulate))
            throw new InvalidOperationException($"{Identity.Identifier} reaches no instrument, not even {resourceName}: it needs Simulate=true.");
        string[] idn = (idnSetting == null ? idnDefault : Setting(idnSetting, idnDefault)).Split(',');
        if (idn.Length != 4)
            throw new FormatException($"{idnSetting}: an *IDN? reply needs maker, model, serial number and firmware, not '{string.Join(",", idn)}'.");
        (Identity.InstrumentModel, SerialNumber, Identity.InstrumentFirmwareRevision) = (idn[1].Trim(), idn[2].Trim(), idn[3].Trim());
        if (reset) Status.Clear();
        DriverOperation.Simulate = Initialized = true;
    }

    public void Close()
    {
        Check();
        Initialized = false;
    }

    internal void Check()
    {
        if (!Initialized) throw new InvalidOperationException($"{Identity.Identifier} is not initialized.");
    }

    internal static string Setting(string name, string fallback) => Environment.GetEnvironmentVariable(name) ?? fallback;

    internal static double Number(string name, string text) =>
        double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double value) ? value
            : throw new FormatException($"{name}: '{text}' is not a number.");
}

public class DriverIdentity
{
    public string Identifier { get; internal set; }
    public string Revision => "1.0 (stand-in)";
    public string Vendor => "this project's stubs/";
    public string Description { get; internal set; }
    public string InstrumentModel { get; internal set; }
    public string InstrumentFirmwareRevision { get; internal set; }
}

public class DriverOperation { public bool Simulate { get; internal set; } }

public class DriverSystem
{
    readonly SimulatedDriver driver;
    internal DriverSystem(SimulatedDriver driver) => this.driver = driver;
    public string SerialNumber => driver.SerialNumber;

    // A simulated operation ends within the call that starts it, so here it is already complete.
    public void WaitForOperationComplete(int maxTimeMilliseconds) => driver.Check();
}

public class DriverStatus
{
    internal readonly Queue<(int, string)> Errors = new();
    public void Clear() => Errors.Clear();
}

public class DriverUtility
{
    readonly Queue<(int, string)> errors;
    internal DriverUtility(DriverStatus status) => errors = status.Errors;
    public void ErrorQuery(ref int errorCode, ref string errorMessage) =>
        (errorCode, errorMessage) = errors.Count > 0 ? errors.Dequeue() : (0, "No error");
}
