// Runs App.Main as a user would, on the simulated meter and switch that the SIM_* variables set up.
using System;
using System.IO;
using System.Linq;
using Xunit;

public class AppTests
{
    static string Run(string loads, string dmmIdn = null)
    {
        Environment.SetEnvironmentVariable("SIM_LOADS", loads);
        Environment.SetEnvironmentVariable("SIM_DMM_IDN", dmmIdn);
        var output = new StringWriter();
        Console.SetOut(output);
        Console.SetIn(new StringReader("\n"));
        App.Main(new string[0]);
        return output.ToString();
    }

    /// <summary>
    /// Takes the ten lines after the first line equal to heading; a missing heading gives an empty
    /// array.
    /// </summary>
    static string[] Readings(string[] lines, string heading) =>
        lines.SkipWhile(line => line != heading).Skip(1).Take(10).ToArray();

    [Fact]
    public void InitializesTheDriversAndPrintsTheMeterIdentity()
    {
        string output = Run("", "Maker,DMM-9,SN-1,FW-3");
        Assert.Contains("  Drivers Initialized", output);
        Assert.Contains("Model:       DMM-9", output);
        Assert.Contains("FirmwareRev: FW-3", output);
    }

    [Fact]
    public void ScansTheTenChannelsThreeTimes()
    {
        // Carriage returns are trimmed so the split works whether NewLine is "\r\n" or "\n".
        string[] lines = Run("3001=100,3002=220.1,3010=4700").Split('\n').Select(line => line.TrimEnd('\r')).ToArray();
        // SIM_LOADS lists no load for channels 3003 to 3009, so they read open, 9.9E+37.
        string[] open = Enumerable.Repeat("9.9E+37", 7).ToArray();
        string[] expected = new[] { "100", "220.1" }.Concat(open).Append("4700").ToArray();
        Assert.Equal(expected, Readings(lines, "First Scan Results"));
        Assert.Equal(expected, Readings(lines, "Second Scan Results"));
        string[] third = Readings(lines, "Third Scan Results");
        // 220.1 has no exact 32-bit float, so a reading sent as one widens to 220.10000610351562,
        // while 100 and 4700 stay exact.
        Assert.Equal(new[] { "100", "220.10000610351562" }, third.Take(2));
        Assert.Equal(9.9E+37, double.Parse(third[2]), 9.9E+37 * 1e-7);
        Assert.Equal("4700", third[9]);
    }

    [Fact]
    public void ReportsASettingThatDoesNotParse()
    {
        string output = Run("3001=heavy");
        Assert.Contains("SIM_LOADS: 'heavy' is not a number." + Environment.NewLine + "Done - Press Enter to Exit", output);
        Assert.Contains("not 'Maker,Model'." + Environment.NewLine + "Done", Run("", "Maker,Model"));
    }
}
