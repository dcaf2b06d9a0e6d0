using System;
using Agilent.Agilent34410.Interop;
using Agilent.Agilent34980A.Interop;
using Ivi.Visa.Interop;

public class App 
{
	[STAThread]
	public static void Main(string[] args)
	{
		Agilent34410Class meter = new Agilent34410Class();
		Agilent34980AClass switch_ = new Agilent34980AClass();
		
		try
		{
			string options = "Cache=true, InterchangeCheck=false, QueryInstrStatus=false, "
				+ "RangeCheck=true, RecordCoercions=false, Simulate=true";

			meter.Initialize("TCPIP0::dmm.example::inst0::INSTR", false, true, options);
			meter.Status.Clear();

			switch_.Initialize("TCPIP0::203.0.113.10::inst0::INSTR", false, true, options);
			switch_.Status.Clear();
			
			Console.WriteLine("  Drivers Initialized");
			
			string revision = meter.Identity.Revision;
			Console.WriteLine("Revision:    {0}", revision);

			string manufacturer = meter.Identity.Vendor;
			Console.WriteLine("Vendor:      {0}", manufacturer);

			string desc = meter.Identity.Description;
			Console.WriteLine("Description: {0}", desc); 
			
			string modelNum = meter.Identity.InstrumentModel;
			Console.WriteLine("Model:       {0}", modelNum);
			
			string firmwareRev = meter.Identity.InstrumentFirmwareRevision;
			Console.WriteLine("FirmwareRev: {0}\n", firmwareRev);

			//turn off the DMM portion of the 34980A
			if (switch_.System.DMMInstalled) {
				switch_.System.DMMEnabled = false;
			}
			
			// turn on the GUARD and open cold switching relays
			switch_.Route.Close("2807");
			
			// configure the 34410A for a resistance measurement
			meter.Resistance.Configure(-1 , Agilent34410ResolutionEnum.Agilent34410ResolutionDefault);
		
			// set the trigger to the external trigger mode
			meter.Trigger.TriggerSource = Agilent34410TriggerSourceEnum.Agilent34410TriggerSourceExternal;

			// set the trigger count to 10
			meter.Trigger.TriggerCount = 10;
			
			// arm the 34410A to accept a trigger from the switch.
			meter.Measurement.Initiate();
			
			// read back the trigger count
			long triggerCount = meter.Trigger.TriggerCount;

            // set the scan list to use the first ten slots
			switch_.Scan.ScanList = "3001:3010";
			
			// send this command only if the driver is not in simulated mode
			if ( !meter.DriverOperation.Simulate ) {
				// Specify that the external trigger for the switch is the 34410A's
				// trigger output			
				((IFormattedIO488)switch_.System.IO).IO.WriteString( "ROUT:CHAN:ADV:SOUR EXT" );
			}
			
			// set 34410A to use autoranging for a measurement
			meter.FResistance.AutoRange = Agilent34410AutoRangeEnum.Agilent34410AutoRangeOn;

			// arm the 34980A and start the scan.  the 34410A will be triggered after
			// each channel is scanned.
			switch_.Measurement.Initiate();
			switch_.System.WaitForOperationComplete( 50000 ); 

			// fetch the readings and display
			double[] vals1 = meter.Measurement.Fetch() ;
			Console.WriteLine("\nFirst Scan Results");
			for( int i=0; i<vals1.Length; i++ ) 
				Console.WriteLine("{0}",vals1[i]);                        

			// now take resistance readings on the first ten channels 
			switch_.Route.set_FWire( "3001:3010", true );

			// change the 34410A to measure four-wire resistance
			meter.Measurement.MeasurementFunction = Agilent34410MeasurementFunctionEnum.Agilent34410MeasurementFunctionFourWireResistance;

			// change the 34410A to use autoranging
			meter.FResistance.AutoRange = Agilent34410AutoRangeEnum.Agilent34410AutoRangeOn;
			
			// arm the 34410A to accept a trigger from the switch
			meter.Measurement.Initiate();
			
			// read back the trigger count
			triggerCount = meter.Trigger.TriggerCount;

			// arm the 34980A and start the scan.  the 34410A will be triggered after
			// each channel is scanned
			switch_.Measurement.Initiate();
			switch_.System.WaitForOperationComplete( 3000 );
			
			// use the ASCII output format
			meter.DataFormat.DataFormat = Agilent34410DataFormatEnum.Agilent34410DataFormatASCii;
			
			// wait for all ten readings to become available.  fetch the data.
			if ( waitForData( meter, 10, 2000 ) ) {
				double[] vals2 = meter.Measurement.RemoveReadings( 10 );
				Console.WriteLine("\nSecond Scan Results");
				for( int i=0; i<vals2.Length; i++ ) Console.WriteLine("{0}",vals2[i]);                        
			} 
			else {
				if ( !meter.DriverOperation.Simulate ) {
					Console.WriteLine("ERROR: 2nd Group: 10 readings did not become available!!  Exiting.");
				}
				return;
			}

			// pause for switching readiness     
			meter.System.WaitForOperationComplete(3);

			// now do a third scan with the first 10 relays
			meter.Measurement.Initiate();
			triggerCount = meter.Trigger.TriggerCount;
			switch_.Measurement.Initiate();
			switch_.System.WaitForOperationComplete( 3000 );
			
			// use the SREAL output format
			meter.DataFormat.DataFormat = Agilent34410DataFormatEnum.Agilent34410DataFormatSREAL;
			if ( waitForData( meter, 10, 2000 ) ) {
				double[] vals2 = meter.Measurement.RemoveReadings( 10 );
				Console.WriteLine("\nThird Scan Results");
				for( int i=0; i<vals2.Length; i++ ) Console.WriteLine("{0}",vals2[i]);                        
			}
			else {			
				Console.WriteLine("ERROR: 3rd Group: 10 readings did not become available!!  Exiting.");
				return;
			}
		}
		catch(Exception ex)
		{
			Console.WriteLine(ex.Message);
		}
		finally
		{
			if (meter.Initialized) meter.Close();
			if (switch_.Initialized) switch_.Close();
			
			Console.WriteLine("Done - Press Enter to Exit");
			Console.ReadLine();
		}
	}

	//***************************************************************************
	// this function waits for readings to become available in the instrument's memory
	// and returns true when they are found.  it return false if it gives up
	// after attempting a specified number of tries
	//***************************************************************************
	private static bool waitForData( IAgilent34410 driver, int howMany, int numTrys )
	{
		int count = 0;
		int trys = 0;

		while( count < howMany ) {
			count = driver.Measurement.get_ReadingCount( Agilent34410MemoryTypeEnum.Agilent34410MemoryTypeDefault );
			trys++;
			if ( trys > numTrys ) {
				return false;
			}
		}

		if ( count != howMany ) {
			return( false );
		} 
		else {
			return( true );
		}
	}
}
