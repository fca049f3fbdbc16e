Namespace Global.Rendalor.SELNOVAN.FirmwareUpdate

    ''' <summary>
    ''' One decoded line of an Intel HEX file.
    ''' </summary>
    Public Class IntelHexRecord

        ''' <summary>
        ''' The record type codes of Intel HEX. The start address records (3 and 5) are kept
        ''' with their numeric type and carry no data to load.
        ''' </summary>
        Public Enum RecordType As Byte
            Data = 0
            EndOfFileRecord = 1
            ExtendedLinearAddressRecord = 4
        End Enum

        Private mType As RecordType
        Private mOffset As UInt16
        Private mContent As Byte()

        Friend Sub New(ByVal type As RecordType, ByVal offset As UInt16, ByVal content As Byte())
            mType = type
            mOffset = offset
            mContent = content
        End Sub

        Public ReadOnly Property Type() As RecordType
            Get
                Return mType
            End Get
        End Property

        ''' <summary>
        ''' The 16-bit address field: for a Data record, the address of its first byte within
        ''' the 64 KiB block set by the last ExtendedLinearAddressRecord.
        ''' </summary>
        Public ReadOnly Property Offset() As UInt16
            Get
                Return mOffset
            End Get
        End Property

        ''' <summary>
        ''' Number of data bytes in the record (0 to 255).
        ''' </summary>
        Public ReadOnly Property Length() As Byte
            Get
                Return CByte(mContent.Length)
            End Get
        End Property

        ''' <summary>
        ''' The first two data bytes read big-endian, 0 when there are fewer. For an
        ''' ExtendedLinearAddressRecord this is the upper 16 bits of the address of the Data
        ''' records that follow.
        ''' </summary>
        Public ReadOnly Property Value16() As UInt16
            Get
                If mContent.Length < 2 Then Return 0US
                Return CUShort((CInt(mContent(0)) << 8) Or mContent(1))
            End Get
        End Property

        ''' <summary>
        ''' The data bytes of the record, Length of them.
        ''' </summary>
        Public ReadOnly Property Content() As Byte()
            Get
                Return mContent
            End Get
        End Property

    End Class

End Namespace
