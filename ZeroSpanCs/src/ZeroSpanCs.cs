/*
 * Runs a zero-span spectrum analyzer measurement through the RalroRen library. Main builds a
 * connection buffer and a parameter struct and hands them to startZeroSpan, which initializes,
 * connects, loads default parameters, then runs 20 sweeps at rising center frequencies, printing
 * 705 time/amplitude points per sweep. Any nonzero status ends the run early and goes to
 * DisplayError, which asks the library for its message text. Main disconnects afterwards whether
 * or not an error occurred.
 */
using System;
using System.Text;
using RalroRen;

namespace ZeroSpanCs
{
    class ZeroSpanCs
    {
        static void Main(string[] args)
        {
            RalroRenCls BirdShCS = new RalroRenCls();
            short Timeout = 1000;

            int Result = 0;

            // VBSH connection device settings
            byte[] DeviceConnection = new byte[100];

            RalroRen.RalroRenCls.shSaParameters_t SaParameters = new RalroRen.RalroRenCls.shSaParameters_t();
            // The six-element counter arrays are allocated here so the struct carries them into
            // the library calls.
            SaParameters.Counters.CountersEnable = new bool[6];
            SaParameters.Counters.CountersFrequency = new double[6];

            // Main Code:

            Console.Write("SA Zero Span Measurement:   ");

            Console.Write("Getting Data...");

            // Get Specific Traces
            Result = startZeroSpan(BirdShCS, DeviceConnection, SaParameters, Timeout);
            // startZeroSpan returns the first nonzero library status, or 0 after all sweeps
            // finish.
            if (Result != 0)
            {
                DisplayError(BirdShCS, Result);
            }

            // Disconnect from device
            BirdShCS.VbshDisconnect(DeviceConnection);

            // Exit Message
            Console.Write("Done: Click any key to Exit");
            Console.ReadKey();
        }

        private static int DisplayError(RalroRenCls BirdShCS, int ErrorCode)
        {
            RalroRen.RalroRenCls.shErrorData ErrorData = new RalroRen.RalroRenCls.shErrorData();
            ASCIIEncoding AsciiEncoding = new System.Text.ASCIIEncoding();
            // The library fills this 256-byte buffer, and GetString decodes all 256 bytes rather
            // than stopping at a terminator.
            ErrorData.ErrorMessage = new byte[256];

            // The error code is set before the call so the lookup refers to the failing status.
            ErrorData.ErrorCode = ErrorCode;
            BirdShCS.VbshGetLastError(ref ErrorData);
            Console.Write(AsciiEncoding.GetString(ErrorData.ErrorMessage));
            Console.Write("\nClick any key to Exit\n");
            Console.ReadKey();
            return 0;
        }
        private static int startZeroSpan(RalroRenCls BirdShCS, byte[] DeviceConnection, RalroRenCls.shSaParameters_t SaParameters, short Timeout)
        {
            // Data
            RalroRenCls.shSaData_t SaData = new RalroRenCls.shSaData_t();
            // The 705-element arrays match the fixed count the display loop reads back after each
            // sweep.
            SaData.FreqData = new double[705];
            SaData.TimeData = new float[705];
            SaData.SweepData = new float[705];

            // Error Reporting
            int Result = 0;

            // Initialize measure
            Result = BirdShCS.VbshInitialize();
            if (Result != 0)
            {
                return Result;
            }

            // Default Connection
            Result = BirdShCS.VbshConnectDefault(ref DeviceConnection);
            if (Result != 0)
            {
                return Result;
            }

            // Setup Default Sa Parameters
            Result = BirdShCS.VbshSaParametersInit(ref SaParameters);
            if (Result != 0)
            {
                return Result;
            }

            // Select Measurement
            SaParameters.MeasureId = RalroRenCls.shSaMeasureId.SaZeroSpanId;
            SaParameters.ZeroSpan.SweepTime = 1;
            SaParameters.SaConfigParameters.CenterFrequency = 1e6;
            // Single free-run trigger mode means each VbshSaStart yields one sweep, which is why
            // the loop starts, reads and stops once per pass.
            SaParameters.SaTriggerParameters.TriggerMode = RalroRenCls.shSaTriggerModes.TriggerModeFreeSingle;

            for (int k = 0; k < 20; k++)
            {
                var stmp = "Index " + k + "\n";
                Console.Write(stmp);

                // The frequency is raised before each start, so the first sweep runs at 2 MHz and
                // the twentieth at 21 MHz.
                SaParameters.SaConfigParameters.CenterFrequency = SaParameters.SaConfigParameters.CenterFrequency + 1e6;

                Result = BirdShCS.VbshSaStart(DeviceConnection, SaParameters);
                if (Result != 0)
                {
                    return Result;
                }

                // add 100 to the sweep time for a "reasonable" timeout
                short SaTimeout = (short)(SaParameters.ZeroSpan.SweepTime + 100);
                // With SweepTime 1 the read timeout is 1 + 100 = 101.
                Result = BirdShCS.VbshSaGetData(DeviceConnection, ref SaData, SaTimeout);
                if (Result != 0)
                {
                    return Result;
                }

                // Display the data

                for (int i = 0; i < 705; i++)
                {
                    stmp = i + " " + SaData.TimeData[i] + " " + SaData.SweepData[i] + "\n";
                    Console.Write(stmp);
                }

                // Stop uses the fixed Timeout from Main (1000), not the sweep-derived value.
                Result = BirdShCS.VbshSaStop(DeviceConnection, Timeout);
                if (Result != 0)
                {
                    return Result;
                }

                Console.Write("getting more data...\n");
            }

            return 0;
        }

    }
}
