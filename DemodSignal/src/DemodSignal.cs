/*
 * Connects to a device through a shared RalroRenCls instance, runs a demodulated-signal
 * measurement twice (AM at 1350 kHz, then wideband FM at 95.5 MHz), and plays the demodulated
 * samples as audio. Main owns the connection buffer and the parameter and data structures and
 * passes them to startDemodSignal. For each band, startDemodSignal initializes, configures,
 * starts, pulls 51 blocks through GetDemodData, and then stops. Any non-zero error code ends the
 * run early, and Main reports it through DisplayError.
 */
using System;
using System.Text;
using RalroRen;

namespace DemodSignal
{
    sealed class DemodSignal
    {
        /// <summary>
        /// Single static instance that every method uses for all device, measurement and audio
        /// calls.
        /// </summary>
        private static RalroRenCls MyVbClass = new RalroRenCls();

        [STAThread]
        public static void Main()
        {
            // Buffer of 101 bytes, filled by VbshConnectDefault and then handed to every later
            // device call.
            byte[] DeviceConnection = new byte[101];
            RalroRenCls.shSaDemodData_t DemodData = new RalroRenCls.shSaDemodData_t();
            RalroRenCls.shSaParameters_t SaParameters = new RalroRenCls.shSaParameters_t();
            int ErrorCode;
            short Timeout = 1000;
            ErrorCode = 0;


            // 20001 elements; GetDemodData caps DemodDataCount at 20000, so the count never
            // exceeds this buffer.
            DemodData.DemodData = new short[((1000 * 20) + 1)];
            SaParameters.Counters.CountersEnable = new bool[7];
            SaParameters.Counters.CountersFrequency = new double[7];


            Console.Write("SA Demod Signal Measurement:   \r\n");

            Console.Write("Getting Data...\r\n");

            ErrorCode = MyVbClass.VbshConnectDefault(ref DeviceConnection);
            if (ErrorCode != 0)
            {
                DisplayError(ErrorCode);
                return;
            }



            // ModType 1 selects AM and 2 selects wideband FM; any other value falls through to the
            // narrowband FM branch, which Main never requests.
            ErrorCode = startDemodSignal(DeviceConnection, ref SaParameters, DemodData, Timeout, 1);
            if (ErrorCode != 0)
            {
                DisplayError(ErrorCode);
                return;
            }


            ErrorCode = startDemodSignal(DeviceConnection, ref SaParameters, DemodData, Timeout, 2);
            if (ErrorCode != 0)
            {
                DisplayError(ErrorCode);
                return;
            }

            ErrorCode = MyVbClass.VbshDisconnect(DeviceConnection);
            if (ErrorCode != 0)
            {
                DisplayError(ErrorCode);
                return;
            }

            Console.Write("\r\nDone: Click any key to Exit\r\n");
            Console.ReadKey();

        }

        /// <summary>
        /// Fills ErrorData from VbshGetLastError, decodes the whole 257-byte message buffer as
        /// ASCII, and waits for a key before returning. It always returns 0, and callers ignore the
        /// result.
        /// </summary>
        private static int DisplayError(int ErrorCode)
        {
            ASCIIEncoding ASCII = new ASCIIEncoding();
            RalroRenCls.shErrorData ErrorData = new RalroRenCls.shErrorData();
            ErrorData.ErrorMessage = new byte[257];
            ErrorData.ErrorCode = ErrorCode;
            MyVbClass.VbshGetLastError(ref ErrorData);
            Console.Write(ASCII.GetString(ErrorData.ErrorMessage));

            Console.Write("\r\nClick any key to Exit\r\n");
            Console.ReadKey();

            return 0;
        }

