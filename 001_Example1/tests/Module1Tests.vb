' Runs Module1.Main as a user would, on the simulated analyzer that the SIM_* variables set up.
Public Class Module1Tests

    ''' <summary>
    ''' Each call sets both simulator variables, captures everything Main writes, and returns it; a
    ''' Nothing identity deletes SIM_SSA_IDN, so an identity from an earlier run does not carry
    ''' over.
    ''' </summary>
    Private Shared Function Run(phaseNoise As String, Optional idn As String = Nothing) As String
        Environment.SetEnvironmentVariable("SIM_PHASE_NOISE", phaseNoise)
        Environment.SetEnvironmentVariable("SIM_SSA_IDN", idn)
        Dim output As New StringWriter()
        Console.SetOut(output)
        ' One line feed is all the input, so a single read of a line from the console finds an
        ' answer instead of waiting.
        Console.SetIn(New StringReader(vbLf))
        Module1.Main()
        Return output.ToString()
    End Function

    <Fact>
    Public Sub PrintsDriverAndInstrumentIdentity()
        Dim output = Run("-120", "Maker,PN-Model,SN-42,FW-7")
        Assert.Contains("Identifier:  SsaStandIn", output)
        Assert.Contains("InstrumentModel: PN-Model", output)
        Assert.Contains("FirmwareRevision: FW-7", output)
        Assert.Contains("Serial#: SN-42", output)
    End Sub

    <Fact>
    Public Sub PrintsTheIntegralOfTheSweep()
        Dim lines = Run("-110").Split(vbLf)
        ' The figures sit on the line after the "Integral Data is" header and are split on commas.
        Dim figures = lines(Array.FindIndex(lines, Function(l) l.StartsWith("Integral Data is")) + 1).Split(","c)
        Assert.Equal({"1000", "40000000", "-110"}, figures.Take(3))
        ' The last argument compares to two decimal places.
        Assert.Equal(-33.98, Double.Parse(figures(3)), 2)
        Assert.Equal(1.62, Double.Parse(figures(4)), 2)
        Assert.Equal("0", figures(5).Trim())
    End Sub

    <Fact>
    Public Sub DrainsTheErrorQueue()
        Assert.Contains("ErrorQuery: 0, No error", Run("-120"))
    End Sub

    <Fact>
    Public Sub ReportsFailuresAndClosesOnlyAnInitializedDriver()
        ' A non-numeric phase noise fails after initialization, so the close message is expected.
        Dim output = Run("loud")
        Assert.Contains("Exception Error:" & Environment.NewLine & "  SIM_PHASE_NOISE: 'loud' is not a number.", output)
        Assert.Contains("Closing initialized driver...", output)
        Assert.Contains("Done - Press Enter to Exit", output)

        ' An identity reply with too few fields fails earlier, so nothing is closed.
        output = Run("-120", "Maker,Model")
        Assert.Contains("SIM_SSA_IDN: an *IDN? reply needs maker, model", output)
        Assert.DoesNotContain("Closing initialized driver...", output)
        Assert.Contains("Done - Press Enter to Exit", output)
    End Sub

End Class
