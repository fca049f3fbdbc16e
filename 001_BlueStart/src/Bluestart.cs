namespace BlueStart {
    /// <summary>
    /// Module-style static class: the instrument and the four configuration objects are shared by
    /// every step. Each step relies on the earlier ones having succeeded in the order set by
    /// PerformExampleMeasurement.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule()]
    internal sealed class BlueStart {
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855 instrument;
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.BluetoothProfileConfiguration bluetoothProfileConfiguration;
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.BluetoothConfiguration bluetoothConfiguration;
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.TestSetConfiguration testSetConfiguration;
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.MeasurementConfiguration measurementConfiguration;

        [System.STAThread()]
        public static void Main() {
            System.Console.Clear();
            System.Console.ForegroundColor = System.ConsoleColor.Cyan;
            System.Console.WriteLine("************************");
            // The version shown comes from the assembly information through the My application
            // object.
            System.Console.WriteLine("*  BlueStart V" + My.MyProject.Application.Info.Version.ToString() + "  *");
            System.Console.WriteLine("************************");
            System.Console.ForegroundColor = System.ConsoleColor.White;
            System.Console.WriteLine("An example program in Visual Basic 2005 for use with the");
            System.Console.WriteLine("Rendalor MT8855A Audio Test Set\r\n");

            Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode status = PerformExampleMeasurement();
            // The user is prompted to press Return only on failure; a successful run exits
            // straight after the measurement loop ends.
            if (status != Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success) {
                ReportStatus(status);
                System.Console.WriteLine("Press Return key to exit program.");
                System.Console.ReadLine();
            }

            // Clean up and close resources
            if ((instrument != null)) {
                instrument.Close();
            }
        }

        // The function performs example measurements on the DUT
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode PerformExampleMeasurement() {
            Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode status = ConnectToTestSet();
            if (status != Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success) {
                return status;
            }

            // Event handlers are attached after the instrument object exists and before any
            // inquiry or connection, so those events can be reported from the start.
            SetUpEventHandling();

            status = SetUpBluetoothProfileConfiguration();
            // Comparing with 0 here is the same test as comparing with Success elsewhere, which
            // means Success has the value 0.
            if (status != 0) {
                return status;
            }

            status = SetUpBluetoothConfiguration();
            if (status != 0) {
                return status;
            }

            status = SetUpTestSetConfiguration();
            if (status != 0) {
                return status;
            }

            status = SetUpMeasurementConfiguration();
            if (status != 0) {
                return status;
            }

            // The MT8855A is ready to perform measurements on a DUT
            status = ConnectToDut();
            if (status != 0) {
                return status;
            }

            status = RunMeasurement();
            return status;
        }

        // Reports the status code
        private static void ReportStatus(Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode status) {
            System.Console.WriteLine("Reported status: " + status.ToString());
        }

        // Sets up event handling
        private static void SetUpEventHandling() {
            System.Console.WriteLine("Do you wish to monitor test set events (Y or N)?");
            if (System.Console.ReadKey().Key == System.ConsoleKey.Y) {
                System.Console.WriteLine();
                // Handlers are attached only when the user answers Y and are never removed. The
                // handlers reset the console colour to White after writing.
                instrument.BluetoothInquiryUpdate += BluetoothInquiryEventHandler;
                instrument.BluetoothConnectionUpdate += BluetoothConnectionStateEventHandler;
            }
        }

        // Bluetooth inquiry event handler function
        private static void BluetoothInquiryEventHandler(Rendalor.SELNOVAN.MT8855x.TestSet.MT8855 sender, Rendalor.SELNOVAN.MT8855x.TestSet.BluetoothInquiryUpdateEventArgs e) {

            System.Console.ForegroundColor = System.ConsoleColor.Green;
            System.Console.WriteLine("\r\n>>> EVENT <<< - Bluetooth inquiry status has changed: " + e.InquiryStatus.ToString());
            System.Console.ForegroundColor = System.ConsoleColor.White;
        }

        // Bluetooth connection state change event handler function
        private static void BluetoothConnectionStateEventHandler(Rendalor.SELNOVAN.MT8855x.TestSet.MT8855 sender, Rendalor.SELNOVAN.MT8855x.TestSet.BluetoothConnectionUpdateEventArgs e) {

            System.Console.ForegroundColor = System.ConsoleColor.Yellow;
            System.Console.WriteLine("\r\n>>> EVENT <<< - Bluetooth connection state has changed: " + e.ConnectionState.ToString());
            System.Console.ForegroundColor = System.ConsoleColor.White;
        }

        // The function makes a USB connection to the MT8855A and
        //  creates the instrument object
        public static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode ConnectToTestSet() {
            ushort errorCode = default;
            string msg;
            uint numberOfTestSets = default;
            uint sysErr = default;
            Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode status = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success;

            System.Console.WriteLine("Establishing USB connection to test set:");

            msg = null;
            // The count and the error outputs are all printed, but only numberOfTestSets decides
            // whether to go ahead; a nonzero errorCode or sysErr on its own does not stop the
            // connection.
            Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.FindTestSets(ref numberOfTestSets, ref errorCode, ref sysErr, ref msg);

            System.Console.WriteLine("Number of test sets found: {0}", numberOfTestSets);
            if (errorCode != 0) {
                System.Console.WriteLine("Error code: {0}", errorCode);
            }

            if (sysErr != 0) {
                System.Console.WriteLine("sysErr: {0}", sysErr);
            }

            if ((msg != null)) {
                System.Console.WriteLine("msg: {0}", msg);
            }

            // If no test set is found, instrument stays null and TestSetNotFound is returned.
            // This stops PerformExampleMeasurement before any call that uses instrument.
            if (numberOfTestSets > 0) {
                System.Console.WriteLine("Connecting to test set:");

                // Specify 0 for the offset, meaning the first instrument in the list will be connected to.
                instrument = new Rendalor.SELNOVAN.MT8855x.TestSet.MT8855(0);

                string model = null;
                string serialNumber = null;
                Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.GetTestSetInformation(0, ref model, ref serialNumber);
                System.Console.WriteLine("Model: {0}, Serial Number: {1}", model, serialNumber);

                Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.TestSetState testSetState = instrument.CurrentTestSetState;
                System.Console.WriteLine("Current test set state: " + testSetState.ToString() + "\r\n");
            }
            else {
                status = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.TestSetNotFound;
            }
            return status;
        }

        // The function sets up the test set's Bluetooth profile configuration
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode SetUpBluetoothProfileConfiguration() {
            Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode status = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success;

            // Get the initial profile configuration
            instrument.GetBluetoothProfile(ref bluetoothProfileConfiguration);

            // Implement the configuration
            var invalidSettingsInfo = new System.Collections.Generic.List<Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.InvalidSettingInfo>();
            // The Set calls fill invalidSettingsInfo with the settings that were rejected, and
            // these are printed only when the status is not Success.
            status = instrument.SetBluetoothProfile(bluetoothProfileConfiguration, ref invalidSettingsInfo);
            if (status != Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success) {
                System.Console.WriteLine("Attempted to set an invalid Bluetooth profile configuration");
                foreach (var invalidSetting in invalidSettingsInfo) {
                    System.Console.WriteLine("Status: {0}, Setting ID: {1}, Info1: {2}, Info2: {3}", invalidSetting.status.ToString(), invalidSetting.settingId.ToString(), invalidSetting.information1, invalidSetting.information2);
                }
            }

            return status;
        }

        // The function sets up the test set's Bluetooth configuration
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode SetUpBluetoothConfiguration() {
            // Get the initial Bluetooth configuration
            instrument.GetBluetoothConfiguration(ref bluetoothConfiguration);

            // Only allow the test set to initiate connections.  This setting forces the test set
            //  to act as the master.
            bluetoothConfiguration.allowDutInitiatedConnection = false;

            // Implement the new configuration (using this overload, the testSetSetInformation is
            //  returned so we can check if the configuration was valid.
            var invalidSettingsInfo = new System.Collections.Generic.List<Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.InvalidSettingInfo>();
            Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode status = instrument.SetBluetoothConfiguration(bluetoothConfiguration, ref invalidSettingsInfo);
            if (status != Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success) {
                System.Console.WriteLine("Attempted to set an invalid Bluetooth  configuration");
                foreach (var invalidSetting in invalidSettingsInfo) {
                    System.Console.WriteLine("Status: {0}, Setting ID: {1}, Info1: {2}, Info2: {3}", invalidSetting.status.ToString(), invalidSetting.settingId.ToString(), invalidSetting.information1, invalidSetting.information2);
                }
            }
            return status;
        }

        // The function sets up the test set's configuration
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode SetUpTestSetConfiguration() {
            // Get the initial configuration
            instrument.GetTestSetConfiguration(ref testSetConfiguration);

            // We are going to use the SINAD/rx tester.
            testSetConfiguration.inputSource = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.TestSetInputSource.Line;
            testSetConfiguration.monitorSource = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.TestSetMonitorSource.AnalogueAudioInput;

            // Implement the new configuration (using this overload, the testSetSetInformation is
            //  returned so we can check if the configuration was valid.
            var invalidSettingsInfo = new System.Collections.Generic.List<Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.InvalidSettingInfo>();
            var status = instrument.SetTestSetConfiguration(testSetConfiguration, ref invalidSettingsInfo);
            if (status != Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success) {
                System.Console.WriteLine("Attempted to set an invalid test set configuration");
                foreach (var invalidSetting in invalidSettingsInfo) {
                    System.Console.WriteLine("Status: {0}, Setting ID: {1}, Info1: {2}, Info2: {3}", invalidSetting.status.ToString(), invalidSetting.settingId.ToString(), invalidSetting.information1, invalidSetting.information2);
                }
            }
            return status;
        }

        // The function sets up the test sets measurement configuration
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode SetUpMeasurementConfiguration() {
            // Get the initial configuration
            instrument.GetMeasurementConfiguration(ref measurementConfiguration);

            // Turn on level measurements to enable automatic SINAD testing
            measurementConfiguration.levelMeasurementEnabled = true;

            // Configure the multiple frequency power level measurement
            measurementConfiguration.numericMeasurementConfiguration.resolution = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.FftResolution.Normal;
            // The same reference frequency, 997, is set for both the level and the
            // frequency-response measurements.
            measurementConfiguration.numericMeasurementConfiguration.referenceFrequency = 997; // refer to programming manual for a set of accepted frequency references
                                                                                               // The list of frequencies can be populated in any order, but be aware that the frequency numbered 1
                                                                                               //  will also be displayed as SINAD (if SINAD measurement is enabled).
            measurementConfiguration.levelMeasurementConfiguration.frequency1 = 110;
            measurementConfiguration.levelMeasurementConfiguration.frequency1Enabled = true;
            measurementConfiguration.levelMeasurementConfiguration.frequency2 = 330;
            measurementConfiguration.levelMeasurementConfiguration.frequency2Enabled = true;
            measurementConfiguration.levelMeasurementConfiguration.frequency3 = 3300;
            measurementConfiguration.levelMeasurementConfiguration.frequency3Enabled = true;
            measurementConfiguration.levelMeasurementConfiguration.frequency4 = 15500;
            measurementConfiguration.levelMeasurementConfiguration.frequency4Enabled = true;

            // Configure the frequency response measurement
            measurementConfiguration.frequencyResponseMeasurementEnabled = true;

            // Configure the frequency response measurement
            measurementConfiguration.frequencyResponseMeasurementConfiguration.referenceFrequency = 997; // refer to programming manual for a set of accepted frequency references
            // Nine points between 300 and 3000 Hz; the display loop prints as many points as the
            // result's numberOfPoints reports.
            measurementConfiguration.frequencyResponseMeasurementConfiguration.NumberOfFrequencySteps = 9;
            measurementConfiguration.frequencyResponseMeasurementConfiguration.StartFrequency = 300;
            measurementConfiguration.frequencyResponseMeasurementConfiguration.StopFrequency = 3000;

            // Implement the new configuration (using this overload, a the testSetSetInformation is
            //  returned so we can check if the configuration was valid.
            var invalidSettingsInfo = new System.Collections.Generic.List<Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.InvalidSettingInfo>();
            var status = instrument.SetMeasurementConfiguration(measurementConfiguration, ref invalidSettingsInfo);
            if (status != Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success) {
                System.Console.WriteLine("Attempted to set an invalid measurement configuration");
                foreach (var invalidSetting in invalidSettingsInfo) {
                    System.Console.WriteLine("Status: {0}, Setting ID: {1}, Info1: {2}, Info2: {3}", invalidSetting.status.ToString(), invalidSetting.settingId.ToString(), invalidSetting.information1, invalidSetting.information2);
                }
            }
            return status;
        }

        // Connects to a Bluetooth device through the simulator test set
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode ConnectToDut() {
            Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode status = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success;
            bool connected = true;

            // "connected" works as a keep-trying flag: it is cleared on a successful connection or
            // when the user presses Esc. Any other key sends the loop back for a fresh inquiry.
            while (connected) {
                System.Collections.Generic.List<Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.DutBluetoothInfo> inquiryResults = null;
                status = PerformBluetoothInquiry(ref inquiryResults);
                if (status != Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success) {
                    return status;
                }
                // PerformBluetoothInquiry returns early on error, so inquiryResults is assigned
                // only on success; that return happens before this line, so the Count check is
                // reached only after a successful inquiry.
                if (inquiryResults.Count == 0) {
                    // No responses to inqiry
                    System.Console.WriteLine("No response to Bluetooth inquiry.");
                    System.Console.WriteLine("Check that DUT is discoverable.");
                    System.Console.WriteLine("Press ESC key to stop the program or any other key to repeat the inquiry.");
                    var keyInfo = System.Console.ReadKey(true);
                    if ((keyInfo.Key.Equals(System.ConsoleKey.Escape))) {
                        connected = false;
                        status = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.NoBluetoothConnection;
                    }
                }
                else {
                    // Only the first inquiry result is used; any other devices that responded are
                    // ignored.
                    System.Console.WriteLine("Connecting to DUT: {0}", inquiryResults[0].address.ToString());
                    status = instrument.ConnectToDut(inquiryResults[0].address, inquiryResults[0].friendlyName);
                    if (status != Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success) {
                        return status;
                    }
                    System.Console.Write("Connecting ");

                    // The state is polled every 500 ms until it leaves Connecting. The loop has
                    // no timeout, so if the instrument never leaves that state the program waits
                    // here indefinitely.
                    while (instrument.CurrentTestSetState == Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.TestSetState.Connecting) {
                        System.Console.Write(".");

                        // Sleep 500mS and then check the state again.  This loop will allow the connection
                        //  process to complete, or suggest that a problem has occurred.
                        System.Threading.Thread.Sleep(500);
                    }
                    System.Console.WriteLine();

                    // Any state other than Connected after the wait counts as a failed attempt.
                    // The user can then stop or retry, and a retry runs a new inquiry rather than
                    // reconnecting to the same address.
                    if (instrument.CurrentTestSetState == Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.TestSetState.Connected) {
                        System.Console.WriteLine("Connected to DUT: {0}\r\n", inquiryResults[0].address.ToString());
                        status = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success;
                        connected = false;
                    }
                    else {
                        System.Console.WriteLine("Failed to connect to DUT.");
                        System.Console.WriteLine("Check that DUT is discoverable.");
                        System.Console.WriteLine("Press Esc key to stop the program.  Press any other key to repeat the inquiry.");
                        var keyInfo = System.Console.ReadKey(true);
                        if ((keyInfo.Key.Equals(System.ConsoleKey.Escape))) {
                            connected = false;
                            status = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.NoBluetoothConnection;
                        }
                    }
                }
            }
            return status;
        }

        // Performing a Bluetooth inquiry to identify any Bluetooth devices
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode PerformBluetoothInquiry(ref System.Collections.Generic.List<Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.DutBluetoothInfo> inquiryResults) {
            Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode status = Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success;

            // Perform the inquiry
            status = instrument.PerformInquiry();
            if (status != Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success) {
                return status;
            }
            System.Console.Write("Bluetooth inquiry in progress ");

            // Normally, one would wait for an event that signals that the inquiry has completed
            //  but for this simple example, we will sleep for 500mS.

            while (instrument.CurrentTestSetState == Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.TestSetState.Inquiring) {
                System.Console.Write(".");
                System.Threading.Thread.Sleep(500);
            }
            System.Console.WriteLine();

            inquiryResults = instrument.InquiryResults;
            return status;
        }

        // The function is used to repeatedly run the measurements
        private static Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode RunMeasurement() {
            bool repeat = true;
            Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode status = default;

            while (repeat) {
                // Does a single run of the automatic measurements and returns the results
                var measStatus = instrument.RunMeasurementsOnce();

                // An error from starting a measurement ends the whole loop and is passed straight
                // back to Main. If the user presses Esc instead, the method returns status, which
                // is never assigned after its default value.
                if (measStatus != Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.StatusCode.Success) {
                    return measStatus;
                }
                else {
                    // Normally, one would wait for an event that signals that the measurement has completed
                    //  but for this simple example, we will sleep for 500mS.
                    System.Console.Write("Measurement running ");
                    // The results are read in DisplayMeasurementResults only after
                    // MeasurementsRunning returns false, so partial results are never shown.
                    while (instrument.MeasurementsRunning()) {
                        System.Console.Write(".");
                        System.Threading.Thread.Sleep(500);
                    }
                    System.Console.WriteLine("\r\n");

                    // Display the results
                    DisplayMeasurementResults();

                    System.Console.Write("Press Esc to finish or any other key to repeat the measurement: ");
                    if (System.Console.ReadKey(true).Key == System.ConsoleKey.Escape) {
                        repeat = false;
                    }
                    System.Console.WriteLine();
                }
            }
            // status keeps its default value here; it is returned only when the user ends the loop
            // normally.
            return status;
        }

        // The helper functions queries the measurement results and displays them
        private static void DisplayMeasurementResults() {
            // Query and display the multiple power level results
            var frequencyLevelResults = new Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.LevelMeasurementResult();
            instrument.GetLevelMeasurementResult(ref frequencyLevelResults);
            var frequencyResponseResults = new Rendalor.SELNOVAN.MT8855x.TestSet.MT8855.FrequencyResponseMeasurementResult();
            instrument.GetFrequencyResponseMeasurementResult(ref frequencyResponseResults);

            // The results are returned for the left and right channels
            const int width = 14;
            System.Console.WriteLine("Results: Multiple Frequency Level Measurement");
            System.Console.WriteLine("Frequency     Left          Right");
            System.Console.WriteLine("-------------------------------------");

            // The reference rows are in volts and the other rows are in dBr relative to the
            // reference. Each column is padded to 14 characters to match the header line. The
            // frequency labels come from the configuration that was written, not from values read
            // back from the instrument.
            System.Console.WriteLine((measurementConfiguration.numericMeasurementConfiguration.referenceFrequency.ToString() + " Hz (Ref.)").PadRight(width) + (Microsoft.VisualBasic.CompilerServices.Conversions.ToString(frequencyLevelResults.leftChannelReferenceResult) + " V").PadRight(width) + (frequencyLevelResults.rightChannelReferenceResult.ToString() + " V").PadRight(width));
            System.Console.WriteLine((measurementConfiguration.levelMeasurementConfiguration.frequency1.ToString() + " Hz").PadRight(width) + (frequencyLevelResults.leftChannelRelative1Result.ToString() + " dBr").PadRight(width) + (frequencyLevelResults.rightChannelRelative1Result.ToString() + " dBr").PadRight(width));
            System.Console.WriteLine((measurementConfiguration.levelMeasurementConfiguration.frequency2.ToString() + " Hz").PadRight(width) + (frequencyLevelResults.leftChannelRelative2Result.ToString() + " dBr").PadRight(width) + (frequencyLevelResults.rightChannelRelative2Result.ToString() + " dBr").PadRight(width));
            System.Console.WriteLine((measurementConfiguration.levelMeasurementConfiguration.frequency3.ToString() + " Hz").PadRight(width) + (frequencyLevelResults.leftChannelRelative3Result.ToString() + " dBr").PadRight(width) + (frequencyLevelResults.rightChannelRelative3Result.ToString() + " dBr").PadRight(width));
            System.Console.WriteLine((measurementConfiguration.levelMeasurementConfiguration.frequency4.ToString() + " Hz").PadRight(width) + (frequencyLevelResults.leftChannelRelative4Result.ToString() + " dBr").PadRight(width) + (frequencyLevelResults.rightChannelRelative4Result.ToString() + " dBr").PadRight(width));
            System.Console.WriteLine("-------------------------------------\r\n");

            // Display the frequency response results
            System.Console.WriteLine("Results: Frequency Response Measurement");
            System.Console.WriteLine("Frequency     Left          Right");
            System.Console.WriteLine("-------------------------------------");
            System.Console.WriteLine((measurementConfiguration.frequencyResponseMeasurementConfiguration.referenceFrequency.ToString() + " Hz (Ref.)").PadRight(width) + (frequencyResponseResults.leftChannelReference.ToString() + " V").PadRight(width) + (frequencyResponseResults.rightChannelReference.ToString() + " V").PadRight(width));
            // Runs numberOfPoints times, indexing frequencyPoints and both channel result arrays
            // at g, so each array must hold at least numberOfPoints entries. The subtraction is
            // done in 64-bit arithmetic; with zero points the bound is -1 and nothing is printed.
            // The checked cast throws rather than wrapping if the count does not fit in an int.
            for (int g = 0, loopTo = (int)checked(frequencyResponseResults.numberOfPoints - 1L); g <= loopTo; g++)
                System.Console.WriteLine((frequencyResponseResults.frequencyPoints[g].ToString("F0") + " Hz").PadRight(width) + (frequencyResponseResults.leftChannelResults[g].ToString() + " dBr").PadRight(width) + (frequencyResponseResults.rightChannelResults[g].ToString() + " dBr").PadRight(width));
            System.Console.WriteLine("-------------------------------------");
        }
    }
}
