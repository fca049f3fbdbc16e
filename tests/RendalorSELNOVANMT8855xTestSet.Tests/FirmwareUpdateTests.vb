Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports Rendalor.SELNOVAN.FirmwareUpdate
Imports Xunit

Namespace FirmwareUpdateTests

    Public Class FirmwareUpdateTests

        ''' <summary>
        ''' Data at &amp;H0000FFF0 (before any extended address), then at &amp;H08000010 and &amp;H08010000.
        ''' </summary>
        Private Shared Function HexImage() As String
            ' Each HexLine call yields one record with its checksum. The two type-4 records set
            ' the upper 16 address bits to &H0800 and &H0801, so the data at offset &H10 lands at
            ' &H08000010 and the data at offset 0 at &H08010000. The final type-1 record carries
            ' no data and ends the file.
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

            Dim records As List(Of IntelHexRecord) = decoder.HexRecords.ToList()
            Assert.Equal("Data ExtendedLinearAddressRecord Data ExtendedLinearAddressRecord Data EndOfFileRecord",
                         String.Join(" ", records.Select(Function(r) r.Type)))
            ' Offsets are the raw 16-bit address fields of the data records, not absolute
            ' addresses; the extended base shows up only as Value16 of the type-4 records.
            Assert.Equal({&HFFF0US, &H10US, 0US}, {records(0).Offset, records(2).Offset, records(4).Offset})
            Assert.Equal({&H800US, &H801US}, {records(1).Value16, records(3).Value16})
            Assert.Equal(New Byte() {1, 2, 3, 4}, records(2).Content)
            Assert.Equal(New Byte() {&HFF, &HEE}, records(4).Content)
        End Sub

        ''' <summary>
        ''' Each pair swaps one line of HexImage for a broken one. In the first, the bytes now sum
        ''' to &amp;H1F, so the kept checksum E2 no longer brings the total to zero mod 256. The
        ''' last has a valid checksum (2+2+8 = 12, 256-12 = 244 = &amp;HF4), so only its record type
        ''' 2 can cause the refusal.
        ''' </summary>
        <Theory>
        <InlineData(":0400100001020304E2", ":0400100001020305E2")> ' a data byte changed, checksum kept
        <InlineData(":00000001FF", "")>                           ' no end-of-file record
        <InlineData(":0400100001020304E2", ":04001000010203G4E2")> ' not a hex digit
        <InlineData(":020000040800F2", ":020000020800F4")>         ' extended segment address
        Public Sub CorruptedHexImageIsRefused(ByVal good As String, ByVal bad As String)
            Dim image As String = HexImage()
            ' Guards the test data: if HexImage stopped producing good, Replace would change
            ' nothing and the decoder would be handed an intact image.
            Assert.Contains(good, image)
            Dim decoder As New IntelHexFileDecoder
            Assert.False(decoder.LoadFile(Encoding.ASCII.GetBytes(image.Replace(good, bad))))
            Assert.False(decoder.Valid)
        End Sub

        ''' <summary>
        ''' Check value of the CRC catalogue for ASCII "123456789" (CRC-32/MPEG-2, the .AFU CRC).
        ''' </summary>
        <Fact>
        Public Sub CrcOfKnownInput()
            ' Uses the same width, polynomial and initial value as AfuBytes, so a change to the
            ' CRC breaks this test as well as the package checks.
            Assert.Equal(&H376E6E7UI, New CRC(32, &H4C11DB7UI).GenerateCRC(Encoding.ASCII.GetBytes("123456789"), &HFFFFFFFFUI))
        End Sub

        <Fact>
        Public Sub MalformedAfuIsRefused()
            Dim fileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".AFU")
            ' Passing Nothing as corrupt matches no file name, so every entry keeps its true CRC
            ' and only the truncation below makes the file bad.
            Dim bytes As Byte() = AfuBytes("1.29.0.18", New Dictionary(Of String, Byte()) From {{"MOZART.DFU", New Byte() {1, 2, 3}}}, Nothing)
            ' Dropping the last byte leaves the final entry with two of its declared three data
            ' bytes.
            File.WriteAllBytes(fileName, bytes.Take(bytes.Length - 1).ToArray())
            Try
                Assert.Equal(Loader.StatusCode.FileCorrupt, New Loader().ReadUpdateFile(fileName))
            Finally
                ' The temporary file is removed even when the assertion fails.
                File.Delete(fileName)
            End Try
        End Sub

    End Class

End Namespace
