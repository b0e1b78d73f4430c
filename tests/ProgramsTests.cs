/*
 * Runs each built program under mono with settings passed as environment variables, then checks
 * its printed output and, for DemodSignal, the wave file it writes. Run feeds the key presses,
 * strips zero characters and asserts a clean exit before any test inspects the text.
 * RisingCrossings turns played audio back into a rough tone frequency.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

// Runs the built programs under mono as a user would, keys on standard input, against the
// stand-ins in stubs/ (LD_LIBRARY_PATH).
public class ProgramsTests
{
    static string Run(string program, params (string Name, string Value)[] settings)
    {
        var start = new ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program))
        {
            UseShellExecute = false,
            RedirectStandardInput = true,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
        };
        foreach (var setting in settings)
            start.EnvironmentVariables[setting.Name] = setting.Value;
        using (var process = Process.Start(start))
        {
            // Two keys cover the two "Click any key" prompts a failing run can show; closing input
            // afterwards means no prompt waits forever.
            process.StandardInput.Write("  ");
            process.StandardInput.Close();
            // DisplayError prints its whole 257-byte message buffer, so trailing zero bytes are
            // removed before text comparisons.
            string output = process.StandardOutput.ReadToEnd().Replace("\0", "");
            process.WaitForExit();
            // Every run, including the no-analyzer ones, must leave standard error empty and exit
            // with code 0.
            Assert.Equal("", process.StandardError.ReadToEnd());
            Assert.Equal(0, process.ExitCode);
            return output;
        }
    }

    /// <summary>
    /// Counts negative-to-non-negative steps, about one per cycle; 1000 Hz over 5.1 seconds gives
    /// about 5100.
    /// </summary>
    static int RisingCrossings(short[] samples) =>
        Enumerable.Range(1, samples.Length - 1).Count(i => samples[i - 1] < 0 && samples[i] >= 0);

    [Fact]
    public void ZeroSpanPrintsTheCarrierInTheRunAtItsFrequencyOnly()
    {
        string output = Run("ZeroSpanCs.exe", ("PELSAVAN_SIGNALS", "5000000:-30:1000"));
        // The text before the first "Index " is a separate piece, so 20 runs give 21 pieces.
        string[] runs = output.Split(new[] { "Index " }, StringSplitOptions.None);
        Assert.Equal(21, runs.Length);
        for (int k = 0; k < 20; k++)
        {
            string[] lines = runs[k + 1].Split('\n');
            Assert.Equal(k.ToString(), lines[0]);
            string level = k == 3 ? "-30" : "-100";  // the runs go from 2 MHz in 1 MHz steps
            for (int i = 0; i < 705; i++)
            {
                string[] point = lines[i + 1].Split(' ');
                Assert.Equal(i.ToString(), point[0]);
                Assert.Equal(level, point[2]);
            }
        }
        Assert.EndsWith("Done: Click any key to Exit", output);
    }

    [Fact]
    public void ZeroSpanPrintsTheMessageAndEndsWithNoAnalyzer()
    {
        string output = Run("ZeroSpanCs.exe", ("PELSAVAN_DEVICE", "none"));
        // ZeroSpan prints the message on the same line as "Getting Data..." and ends lines with \n
        // alone, unlike DemodSignal's \r\n.
        Assert.Contains("Getting Data...No analyzer is attached\nClick any key to Exit", output);
        Assert.DoesNotContain("Index", output);
        Assert.EndsWith("Done: Click any key to Exit", output);
    }

    [Fact]
    public void DemodSignalPlaysBothStationsIntoTheWave()
    {
        string waveFile = Path.GetTempFileName();
        string output = Run("DemodSignal.exe", ("PELSAVAN_SIGNALS", "1350000:-40:1000;95500000:-30:440"), ("PELSAVAN_WAVE_FILE", waveFile));
        byte[] wave = File.ReadAllBytes(waveFile);
        File.Delete(waveFile);
        Assert.Contains("Demod Signal Playing AM_Modulation 1350 KHz\r\nDemod Signal Playing Wideband_FM_Modulation 95.500 MHz\r\n\r\nDone", output);
        // 51 blocks of a tenth of a second at 48000 Hz for each station.
        int block = 4800 * 51;
        // A 44-byte header plus two stations of 244800 two-byte samples each gives 979244 bytes.
        Assert.Equal(44 + 2 * block * 2, wave.Length);
        var samples = Enumerable.Range(0, 2 * block).Select(i => BitConverter.ToInt16(wave, 44 + 2 * i)).ToArray();
        Assert.InRange(RisingCrossings(samples.Take(block).ToArray()), 5098, 5100);
        Assert.InRange(RisingCrossings(samples.Skip(block).ToArray()), 2242, 2244);
    }

    [Fact]
    public void DemodSignalPrintsTheMessageAndEndsWithNoAnalyzer()
    {
        string output = Run("DemodSignal.exe", ("PELSAVAN_DEVICE", "none"));
        Assert.Contains("Getting Data...\r\nNo analyzer is attached\r\nClick any key to Exit", output);
        Assert.DoesNotContain("Playing", output);
    }
}
