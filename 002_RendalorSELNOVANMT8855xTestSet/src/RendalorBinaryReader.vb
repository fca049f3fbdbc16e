' Reads a stream through BinaryReader while undoing a byte-wise XOR against a repeating scrambling
' array, with the array position tied to the absolute stream offset. Each byte-level read first
' takes the associated stream's Position modulo the array length to find its starting element. It
' then XORs each byte read and advances the index, wrapping to zero. Character and integer reads
' are built on ReadBytes or ReadByte, so they are descrambled the same way, and integers are
' assembled little-endian by hand. Because the index comes from Position, the stream must report
' it, and the result does not depend on earlier reads.
Imports System.IO
Imports System.Text

Public Class RendalorBinaryReader
    Inherits System.IO.BinaryReader

    ''' <summary>
    ''' Repeating XOR pattern whose length sets the period of the index; an empty array would make
    ''' the Mod in each read divide by zero.
    ''' </summary>
    Private mScramblingArray() As Byte = New Byte() {0}
    ''' <summary>
    ''' Working index into mScramblingArray; it is recomputed from the stream position at the start
    ''' of each byte-level read, so its leftover value between calls is not relied on.
    ''' </summary>
    Private mScramblingArrayIndex As Integer = 0
    'The associated stream from which bytes are read from
    Private mAssociatedStream As Stream

    ''' <summary>
    ''' Keeps its own reference to the stream so the read methods can query Position before the base
    ''' reader consumes bytes.
    ''' </summary>
    Public Sub New(ByVal stream As Stream, ByVal scramblingArray() As Byte)
        MyBase.New(stream)
        mAssociatedStream = stream
        mScramblingArray = scramblingArray
    End Sub

    ''' <summary>
    ''' Without a scrambling array, a one-element array is stored so the Mod by Length stays
    ''' defined.
    ''' </summary>
    Public Sub New(ByVal stream As Stream)
        MyBase.New(stream)
        mAssociatedStream = stream
        mScramblingArray = New Byte() {0}
    End Sub

    Public Sub New(ByVal stream As Stream, ByVal encoding As System.Text.Encoding, ByVal scramblingArray() As Byte)
        MyBase.New(stream, encoding)
        mAssociatedStream = stream
        mScramblingArray = scramblingArray
    End Sub

    Public Sub New(ByVal stream As Stream, ByVal encoding As System.Text.Encoding)
        MyBase.New(stream, encoding)
        mAssociatedStream = stream
        mScramblingArray = New Byte() {0}
    End Sub

    Public Overrides Function ReadByte() As Byte
        Dim position As Long
        ' Position is taken before the base read so the index matches the offset of the first byte
        ' returned.
        position = mAssociatedStream.Position

        'Compute the mScramblingArrayIndex based on current position in stream
        mScramblingArrayIndex = CType(position Mod mScramblingArray.Length, Integer)

        Dim value As Byte
        value = CType(MyBase.ReadByte, Byte)

        'Scramble the data that was read
        value = CType(value Xor mScramblingArray(mScramblingArrayIndex), Byte)

        Return value
    End Function

    ''' <summary>
    ''' Example: with a 4-byte array and the stream at offset 6, the index starts at 2, and reading
    ''' 4 bytes XORs them with elements 2, 3, 0 and 1.
    ''' </summary>
    Public Overrides Function ReadBytes(ByVal count As Integer) As Byte()
        Dim position As Long
        position = mAssociatedStream.Position

        'Compute the mScramblingArrayIndex based on current position in stream
        mScramblingArrayIndex = CType(position Mod mScramblingArray.Length, Integer)

        Dim bytes() As Byte
        ' This may return fewer than count bytes at end of stream; the loop only touches what came
        ' back.
        bytes = MyBase.ReadBytes(count)

        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = CType(bytes(i) Xor mScramblingArray(mScramblingArrayIndex), Byte)
            mScramblingArrayIndex = mScramblingArrayIndex + 1
            If (mScramblingArrayIndex >= mScramblingArray.Length) Then mScramblingArrayIndex = 0
        Next

        Return bytes
    End Function

    Public Overrides Function Read(ByVal buffer() As Byte, ByVal index As Integer, ByVal count As Integer) As Integer
        Dim position As Long
        position = mAssociatedStream.Position

        'Compute the mScramblingArrayIndex based on current position in stream
        mScramblingArrayIndex = CType(position Mod mScramblingArray.Length, Integer)

        Dim readCount As Integer
        readCount = MyBase.Read(buffer, index, count)

        ' Only the readCount bytes actually filled are descrambled, starting at buffer(index)
        ' rather than buffer(0).
        For i As Integer = 0 To readCount - 1
            buffer(i + index) = CType(buffer(i + index) Xor mScramblingArray(mScramblingArrayIndex), Byte)
            mScramblingArrayIndex = mScramblingArrayIndex + 1
            If (mScramblingArrayIndex >= mScramblingArray.Length) Then mScramblingArrayIndex = 0
        Next

        Return readCount
    End Function

    Public Overrides Function ReadChar() As Char
        Dim aByte As Byte
        aByte = ReadByte() 'Note that it handles the mScramblingArrayIndex property already
        ' Convert.ToChar on a Byte maps it to the character with that code (0 to 255), so no text
        ' encoding passed to the constructor is applied here.
        Return System.Convert.ToChar(aByte)
    End Function


    Public Overrides Function ReadChars(ByVal count As Integer) As Char()
        Dim bytes() As Byte
        bytes = ReadBytes(count)
        ' Sized from the bytes returned, so near end of stream the array is shorter than count,
        ' and with zero bytes it is empty.
        Dim chars(bytes.Length - 1) As Char
        For i As Integer = 0 To bytes.Length - 1
            chars(i) = System.Convert.ToChar(bytes(i))
        Next
        Return chars
    End Function

    Public Overrides Function Read(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer) As Integer
        Dim bytes() As Byte
        bytes = ReadBytes(count)

        For i As Integer = 0 To bytes.Length - 1
            buffer(i + index) = System.Convert.ToChar(bytes(i))
        Next

        ' Returns how many characters were stored, which may be below count.
        Return bytes.Length
    End Function


    Public Overrides Function ReadInt16() As Short
        Dim bytes() As Byte
        bytes = ReadBytes(2)

        ' A short read at end of stream would leave the high byte missing, so it is rejected.
        If (bytes.Length < 2) Then
            Throw New Exception("Failed to read an Int16 value.  End of stream reached.")
        End If

        Dim value As Int16
        Dim b As Int16

        b = CType(bytes(1), Int16)
        ' Little-endian: bytes {&H34, &H12} give (&H12 << 8) + &H34 = &H1234.
        value = CType(((b << 8) + bytes(0)), Int16)
        Return value
    End Function

    Public Overrides Function ReadUInt16() As UInt16
        Dim bytes() As Byte
        bytes = ReadBytes(2)

        If (bytes.Length < 2) Then
            Throw New Exception("Failed to read a UInt16 value.  End of stream reached.")
        End If

        Dim value As UInt16
        Dim b As UInt16

        b = CType(bytes(1), UInt16)
        value = CType(((b << 8) + bytes(0)), UInt16)
        Return value
    End Function

    Public Overrides Function ReadUInt32() As UInt32
        Dim bytes() As Byte
        bytes = ReadBytes(4)

        If (bytes.Length < 4) Then
            Throw New Exception("Failed to read a UInt32 value.  End of stream reached.")
        End If

        Dim value As UInt32

        ' Built from the most significant byte down: bytes {1, 0, 0, 0} give 1, and {0, 0, 0, 1}
        ' give &H01000000.
        value = CType(bytes(3), UInt32)
        value = (value << 8) + CType(bytes(2), UInt32)
        value = (value << 8) + CType(bytes(1), UInt32)
        value = (value << 8) + CType(bytes(0), UInt32)

        Return value
    End Function

    Public Overrides Function ReadInt32() As Int32
        Dim bytes() As Byte
        bytes = ReadBytes(4)

        If (bytes.Length < 4) Then
            Throw New Exception("Failed to read a Int32 value.  End of stream reached.")
        End If

        Dim value As Int32

        ' Shifting within Int32 lets a top byte of &H80 or more produce a negative result.
        value = CType(bytes(3), Int32)
        value = (value << 8) + CType(bytes(2), Int32)
        value = (value << 8) + CType(bytes(1), Int32)
        value = (value << 8) + CType(bytes(0), Int32)

        Return value
    End Function

    Public Overloads Overrides Function Read() As Integer
        Dim value As Integer
        ' Reads four bytes as an Int32 through ReadInt32, so the stream advances by four.
        value = ReadInt32()
        Return value
    End Function


    Public Overrides Function ReadBoolean() As Boolean
        Throw New Exception("Function RendalorBinaryReader.ReadBoolean() not implemented")
    End Function

    Public Overrides Function ReadDecimal() As Decimal
        Throw New Exception("Function RendalorBinaryReader.ReadDecimal() not implemented")
    End Function

    Public Overrides Function ReadDouble() As Double
        Throw New Exception("Function RendalorBinaryReader.ReadDouble() not implemented")
    End Function

    Public Overrides Function ReadInt64() As Long
        Throw New Exception("Function RendalorBinaryReader.ReadInt64 not implemented")
    End Function

    Public Overrides Function ReadSByte() As SByte
        Throw New Exception("Function RendalorBinaryReader.ReadSByte() not implemented")
    End Function

    Public Overrides Function ReadSingle() As Single
        Throw New Exception("Function RendalorBinaryReader.ReadSingle() not implemented")
    End Function

    Public Overrides Function ReadString() As String
        Throw New Exception("Function RendalorBinaryReader.ReadString() not implemented")
    End Function

    Public Overrides Function ReadUInt64() As UInt64
        Throw New Exception("Function RendalorBinaryReader.ReadUInt64() not implemented")
    End Function

    Public Overrides Function PeekChar() As Integer
        Throw New Exception("Function RendalorBinaryReader.PeekChar() not implemented")
    End Function
End Class
