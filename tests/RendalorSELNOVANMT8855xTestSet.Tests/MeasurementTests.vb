Imports System.IO
Imports System.Xml.Linq
Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports Rendalor.SELNOVAN.MT8855x.TestSet.MT8855
Imports Xunit

Namespace MeasurementTests

    ''' <summary>
    ''' Measurement jobs through MT8855 on the stand-in, with a DUT connected over A2DP (the test
    ''' set as source, so the analyser measures the DUT's audio on its line input).
    ''' </summary>
    Public Class MeasurementTests

        ''' <summary>
        ''' Reads the current profile and test-set settings before editing them, so only the A2DP
        ''' role and the input source change. Both are applied before ConnectDut, so the DUT link
        ''' comes up with them; each Set call must succeed or the test stops here. Callers own the
        ''' returned instrument and close it in Finally.
        ''' </summary>
        Private Shared Function Connected(Optional ByVal a2dpRole As A2dpTestSetRole = A2dpTestSetRole.Source) As MT8855
            Dim instrument As MT8855 = TestSet.Connect()
            Dim ts As New TestSetConfiguration, invalid As New List(Of InvalidSettingInfo)
            Dim profile As New BluetoothProfileConfiguration
            instrument.GetBluetoothProfile(profile)
            profile.a2dpRole = a2dpRole
            Assert.Equal(StatusCode.Success, instrument.SetBluetoothProfile(profile, invalid))
            instrument.GetTestSetConfiguration(ts)
            ts.inputSource = TestSetInputSource.Line
            Assert.Equal(StatusCode.Success, instrument.SetTestSetConfiguration(ts, invalid))
            TestSet.ConnectDut(instrument)
            Return instrument
        End Function

        ''' <summary>
        ''' Common base for every test: it starts from the instrument's current configuration, sets
        ''' the reference tone to 997 Hz and turns on the level measurement with a relative reading
        ''' at 110 Hz. Callers add further measurements before Apply.
        ''' </summary>
        Private Shared Function Config(ByVal instrument As MT8855) As MeasurementConfiguration
            Dim cfg As New MeasurementConfiguration
            instrument.GetMeasurementConfiguration(cfg)
            cfg.numericMeasurementConfiguration.referenceFrequency = 997
            cfg.levelMeasurementEnabled = True
            cfg.levelMeasurementConfiguration.frequency1 = 110
            cfg.levelMeasurementConfiguration.frequency1Enabled = True
            Return cfg
        End Function

        Private Shared Sub Apply(ByVal instrument As MT8855, ByVal cfg As MeasurementConfiguration)
            Dim invalid As New List(Of InvalidSettingInfo)
            Dim status As StatusCode = instrument.SetMeasurementConfiguration(cfg, invalid)
            ' On failure, the message lists each rejected setting as id, status and information1,
            ' so a broken configuration shows which setting was refused rather than just a failed
            ' status.
            Assert.True(status = StatusCode.Success, String.Join("; ", invalid.Select(Function(i) i.settingId.ToString() & " " & i.status.ToString() & " " & i.information1)))
        End Sub

        Private Shared Sub RunOnce(ByVal instrument As MT8855)
            Assert.Equal(StatusCode.Success, instrument.RunMeasurementsOnce())
            ' RunMeasurementsOnce only reports whether the run was accepted; this waits until
            ' MeasurementsRunning turns false, so results read afterwards come from the finished
            ' round.
            Assert.True(TestSet.WaitFor(Function() Not instrument.MeasurementsRunning()))
        End Sub

        ''' <summary>
        ''' ByRef makes the changes reach the caller's variable whether MeasurementConfiguration is
        ''' a class or a structure. With a linear scale and 3 steps the sweep has 4 points spaced
        ''' (stop - start) / 3 apart, e.g. 300 to 2700 gives 300, 1100, 1900, 2700.
        ''' </summary>
        Private Shared Sub Sweep(ByRef cfg As MeasurementConfiguration, ByVal start As UShort, ByVal [stop] As UShort)
            cfg.frequencyResponseMeasurementEnabled = True
            cfg.frequencyResponseMeasurementConfiguration.referenceFrequency = 997
            cfg.frequencyResponseMeasurementConfiguration.FrequencyScale = FrequencyResponseMeasurementFrequencyScale.Linear
            cfg.frequencyResponseMeasurementConfiguration.NumberOfFrequencySteps = 3
            cfg.frequencyResponseMeasurementConfiguration.StartFrequency = start
            cfg.frequencyResponseMeasurementConfiguration.StopFrequency = [stop]
        End Sub

        <Fact>
        Public Sub SingleRunGivesLevelAndFrequencyResponseAtTheConfiguredFrequencies()
            Dim instrument As MT8855 = Connected()
            Dim events As New List(Of String)
            ' Each handler appends a tag, so the list records the order in which the events
            ' arrived.
            AddHandler instrument.MeasurementsStarted, Sub(s) events.Add("started")
            AddHandler instrument.MeasurementRoundComplete, Sub(s) events.Add("round")
            AddHandler instrument.MeasurementsStopped, Sub(s) events.Add("stopped")
            AddHandler instrument.LevelMeasurementResultUpdated, Sub(s, e) events.Add("level")
            AddHandler instrument.FrequencyResponseMeasurementResultUpdated, Sub(s, e) events.Add("response")
            Try
                Dim cfg As MeasurementConfiguration = Config(instrument)
                Sweep(cfg, 300, 2700)
                Apply(instrument, cfg)
                RunOnce(instrument)
                ' RunOnce waits only on MeasurementsRunning, so the stopped event is awaited on
                ' its own before the order is checked.
                Assert.True(TestSet.WaitFor(Function() events.Contains("stopped")))
                Assert.Equal("started", events.First())
                Assert.Equal("stopped", events.Last())
                ' A single run must give exactly one completed round, opened by started and closed
                ' by stopped.
                Assert.Single(events.Where(Function(e) e = "round"))
                Assert.Contains("level", events)
                Assert.Contains("response", events)
                Dim level As New LevelMeasurementResult, response As New FrequencyResponseMeasurementResult
                instrument.GetLevelMeasurementResult(level)
                instrument.GetFrequencyResponseMeasurementResult(response)
                Assert.True(level.enabled AndAlso level.stereo)
                ' With the test set as A2DP source, the DUT's audio arrives on the analogue line
                ' input, so the level is in volts.
                Assert.Equal(MeasurementLevelUnits.Volts, level.resultUnits)
                Assert.Equal(CUShort(110), level.relative1ResultFrequency)
                Assert.InRange(level.leftChannelReferenceResult, 0.1!, 2.0!)
                Assert.InRange(level.leftChannelRelative1Result, -1.0!, 0.0!)
                ' Three frequency steps give four points, the values Sweep worked out for 300 to
                ' 2700 Hz.
                Assert.Equal(4, response.numberOfPoints)
                ' Points are rounded to whole hertz before comparing, so small frequency offsets
                ' still match.
                Assert.Equal({300.0!, 1100.0!, 1900.0!, 2700.0!}, response.frequencyPoints.Take(4).Select(Function(f) CSng(Math.Round(f))))
                Assert.All(response.leftChannelResults.Take(4), Sub(r) Assert.InRange(r, -0.5!, 0.5!))
                ' Config and Sweep never enable limit checking for the response, so its status is
                ' Disabled rather than Pass.
                Assert.Equal(MeasurementResultLimitCheckStatus.Disabled, response.limitCheckStatus)
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub NRunsThenAContinuousRunStoppedOnRequest()
            Dim instrument As MT8855 = Connected()
            Dim rounds, stops As Integer
            ' Interlocked is used because the handlers may run on another thread than the test.
            AddHandler instrument.MeasurementRoundComplete, Sub(s) Threading.Interlocked.Increment(rounds)
            AddHandler instrument.MeasurementsStopped, Sub(s) Threading.Interlocked.Increment(stops)
            Try
                Apply(instrument, Config(instrument))
                Assert.Equal(StatusCode.Success, instrument.RunMeasurementsNTimes(3))
                ' Three rounds end in a single stopped event, not one per round, and the
                ' instrument returns to Connected.
                Assert.True(TestSet.WaitFor(Function() stops = 1))
                Assert.False(instrument.MeasurementsRunning())
                Assert.Equal(3, rounds)
                Assert.Equal(TestSetState.Connected, instrument.CurrentTestSetState)

                Assert.Equal(StatusCode.Success, instrument.RunMeasurementsContinuously())
                ' While a continuous run is active, a new run request is refused with NotAllowed
                ' rather than queued.
                Assert.Equal(StatusCode.NotAllowed, instrument.RunMeasurementsOnce())
                ' Waiting for at least three more rounds shows that the continuous run keeps
                ' going; stops still at 1 shows that no stopped event is raised between its
                ' rounds.
                Assert.True(TestSet.WaitFor(Function() rounds >= 6))
                Assert.True(instrument.MeasurementsRunning())
                Assert.Equal(1, stops)
                Assert.Equal(StatusCode.Success, instrument.StopMeasurements())
                ' MeasurementsRunning is already false when StopMeasurements returns, but the
                ' stopped event arrives later and is awaited separately.
                Assert.False(instrument.MeasurementsRunning())
                Assert.True(TestSet.WaitFor(Function() stops = 2))
                Assert.Equal(TestSetState.Connected, instrument.CurrentTestSetState)
                ' With nothing running, a further stop request is refused.
                Assert.Equal(StatusCode.NotAllowed, instrument.StopMeasurements())
            Finally
                instrument.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Every measurement on, each result through its getter and its update event.
        ''' </summary>
        <Fact>
        Public Sub EveryResultAfterARunWithAllMeasurementsOn()
            Dim instrument As MT8855 = Connected()
            ' A set counts each kind of update once, however many times its event fires.
            Dim updated As New HashSet(Of String)
            AddHandler instrument.LevelMeasurementResultUpdated, Sub(s, e) updated.Add("level")
            AddHandler instrument.ThdPlusNMeasurementResultUpdated, Sub(s, e) updated.Add("thdn")
            AddHandler instrument.ThdMeasurementResultUpdated, Sub(s, e) updated.Add("thd")
            AddHandler instrument.SinadMeasurementResultUpdated, Sub(s, e) updated.Add("sinad")
            AddHandler instrument.StereoSeparationMeasurementResultUpdated, Sub(s, e) updated.Add("separation")
            AddHandler instrument.StereoPhaseMeasurementResultUpdated, Sub(s, e) updated.Add("phase")
            AddHandler instrument.FFTMeasurementResultUpdated, Sub(s, e) updated.Add("fft")
            AddHandler instrument.FrequencyResponseMeasurementResultUpdated, Sub(s, e) updated.Add("response")
            AddHandler instrument.THDPlusNvsLevelMeasurementResultUpdated, Sub(s, e) updated.Add("vsLevel")
            AddHandler instrument.THDPlusNvsFrequencyMeasurementResultUpdated, Sub(s, e) updated.Add("vsFrequency")
            Try
                Dim cfg As MeasurementConfiguration = AllOn(instrument)
                Apply(instrument, cfg)
                RunOnce(instrument)
                ' Ten distinct tags, one per handler, show that every enabled measurement raised
                ' its update event in the single run.
                Assert.Equal(10, updated.Count)

                Dim level As New LevelMeasurementResult, thdn As New ThdPlusNMeasurementResult, thd As New ThdMeasurementResult
                Dim sinad As New SinadMeasurementResult, separation As New StereoSeparationMeasurementResult
                Dim phase As New StereoPhaseMeasurementResult, fft As New FftMeasurementResult
                Dim vsLevel As New ThdPlusNvsLevelMeasurementResult, vsFrequency As New ThdPlusNvsFrequencyMeasurementResult
                instrument.GetLevelMeasurementResult(level)
                instrument.GetThdPlusNMeasurementResult(thdn)
                instrument.GetThdMeasurementResult(thd)
                instrument.GetSinadMeasurementResult(sinad)
                instrument.GetStereoSeparationMeasurementResult(separation)
                instrument.GetStereoPhaseMeasurementResult(phase)
                instrument.GetFFTMeasurementResult(fft)
                instrument.GetTHDPlusNvsLevelMeasurementResult(vsLevel)
                instrument.GetTHDPlusNvsFrequencyMeasurementResult(vsFrequency)

                Assert.True(thdn.enabled AndAlso thdn.stereo AndAlso thd.enabled AndAlso sinad.enabled)
                Assert.Equal(ThdMeasurementResultUnits.dB, thdn.resultUnits)
                Assert.InRange(thdn.leftChannelResult, -100.0!, -20.0!)
                Assert.True(separation.enabled AndAlso phase.enabled)
                Assert.InRange(phase.result, -180, 180)

                ' FFT: 1024 bins up to half the sample rate, the peak at the reference frequency
                ' with the level measured there (dBV).
                Assert.True(fft.enabled AndAlso fft.stereo)
                Assert.Equal(1024, fft.numberOfPoints)
                ' The index of the largest left-channel bin is taken as the spectral peak;
                ' frequencyPoints gives that bin's frequency.
                Dim peak As Integer = Array.IndexOf(fft.leftChannelResults, fft.leftChannelResults.Max())
                Assert.InRange(fft.frequencyPoints(peak), 997 - 24, 997 + 24)
                ' The volt reading converts to dBV as 20·log10(V), e.g. 0.5 V gives about -6.02
                ' dBV. Precision 0 compares both values rounded to whole numbers.
                Assert.Equal(20 * Math.Log10(level.leftChannelReferenceResult), fft.leftChannelResults(peak), 0)

                Assert.Equal(5, vsLevel.NumberOfPoints)
                ' -20 to 0 dB in 4 steps gives 5 levels 5 dB apart. Likewise 500 to 4500 Hz in 4
                ' steps gives 5 frequencies 1000 Hz apart.
                Assert.Equal({-20.0!, -15.0!, -10.0!, -5.0!, 0.0!}, vsLevel.levelValues.Take(5))
                Assert.Equal(5, vsFrequency.NumberOfPoints)
                Assert.Equal({500.0!, 1500.0!, 2500.0!, 3500.0!, 4500.0!}, vsFrequency.frequencyPoints.Take(5))
                Assert.All(vsFrequency.leftChannelResults.Take(5), Sub(r) Assert.InRange(r, -100.0!, -20.0!))

                ' THD+N in percent: the library scales the same ratio by 1000.
                cfg.thdPlusNMeasurementConfiguration.resultUnits = ThdMeasurementResultUnits.Percent
                cfg.thdPlusNMeasurementLimits.upperLimit = 10
                Apply(instrument, cfg)
                RunOnce(instrument)
                Dim percent As New ThdPlusNMeasurementResult
                instrument.GetThdPlusNMeasurementResult(percent)
                Assert.Equal(ThdMeasurementResultUnits.Percent, percent.resultUnits)
                ' The dB result converts to percent as 100·10^(dB/20), e.g. -40 dB gives 1 %. The
                ' values must agree to 3 decimal places.
                Assert.Equal(100 * Math.Pow(10, thdn.leftChannelResult / 20), percent.leftChannelResult, 3)
            Finally
                instrument.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Extends Config with every other measurement. The vs-level sweep steps the level at 997
        ''' Hz and the vs-frequency sweep steps the frequency; both use the point counts checked at
        ''' 295 to 298.
        ''' </summary>
        Private Shared Function AllOn(ByVal instrument As MT8855) As MeasurementConfiguration
            Dim cfg As MeasurementConfiguration = Config(instrument)
            cfg.thdPlusNMeasurementEnabled = True
            cfg.thdMeasurementEnabled = True
            cfg.sinadMeasurementEnabled = True
            cfg.stereoSeparationMeasurementEnabled = True
            cfg.stereoPhaseMeasurementEnabled = True
            cfg.fftMeasurementEnabled = True
            Sweep(cfg, 300, 2700)
            cfg.thdPlusNvsLevelMeasurementEnabled = True
            cfg.thdPlusNvsLevelMeasurementConfiguration.frequency = 997
            cfg.thdPlusNvsLevelMeasurementConfiguration.StartLevel = -20
            cfg.thdPlusNvsLevelMeasurementConfiguration.StopLevel = 0
            cfg.thdPlusNvsLevelMeasurementConfiguration.NumberOfLevelSteps = 4
            cfg.thdPlusNvsFrequencyMeasurementEnabled = True
            cfg.thdPlusNvsFrequencyMeasurementConfiguration.StartFrequency = 500
            cfg.thdPlusNvsFrequencyMeasurementConfiguration.StopFrequency = 4500
            cfg.thdPlusNvsFrequencyMeasurementConfiguration.NumberOfFrequencySteps = 4
            Return cfg
        End Function

        <Fact>
        Public Sub ResultsOutsideTheirLimitsFail()
            ' The Sink role sends the DUT's audio back over Bluetooth. Because of that, the
            ' Bluetooth variants of the reference limits are the ones applied.
            Dim instrument As MT8855 = Connected(A2dpTestSetRole.Sink)
            Try
                Dim cfg As MeasurementConfiguration = Config(instrument)
                cfg.levelMeasurementConfiguration.limitCheckingEnabled = True
                ' The measured reference level lies between -30 and 0 dBFS, so the band -40 to -30
                ' fails high. The ±1 band on the 110 Hz reading passes.
                cfg.levelMeasurementLimits.referenceFrequencyUpperLimitBluetooth = -30
                cfg.levelMeasurementLimits.referenceFrequencyLowerLimitBluetooth = -40
                cfg.levelMeasurementLimits.frequency1UpperLimit = 1
                cfg.levelMeasurementLimits.frequency1LowerLimit = -1
                cfg.thdPlusNMeasurementEnabled = True
                cfg.thdPlusNMeasurementConfiguration.limitCheckingEnabled = True
                ' An upper THD+N limit of -90 dB is below the measured range checked in the other
                ' test (-100 to -20 dB), so the THD+N result fails here.
                cfg.thdPlusNMeasurementLimits.upperLimit = -90
                ' 20 to 200 Hz gives points 20, 80, 140 and 200. These lie inside the ±3 dB
                ' segments (20 to 1000 Hz) but fail against them.
                Sweep(cfg, 20, 200)
                cfg.frequencyResponseMeasurementConfiguration.limitCheckingEnabled = True
                With cfg.frequencyResponseMeasurementLimits
                    .LowerSegment1StartFrequency = 20 : .LowerSegment1StopFrequency = 1000
                    .LowerSegment1StartLimit = -3 : .LowerSegment1StopLimit = -3
                    .UpperSegment1StartFrequency = 20 : .UpperSegment1StopFrequency = 1000
                    .UpperSegment1StartLimit = 3 : .UpperSegment1StopLimit = 3
                End With
                Apply(instrument, cfg)
                RunOnce(instrument)
                Dim level As New LevelMeasurementResult, thdn As New ThdPlusNMeasurementResult
                Dim response As New FrequencyResponseMeasurementResult
                instrument.GetLevelMeasurementResult(level)
                instrument.GetThdPlusNMeasurementResult(thdn)
                instrument.GetFrequencyResponseMeasurementResult(response)

                ' The DUT's audio comes back over Bluetooth: dBFS, checked against the Bluetooth limits.
                Assert.Equal(MeasurementLevelUnits.dBFS, level.resultUnits)
                Assert.InRange(level.leftChannelReferenceResult, -30.0!, 0.0!)
                Assert.Equal(-30.0!, level.ReferenceUpperLimitUsed)
                Assert.Equal(MeasurementResultLimitCheckStatus.FailHigh, level.leftChannelReferenceLimitCheckStatus)
                Assert.Equal(MeasurementResultLimitCheckStatus.Pass, level.leftChannelRelative1LimitCheckStatus)
                ' The overall level status is Fail because the reference check fails, even though
                ' the relative check passes.
                Assert.Equal(MeasurementResultLimitCheckStatus.Fail, level.limitCheckStatus)
                Assert.Equal(MeasurementResultLimitCheckStatus.Fail, thdn.leftChannelLimitCheckStatus)
                Assert.Equal(MeasurementResultLimitCheckStatus.Fail, thdn.limitCheckStatus)
                Assert.Equal(MeasurementResultLimitCheckStatus.Fail, response.limitCheckStatus)

                ' Each sweep is checked afresh: one inside the response limits passes. Start above
                ' the previous stop frequency.
                Sweep(cfg, 300, 900)
                Apply(instrument, cfg)
                RunOnce(instrument)
                instrument.GetFrequencyResponseMeasurementResult(response)
                Assert.Equal(MeasurementResultLimitCheckStatus.Pass, response.limitCheckStatus)
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub ExportWritesTheResultsForEachOption()
            Dim instrument As MT8855 = Connected()
            Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Directory.CreateDirectory(folder)
            Try
                Apply(instrument, AllOn(instrument))
                RunOnce(instrument)
                Dim thdn As New ThdPlusNMeasurementResult, response As New FrequencyResponseMeasurementResult
                instrument.GetThdPlusNMeasurementResult(thdn)
                instrument.GetFrequencyResponseMeasurementResult(response)
                ' Each export option maps to the expected root element name, a slash-separated
                ' path to one value, and that value taken from the results already read or from
                ' the configured sweeps.
                Dim expected As New Dictionary(Of ExportOptions, Tuple(Of String, String, Single)) From {
                    {ExportOptions.All, Tuple.Create("AllResults", "Numerical/THDplusN/LeftValue", thdn.leftChannelResult)},
                    {ExportOptions.NumericResultsOnly, Tuple.Create("NumericalResults", "Numerical/THDplusN/LeftValue", thdn.leftChannelResult)},
                    {ExportOptions.FftResultOnly, Tuple.Create("FFTResults", "FFT/NumberOfBins", 1024.0!)},
                    {ExportOptions.FrequencyResponseResultOnly, Tuple.Create("FrequencyResponseResults", "FrequencyResponse/Data/FrequencyResultData/Left", response.leftChannelResults(0))},
                    {ExportOptions.ThdPlusNvsFrequencyResultOnly, Tuple.Create("THDpNvsFrequencyResults", "THDpNvsFrequency/Data/FrequencyResultData/Frequency", 500.0!)},
                    {ExportOptions.ThdPlusNvsLevelResultOnly, Tuple.Create("THDpNvsLevelResults", "THDpNvsLevel/Data/LevelResultData/Level", -20.0!)}}
                ' Matching the enum's value count means an export option added without an entry
                ' here fails the test.
                Assert.Equal([Enum].GetValues(GetType(ExportOptions)).Length, expected.Count)
                For Each item In expected
                    Dim file As String = Path.Combine(folder, item.Key.ToString() & ".xml")
                    Assert.Equal(StatusCode.Success, instrument.ExportMeasurementResults(file, item.Key))
                    Dim root As XElement = XDocument.Load(file).Root
                    Assert.Equal(item.Value.Item1, root.Name.LocalName)
                    Assert.Equal(HEADSET, root.Element("DUTInformation").Element("BluetoothAddress").Element("Address").Value)
                    Dim node As XElement = root
                    ' Walks the path one element at a time. Element returns Nothing for a missing
                    ' name, so a wrong path fails on the next step or on reading Value.
                    For Each name As String In item.Value.Item2.Split("/"c)
                        node = node.Element(name)
                    Next
                    ' XmlConvert parses the text in XML's culture-independent format. The exact
                    ' comparison requires the exported value to read back as the same Single.
                    Assert.Equal(item.Value.Item3, Xml.XmlConvert.ToSingle(node.Value))
                Next
                ' A path without an .xml extension is refused with FilePathInvalid.
                Assert.Equal(StatusCode.FilePathInvalid, instrument.ExportMeasurementResults(Path.Combine(folder, "All.txt"), ExportOptions.All))
            Finally
                instrument.Close()
                ' The instrument is closed first, then the folder is removed with all the exported
                ' files in it.
                Directory.Delete(folder, True)
            End Try
        End Sub

        <Fact>
        Public Sub RunIsRefusedWithoutADut()
            ' TestSet.Connect without ConnectDut leaves no Bluetooth link. Each run mode is then
            ' refused with NoBluetoothConnection, and no measurement starts.
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                Apply(instrument, Config(instrument))
                Assert.Equal(StatusCode.NoBluetoothConnection, instrument.RunMeasurementsOnce())
                Assert.Equal(StatusCode.NoBluetoothConnection, instrument.RunMeasurementsNTimes(2))
                Assert.Equal(StatusCode.NoBluetoothConnection, instrument.RunMeasurementsContinuously())
                Assert.False(instrument.MeasurementsRunning())
            Finally
                instrument.Close()
            End Try
        End Sub

    End Class

End Namespace
