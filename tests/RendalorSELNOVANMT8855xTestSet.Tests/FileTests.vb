Imports System.IO
Imports System.Reflection
Imports Rendalor.SELNOVAN.FileSaveHelpers
Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports Xunit

Namespace FileTests

    ''' <summary>
    ''' Settings, calibration, PESQ calibration and WAV files, each test in its own temp folder.
    ''' </summary>
    Public Class FileTests
        Implements IDisposable

        ''' <summary>
        ''' This password is passed to the PESQ calibration calls. The tests that use a different
        ''' one expect InvalidPassword.
        ''' </summary>
        Private Const PASSWORD As String = "MANUFACTURING-PASSWORD"
        ''' <summary>
        ''' xUnit creates one instance per test, so each test gets its own new folder named by a
        ''' fresh GUID, and files never clash between tests.
        ''' </summary>
        Private ReadOnly mFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

        Private Function TempFile(ByVal name As String) As String
            Return Path.Combine(mFolder, name)
        End Function

        ''' <summary>
        ''' xUnit calls Dispose after each test, and the recursive delete removes every file that
        ''' test wrote.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(mFolder, True)
        End Sub

        ''' <summary>
        ''' Writes the test set's settings as SaveSettings does, stamped with another file version.
        ''' </summary>
        Private Shared Sub SaveWithVersion(ByVal instrument As MT8855, ByVal fileName As String, ByVal version As Version)
            ' The current settings are wrapped in the same saver type, and the private
            ' mFileStructureObject field is reached by reflection so its FileVersion can be
            ' overwritten before saving.
            Dim settings As MT8855.InstrumentSettings
            instrument.GetInstrumentConfiguration(settings)
            Dim saver As New ObjectToXMLFile(Of MT8855.InstrumentSettings)(settings)
            ' The field is found by its name as a string. If ObjectToXMLFile renamed it, GetField
            ' would return Nothing and the cast on the next line would fail.
            Dim held As FieldInfo = saver.GetType().GetField("mFileStructureObject", BindingFlags.NonPublic Or BindingFlags.Instance)
            CType(held.GetValue(saver), ObjectToXMLFile(Of MT8855.InstrumentSettings).FileSavedObject).FileVersion = version
            saver.SaveXMLFile(fileName)
        End Sub

        <Fact>
        Public Sub SettingsAreSavedChangedAndLoadedBack()
            Dim fileName As String = TempFile("settings.xml")
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                Dim before As MT8855.InstrumentSettings
                instrument.GetInstrumentConfiguration(before)
                Assert.Equal(MT8855.StatusCode.Success, instrument.SaveSettings(fileName))
                ' A file saved by this instance carries the current version and an intact check
                ' value, so checking it straight away passes.
                Assert.Equal(MT8855.StatusCode.Success, instrument.CheckSettingsFileVersion(fileName))

                ' Change the Bluetooth, test set and measurement parts.
                Dim invalid As New List(Of MT8855.InvalidSettingInfo)
                Dim bluetooth As MT8855.BluetoothConfiguration = before.bluetoothConfig
                ' Each section is changed from before's values: timeout plus 5, contrast plus 1,
                ' and averaging doubled, so 8 would become 16.
                bluetooth.maxInquiryTimeout = CByte(bluetooth.maxInquiryTimeout + 5)
                Assert.Equal(MT8855.StatusCode.Success, instrument.SetBluetoothConfiguration(bluetooth, invalid))
                Dim testSetConfig As MT8855.TestSetConfiguration = before.CurrentTestSetConfig
                testSetConfig.lcdContrast = CByte(testSetConfig.lcdContrast + 1)
                Assert.Equal(MT8855.StatusCode.Success, instrument.SetTestSetConfiguration(testSetConfig, invalid))
                Dim measurement As MT8855.MeasurementConfiguration = before.CurrentMeasurementConfig
                measurement.thdMeasurementConfiguration.averagingNumber = CByte(measurement.thdMeasurementConfiguration.averagingNumber * 2)
                Assert.Equal(MT8855.StatusCode.Success, instrument.SetMeasurementConfiguration(measurement, invalid))
                Assert.Equal(MT8855.StatusCode.Success, instrument.SaveSettings(TempFile("changed.xml")))
                ' The second save must differ from the first, which shows the changes reached the
                ' saved settings.
                Assert.NotEqual(File.ReadAllText(fileName), File.ReadAllText(TempFile("changed.xml")))

                ' Loading the first file brings back the earlier values. An empty invalid list
                ' means every loaded field was accepted.
                Assert.Equal(MT8855.StatusCode.Success, instrument.LoadSettings(fileName, invalid))
                Assert.Empty(invalid)
                Dim loaded As MT8855.TestSetConfiguration
                instrument.GetTestSetConfiguration(loaded)
                Assert.Equal(before.CurrentTestSetConfig.lcdContrast, loaded.lcdContrast)
                Assert.Equal(MT8855.StatusCode.Success, instrument.SaveSettings(TempFile("loaded.xml")))
                ' A save after the load must match the first file text exactly, so every section
                ' round-trips, not only the contrast checked above.
                Assert.Equal(File.ReadAllText(fileName), File.ReadAllText(TempFile("loaded.xml")))
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub NewerEditedOrForeignSettingsFilesAreRefused()
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                ' The list is left as Nothing, and these loads are judged only by their status
                ' codes.
                Dim invalid As List(Of MT8855.InvalidSettingInfo) = Nothing
                SaveWithVersion(instrument, TempFile("newer.xml"), New Version(1, 29, 0, 19))
                ' A file stamped with this version counts as newer. The check reports
                ' FileNewerVersion, and the load refuses the file with FileDifferentVersion.
                Assert.Equal(MT8855.StatusCode.FileNewerVersion, instrument.CheckSettingsFileVersion(TempFile("newer.xml")))
                Assert.Equal(MT8855.StatusCode.FileDifferentVersion, instrument.LoadSettings(TempFile("newer.xml"), invalid))

                ' A file older than RequiredSettingsVersion is reported, yet still applied.
                SaveWithVersion(instrument, TempFile("older.xml"), New Version(1, 29, 0, 17))
                Assert.Equal(MT8855.StatusCode.FileOlderVersion, instrument.CheckSettingsFileVersion(TempFile("older.xml")))
                Assert.Equal(MT8855.StatusCode.Success, instrument.LoadSettings(TempFile("older.xml"), invalid))

                Dim fileName As String = TempFile("edited.xml")
                Assert.Equal(MT8855.StatusCode.Success, instrument.SaveSettings(fileName))
                ' Putting a 1 after the opening lcdContrast tag changes the value (5 would become
                ' 15) without updating the stored check value. Both the check and the load
                ' therefore report a CRC failure.
                File.WriteAllText(fileName, File.ReadAllText(fileName).Replace("<lcdContrast>", "<lcdContrast>1"))
                Assert.Equal(MT8855.StatusCode.FileCRCCheckFailed, instrument.CheckSettingsFileVersion(fileName))
                Assert.Equal(MT8855.StatusCode.FileCRCCheckFailed, instrument.LoadSettings(fileName, invalid))

                ' The same path is overwritten with a PESQ calibration file, a valid file of
                ' another kind, which LoadSettings reports as corrupt data.
                Assert.Equal(MT8855.StatusCode.Success, MT8855.WritePesqCalFile(PASSWORD, fileName, MT8855.TestSetInputSource.Line, CByte(1)))
                Assert.Equal(MT8855.StatusCode.FileDataCorrupt, instrument.LoadSettings(fileName, invalid))
                ' LoadSettings reports a missing path as FilePathInvalid, while ReadPesqCalFile
                ' reports the same case as FileDoesNotExist.
                Assert.Equal(MT8855.StatusCode.FilePathInvalid, instrument.LoadSettings(TempFile("none.xml"), invalid))
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub CalibrationFileIsWrittenAndReadBack()
            Dim fileName As String = TempFile("speaker.cal")
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                Dim written(2) As MT8855.CalibrationData
                For i As Integer = 0 To 2
                    ' Three points are written: frequencies 100, 200 and 300 with responses 0,
                    ' -1.5 and -3.
                    written(i).frequency = 100 * (i + 1)
                    written(i).response = -1.5F * i
                Next
                Assert.Equal(MT8855.StatusCode.Success, instrument.WriteCalibrationFile(fileName, written))
                Dim read() As MT8855.CalibrationData = Nothing
                Assert.Equal(MT8855.StatusCode.Success, instrument.ReadCalibrationFile(fileName, read))
                ' Arrays are compared element by element, so the frequency and response of every
                ' point must survive exactly.
                Assert.Equal(written, read)
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub BadCalibrationFilesAreRefused()
            Dim fileName As String = TempFile("speaker.cal")
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                Dim read() As MT8855.CalibrationData = Nothing
                Dim invalid As New List(Of MT8855.InvalidSettingInfo)
                Dim cfg As MT8855.TestSetConfiguration
                instrument.GetTestSetConfiguration(cfg)
                cfg.speakerCorrectionEnabled = True
                cfg.speakerCalibrationFilePath = fileName
                ' The file does not exist yet, and ReadCalibrationFile reports that as
                ' FilePathInvalid.
                Assert.Equal(MT8855.StatusCode.FilePathInvalid, instrument.ReadCalibrationFile(fileName, read))

                ' The file has the header, a blank line and a count of 2, then one good point and
                ' one whose frequency, 2x0, is not a number. Reading it directly and applying a
                ' configuration that names it both give FileDataCorrupt.
                File.WriteAllLines(fileName, {"CALIBRATION DATA", "", "Number of Entries" & vbTab & "2", "100" & vbTab & "1.5", "2x0" & vbTab & "0"})
                Assert.Equal(MT8855.StatusCode.FileDataCorrupt, instrument.ReadCalibrationFile(fileName, read))
                Assert.Equal(MT8855.StatusCode.FileDataCorrupt, instrument.SetTestSetConfiguration(cfg, invalid))
                ' A file that ends early or counts its entries in words is corrupt too.
                For Each lines As String() In {New String() {"CALIBRATION DATA", ""}, New String() {"CALIBRATION DATA", "", "Number of Entries" & vbTab & "two"}, New String() {"CALIBRATION DATA", "", "Number of Entries" & vbTab & "2", "100" & vbTab & "1.5"}}
                    ' The third case states 2 entries but supplies only one, so the reader runs
                    ' out of lines.
                    File.WriteAllLines(fileName, lines)
                    Assert.Equal(MT8855.StatusCode.FileDataCorrupt, instrument.ReadCalibrationFile(fileName, read))
                Next
                ' A first line that is not the full header gives FileDataInvalid rather than
                ' FileDataCorrupt.
                File.WriteAllText(fileName, "CALIBRATION")
                Assert.Equal(MT8855.StatusCode.FileDataInvalid, instrument.ReadCalibrationFile(fileName, read))
                ' With correction turned off, the corrupt file at the named path no longer blocks
                ' the configuration.
                cfg.speakerCorrectionEnabled = False
                Assert.Equal(MT8855.StatusCode.Success, instrument.SetTestSetConfiguration(cfg, invalid))
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub PesqCalibrationFileRoundTrip()
            Dim fileName As String = TempFile("pesq.cal")
            ' This overload writes an output calibration: speaker output mode, attenuation 300 and
            ' range 2.
            Assert.Equal(MT8855.StatusCode.Success, MT8855.WritePesqCalFile(PASSWORD, fileName, MT8855.TestSetOutputMode.Speaker, 300US, CByte(2)))
            Dim inputCal As Boolean = True, source As MT8855.TestSetInputSource, inputRange As Byte
            Dim output As MT8855.TestSetOutputMode, atten As UShort, outputRange As Byte
            ' inputCal starts as True, so reading back False shows that the reader sets it for an
            ' output calibration file.
            Assert.Equal(MT8855.StatusCode.Success, MT8855.ReadPesqCalFile(PASSWORD, fileName, inputCal, source, inputRange, output, atten, outputRange))
            Assert.False(inputCal)
            ' The values are boxed so that an enum, a UShort and a Byte fit in one Object array.
            Assert.Equal({MT8855.TestSetOutputMode.Speaker, CObj(300US), CObj(CByte(2))}, {output, CObj(atten), CObj(outputRange)})

            ' Writing an input calibration to the same path replaces the output calibration
            ' written above.
            Assert.Equal(MT8855.StatusCode.Success, MT8855.WritePesqCalFile(PASSWORD, fileName, MT8855.TestSetInputSource.Microphone, CByte(3)))
            Dim created As String = Nothing, createdTime As String = Nothing
            Assert.Equal(MT8855.StatusCode.Success, MT8855.GetPesqCalibrationInformation(fileName, inputCal, source, output, created, createdTime))
            Assert.True(inputCal)
            Assert.Equal(MT8855.TestSetInputSource.Microphone, source)
            Assert.Equal(DateTime.Now.ToShortDateString(), created)

            Dim cal As New PesqCalibration
            Assert.Equal(MT8855.StatusCode.Success, cal.ReadCalibrationFile(fileName))
            Assert.True(cal.Valid)
            Assert.Equal(CByte(3), cal.InputRange)
            ' CreationDate must fall within one minute before now, since the file was just
            ' written.
            Assert.InRange(DateTime.Now - cal.CreationDate, TimeSpan.Zero, TimeSpan.FromMinutes(1))
        End Sub

        <Fact>
        Public Sub PesqCalibrationFileNeedsPasswordAndIntactFile()
            Dim fileName As String = TempFile("pesq.cal")
            Dim inputCal As Boolean, source As MT8855.TestSetInputSource, inputRange As Byte
            Dim output As MT8855.TestSetOutputMode, atten As UShort, outputRange As Byte
            Assert.Equal(MT8855.StatusCode.InvalidPassword, MT8855.WritePesqCalFile("WRONG", fileName, MT8855.TestSetInputSource.Line, CByte(1)))
            ' A write with the wrong password leaves no file behind.
            Assert.False(File.Exists(fileName))
            ' PesqCalibration writes the file without taking a password, yet reading it with a
            ' wrong one still returns InvalidPassword.
            Assert.Equal(MT8855.StatusCode.Success, New PesqCalibration(MT8855.TestSetInputSource.Line, CByte(1)).WriteCalibrationFile(fileName))
            Assert.Equal(MT8855.StatusCode.InvalidPassword, MT8855.ReadPesqCalFile("WRONG", fileName, inputCal, source, inputRange, output, atten, outputRange))

            ' Changing the input range from 1 to 2 in the XML breaks the stored check value, so
            ' even the right password gets FileCRCCheckFailed.
            File.WriteAllText(fileName, File.ReadAllText(fileName).Replace("<InputRange>1<", "<InputRange>2<"))
            Assert.Equal(MT8855.StatusCode.FileCRCCheckFailed, MT8855.ReadPesqCalFile(PASSWORD, fileName, inputCal, source, inputRange, output, atten, outputRange))
            Assert.Equal(MT8855.StatusCode.FileDoesNotExist, MT8855.ReadPesqCalFile(PASSWORD, TempFile("none.cal"), inputCal, source, inputRange, output, atten, outputRange))
        End Sub

        <Fact>
        Public Sub WavFileIsWrittenAndReadBack()
            Dim fileName As String = TempFile("tone.wav")
            Dim samples() As Short = {0, 1000, -1000, Short.MaxValue, Short.MinValue, 258}
            ' NumSamples counts single 16-bit values, not stereo frames. The size check below
            ' needs 2 bytes for each of the 6 values.
            Dim writer As New WavFileWriter With {.Filename = fileName, .IsStereo = True, .SampleRate = 48000UI, .NumSamples = CUInt(samples.Length)}
            writer.SampleRange(0, samples.Length) = samples
            writer.WriteFile()
            Assert.True(writer.IsValid)
            ' 44 is the RIFF/WAVE header size for plain 16-bit PCM, and each sample takes 2 bytes:
            ' 44 + 2*6 = 56.
            Assert.Equal(44L + 2 * samples.Length, New FileInfo(fileName).Length)

            Dim reader As New WavFileReader(fileName)
            Assert.Equal(WavFileBase.Status.Success, reader.StatusCode)
            Assert.True(reader.IsStereo)
            Assert.Equal(48000UI, reader.SampleRate)
            ' Short.MaxValue and Short.MinValue test the extremes, and 258 has two nonzero bytes,
            ' so swapped bytes would change it.
            Assert.Equal(samples, reader.SampleRange(0, CInt(reader.NumSamples)))
        End Sub

        ''' <summary>
        ''' Each byte meets the key byte of its stream position, also after a seek.
        ''' </summary>
        <Fact>
        Public Sub ScrambledBytesAreReadByStreamPosition()
            Dim key() As Byte = {&H11, &H22, &H33, &H44, &H55}
            Dim plain() As Byte = {Asc("R"), Asc("I"), Asc("F"), Asc("F"), &H34, &H12, &H78, &H56, &H34, &H12, &HFE, &HFF, 1, 2, 3}
            ' Byte i is XORed with key(i Mod 5), so the reader has to undo it by position in the
            ' stream, not by how many bytes it has read.
            Dim scrambled() As Byte = plain.Select(Function(b, i) CByte(b Xor key(i Mod key.Length))).ToArray()
            Dim reader As New RendalorBinaryReader(New MemoryStream(scrambled), key)
            ' After the seek to 6, the next key byte is key(6 Mod 5) = key(1). A reader that
            ' counted its own reads would use key(0) and return wrong values.
            reader.BaseStream.Seek(6, SeekOrigin.Begin)
            ' Bytes 6 to 9 are &H78 &H56 &H34 &H12, which read little-endian as &H12345678.
            Assert.Equal(&H12345678UI, reader.ReadUInt32())
            ' &HFE &HFF, read as a signed 16-bit value, is -2.
            Assert.Equal(-2S, reader.ReadInt16())
            Assert.Equal(CByte(1), reader.ReadByte())
            Dim buffer(1) As Byte
            ' The buffer overload of Read unscrambles too: positions 13 and 14 give 2 and 3.
            Assert.Equal(2, reader.Read(buffer, 0, 2))
            Assert.Equal(New Byte() {2, 3}, buffer)
            ' Seeking back to 0 restarts at key(0). The first four bytes read as RIFF, and the
            ' next two, &H34 &H12, read as &H1234.
            reader.BaseStream.Seek(0, SeekOrigin.Begin)
            Assert.Equal("RIFF", New String(reader.ReadChars(4)))
            Assert.Equal(&H1234S, reader.ReadInt16())
        End Sub

    End Class

End Namespace
