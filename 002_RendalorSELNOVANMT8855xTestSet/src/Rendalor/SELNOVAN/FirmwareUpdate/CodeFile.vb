Namespace Global.Rendalor.SELNOVAN.FirmwareUpdate

    ''' <summary>
    ''' One named file of an .AFU update package, with the result of its CRC check.
    ''' </summary>
    Public Class CodeFile

        ''' <summary>
        ''' Each file's CRC in an .AFU is CRC-32/MPEG-2: 32 bits, polynomial &amp;H04C11DB7, seed
        ''' &amp;HFFFFFFFF.
        ''' </summary>
        Friend Const CRCSize As Integer = 32
        Friend Const CRCPoly As UInt32 = &H4C11DB7UI
        Friend Const CRCSeed As UInt32 = &HFFFFFFFFUI

        Private mData As Byte()
        Private mCRCFailed As Boolean

        Friend Sub New(ByVal data As Byte(), ByVal storedCRC As UInt32)
            mData = data
            mCRCFailed = New CRC(CRCSize, CRCPoly).GenerateCRC(data, CRCSeed) <> storedCRC
        End Sub

        ''' <summary>
        ''' True when the file's content does not match the CRC stored with it in the package.
        ''' </summary>
        Public ReadOnly Property CRCFailed() As Boolean
            Get
                Return mCRCFailed
            End Get
        End Property

        ''' <summary>
        ''' The file's content as stored in the package.
        ''' </summary>
        Public Function ToByteArray() As Byte()
            Return mData
        End Function

    End Class

End Namespace
