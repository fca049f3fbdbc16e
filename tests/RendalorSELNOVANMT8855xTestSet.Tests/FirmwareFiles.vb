Imports System.IO
Imports System.Text
Imports Rendalor.SELNOVAN.FirmwareUpdate

''' <summary>
''' Update files built by the tests, in the formats the README lays out.
''' </summary>
Friend Module FirmwareFiles

    ''' <summary>
    ''' One Intel HEX line: count, address, type, data and the two's complement checksum.
    ''' </summary>
    Friend Function HexLine(ByVal address As Integer, ByVal type As Byte, ParamArray data As Byte()) As String
        Dim raw As New List(Of Byte) From {CByte(data.Length), CByte(address >> 8), CByte(address And &HFF), type}
        raw.AddRange(data)
        raw.Add(CByte((256 - raw.Sum(Function(b) CInt(b)) Mod 256) Mod 256))
        Return ":" & String.Concat(raw.Select(Function(b) b.ToString("X2"))) & vbCrLf
    End Function

    ''' <summary>
    ''' An .AFU package holding the files; the file named corrupt gets a wrong CRC.
    ''' </summary>
    Friend Function AfuBytes(ByVal version As String, ByVal files As Dictionary(Of String, Byte()), ByVal corrupt As String) As Byte()
        Dim stream As New MemoryStream
        Using writer As New BinaryWriter(stream)
            writer.Write(Encoding.ASCII.GetBytes("AFU1"))
            writer.Write(CUShort(version.Length))
            writer.Write(Encoding.ASCII.GetBytes(version))
            writer.Write(CUShort(files.Count))
            For Each entry In files
                Dim crc As UInteger = New CRC(32, &H4C11DB7UI).GenerateCRC(entry.Value, &HFFFFFFFFUI)
                writer.Write(CUShort(entry.Key.Length))
                writer.Write(Encoding.ASCII.GetBytes(entry.Key))
                writer.Write(If(entry.Key = corrupt, crc Xor 1UI, crc))
                writer.Write(CUInt(entry.Value.Length))
                writer.Write(entry.Value)
            Next
        End Using
        Return stream.ToArray()
    End Function

End Module
