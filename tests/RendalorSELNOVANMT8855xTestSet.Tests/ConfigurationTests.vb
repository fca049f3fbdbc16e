Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports Rendalor.SELNOVAN.MT8855x.TestSet.MT8855
Imports Xunit

''' <summary>
''' The configuration jobs of MT8855 on the stand-in: a good value is sent to the test set and
''' reads back; an out-of-range one comes back in the invalid-settings list.
''' </summary>
Public Class ConfigurationTests

    ''' <summary>
    ''' Takes the settingId of each entry in the shared invalid list, in the order the Set calls
    ''' appended them. The expected arrays in the tests depend on that order, for example
    ''' LineOutputLevel before LcdContrast.
    ''' </summary>
    Private Shared Function Ids(ByVal invalid As List(Of InvalidSettingInfo)) As SettingsId()
        Dim result As SettingsId() = invalid.Select(Function(i) i.settingId).ToArray()
        ' Clearing the list here lets one list serve several checks in a test. Without it,
        ' failures from an earlier call would be counted again in the next comparison.
        invalid.Clear()
        Return result
    End Function

    ''' <summary>Runs the job with the test set's debug log on and returns the calls it logged.</summary>
    Private Shared Function Sent(ByVal instrument As MT8855, ByVal job As Action) As String
        ' The log is switched on and emptied before the job, so the text returned holds only the
        ' calls the job itself made.
        instrument.DebugLogState = True
        instrument.DebugLogClear()
        job()
        ' The size reported here is both the number of bytes read and the number decoded below.
        ' The buffer holds 4096 bytes.
        Dim size As UShort = instrument.GetDebugLogSize()
        Dim buffer(4095) As Byte
        ' The test set writes the block through a pointer to the first byte: keep the array still.
        Dim pin As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(buffer, Runtime.InteropServices.GCHandleType.Pinned)
        Try
            instrument.ReadDebugLogBlock(0, size, buffer(0))
        Finally
            ' The handle is freed in Finally, so the array is unpinned even when the read throws.
            pin.Free()
        End Try
        ' If the job throws, this line is skipped and the log stays on. On the normal path it is
        ' turned off again before returning.
        instrument.DebugLogState = False
        ' Only size bytes are decoded, so the unused zero tail of the buffer stays out of the
        ' string that the Contains checks search.
        Return Text.Encoding.ASCII.GetString(buffer, 0, size)
    End Function

    <Fact>
    Public Sub TestSetConfigurationReachesTheTestSet()
        ' contrast is declared at this level because it is read after the first connection is
        ' closed and a second one is opened.
        Dim instrument As MT8855 = TestSet.Connect(), contrast As Integer
        Try
            Dim cfg As TestSetConfiguration, back As TestSetConfiguration, invalid As New List(Of InvalidSettingInfo)
            ' Starting from the current configuration means only the fields changed below differ
            ' from what the test set already holds.
            instrument.GetTestSetConfiguration(cfg)
            cfg.lcdContrast = 8
            cfg.lineOutputLevel = 0.5F
            ' The Set call runs inside Sent so its debug log can be checked afterwards. A failed
            ' assertion inside the lambda still fails the test.
            Dim log As String = Sent(instrument, Sub() Assert.Equal(StatusCode.Success, instrument.SetTestSetConfiguration(cfg, invalid)))
            ' Each log check in these tests looks for the call name followed by " 0".
            Assert.Contains("SetLineOutLevel 0", log)
            instrument.GetTestSetConfiguration(back)
            Assert.Equal(0.5F, back.lineOutputLevel)
            ' Line output 2.5 and contrast 11 are both out of range, whereas 0.5 and 8 were just
            ' accepted.
            cfg.lineOutputLevel = 2.5F
            cfg.lcdContrast = 11
            ' A refused configuration returns InvalidSetting and adds one entry per bad field,
            ' line output first and then contrast.
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetTestSetConfiguration(cfg, invalid))
            Assert.Equal({SettingsId.LineOutputLevel, SettingsId.LcdContrast}, Ids(invalid))
        Finally
            instrument.Close()
        End Try
        ' A new connection reads the contrast from the test set.
        instrument = TestSet.Connect()
        Try
            ' The refused call with contrast 11 must not have reached the test set. So a fresh
            ' connection still reads the 8 sent by the accepted call.
            instrument.GetTestSetLcdContrast(contrast)
            Assert.Equal(8, contrast)
        Finally
            instrument.Close()
        End Try
    End Sub

    <Fact>
    Public Sub CorrectionSendsCalibrationData()
        Dim instrument As MT8855 = TestSet.Connect()
        ' GetTempFileName creates an empty file, and WriteCalibrationFile fills it with one point:
        ' 1000 with response 1.5. The path therefore exists when the configuration names it.
        Dim file As String = IO.Path.GetTempFileName()
        Try
            Dim data As CalibrationData() = {New CalibrationData With {.frequency = 1000, .response = 1.5F}}
            instrument.WriteCalibrationFile(file, data)
            Dim cfg As TestSetConfiguration, back As TestSetConfiguration, invalid As New List(Of InvalidSettingInfo)
            instrument.GetTestSetConfiguration(cfg)
            ' With correction enabled and a file named, SetTestSetConfiguration sends the file's
            ' data, which shows up below as SetCalData in the log.
            cfg.speakerCorrectionEnabled = True
            cfg.speakerCalibrationFilePath = file
            Dim log As String = Sent(instrument, Sub() Assert.Equal(StatusCode.Success, instrument.SetTestSetConfiguration(cfg, invalid)))
            Assert.Contains("SetCalData 0", log)
            instrument.GetTestSetConfiguration(back)
            Assert.True(back.speakerCorrectionEnabled)
            Assert.Equal(file, back.speakerCalibrationFilePath)
            ' A path that does not exist is refused under the file-path setting id alone. In
            ' FileTests, a file that exists but is corrupt returns FileDataCorrupt instead.
            cfg.speakerCalibrationFilePath = file & ".missing"
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetTestSetConfiguration(cfg, invalid))
            Assert.Equal({SettingsId.SpeakerCalibrationFilePath}, Ids(invalid))
        Finally
            instrument.Close()
            ' The file is deleted after Close, in Finally, so it is removed whatever the test's
            ' outcome.
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub TestSetSingleValues()
        Dim instrument As MT8855 = TestSet.Connect()
        Try
            Dim invalid As New List(Of InvalidSettingInfo), contrast As Integer, level As Single, monitor As Byte
            Dim cfg As TestSetConfiguration
            instrument.GetTestSetConfiguration(cfg)
            cfg.inputSource = TestSetInputSource.Line
            cfg.outputMode = TestSetOutputMode.Lineout
            cfg.monitorSource = TestSetMonitorSource.AnalogueAudioInput
            ' The routing is set by its own call outside Sent, so the log checked below holds only
            ' the three single-value calls.
            Assert.Equal(StatusCode.Success, instrument.SetTestSetConfiguration(cfg, invalid))
            Dim log As String = Sent(instrument, Sub()
                                                     Assert.Equal(StatusCode.Success, instrument.SetTestSetLcdContrast(3, invalid))
                                                     Assert.Equal(StatusCode.Success, instrument.SetTestSetMonitorLevel(60, invalid))
                                                     Assert.Equal(StatusCode.Success, instrument.SetTestSetOutputLevel(0.25F, invalid))
                                                 End Sub)
            ' Only contrast and monitor volume are looked for in the log. The output level is
            ' checked by reading it back.
            Assert.Contains("SetLcdContrast 0", log)
            Assert.Contains("SetMonitorSpkrVolume 0", log)
            instrument.GetTestSetLcdContrast(contrast)
            instrument.GetTestSetMonitorLevel(monitor)
            instrument.GetTestSetOutputLevel(level)
            ' monitor is a Byte, so it is widened to Integer so that both values compare as one
            ' Integer array.
            Assert.Equal({3, 60}, {contrast, CInt(monitor)})
            Assert.Equal(0.25F, level)

            ' Contrast 0, monitor level 101 and output level 2.5 are each refused. The three calls
            ' share one list, so the ids come back in call order.
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetTestSetLcdContrast(0, invalid))
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetTestSetMonitorLevel(101, invalid))
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetTestSetOutputLevel(2.5F, invalid))
            Assert.Equal({SettingsId.LcdContrast, SettingsId.MonitorAnalogueInputLevel, SettingsId.LineOutputLevel}, Ids(invalid))
        Finally
            instrument.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DutLevels()
        Dim instrument As MT8855 = TestSet.Connect()
        Try
            Dim invalid As New List(Of InvalidSettingInfo), mic As Byte, speaker As Byte
            ' Values 9 and 15 are accepted, while 16 for the microphone and 0 for the speaker are
            ' refused, bracketing the accepted values from both sides.
            Assert.Equal(StatusCode.Success, instrument.SetDutMicrophoneLevel(9, invalid))
            Assert.Equal(StatusCode.Success, instrument.SetDutSpeakerLevel(15, invalid))
            instrument.GetDutMicrophoneLevel(mic)
            instrument.GetDutSpeakerLevel(speaker)
            Assert.Equal({9, 15}, {CInt(mic), CInt(speaker)})
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetDutMicrophoneLevel(16, invalid))
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetDutSpeakerLevel(0, invalid))
            ' DUT levels are reported under the advanced SCO setting ids. This is the same id that
            ' a bad dutSpeakerLevel inside a profile yields in the Bluetooth test.
            Assert.Equal({SettingsId.AdvancedScoDutMicrophoneLevel, SettingsId.AdvancedScoDutSpeakerLevel}, Ids(invalid))
        Finally
            instrument.Close()
        End Try
    End Sub

    <Fact>
    Public Sub BluetoothConfigurationAndProfileReachTheTestSet()
        Dim instrument As MT8855 = TestSet.Connect()
        Try
            Dim cfg As BluetoothConfiguration, back As BluetoothConfiguration, invalid As New List(Of InvalidSettingInfo)
            Dim profile As BluetoothProfileConfiguration, profileBack As BluetoothProfileConfiguration
            ' Both structures are read first and only a few fields are changed, so every other
            ' field keeps the test set's current value.
            instrument.GetBluetoothConfiguration(cfg)
            instrument.GetBluetoothProfile(profile)
            cfg.maxInquiryResponses = 5
            cfg.maxInquiryTimeout = 10
            cfg.connectionTimeout = 10
            cfg.pagingTimeout = 10
            profile.profileType = BluetoothProfileType.Hfp
            ' The level sits in the nested advancedScoConfiguration, and the read-back below
            ' checks that the nested field survives the round trip.
            profile.advancedScoConfiguration.dutMicrophoneLevel = 12
            ' Both Set calls share one Sent, so a single log holds the inquiry call and the
            ' profile call together.
            Dim log As String = Sent(instrument, Sub()
                                                     Assert.Equal(StatusCode.Success, instrument.SetBluetoothConfiguration(cfg, invalid))
                                                     Assert.Equal(StatusCode.Success, instrument.SetBluetoothProfile(profile, invalid))
                                                 End Sub)
            Assert.Contains("SetMaxInqResp 0", log)
            Assert.Contains("SetBluetoothProfile 0", log)
            instrument.GetBluetoothConfiguration(back)
            instrument.GetBluetoothProfile(profileBack)
            ' The Byte fields are widened to Integer so one array comparison covers all four
            ' values.
            Assert.Equal({5, 10, 10, 10}, {CInt(back.maxInquiryResponses), CInt(back.maxInquiryTimeout), CInt(back.connectionTimeout), CInt(back.pagingTimeout)})
            Assert.Equal(BluetoothProfileType.Hfp, profileBack.profileType)
            Assert.Equal(CByte(12), profileBack.advancedScoConfiguration.dutMicrophoneLevel)
            ' Nine inquiry responses and speaker level 16 are each refused. Both calls append to
            ' the same list, configuration first and then profile.
            cfg.maxInquiryResponses = 9
            profile.advancedScoConfiguration.dutSpeakerLevel = 16
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetBluetoothConfiguration(cfg, invalid))
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetBluetoothProfile(profile, invalid))
            Assert.Equal({SettingsId.MaxInquiryResponses, SettingsId.AdvancedScoDutSpeakerLevel}, Ids(invalid))
        Finally
            instrument.Close()
        End Try
    End Sub

    <Fact>
    Public Sub MeasurementConfigurationReachesTheTestSet()
        Dim instrument As MT8855 = TestSet.Connect()
        Try
            Dim cfg As MeasurementConfiguration, back As MeasurementConfiguration, invalid As New List(Of InvalidSettingInfo)
            instrument.GetMeasurementConfiguration(cfg)
            cfg.thdMeasurementEnabled = True
            cfg.thdMeasurementConfiguration.averagingNumber = 8
            ' Validate checks the structure without sending it. Success here, followed by Success
            ' from Set, shows that both accept the same values.
            Assert.Equal(StatusCode.Success, instrument.ValidateMeasurementConfiguration(cfg, MeasurementValidationSettingsId.AllMeasurements, invalid))
            Dim log As String = Sent(instrument, Sub() Assert.Equal(StatusCode.Success, instrument.SetMeasurementConfiguration(cfg, invalid)))
            Assert.Contains("ConfigureThdMeas 0", log)
            instrument.GetMeasurementConfiguration(back)
            Assert.True(back.thdMeasurementEnabled)
            Assert.Equal(CByte(8), back.thdMeasurementConfiguration.averagingNumber)

            ' Averaging number 3 is refused where 8 was accepted. Set, the validate call and the
            ' obsolete overload each add their own ThdAveragingNumber entry, which is why three
            ' appear in a row.
            cfg.thdMeasurementConfiguration.averagingNumber = 3
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetMeasurementConfiguration(cfg, invalid))
            Assert.Equal(StatusCode.InvalidSetting, instrument.ValidateMeasurementConfiguration(cfg, MeasurementValidationSettingsId.AllMeasurements, invalid))
