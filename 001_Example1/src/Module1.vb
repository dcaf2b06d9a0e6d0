' Drives a signal source analyzer in simulation through its IVI-COM driver. It prints driver and
' instrument identity, sets up the phase noise application for a single sweep over a fixed offset
' range, and runs one acquisition. After the sweep completes, it switches Measurement1's X axis to
' frequency offset, turns on the band marker, and prints the integrated figures. It then restores
' the axis and marker and drains the error queue through ReadInstrumentError. Any exception skips
' the remaining steps and prints its message, and the driver is closed afterwards only if it was
' initialized.
Imports System
Module Module1

 Sub Main()
        

    Dim Ssa As New Agilent.AgilentSsa.Interop.AgilentSsaClass
    Dim yUnits As Double
    Dim xFrom As Double
    Dim xTo As Double
    Dim dTotal As Double
    Dim dRMSNoise As Double
    Dim dRMSSpur As Double


    Try
        Console.WriteLine("Identifier:  " & Ssa.Identity.Identifier)
        Console.WriteLine("Revision: " & Ssa.Identity.Revision)
        Console.WriteLine("Description: " & Ssa.Identity.Description)
       
        'Initialize

        'The first parameter can be either "ResourceString" or "Logical Name" to 
        '  identify your instrument   

        Ssa.Initialize("GPIB0::17::INSTR", True, True, "Simulate=true")

        Console.WriteLine("InstrumentModel: " & Ssa.Identity.InstrumentModel)
        Console.WriteLine("FirmwareRevision: " & Ssa.Identity.InstrumentFirmwareRevision)
        Console.WriteLine("Serial#: " & Ssa.System.SerialNumber)

        Console.WriteLine("")

        Ssa.Trigger.SOPCEnabled = True
        Ssa.Status.Clear()

        Ssa.Application.PhaseNoise.Display.Enabled = True
        Ssa.Display.ActiveWindow = Agilent.AgilentSsa.Interop.AgilentSsaApplicationEnum.AgilentSsaApplicationPhaseNoise
        Ssa.Display.Maximize = True

        ' Set Application Frequency Properties
        Ssa.Application.PhaseNoise.Frequency.Band = Agilent.AgilentSsa.Interop.AgilentSsaFrequencyBandEnum.AgilentSsaFrequencyBand10MHz
        Ssa.Application.PhaseNoise.Frequency.StartOffset = 1000
        Ssa.Application.PhaseNoise.Frequency.StopOffset = 40000000

        ' Application Acquisition Properties
        Ssa.Application.PhaseNoise.Acquisition.SweepModeContinuous = False

        ' Set Trigger
        Ssa.Application.PhaseNoise.Trigger.Source = Agilent.AgilentSsa.Interop.AgilentSsaAppTriggerSourceEnum.AgilentSsaAppTriggerSourceImmediate

        'Acquire Data
        Ssa.Application.PhaseNoise.Measurements.Initiate()
        ' With continuous sweep off, Initiate starts a single sweep, and this call blocks until
        ' the instrument reports the operation complete, with 100000 as its timeout, so the
        ' integral read below works on a finished sweep.
        Ssa.System.WaitForOperationComplete(100000)

        'set the X axis to Freq Offset domain and read the integral data
        CType(Ssa.Application.PhaseNoise.Measurements.Item("Measurement1"), Agilent.AgilentSsa.Interop.IAgilentSsaPNMeasurement).Function.DomainX = Agilent.AgilentSsa.Interop.AgilentSsaAnalysisDomainEnum.AgilentSsaAnalysisDomainFreqOffset
        ' The band marker is turned on before IntegralData is called, and xFrom and xTo come back
        ' filled from that call.
        CType(Ssa.Application.PhaseNoise.Measurements.Item("Measurement1"), Agilent.AgilentSsa.Interop.IAgilentSsaPNMeasurement).BandMarkerX.Enabled = True

        ' All six variables are filled by reference, and the output below prints them in this same
        ' order as one comma-separated line.
        CType(Ssa.Application.PhaseNoise.Measurements.Item("Measurement1"), Agilent.AgilentSsa.Interop.IAgilentSsaPNMeasurement).Function.IntegralData(xFrom, xTo, yUnits, dTotal, dRMSNoise, dRMSSpur)


        Console.WriteLine("Integral Data is")
        Console.Write(xFrom)
        Console.Write(",")
        Console.Write(xTo)
        Console.Write(",")
        Console.Write(yUnits)
        Console.Write(",")
        Console.Write(dTotal)
        Console.Write(",")
        Console.Write(dRMSNoise)
        Console.Write(",")
        Console.Write(dRMSSpur)


        'set the X axis to Freq domain and bandMarker OFF
        CType(Ssa.Application.PhaseNoise.Measurements.Item("Measurement1"), Agilent.AgilentSsa.Interop.IAgilentSsaPNMeasurement).Function.DomainX = Agilent.AgilentSsa.Interop.AgilentSsaAnalysisDomainEnum.AgilentSsaAnalysisDomainFrequency
        ' Restored only after printing, so an exception earlier leaves the axis in frequency
        ' offset and the band marker on.
        CType(Ssa.Application.PhaseNoise.Measurements.Item("Measurement1"), Agilent.AgilentSsa.Interop.IAgilentSsaPNMeasurement).BandMarkerX.Enabled = False


        ReadInstrumentError(Ssa)

    Catch e As Exception
        Console.WriteLine()
        Console.WriteLine("Exception Error:")
        Console.WriteLine("  " & e.Message)
    End Try

    'Close Component
    If Ssa.Initialized Then
        Console.WriteLine()
        Console.WriteLine("Closing initialized driver...")
        'Close ends remote display access.
        Ssa.Close()
    End If

    Console.WriteLine()
    Console.Write("Done - Press Enter to Exit ")
    Console.ReadLine()

  End Sub

  Sub ReadInstrumentError(ByVal driver As Ivi.Driver.Interop.IIviDriver)
        '**********************************************
        'read queued Instrument errors
        '**********************************************
        Dim code As Object = 999
        Dim message As Object = Nothing

        Console.WriteLine()
        ' Starting code at 999 makes the loop run at least once. Each ErrorQuery call overwrites
        ' code and message by reference, and the loop ends after the call that returns code 0,
        ' whose line is still printed.
        While code <> 0
            'ReadError (reads error Id and associated error message
            driver.Utility.ErrorQuery(code, message)
            Console.WriteLine("ErrorQuery: {0}, {1}", code, message)
        End While
    End Sub

End Module