        /// <summary>
        /// SaParameters is passed by ref, so values written by VbshSaParametersInit and the band
        /// settings stay visible to Main after the call.
        /// </summary>
        private static int startDemodSignal(byte[] DeviceConnection, ref RalroRenCls.shSaParameters_t SaParameters, RalroRenCls.shSaDemodData_t SaDemodData, short TimeOut, int ModType)
        {
            int frequency_KHz;
            int frequency_MHz;


            int ErrorCode;

            int counter;


            frequency_KHz = 1000;
            // frequency_MHz is 1,000,000. So 1350 * frequency_KHz = 1,350,000, and 95500 *
            // frequency_KHz = 95,500,000, which is printed as 95.500 MHz.
            frequency_MHz = 1000 * frequency_KHz;


            // Initialize and ParametersInit run on every call, so the second band starts from
            // reset defaults before its own fields are set.
            ErrorCode = MyVbClass.VbshInitialize();
            if (ErrorCode != 0)
            {
                return ErrorCode;
            }


            ErrorCode = MyVbClass.VbshSaParametersInit(ref SaParameters);
            if (ErrorCode != 0)
            {
                return ErrorCode;
            }

            SaParameters.MeasureId = RalroRenCls.shSaMeasureId.SaDemodSignalId;

            if (ModType == 1)
            {

                SaParameters.SaConfigParameters.FrequencySpan = 10 * frequency_KHz;
                SaParameters.SaConfigParameters.CenterFrequency = 1350 * frequency_KHz;
                SaParameters.DemodSignal.ModulationType = RalroRenCls.shSaDemodBands.AM_Modulation; // Play AM Band

                Console.Write("Demod Signal Playing AM_Modulation 1350 KHz\r\n");

            }
            else if (ModType == 2)
            {

                SaParameters.SaConfigParameters.FrequencySpan = 10 * frequency_MHz;
                SaParameters.SaConfigParameters.CenterFrequency = 95500 * frequency_KHz;
                SaParameters.DemodSignal.ModulationType = RalroRenCls.shSaDemodBands.Wideband_FM_Modulation; // Play WideFM Band

                Console.Write("Demod Signal Playing Wideband_FM_Modulation 95.500 MHz\r\n");

            }
            else
            {

                SaParameters.SaConfigParameters.FrequencySpan = 1 * frequency_MHz;
                SaParameters.SaConfigParameters.CenterFrequency = 6000 * frequency_KHz;
                SaParameters.DemodSignal.ModulationType = RalroRenCls.shSaDemodBands.Narrowband_FM_Modulation; // Play NarrowFM Band
                Console.Write("Demod Signal Playing Narrowband_FM_Modulation\r\n");

            }

            // These settings are the same for all three bands and are applied after the
            // band-specific span, center and modulation.
            SaParameters.SaConfigParameters.PreampAttenuation = RalroRenCls.shSaPreampAttenSettings.PreampOffAtten00dB;
            SaParameters.SaConfigParameters.ResolutionBandwidth = RalroRenCls.shSaBwSettings.BwAuto;
            SaParameters.SaTriggerParameters.TriggerMode = RalroRenCls.shSaTriggerModes.TriggerModeFreeRep;


            ErrorCode = MyVbClass.VbshSaStart(DeviceConnection, SaParameters);
            if (ErrorCode != 0)
            {
                return ErrorCode;
            }

            // Audio is opened only after VbshSaStart succeeds, and both the error path and the
            // normal path close it before stopping the measurement.
            MyVbClass.VbshOpenAudio();

            counter = 0;

            // Do-while with counter running from 0 through 50, so there are 51 reads.
            do
            {

                ErrorCode = GetDemodData(DeviceConnection, ref SaDemodData, TimeOut);
                if (ErrorCode != 0)
                {
                    // Audio is closed before the measurement is stopped, and VbshSaStop's result
                    // is ignored here so that the read error is the one returned.
                    MyVbClass.VbshCloseAudio();
                    MyVbClass.VbshSaStop(DeviceConnection, TimeOut);
                    return ErrorCode;
                }

                counter = counter + 1;

            }
            while (counter <= 50);

            MyVbClass.VbshCloseAudio();

            ErrorCode = MyVbClass.VbshSaStop(DeviceConnection, TimeOut);


            if (ErrorCode != 0)
            {
                return ErrorCode;
            }



            return 0;
        }

        private static int GetDemodData(byte[] DeviceConnection, ref RalroRenCls.shSaDemodData_t SaDemodData, short Timeout)
        {
            int ErrorCode = 0;

            ErrorCode = MyVbClass.VbshSaGetDemodData(DeviceConnection, ref SaDemodData, Timeout);
            if (ErrorCode != 0)
            {
                return ErrorCode;
            }


            // Caps the count at the 20000 samples that fit in the buffer allocated in Main, for
            // example reducing a count of 25000 to 20000.
            if (SaDemodData.DemodDataCount > 20000)
            {

                SaDemodData.DemodDataCount = 20000;
            }


            // A count of zero or less skips playback and still returns 0, so the loop continues.
            if (SaDemodData.DemodDataCount > 0)
            {

                ErrorCode = MyVbClass.VbshPlayAudioData(SaDemodData);
                if (ErrorCode != 0)
                {

                    return ErrorCode;
                }
            }



            return 0;

        }

    }
}
