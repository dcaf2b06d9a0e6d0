// Stand-in for the signal source analyzer's driver interop library (Agilent.AgilentSsa.Interop) in
// simulation mode: the real library and the analyzer cannot be had here. A sweep measures a source whose
// phase noise is flat at SIM_PHASE_NOISE dBc/Hz (default -120). See README.md.
using System;
using Ivi.Driver.Interop;

namespace Agilent.AgilentSsa.Interop;

public enum AgilentSsaApplicationEnum { AgilentSsaApplicationPhaseNoise }
public enum AgilentSsaFrequencyBandEnum { AgilentSsaFrequencyBand10MHz }
public enum AgilentSsaAppTriggerSourceEnum { AgilentSsaAppTriggerSourceImmediate }
public enum AgilentSsaAnalysisDomainEnum { AgilentSsaAnalysisDomainFrequency, AgilentSsaAnalysisDomainFreqOffset }

public class AgilentSsaClass : SimulatedDriver
{
    public AgilentSsaClass() : base("Ssa", "SIM_SSA_IDN", "Stand-in,Simulated SSA,SIM-SSA-0001,1.0")
    {
        System = new DriverSystem(this);
        Application = new SsaApplication(this);
    }

    public DriverSystem System { get; }
    public SsaTrigger Trigger { get; } = new SsaTrigger();
    public SsaDisplay Display { get; } = new SsaDisplay();
    public SsaApplication Application { get; }
}

public class SsaTrigger
{
    public bool SOPCEnabled { get; set; }
    public AgilentSsaAppTriggerSourceEnum Source { get; set; }
}

public class SsaDisplay
{
    public bool Enabled { get; set; }
    public AgilentSsaApplicationEnum ActiveWindow { get; set; }
    public bool Maximize { get; set; }
}

public class SsaApplication
{
    internal SsaApplication(AgilentSsaClass ssa) => PhaseNoise = new PhaseNoiseApplication(ssa);
    public PhaseNoiseApplication PhaseNoise { get; }
}

public class PhaseNoiseApplication
{
    internal PhaseNoiseApplication(AgilentSsaClass ssa) => Measurements = new PNMeasurements(ssa, Frequency);
    public SsaDisplay Display { get; } = new SsaDisplay();
    public PNFrequency Frequency { get; } = new PNFrequency();
    public PNAcquisition Acquisition { get; } = new PNAcquisition();
    public SsaTrigger Trigger { get; } = new SsaTrigger();
    public PNMeasurements Measurements { get; }
}

public class PNFrequency
{
    public AgilentSsaFrequencyBandEnum Band { get; set; }
    public double StartOffset { get; set; }
    public double StopOffset { get; set; }
}

public class PNAcquisition { public bool SweepModeContinuous { get; set; } = true; }

public class PNMeasurements
{
    readonly AgilentSsaClass ssa;
    readonly PNFrequency frequency;
    readonly PNMeasurement measurement1;

    internal PNMeasurements(AgilentSsaClass ssa, PNFrequency frequency) =>
        (this.ssa, this.frequency, measurement1) = (ssa, frequency, new PNMeasurement(ssa));

    // One sweep over [StartOffset, StopOffset] of the simulated source.
    public void Initiate()
    {
        ssa.Check();
        double level = SimulatedDriver.Number("SIM_PHASE_NOISE", SimulatedDriver.Setting("SIM_PHASE_NOISE", "-120"));
        measurement1.Function.Sweep = (frequency.StartOffset, frequency.StopOffset, level);
    }

    public IAgilentSsaPNMeasurement Item(string name) =>
        name == "Measurement1" ? measurement1 : throw new ArgumentException($"No measurement named '{name}'.");
}

public interface IAgilentSsaPNMeasurement
{
    PNFunction Function { get; }
    PNBandMarker BandMarkerX { get; }
}

class PNMeasurement : IAgilentSsaPNMeasurement
{
    internal PNMeasurement(AgilentSsaClass ssa) => Function = new PNFunction(ssa, BandMarkerX);
    public PNFunction Function { get; }
    public PNBandMarker BandMarkerX { get; } = new PNBandMarker();
}

public class PNBandMarker { public bool Enabled { get; set; } }

public class PNFunction
{
    readonly AgilentSsaClass ssa;
    readonly PNBandMarker bandMarker;
    internal (double Start, double Stop, double Level)? Sweep;

    internal PNFunction(AgilentSsaClass ssa, PNBandMarker bandMarker) => (this.ssa, this.bandMarker) = (ssa, bandMarker);

    public AgilentSsaAnalysisDomainEnum DomainX { get; set; }

    // Integrates the last sweep over the band marker, which spans the swept range; the source has no
    // spurs. Lacking a sweep, the marker or the offset axis, the instrument queues an error instead.
    public void IntegralData(ref double xFrom, ref double xTo, ref double yUnits, ref double total, ref double rmsNoise, ref double rmsSpur)
    {
        ssa.Check();
        if (Sweep is not { } sweep || !bandMarker.Enabled || DomainX != AgilentSsaAnalysisDomainEnum.AgilentSsaAnalysisDomainFreqOffset)
        {
            ssa.Status.Errors.Enqueue((-221, "Settings conflict"));
            return;
        }
        (xFrom, xTo, yUnits) = sweep;
        // Unlike the real analyzer, which integrates a measured trace, this adds 10·log10 of the
        // span to the flat level: -120 dBc/Hz over 1 kHz to 1 MHz gives about -60 dBc, and the
        // next line turns that into about 0.081 degrees of rms phase noise.
        total = yUnits + 10 * Math.Log10(xTo - xFrom);
        rmsNoise = Math.Sqrt(2 * Math.Pow(10, total / 10)) * 180 / Math.PI;
        rmsSpur = 0;
    }
}