#Disable Warning BC40000 ' the obsolete overload is still part of the API
            Assert.Equal(StatusCode.InvalidSetting, instrument.ValidateMeasurementConfiguration(cfg, invalid))
#Enable Warning BC40000
            Assert.Equal({SettingsId.ThdAveragingNumber, SettingsId.ThdAveragingNumber, SettingsId.ThdAveragingNumber}, Ids(invalid))

            ' A list longer than the test set's 201 points and a lower segment that stops before it
            ' starts are refused, and the stored limits stay as they were.
            cfg.thdMeasurementConfiguration.averagingNumber = 8
            cfg.frequencyResponseMeasurementConfiguration.sweepType = FrequencyResponseMeasurementSweepType.List
            ' The list holds 202 entries, one more than the 201 points the test set takes.
            cfg.frequencyResponseMeasurementConfiguration.frequencyList = Enumerable.Repeat(CUShort(1000), 202).ToArray()
            Dim limits As FrequencyResponseMeasurementLimits = cfg.frequencyResponseMeasurementLimits
            ' The lower segment 2 start is placed one past its stop frequency; a stop of 2000, for
            ' example, gives a start of 2001.
            cfg.frequencyResponseMeasurementLimits.LowerSegment2StartFrequency = limits.LowerSegment2StopFrequency + 1US
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetMeasurementConfiguration(cfg, invalid))
            ' Both faults in the one call are reported, the frequency list before the segment.
            Assert.Equal({SettingsId.FrequencyResponseFrequencyList, SettingsId.FrequencyResponseLowerSegment2StartAndStopFrequency}, Ids(invalid))
            instrument.GetMeasurementConfiguration(back)
            ' The limits read before the refused call are compared with what the test set now
            ' holds, showing that the refusal left them unchanged.
            Assert.Equal(limits, back.frequencyResponseMeasurementLimits)
        Finally
            instrument.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ApplicableMeasurementsFollowTheProfile()
        Dim instrument As MT8855 = TestSet.Connect()
        Try
            Dim changed As Integer, applicable As ApplicableMeasurements, invalid As New List(Of InvalidSettingInfo)
            ' The handler only counts events, and the check below accepts any nonzero count, so
            ' the event may be raised more than once per change.
            AddHandler instrument.ApplicableMeasurementsChanged, Sub(sender, e) changed += 1
            instrument.GetApplicableMeasurements(applicable)
            ' The starting profile must allow stereo separation, and switching to HFP is expected
            ' to turn it off.
            Assert.True(applicable.stereoSeparationMeasurementApplicable)
            Dim profile As BluetoothProfileConfiguration
            instrument.GetBluetoothProfile(profile)
            profile.profileType = BluetoothProfileType.Hfp
            Assert.Equal(StatusCode.Success, instrument.SetBluetoothProfile(profile, invalid))
            instrument.GetApplicableMeasurements(applicable)
            Assert.False(applicable.stereoSeparationMeasurementApplicable)
            Assert.NotEqual(0, changed)
        Finally
            instrument.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RangesAndConversions()
        Dim rms As Single, peak As Single, value As Single
        ' The range and conversion helpers are shared members and need no connection.
        Assert.Equal(StatusCode.Success, MT8855.GetLineInRangeValues(TestSetManualInputRange.Range3, rms, peak))
        ' Peak is rounded to one decimal before comparing. 1024 times the square root of two is
        ' about 1448.15, which rounds to 1448.2.
        Assert.Equal({1024.0F, 1448.2F}, {rms, CSng(Math.Round(peak, 1))})
        Assert.Equal(StatusCode.Success, MT8855.GetMicrophoneRangeValues(TestSetManualInputRange.Range1, rms, peak))
        Assert.Equal(200.0F, rms)
        ' Range9 has no microphone values and is refused with InvalidSetting.
        Assert.Equal(StatusCode.InvalidSetting, MT8855.GetMicrophoneRangeValues(TestSetManualInputRange.Range9, rms, peak))
        ' The last argument names the unit to convert into. Here 1 percent becomes 20*log10(0.01)
        ' = -40 dB, and below, -20 dB becomes 100*10^(-20/20) = 10 percent, each checked to one
        ' decimal place.
        Assert.True(MT8855.ConvertThdMeasurementResult(1.0F, value, ThdMeasurementResultUnits.dB))
        Assert.Equal(-40.0F, value, 1)
        Assert.True(MT8855.ConvertThdMeasurementResult(-20.0F, value, ThdMeasurementResultUnits.Percent))
        Assert.Equal(10.0F, value, 1)
        Assert.Equal("LCD Contrast", MT8855.GetErrorTextFromSettingsID(SettingsId.LcdContrast))
    End Sub

    <Fact>
    Public Sub InstrumentConfigurationAndPreset()
        Dim instrument As MT8855 = TestSet.Connect()
        Try
            Dim settings As New InstrumentSettings, back As New InstrumentSettings, current As New InstrumentSettings
            Dim invalid As New List(Of InvalidSettingInfo)
            ' The whole-instrument structure nests both the test set part and the Bluetooth part.
            ' Changing one field in each shows that SetInstrumentConfiguration applies both.
            instrument.GetInstrumentConfiguration(settings)
            settings.bluetoothTestSetConfig.lineOutputLevel = 0.75F
            settings.bluetoothConfig.maxInquiryResponses = 3
            Assert.Equal(StatusCode.Success, instrument.SetInstrumentConfiguration(settings, invalid))
            instrument.GetInstrumentConfiguration(back)
            ' GetCurrentConfig exposes the same values, with the test set part under
            ' CurrentTestSetConfig.
            instrument.GetCurrentConfig(current)
            Assert.Equal(0.75F, back.bluetoothTestSetConfig.lineOutputLevel)
            Assert.Equal(0.75F, current.CurrentTestSetConfig.lineOutputLevel)
            Assert.Equal(CByte(3), current.bluetoothConfig.maxInquiryResponses)
            ' Nothing changed since the last Set, yet the log shows the line-out, inquiry and
            ' audio-function calls, so the stored configuration is sent again in full.
            Dim log As String = Sent(instrument, Sub() Assert.Equal(StatusCode.Success, instrument.SendCurrentConfigsToTestSet()))
            Assert.Contains("SetLineOutLevel 0", log)
            Assert.Contains("SetMaxInqResp 0", log)
            Assert.Contains("SetAudioTestSetFn 0", log)

            ' Zero inquiry responses is refused, and only that id is reported even though the line
            ' output change is still in the structure.
            settings.bluetoothConfig.maxInquiryResponses = 0
            Assert.Equal(StatusCode.InvalidSetting, instrument.SetInstrumentConfiguration(settings, invalid))
            Assert.Equal({SettingsId.MaxInquiryResponses}, Ids(invalid))

            ' Preset replaces the 0.75 line output and the 3 inquiry responses with the 1.0 and 1
            ' read back below.
            log = Sent(instrument, Sub() Assert.Equal(StatusCode.Success, instrument.Preset()))
            Assert.Contains("SetAudioTestSetFn 0", log)
            instrument.GetCurrentConfig(current)
            Assert.Equal(1.0F, current.CurrentTestSetConfig.lineOutputLevel)
            Assert.Equal(CByte(1), current.bluetoothConfig.maxInquiryResponses)
        Finally
            instrument.Close()
        End Try
    End Sub

End Class
