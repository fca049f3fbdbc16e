Imports System.Collections.Generic
Imports System.Text

Namespace Global.Rendalor.SELNOVAN.FirmwareUpdate

    ''' <summary>
    ''' Decodes Intel HEX text (":LLAAAATT" + data + checksum, one record a line) into records.
    ''' </summary>
    Public Class IntelHexFileDecoder

        Private mHexRecords As New List(Of IntelHexRecord)
        Private mValid As Boolean

        ''' <summary>
        ''' Decodes the file's bytes, replacing any records of an earlier load. Returns True, and
        ''' sets Valid, only when every line is a well-formed record with a correct checksum and
        ''' the records end with an EndOfFileRecord. Blank lines are skipped and text after the
        ''' end-of-file record is ignored. Types 0, 1, 3, 4 and 5 are accepted; an extended
        ''' segment address (type 2) or an unknown type makes the file invalid.
        ''' </summary>
        Public Function LoadFile(ByVal bytes As Byte()) As Boolean
            mHexRecords.Clear()
            mValid = False
            If bytes Is Nothing Then Return False

            Dim lines As String() = Encoding.ASCII.GetString(bytes).Split(New Char() {ControlChars.Cr, ControlChars.Lf})
            For Each line As String In lines
                line = line.Trim()
                If line.Length = 0 Then Continue For

                Dim record As IntelHexRecord = DecodeRecord(line)
                If record Is Nothing Then Exit For
                mHexRecords.Add(record)
                If record.Type = IntelHexRecord.RecordType.EndOfFileRecord Then
                    mValid = True
                    Exit For
                End If
            Next

            If Not mValid Then mHexRecords.Clear()
            Return mValid
        End Function

        ''' <summary>
        ''' True when the last LoadFile decoded the whole file.
        ''' </summary>
        Public ReadOnly Property Valid() As Boolean
            Get
                Return mValid
            End Get
        End Property

        ''' <summary>
        ''' The records in file order, the last being the EndOfFileRecord. Empty when not Valid.
        ''' </summary>
        Public ReadOnly Property HexRecords() As List(Of IntelHexRecord)
            Get
                Return mHexRecords
            End Get
        End Property

        ''' <summary>
        ''' Returns the record of one line, or Nothing when the line is not a valid record.
        ''' </summary>
        Private Shared Function DecodeRecord(ByVal line As String) As IntelHexRecord
            ' The shortest record is ":" plus count, address, type and checksum: 11 characters.
            If line(0) <> ":"c OrElse line.Length < 11 OrElse (line.Length Mod 2) <> 1 Then Return Nothing

            Dim raw((line.Length - 1) \ 2 - 1) As Byte
            Dim sum As Integer = 0
            For i As Integer = 0 To raw.Length - 1
                Dim pair As String = line.Substring(1 + i * 2, 2)
                If Not (Uri.IsHexDigit(pair(0)) AndAlso Uri.IsHexDigit(pair(1))) Then Return Nothing
                raw(i) = System.Convert.ToByte(pair, 16)
                sum += raw(i)
            Next

            ' Count, address (2), type, data and checksum; all bytes add up to 0 modulo 256.
            Dim count As Integer = raw(0)
            If raw.Length <> count + 5 OrElse (sum And &HFF) <> 0 Then Return Nothing

            Dim content(count - 1) As Byte
            Array.Copy(raw, 4, content, 0, count)
            Dim offset As UInt16 = CUShort((CInt(raw(1)) << 8) Or raw(2))

            Select Case raw(3)
                Case 0
                Case 1
                    If count <> 0 Then Return Nothing
                Case 4
                    If count <> 2 Then Return Nothing
                Case 3, 5
                    If count <> 4 Then Return Nothing
                Case Else
                    Return Nothing
            End Select

            Return New IntelHexRecord(CType(raw(3), IntelHexRecord.RecordType), offset, content)
        End Function

    End Class

End Namespace
