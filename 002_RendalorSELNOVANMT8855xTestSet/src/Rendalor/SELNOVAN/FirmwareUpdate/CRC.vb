Namespace Global.Rendalor.SELNOVAN.FirmwareUpdate

    ''' <summary>
    ''' Cyclic redundancy check of 1 to 32 bits. Bits are taken most significant first, the
    ''' register starts at the seed and the result is not reflected or inverted. For example
    ''' New CRC(24, &amp;H864CFB).GenerateCRC(ASCII "123456789", &amp;HB704CE) is &amp;H21CF02.
    ''' </summary>
    Public Class CRC

        Private mSize As Integer
        Private mPolynomial As UInt32
        Private mMask As UInt32

        ''' <param name="size">Width of the CRC in bits, 1 to 32.</param>
        ''' <param name="polynomial">Generator polynomial without its top (x^size) term.</param>
        Public Sub New(ByVal size As Integer, ByVal polynomial As UInt32)
            mSize = size
            mMask = If(size = 32, UInt32.MaxValue, (1UI << size) - 1UI)
            mPolynomial = polynomial And mMask
        End Sub

        ''' <summary>
        ''' Returns the CRC of all of bytes, starting the register at seed (cut to the CRC size).
        ''' </summary>
        Public Function GenerateCRC(ByVal bytes As Byte(), ByVal seed As UInt32) As UInt32
            Dim register As UInt32 = seed And mMask
            Dim topBit As UInt32 = 1UI << (mSize - 1)

            For Each value As Byte In bytes
                For bit As Integer = 7 To 0 Step -1
                    Dim feedback As Boolean = ((register And topBit) <> 0) Xor (((value >> bit) And 1) <> 0)
                    register = (register << 1) And mMask
                    If feedback Then
                        register = register Xor mPolynomial
                    End If
                Next
            Next

            Return register
        End Function

    End Class

End Namespace
