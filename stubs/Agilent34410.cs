// Stand-in for the multimeter's driver interop library (Agilent.Agilent34410.Interop) in simulation mode:
// the real library and the meter cannot be had here. Its external trigger input is wired to the switch
// stand-in's trigger output and its input to the switch's analog bus. See README.md.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Ivi.Driver.Interop;

namespace Agilent.Agilent34410.Interop;

public enum Agilent34410ResolutionEnum { Agilent34410ResolutionDefault }
public enum Agilent34410TriggerSourceEnum { Agilent34410TriggerSourceExternal }
public enum Agilent34410AutoRangeEnum { Agilent34410AutoRangeOn }
public enum Agilent34410MeasurementFunctionEnum { Agilent34410MeasurementFunctionResistance, Agilent34410MeasurementFunctionFourWireResistance }
public enum Agilent34410DataFormatEnum { Agilent34410DataFormatASCii, Agilent34410DataFormatSREAL }
public enum Agilent34410MemoryTypeEnum { Agilent34410MemoryTypeDefault }

public interface IAgilent34410 { MeterMeasurement Measurement { get; } }

public class Agilent34410Class : SimulatedDriver, IAgilent34410
{
    // The meter last armed, on the switch's trigger line.
    internal static Agilent34410Class Armed;

    public Agilent34410Class() : base("Dmm", "SIM_DMM_IDN", "Stand-in,Simulated DMM,SIM-DMM-0001,1.0")
    {
        System = new DriverSystem(this);
        Measurement = new MeterMeasurement(this);
        Resistance = new MeterResistance(Measurement);
    }

    public DriverSystem System { get; }
    public MeterMeasurement Measurement { get; }
    public MeterResistance Resistance { get; }
    public MeterFResistance FResistance { get; } = new MeterFResistance();
    public MeterTrigger Trigger { get; } = new MeterTrigger();
    public MeterDataFormat DataFormat { get; } = new MeterDataFormat();
}

public class MeterResistance
{
    readonly MeterMeasurement measurement;
    internal MeterResistance(MeterMeasurement measurement) => this.measurement = measurement;

    public void Configure(double range, Agilent34410ResolutionEnum resolution) =>
        measurement.MeasurementFunction = Agilent34410MeasurementFunctionEnum.Agilent34410MeasurementFunctionResistance;
}

public class MeterFResistance { public Agilent34410AutoRangeEnum AutoRange { get; set; } }

public class MeterTrigger
{
    public Agilent34410TriggerSourceEnum TriggerSource { get; set; }
    public int TriggerCount { get; set; } = 1;
}

public class MeterDataFormat
{
    public Agilent34410DataFormatEnum DataFormat { get; set; }

    // A reading as the meter sends it: text with a sign, 9 digits after the point and an exponent, or a 32-bit float.
    internal double Send(double reading) => DataFormat == Agilent34410DataFormatEnum.Agilent34410DataFormatSREAL ? (float)reading
        : double.Parse(reading.ToString("+0.000000000E+00;-0.000000000E+00", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
}

public class MeterMeasurement
{
    readonly Agilent34410Class meter;
    readonly List<double> readings = new();
    int triggersLeft;

    internal MeterMeasurement(Agilent34410Class meter) => this.meter = meter;

    public Agilent34410MeasurementFunctionEnum MeasurementFunction { get; set; }

    // Clears reading memory and arms the meter for TriggerCount triggers.
    public void Initiate()
    {
        meter.Check();
        readings.Clear();
        triggersLeft = meter.Trigger.TriggerCount;
        Agilent34410Class.Armed = meter;
    }

    internal void Trigger(double ohms)
    {
        if (triggersLeft <= 0) return;
        triggersLeft--;
        readings.Add(ohms);
    }

    public double[] Fetch() => readings.Select(meter.DataFormat.Send).ToArray();

    public int get_ReadingCount(Agilent34410MemoryTypeEnum memoryType) => readings.Count;

    public double[] RemoveReadings(int maxReadings)
    {
        double[] oldest = Fetch().Take(maxReadings).ToArray();
        readings.RemoveRange(0, oldest.Length);
        return oldest;
    }
}
