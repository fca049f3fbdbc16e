/*
 * Tests that call BlueStart's private static steps through reflection against an MT8855 test set,
 * with Console.Out redirected into a StringWriter so each assertion can search what the program
 * printed. The constructor sets MT8855_STUB_DUTS and swaps the writer, and Dispose puts the
 * console back. Connected runs ConnectToTestSet first and closes the program's static instrument
 * afterwards, so each step runs on an open connection. The last test instead starts the built
 * BlueStart.exe under mono as a child process and reads its output.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using Rendalor.SELNOVAN.MT8855x.TestSet;
using Xunit;

namespace BlueStart.Tests {
    /// <summary>
    /// BlueStart's own steps against the stand-in, with the console output they print. The steps
    /// that wait for keys are left out; the program run without the stand-in is a child process.
    /// </summary>
    public class BlueStartTests : IDisposable {
        /// <summary>
        /// Assertions search the whole text here; xunit makes a new instance for each test, so each
        /// test sees only its own output.
        /// </summary>
        private readonly StringWriter output = new StringWriter();
        /// <summary>
        /// Saved before the constructor swaps the writer, so Dispose can restore the real console.
        /// </summary>
        private readonly TextWriter console = Console.Out;

        public BlueStartTests() {
            // Set before any connection is made; the DUT test later expects the address
            // 0002EE112233 in the connect message.
            Environment.SetEnvironmentVariable("MT8855_STUB_DUTS", "0002EE112233=Headset");
            Console.SetOut(output);
        }

        public void Dispose() => Console.SetOut(console);

        /// <summary>
        /// Runs BlueStart's ConnectToTestSet, then the body, and closes the instrument (the program's
        /// own static field) as Main does, before the test ends: xunit waits for the event worker.
        /// </summary>
        private static void Connected(Action body) {
            try {
                Assert.Equal(MT8855.StatusCode.Success, BlueStart.ConnectToTestSet());
                body();
            }
            finally {
                // The null-conditional skips Close when the field was never assigned, for example
                // when ConnectToTestSet fails early.
                Instrument?.Close();
            }
        }

        private static MT8855 Instrument => (MT8855)typeof(BlueStart).GetField("instrument", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);

        /// <summary>
        /// Returns the boxed result of a parameterless method, which Assert.Equal compares with a
        /// StatusCode value.
        /// </summary>
        private static object Step(string name) => typeof(BlueStart).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);

        [Fact]
        public void ConnectToTestSetFindsAndConnectsTheTestSet() => Connected(() => {
            Assert.True(Instrument.TestSetConnected);
            Assert.Contains("Number of test sets found: 1", output.ToString());
            Assert.Contains("Model: MT8855A, Serial Number: 0000001", output.ToString());
            Assert.Contains("Current test set state: Idle", output.ToString());
        });

        [Fact]
        public void ConfigurationAndMeasurementStepsGiveTablesForItsFrequencies() => Connected(() => {
            // Each step must return Success; they run in the order listed, with ConnectToDut last.
            foreach (var step in new[] { "SetUpBluetoothProfileConfiguration", "SetUpBluetoothConfiguration", "SetUpTestSetConfiguration", "SetUpMeasurementConfiguration", "ConnectToDut" })
                Assert.Equal(MT8855.StatusCode.Success, Step(step));
            Assert.Contains("Connected to DUT: 0002EE112233", output.ToString());

            Assert.Equal(MT8855.StatusCode.Success, Instrument.RunMeasurementsOnce());
            var watch = Stopwatch.StartNew();
            // Polls every 20 ms and gives up after 10 s, so a run that never ends fails on the
            // table checks instead of hanging.
            while (Instrument.MeasurementsRunning() && watch.ElapsedMilliseconds < 10000)
                System.Threading.Thread.Sleep(20);
            Step("DisplayMeasurementResults");
            // The stand-in's DUT is a 50 Hz to 15 kHz band-pass, in dBr to the 997 Hz reference.
            string text = output.ToString().Replace("\r", "");
            foreach (var row in new[] { "997 Hz (Ref.) 0.708 V       0.687 V", "110 Hz        -0.18 dBr     -0.18 dBr",
                                        "330 Hz        0 dBr         0 dBr", "3300 Hz       -0.01 dBr     -0.01 dBr",
                                        "15500 Hz      -3.3 dBr      -3.3 dBr", "300 Hz        0 dBr", "3000 Hz       -0.01 dBr" })
                Assert.Contains(row, text);
            int responseTable = text.IndexOf("Results: Frequency Response Measurement");
            // Counts the dBr lines from the response heading to the end of the output.
            Assert.Equal(10, text.Substring(responseTable).Split('\n').Count(line => line.Contains(" dBr")));
        });

        [Fact]
        public void RejectedMeasurementConfigurationListsItsInvalidSettings() => Connected(() => {
            // A hands-free profile ends the level frequencies at 4 kHz, so BlueStart's 15500 Hz is refused.
            var profile = new MT8855.BluetoothProfileConfiguration();
            Instrument.GetBluetoothProfile(ref profile);
            profile.profileType = MT8855.BluetoothProfileType.Hfp;
            var invalid = new System.Collections.Generic.List<MT8855.InvalidSettingInfo>();
            // Changes the profile on the instrument itself, so the next step validates against the
            // hands-free profile.
            Assert.Equal(MT8855.StatusCode.Success, Instrument.SetBluetoothProfile(profile, ref invalid));

            Assert.Equal(MT8855.StatusCode.InvalidSetting, Step("SetUpMeasurementConfiguration"));
            Assert.Contains("Attempted to set an invalid measurement configuration", output.ToString());
            Assert.Contains("Status: OutOfRange, Setting ID: ", output.ToString());
        });

        [Fact]
        public void WithoutTheStandInItReportsTheMissingDriverAndWaitsForReturn() {
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BlueStart.exe") + "\"") {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true };
            // The child inherits the rest of this process's environment but not LD_LIBRARY_PATH.
            start.EnvironmentVariables.Remove("LD_LIBRARY_PATH");
            using (var program = Process.Start(start)) {
                // Written first so the program's closing prompt receives its Return and the
                // process can exit.
                program.StandardInput.WriteLine();
                // Both streams are combined, so each message may appear on either one.
                string text = program.StandardOutput.ReadToEnd() + program.StandardError.ReadToEnd();
                Assert.True(program.WaitForExit(20000));
                Assert.Contains("Number of test sets found: 0", text);
                Assert.Contains("Error code: 12", text);
                Assert.Contains("msg: MT8855A driver not installed.", text);
                Assert.Contains("Reported status: TestSetNotFound", text);
                Assert.EndsWith("Press Return key to exit program.", text.TrimEnd());
            }
        }
    }
}
