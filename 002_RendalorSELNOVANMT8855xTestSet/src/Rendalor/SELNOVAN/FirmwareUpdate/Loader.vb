Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text

Namespace Global.Rendalor.SELNOVAN.FirmwareUpdate

    ''' <summary>
    ''' Reads an .AFU update file. Layout, integers little-endian, text ASCII:
    ''' "AFU1"; UInt16 version length, version; UInt16 file count; then for each file UInt16
    ''' name length, name, UInt32 CRC (see CodeFile), UInt32 data length, data. Nothing may follow.
    ''' </summary>
    Public Class Loader

        Public Enum StatusCode
            Success
            ''' <summary>
            ''' The file could not be found or read, or does not follow the layout (wrong magic,
            ''' truncated, trailing bytes, a name used twice).
            ''' </summary>
            FileCorrupt
        End Enum

        Private Shared ReadOnly Magic As Byte() = Encoding.ASCII.GetBytes("AFU1")
        Private mPackage As Package

        ''' <summary>
        ''' The package of the last successful ReadUpdateFile; Nothing before one. A file whose CRC
        ''' does not match is still read: its CodeFile reports CRCFailed.
        ''' </summary>
        Public ReadOnly Property Package() As Package
            Get
                Return mPackage
            End Get
        End Property

        Public Function ReadUpdateFile(ByVal fileName As String) As StatusCode
            Try
                Using reader As New BinaryReader(File.OpenRead(fileName))
                    Dim stream As Stream = reader.BaseStream
                    Dim header As Byte() = reader.ReadBytes(Magic.Length)
                    If Not header.SequenceEqual(Magic) Then Return StatusCode.FileCorrupt

                    Dim version As String = ReadText(reader)
                    Dim count As Integer = reader.ReadUInt16()
                    Dim files As New Dictionary(Of String, CodeFile)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 1 To count
                        Dim name As String = ReadText(reader)
                        Dim storedCRC As UInt32 = reader.ReadUInt32()
                        Dim length As Long = reader.ReadUInt32()
                        If length > stream.Length - stream.Position OrElse files.ContainsKey(name) Then
                            Return StatusCode.FileCorrupt
                        End If
                        files.Add(name, New CodeFile(reader.ReadBytes(CInt(length)), storedCRC))
                    Next
                    If stream.Position <> stream.Length Then Return StatusCode.FileCorrupt

                    mPackage = New Package(version, files)
                End Using
            Catch ex As IOException
                ' A missing file or folder, and EndOfStreamException (a truncated file), are
                ' IOExceptions too.
                Return StatusCode.FileCorrupt
            Catch ex As UnauthorizedAccessException
                Return StatusCode.FileCorrupt
            End Try

            Return StatusCode.Success
        End Function

        Private Shared Function ReadText(ByVal reader As BinaryReader) As String
            Dim length As Integer = reader.ReadUInt16()
            Dim bytes As Byte() = reader.ReadBytes(length)
            If bytes.Length <> length Then Throw New EndOfStreamException()
            Return Encoding.ASCII.GetString(bytes)
        End Function

    End Class

End Namespace
