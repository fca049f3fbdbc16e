Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports Rendalor.SELNOVAN.FileSaveHelpers
Imports Rendalor.SELNOVAN.FirmwareUpdate
Imports Xunit

Namespace FirmwareUpdateTests

    Public Class FirmwareUpdateTests

        ''' <summary>
        ''' Data at &amp;H0000FFF0 (before any extended address), then at &amp;H08000010 and &amp;H08010000.
        ''' </summary>
        Private Shared Function HexImage() As String
            Return HexLine(&HFFF0, 0, &HAA) &
                   HexLine(0, 4, &H8, &H0) &
                   HexLine(&H10, 0, 1, 2, 3, 4) &
                   HexLine(0, 4, &H8, &H1) &
                   HexLine(0, 0, &HFF, &HEE) &
                   HexLine(0, 1)
        End Function

        <Fact>
        Public Sub HexImageDecodesToAddressesAndBytes()
            Dim decoder As New IntelHexFileDecoder
            Assert.True(decoder.LoadFile(Encoding.ASCII.GetBytes(HexImage())))
            Assert.True(decoder.Valid)

            ' Flash addresses as MT8855 builds them: upper 16 bits from the last extended record.
            Dim loaded As New List(Of Tuple(Of UInteger, Byte()))
            Dim upper As UInteger = 0
            For i As Integer = 0 To decoder.HexRecords.Count - 1
                Dim record As IntelHexRecord = decoder.HexRecords(i)
                Select Case record.Type
                    Case IntelHexRecord.RecordType.ExtendedLinearAddressRecord
                        upper = record.Value16
                    Case IntelHexRecord.RecordType.Data
                        Dim bytes(record.Length - 1) As Byte
                        For k As Integer = 0 To record.Length - 1
                            bytes(k) = record.Content(k)
                        Next
                        loaded.Add(Tuple.Create(upper * 65536UI + record.Offset, bytes))
                End Select
            Next

            Assert.Equal(IntelHexRecord.RecordType.EndOfFileRecord, decoder.HexRecords.Last().Type)
            Assert.Equal(New UInteger() {&HFFF0UI, &H8000010UI, &H8010000UI}, loaded.Select(Function(t) t.Item1).ToArray())
            Assert.Equal(New Byte() {&HAA}, loaded(0).Item2)
            Assert.Equal(New Byte() {1, 2, 3, 4}, loaded(1).Item2)
            Assert.Equal(New Byte() {&HFF, &HEE}, loaded(2).Item2)
        End Sub

        <Theory>
        <InlineData(":0400100001020304E2", ":0400100001020305E2")> ' a data byte changed, checksum kept
        <InlineData(":00000001FF", "")>                           ' no end-of-file record
        <InlineData(":0400100001020304E2", ":04001000010203G4E2")> ' not a hex digit
        <InlineData(":0400100001020304E2", ":0500100001020304E2")> ' count disagrees with the data
        <InlineData(":020000040800F2", ":020000020800F4")>         ' extended segment address
        Public Sub CorruptedHexImageIsRefused(ByVal good As String, ByVal bad As String)
            Dim image As String = HexImage()
            Assert.Contains(good, image)
            Dim decoder As New IntelHexFileDecoder
            Assert.False(decoder.LoadFile(Encoding.ASCII.GetBytes(image.Replace(good, bad))))
            Assert.False(decoder.Valid)
        End Sub

        ''' <summary>
        ''' Check value of the CRC catalogue for ASCII "123456789" (CRC-32/MPEG-2, the .AFU CRC),
        ''' and the settings-file CRC of ObjectToXMLFile (24 bits, 1627, 5592405).
        ''' </summary>
        <Theory>
        <InlineData(32, &H4C11DB7UI, &HFFFFFFFFUI, &H376E6E7UI)>
        <InlineData(24, 1627UI, 5592405UI, &H990830UI)>
        Public Sub CrcOfKnownInput(ByVal size As Integer, ByVal poly As UInteger, ByVal seed As UInteger, ByVal expected As UInteger)
            Assert.Equal(expected, New CRC(size, poly).GenerateCRC(Encoding.ASCII.GetBytes("123456789"), seed))
        End Sub

        Public Class SettingsSample
            Public Property Name As String
        End Class

        <Fact>
        Public Sub SettingsFileCrcIsWrittenAndChecked()
            Dim fileName As String = Path.GetTempFileName()
            Try
                Call New ObjectToXMLFile(Of SettingsSample)(New SettingsSample With {.Name = "abc"}).SaveXMLFile(fileName)
                Dim loaded As New ObjectToXMLFile(Of SettingsSample)
                Assert.Equal(LoadedStatus.Success, loaded.LoadXMLFile(fileName))
                Assert.Equal("abc", loaded.GetObject.Name)

                File.WriteAllText(fileName, File.ReadAllText(fileName).Replace(">abc<", ">abd<"))
                Assert.Equal(LoadedStatus.BadCRC, New ObjectToXMLFile(Of SettingsSample)().LoadXMLFile(fileName))
            Finally
                File.Delete(fileName)
            End Try
        End Sub

        Private Shared Function WriteAfu(ByVal version As String, ByVal files As Dictionary(Of String, Byte()), ByVal corrupt As String) As String
            Dim fileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".AFU")
            File.WriteAllBytes(fileName, AfuBytes(version, files, corrupt))
            Return fileName
        End Function

        Private Shared Function AfuFiles() As Dictionary(Of String, Byte())
            Return New Dictionary(Of String, Byte()) From {
                {"MOZART.HEX", Encoding.ASCII.GetBytes(HexImage())},
                {"MOZART.DFU", New Byte() {1, 2, 3}}}
        End Function

        <Fact>
        Public Sub AfuCodeFilesAreRead()
            Dim fileName As String = WriteAfu("1.29.0.18", AfuFiles(), Nothing)
            Try
                Dim updateLoader As New Loader
                Assert.Equal(Loader.StatusCode.Success, updateLoader.ReadUpdateFile(fileName))
                Assert.Equal("1.29.0.18", updateLoader.Package.Version)
                Assert.True(updateLoader.Package.ContainsFile("mozart.hex"))
                Assert.False(updateLoader.Package.ContainsFile("MOZART.BIN"))
                Assert.False(updateLoader.Package.CodeFiles.Item("MOZART.DFU").CRCFailed)
                Assert.Equal(New Byte() {1, 2, 3}, updateLoader.Package.CodeFile("MOZART.DFU").ToByteArray())
            Finally
                File.Delete(fileName)
            End Try
        End Sub

        <Fact>
        Public Sub AfuWithBadCrcIsRefused()
            Dim fileName As String = WriteAfu("1.29.0.18", AfuFiles(), "MOZART.DFU")
            Try
                Dim updateLoader As New Loader
                Assert.Equal(Loader.StatusCode.Success, updateLoader.ReadUpdateFile(fileName))
                Assert.False(updateLoader.Package.CodeFiles.Item("MOZART.HEX").CRCFailed)
                Assert.True(updateLoader.Package.CodeFiles.Item("MOZART.DFU").CRCFailed)
            Finally
                File.Delete(fileName)
            End Try
        End Sub

        <Fact>
        Public Sub MalformedAfuIsRefused()
            Dim fileName As String = WriteAfu("1.29.0.18", AfuFiles(), Nothing)
            Try
                Dim bytes As Byte() = File.ReadAllBytes(fileName)
                File.WriteAllBytes(fileName, bytes.Take(bytes.Length - 1).ToArray())
                Assert.Equal(Loader.StatusCode.FileCorrupt, New Loader().ReadUpdateFile(fileName))
                Assert.Equal(Loader.StatusCode.FileNotFound, New Loader().ReadUpdateFile(fileName & ".missing"))
            Finally
                File.Delete(fileName)
            End Try
        End Sub

        <Fact>
        Public Sub DfuFileGivesIdAndImage()
            Dim dfu As Byte() = Encoding.ASCII.GetBytes("CSR-dfu2").Concat(New Byte() {3, 0, 0, 0, 7, 8, 9}).ToArray()
            Dim image As New DFUFile(dfu)
            Assert.Equal("CSR-dfu2", image.file_id)
            Assert.Equal(New Byte() {7, 8, 9}, image.VendorSpecific())

            ' A length that disagrees with the bytes present leaves no id, so nothing is flashed.
            Assert.Equal("", New DFUFile(dfu.Take(dfu.Length - 1).ToArray()).file_id)
        End Sub

        <Fact>
        Public Sub MissingDfuFileThrowsFileNotFound()
            Dim fileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "MOZART.DFU")
            Assert.Throws(Of FileNotFoundException)(Function() New DFUFile(fileName))
        End Sub

    End Class

End Namespace
