Imports System.IO
Imports System.Text
Imports Rendalor.SELNOVAN.FirmwareUpdate
Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports Xunit

Namespace UpkeepTests

    ''' <summary>
    ''' Test-set upkeep jobs through MT8855 on the stand-in: options, PESQ behind its option,
    ''' firmware update, manufacturing and the debug log.
    ''' </summary>
    Public Class UpkeepTests

        ' The manufacturing password the library passes itself (MT8855.7.vb).
        Private Const PASSWORD As String = "MANUFACTURING-PASSWORD"
        ''' <summary>
        ''' Option number that every option and PESQ test here probes; on the simulated test set it
        ''' starts disabled, which OptionsStayALicenceCheck asserts.
        ''' </summary>
        Private Const PESQ_OPTION As UShort = 32

        ''' <summary>
        ''' Reads the six identity strings in one call; the tests here use index 2 as the stored
        ''' system version, and indexes 0 and 1 as the third and second arguments of
        ''' SetTestSetInformation.
        ''' </summary>
        Private Shared Function Identity(ByVal instrument As MT8855) As String()
            ' An upper bound of 5 gives six slots, one for each ByRef output.
            Dim id(5) As String
#Disable Warning BC40000
            Assert.Equal(MT8855.StatusCode.Success, instrument.GetTestSetId(id(0), id(1), id(2), id(3), id(4), id(5)))
#Enable Warning BC40000
            Return id
        End Function

        ''' <summary>
        ''' Options are gated by enable codes: a made-up code is refused for a known option, an
        ''' unknown option number gets its own status, and disabling an option that is already off
        ''' is reported rather than ignored.
        ''' </summary>
        <Fact>
        Public Sub OptionsStayALicenceCheck()
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                ' Starts True so the False assert proves GetOptionState wrote the value.
                Dim enabled As Boolean = True
                Assert.Equal(MT8855.StatusCode.Success, instrument.GetOptionState(PESQ_OPTION, enabled))
                Assert.False(enabled)
                Assert.Equal(MT8855.StatusCode.InvalidOptionEnableCode, instrument.EnableOption(PESQ_OPTION, 12345678UI))
                Assert.Equal(MT8855.StatusCode.InvalidOptionNumber, instrument.EnableOption(7, 12345678UI))
                ' Seeded with 99 so Assert.Empty proves GetEnabledOptions clears the list rather
                ' than appending to it.
                Dim options As New List(Of UShort) From {99}
                Assert.Equal(MT8855.StatusCode.Success, instrument.GetEnabledOptions(options))
                Assert.Empty(options)
                Assert.Equal(MT8855.StatusCode.OptionAlreadyDisabled, instrument.DisableOption(PESQ_OPTION))
                Assert.Equal(MT8855.StatusCode.Success, instrument.DisableAllOptions())
            Finally
                ' Close runs in Finally so a failed assert still releases the connection for the
                ' next test.
                instrument.Close()
            End Try
        End Sub

        ''' <summary>
        ''' With the PESQ option off, every calibration call returns OptionNotEnabled, no save call
        ''' writes the file, and a configuration that asks for PESQ is rejected with the setting
        ''' named.
        ''' </summary>
        <Fact>
        Public Sub PesqJobsAreRefusedBehindTheOption()
            ' Both static version calls need no connection; their results are discarded, so they
            ' only have to return without throwing.
            Dim version As String = Nothing
            MT8855.GetPesqMeasurementsVersion(version)
            MT8855.GetDriverVersion(version)

            Dim instrument As MT8855 = TestSet.Connect()
            Try
                ' A unique temp path means File.Exists can be true only if a save call wrote it.
                Dim calFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".cal")
                Dim calStatus As MT8855.PesqCalibrationStatus, difference As Single
                Assert.Equal(MT8855.StatusCode.OptionNotEnabled, instrument.StartPesqAutoCalibration())
                Assert.Equal(MT8855.StatusCode.OptionNotEnabled, instrument.StartPesqManualCalibration(1.0F))
                Assert.False(instrument.PesqCalibrationRunning())
                Assert.Equal(MT8855.StatusCode.OptionNotEnabled, instrument.GetPesqAutoCalibrationResult(calStatus, difference))
                Assert.Equal(MT8855.StatusCode.OptionNotEnabled, instrument.GetPesqManualCalibrationResult(calStatus))
                Assert.Equal(MT8855.StatusCode.OptionNotEnabled, instrument.SavePesqAutoCalibration(calFile))
                Assert.Equal(MT8855.StatusCode.OptionNotEnabled, instrument.SavePesqManualCalibration(calFile))
                Assert.False(File.Exists(calFile))

                ' A PESQ measurement is refused when the configuration asks for it.
                Dim config As New MT8855.MeasurementConfiguration
                ' Starting from the current configuration leaves PESQ as the only changed setting,
                ' so the invalid list should point at it.
                instrument.GetMeasurementConfiguration(config)
                config.pesqMeasurementEnabled = True
                Dim invalid As New List(Of MT8855.InvalidSettingInfo)
                Assert.Equal(MT8855.StatusCode.InvalidSetting, instrument.SetMeasurementConfiguration(config, invalid))
                Assert.Contains(invalid, Function(i) i.settingId = MT8855.SettingsId.PesqMeasurement AndAlso i.status = MT8855.SettingsStatusCode.RuleError)
            Finally
                instrument.Close()
            End Try
        End Sub

        ''' <summary>
        ''' ASCII text of four records; BadHex below differs from a valid record only in its start
        ''' character.
        ''' </summary>
        Private Shared ReadOnly HexImage As Byte() = Encoding.ASCII.GetBytes(
            HexLine(0, 4, &H8, &H0) & HexLine(0, 0, 1, 2, 3, 4) & HexLine(4, 0, 5, 6) & HexLine(0, 1))

        ' Not Intel HEX: the decoder refuses it.
        Private Shared ReadOnly BadHex As Byte() = Encoding.ASCII.GetBytes(HexLine(0, 0, 1, 2).Replace(":", "#"))

        ''' <summary>
        ''' Layout: an 8-character ASCII tag, the length 40 as 4 bytes from BitConverter
        ''' (little-endian on usual platforms), then 40 payload bytes 0 to 39, 52 bytes in all; a
        ''' later assert expects a BC05 event at block 40.
        ''' </summary>
        Private Shared ReadOnly DfuImage As Byte() = Encoding.ASCII.GetBytes("CSR-dfu2").Concat(
            BitConverter.GetBytes(40)).Concat(Enumerable.Range(0, 40).Select(Function(i) CByte(i))).ToArray()

        ''' <summary>
        ''' Returns the full path so callers can pass it straight to a BootLoad call.
        ''' </summary>
        Private Shared Function WriteFile(ByVal folder As String, ByVal name As String, ByVal bytes As Byte()) As String
            Dim fileName As String = Path.Combine(folder, name)
            File.WriteAllBytes(fileName, bytes)
            Return fileName
        End Function

        ''' <summary>
        ''' An .AFU as README.md lays it out, holding MOZART.HEX and MOZART.DFU.
        ''' </summary>
        Private Shared Function WriteAfu(ByVal folder As String, ByVal version As String, ByVal hex As Byte(), Optional ByVal badCrc As Boolean = False) As String
            ' AfuBytes is given the HEX entry's name only when badCrc is set, and Nothing
            ' otherwise.
            Dim files As New Dictionary(Of String, Byte()) From {{"MOZART.HEX", hex}, {"MOZART.DFU", DfuImage}}
            Return WriteFile(folder, "UPDATE.AFU", AfuBytes(version, files, If(badCrc, "MOZART.HEX", Nothing)))
        End Function

        ''' <summary>
        ''' Runs a firmware job on a fresh connection, gathering its progress events, and puts the
        ''' stand-in's system version back afterwards.
        ''' </summary>
        Private Shared Function Flash(ByVal job As Func(Of MT8855, String, MT8855.StatusCode), ByRef events As List(Of FlashUpdateEventArgs), ByRef storedVersion As String) As MT8855.StatusCode
            ' Each job gets its own temp folder and connection, so files from one call do not
            ' reach the next; Finally deletes the folder with its contents.
            Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
            Directory.CreateDirectory(folder)
            Dim instrument As MT8855 = TestSet.Connect()
            ' Captured before the job so the version can be put back, since a successful BootLoad
            ' stores the package version on the shared test set.
            Dim original As String = instrument.SystemVersion
            Dim seen As New List(Of FlashUpdateEventArgs)
            Try
                ' Attached before the job runs, so every progress event the job raises lands in
                ' seen.
                AddHandler instrument.ProgFlashProgress, Sub(sender, e) seen.Add(e)
                ' Assigning to the function name sets the return value without leaving, so the
                ' version read and the restore below still run.
                Flash = job(instrument, folder)
                ' Read after the job and before the restore, so it shows what the job stored.
                storedVersion = Identity(instrument)(2)
                Assert.Equal(MT8855.StatusCode.Success, instrument.SetTestSetSystemVersion(PASSWORD, original))
            Finally
                instrument.Close()
                Directory.Delete(folder, True)
            End Try
            ' Outside the Try: if anything above throws, events is left unchanged.
            events = seen
        End Function

        ''' <summary>
        ''' One AFU package flashes both parts in turn and stores its version; a lone HEX or DFU
        ''' file flashes one part.
        ''' </summary>
        <Fact>
        Public Sub FirmwareUpdatesFlashAndStoreTheVersion()
            Dim events As List(Of FlashUpdateEventArgs) = Nothing, stored As String = Nothing

            Dim bootVersion As String = Nothing
            ' Routed through Flash only for its connection handling; the next call overwrites its
            ' events and stored version.
            Assert.Equal(MT8855.StatusCode.Success, Flash(Function(t, f) t.ReadBootloaderVersion(bootVersion), events, stored))

            Assert.Equal(MT8855.StatusCode.Success, Flash(Function(t, f) t.BootLoad(WriteAfu(f, "V1.30.2_R", HexImage)), events, stored))
            Assert.Equal("V1.30.2_R", stored)
            ' Pairs file index with file count, so {1/2, 2/2} asserts that both files of a
            ' two-file package ran, in that order.
            Dim files = events.Where(Function(e) e.Type = FlashUpdateType.NextFile).Select(Function(e) e.CurrentFile & "/" & e.NumFiles)
            Assert.Equal({"1/2", "2/2"}, files)
            Dim programming = events.Where(Function(e) e.Type = FlashUpdateType.ArmProgramming).ToList()
            ' The last ARM programming event must report the whole image done: 4 blocks and 100
            ' percent.
            Assert.Equal(4, programming.Last().NumBlocks)
            Assert.Equal(100.0F, programming.Last().Progress)
            Assert.Contains(events, Function(e) e.Type = FlashUpdateType.ArmFinished)
            Assert.Contains(events, Function(e) e.Type = FlashUpdateType.BC05Programming AndAlso e.CurrentBlock = 40)
            ' ALLFinished must be the very last event, after both parts.
            Assert.Equal(FlashUpdateType.ALLFinished, events.Last().Type)

            ' A lone ARM image has no package version: the library stores an empty one.
            Assert.Equal(MT8855.StatusCode.Success, Flash(Function(t, f) t.BootLoadArm(WriteFile(f, "MOZART.HEX", HexImage)), events, stored))
            Assert.Equal("", stored)
            Assert.Contains(events, Function(e) e.Type = FlashUpdateType.ArmFinished)

            Assert.Equal(MT8855.StatusCode.Success, Flash(Function(t, f) t.BootLoadBC05(WriteFile(f, "MOZART.DFU", DfuImage)), events, stored))
            Assert.Equal(FlashUpdateType.ALLFinished, events.Last().Type)
        End Sub

        ''' <summary>
        ''' Each bad input is refused with a status naming its kind: corrupt contents, a file in the
        ''' wrong format, or a path that does not exist.
        ''' </summary>
        <Fact>
        Public Sub BadUpdateFilesAreRefused()
            Dim events As List(Of FlashUpdateEventArgs) = Nothing, stored As String = Nothing

            Assert.Equal(MT8855.StatusCode.FileDataCorrupt, Flash(Function(t, f) t.BootLoad(WriteAfu(f, "V1.30.2_R", HexImage, badCrc:=True)), events, stored))
            Assert.Equal(MT8855.StatusCode.FileDataInvalid, Flash(Function(t, f) t.BootLoad(WriteFile(f, "UPDATE.ZIP", HexImage)), events, stored))
            Assert.Equal(MT8855.StatusCode.FilePathInvalid, Flash(Function(t, f) t.BootLoadArm(Path.Combine(f, "MISSING.HEX")), events, stored))
            Assert.Equal(MT8855.StatusCode.FileDataCorrupt, Flash(Function(t, f) t.BootLoadArm(WriteFile(f, "MOZART.HEX", BadHex)), events, stored))
            Assert.Equal(MT8855.StatusCode.FileDataInvalid, Flash(Function(t, f) t.BootLoadBC05(WriteFile(f, "MOZART.DFU", HexImage)), events, stored))
            Assert.Equal(MT8855.StatusCode.FilePathInvalid, Flash(Function(t, f) t.BootLoadBC05(Path.Combine(f, "MISSING.DFU")), events, stored))
            ' events holds only the last call's list, from the missing DFU path, and the assert
            ' expects it to be empty.
            Assert.Empty(events)
        End Sub

        ''' <summary>
        ''' A bad HEX inside an otherwise valid package fails the whole package: the version is not
        ''' stored and the DFU part never starts erasing.
        ''' </summary>
        <Fact>
        Public Sub FailedArmPartStopsThePackage()
            Dim events As List(Of FlashUpdateEventArgs) = Nothing, stored As String = Nothing

            Assert.Equal(MT8855.StatusCode.FileDataCorrupt, Flash(Function(t, f) t.BootLoad(WriteAfu(f, "V1.30.2_R", BadHex)), events, stored))
            Assert.NotEqual("V1.30.2_R", stored)
            Assert.DoesNotContain(events, Function(e) e.Type = FlashUpdateType.BC05Erasing)
        End Sub

        <Fact>
        Public Sub ManufacturingCallsCheckThePassword()
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                ' The wrong password is tried first; the identity check after the correct call
                ' shows what was written.
                Assert.Equal(MT8855.StatusCode.InvalidPassword, instrument.SetTestSetInformation("WRONG", "0000042", "MT8855X"))
                Assert.Equal(MT8855.StatusCode.Success, instrument.SetTestSetInformation(PASSWORD, "0000042", "MT8855X"))
                Dim id As String() = Identity(instrument)
                Assert.Equal({"MT8855X", "0000042"}, {id(0), id(1)})

                ' The test set answers tenths of a dB and millionths: the library converts both.
                Assert.Equal(MT8855.StatusCode.Success, instrument.SetManualOutputRange(PASSWORD, 4))
                Assert.Equal(MT8855.StatusCode.Success, instrument.ApplyManualDacAttenuation(PASSWORD, True))
                ' An upper bound of 1 gives two entries per array; both are expected to show the
                ' range 4 set above, 12 dB attenuation and unity gain.
                Dim ranges(1) As Byte, atten(1) As Single, gain(1) As Single
                Assert.Equal(MT8855.StatusCode.Success, instrument.ReadOutputRangeSettings(PASSWORD, ranges, atten, gain))
                Assert.Equal({4, 4}, ranges.Select(Function(r) CInt(r)))
                Assert.Equal({12.0F, 12.0F}, atten)
                Assert.Equal({1.0F, 1.0F}, gain)
            Finally
                ' Restores a fixed identity in Finally because one simulated test set serves every
                ' test in the run.
                instrument.SetTestSetInformation(PASSWORD, "0000001", "MT8855A")
                instrument.Close()
            End Try
        End Sub

        ''' <summary>
        ''' The log records calls only while it is on; the test turns it on, clears it, makes one
        ''' call and reads the whole log back.
        ''' </summary>
        <Fact>
        Public Sub DebugLogRecordsCallsWhileOn()
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                instrument.DebugLogFilter = 1
                Assert.Equal(1US, instrument.DebugLogFilter)
                instrument.DebugLogState = True
                Assert.True(instrument.DebugLogState)
                ' Clearing after enabling means the size read below counts only this test's calls.
                instrument.DebugLogClear()
                Assert.Equal(0US, instrument.GetDebugLogSize())

                Dim enabled As Boolean
                instrument.GetOptionState(PESQ_OPTION, enabled)
                Dim size As UShort = instrument.GetDebugLogSize()
                ' An upper bound of size - 1 gives exactly size bytes.
                Dim buffer(size - 1) As Byte
                ' The return value is expected to be the count of bytes copied, here the whole log
                ' from offset 0.
                Assert.Equal(size, instrument.ReadDebugLogBlock(0, size, buffer(0)))
                ' The entry for the GetOptionState call must contain the text ReadOptionState.
                Assert.Contains("ReadOptionState", Encoding.ASCII.GetString(buffer))
            Finally
                ' Turned off in Finally so later tests on the shared test set do not keep logging.
                instrument.DebugLogState = False
                instrument.Close()
            End Try
        End Sub

    End Class

End Namespace
