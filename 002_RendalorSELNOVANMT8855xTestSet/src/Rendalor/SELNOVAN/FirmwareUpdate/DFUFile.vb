Imports System.IO
Imports System.Text

Namespace Global.Rendalor.SELNOVAN.FirmwareUpdate

    ''' <summary>
    ''' A DFU image for the CSR BC05. Layout: 8 ASCII bytes of file id ("CSR-dfu2"), a UInt32
    ''' little-endian length N, then the N bytes of the vendor-specific image, and nothing more.
    ''' Bytes that do not follow the layout give an empty file_id and an empty image.
    ''' </summary>
    Public Class DFUFile

        Private Const FileIdLength As Integer = 8
        Private Const HeaderLength As Integer = FileIdLength + 4

        Private mFileId As String = String.Empty
        Private mVendorSpecific As Byte() = New Byte() {}

        Public Sub New(ByVal bytes As Byte())
            If bytes Is Nothing OrElse bytes.Length < HeaderLength Then Return
            Dim length As Long = 0
            For i As Integer = HeaderLength - 1 To FileIdLength Step -1
                length = (length << 8) Or bytes(i)
            Next
            If HeaderLength + length <> bytes.Length Then Return

            mFileId = Encoding.ASCII.GetString(bytes, 0, FileIdLength)
            ReDim mVendorSpecific(CInt(length) - 1)
            Array.Copy(bytes, HeaderLength, mVendorSpecific, 0, CInt(length))
        End Sub

        ''' <summary>
        ''' Throws FileNotFoundException when there is no file at path.
        ''' </summary>
        Public Sub New(ByVal path As String)
            Me.New(ReadFile(path))
        End Sub

        ''' <summary>
        ''' The file id at the start of the file; "CSR-dfu2" for a BC05 image.
        ''' </summary>
        Public ReadOnly Property file_id() As String
            Get
                Return mFileId
            End Get
        End Property

        ''' <summary>
        ''' The image to flash into the BC05.
        ''' </summary>
        Public Function VendorSpecific() As Byte()
            Return mVendorSpecific
        End Function

        Private Shared Function ReadFile(ByVal path As String) As Byte()
            If Not File.Exists(path) Then
                Throw New FileNotFoundException("DFU file not found.", path)
            End If
            Return File.ReadAllBytes(path)
        End Function

    End Class

End Namespace
