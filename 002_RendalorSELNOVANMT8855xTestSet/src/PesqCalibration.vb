' Holds one PESQ calibration record, either for the analogue input path or the analogue output
' path, and saves or loads it as XML through ObjectToXMLFile. The two typed constructors fill in
' the settings for the calibrated path, put fixed defaults on the other path and mark the record
' valid. ReadCalibrationFile clears Valid, loads a second instance from disk and copies its
' settings into this one, setting Valid only after the checks pass. WriteCalibrationFile stamps
' the creation time and maps save exceptions to status codes.
Imports Rendalor.SELNOVAN.FileSaveHelpers
Imports System.Xml.Serialization
<Serializable()>
Public Class PesqCalibration
#Region "Properties"
    Public Enum CalibrationType
        analogueInput = 0
        analogueOutput = 1
    End Enum
    Private mValid As Boolean = False                  ' if the Cal file has been loaded succesfully
    ''' <summary>
    ''' Excluded from XML, so a file never carries its own validity flag. Only the typed
    ''' constructors and a completed load set it.
    ''' </summary>
    <XmlIgnore()>
    Public Property Valid() As Boolean
        Get
            Return mValid
        End Get
        Private Set(value As Boolean)
            mValid = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in UTC and handed out in local time. Setting 14:00 local on a UTC+2 machine stores
    ''' 12:00 UTC, and reading it gives back 14:00.
    ''' </summary>
    Private mCreationDate As DateTime
    Public Property CreationDate() As DateTime
        Get
            Return mCreationDate.ToLocalTime()
        End Get
        Set(value As DateTime)
            mCreationDate = value.ToUniversalTime()
        End Set
    End Property
    Private mCalType As CalibrationType
    Public Property CalType() As CalibrationType
        Get
            Return mCalType
        End Get
        Set(value As CalibrationType)
            mCalType = value
        End Set
    End Property
    Private mInputSource As MT8855.TestSetInputSource
    Public Property InputSource() As MT8855.TestSetInputSource
        Get
            Return mInputSource
        End Get
        Set(value As MT8855.TestSetInputSource)
            mInputSource = value
        End Set
    End Property
    Private mInputRange As Byte
    Public Property InputRange() As Byte
        Get
            Return mInputRange
        End Get
        Set(value As Byte)
            mInputRange = value
        End Set
    End Property
    Private mOutputSource As MT8855.TestSetOutputMode
    Public Property OutputSource() As MT8855.TestSetOutputMode
        Get
            Return mOutputSource
        End Get
        Set(value As MT8855.TestSetOutputMode)
            mOutputSource = value
        End Set
    End Property
    Private mOutputDacAtten As UInt16
    Public Property OutputDacAtten() As UInt16
        Get
            Return mOutputDacAtten
        End Get
        Set(value As UInt16)
            mOutputDacAtten = value
        End Set
    End Property
    Private mOutputRange As Byte
    Public Property OutputRange() As Byte
        Get
            Return mOutputRange
        End Get
        Set(value As Byte)
            mOutputRange = value
        End Set
    End Property
#End Region
#Region "Instantation Function Definition"
    ' Constructors
    Public Sub New()
        ' Default constructor
        Me.mValid = False
    End Sub
    ''' <summary>
    ''' For an input calibration, the output side is fixed at Lineout with range 1 and no DAC
    ''' attenuation, so those fields always hold known values.
    ''' </summary>
    Public Sub New(ByVal inputSource As MT8855.TestSetInputSource, ByVal inputRange As Byte)
        mCalType = CalibrationType.analogueInput
        mInputSource = inputSource
        mInputRange = inputRange
        mOutputSource = MT8855.TestSetOutputMode.Lineout
        mOutputRange = 1
        mOutputDacAtten = 0
        mValid = True
    End Sub
    ''' <summary>
    ''' An output calibration mirrors the input case, fixing the input side at Line with range 1.
    ''' </summary>
    Public Sub New(ByVal outputSource As MT8855.TestSetOutputMode, ByVal outputDacAttenuation As UInt16, ByVal outputRange As Byte)
        mCalType = CalibrationType.analogueOutput
        mOutputSource = outputSource
        mOutputDacAtten = outputDacAttenuation
        mOutputRange = outputRange
        mInputSource = MT8855.TestSetInputSource.Line
        mInputRange = 1
        mValid = True
    End Sub
#End Region
#Region "Methods and Functions"
    Public Function ReadCalibrationFile(ByVal filepath As String) As MT8855.StatusCode
        ' Cleared first so that any early return leaves the record marked invalid. The settings it
        ' already holds stay untouched until the load checks pass.
        Valid = False
        If Not System.IO.File.Exists(filepath) Then
            Return MT8855.StatusCode.FileDoesNotExist
        End If
        Dim objectFile As New ObjectToXMLFile(Of PesqCalibration)()
        Dim retVal As LoadedStatus
        Try
            ' Any exception from loading, including malformed XML, is reported as corrupt data
            ' rather than propagated.
            retVal = objectFile.LoadXMLFile(filepath)
        Catch e As Exception
            Return MT8855.StatusCode.FileDataCorrupt
        End Try

        If retVal = LoadedStatus.BadCRC Then
            Return MT8855.StatusCode.FileCRCCheckFailed
        End If

        If retVal = LoadedStatus.NewerVersion Then
            Return MT8855.StatusCode.FileNewerVersion
        End If

        ' Fields are copied through the property setters, so CreationDate is converted back to UTC
        ' for storage.
        Dim Cal As PesqCalibration = objectFile.GetObject
        Me.CreationDate = Cal.CreationDate
        Me.CalType = Cal.CalType
        Me.InputSource = Cal.InputSource
        Me.InputRange = Cal.InputRange
        Me.OutputSource = Cal.OutputSource
        Me.OutputDacAtten = Cal.OutputDacAtten
        Me.OutputRange = Cal.OutputRange
        Valid = True

        Return MT8855.StatusCode.Success

    End Function

    Public Function WriteCalibrationFile(ByVal filePath As String) As MT8855.StatusCode

        ' Stamped before saving, so the record keeps the new time even if the save then fails.
        Me.CreationDate = DateTime.Now

        Dim objectFile As New ObjectToXMLFile(Of PesqCalibration)(Me)

        Try
            objectFile.SaveXMLFile(filePath)
        Catch e As ArgumentNullException
            Return MT8855.StatusCode.FileNameInvalid

        Catch e As ArgumentException
            Return MT8855.StatusCode.FileNameInvalid

        Catch e As System.IO.DirectoryNotFoundException
            Return MT8855.StatusCode.FilePathInvalid

        Catch e As NotSupportedException
            Return MT8855.StatusCode.FileNameInvalid

        Catch e As System.IO.PathTooLongException
            Return MT8855.StatusCode.FilePathInvalid

        Catch e As System.IO.FileNotFoundException
            Return MT8855.StatusCode.FileDoesNotExist

        Catch e As UnauthorizedAccessException

            ' Access denied is refined further: a read-only target gives FileIsReadOnly,
            ' attributes that cannot be read give FileAccessDenied, and anything else stays
            ' Failed.
            Dim federr As MT8855.StatusCode = MT8855.StatusCode.Failed

            Try
                Dim fAttr As System.IO.FileAttributes = System.IO.File.GetAttributes(filePath)

                If (fAttr And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
                    federr = MT8855.StatusCode.FileIsReadOnly
                End If

            Catch ex2 As Exception
                federr = MT8855.StatusCode.FileAccessDenied
            End Try
            Return federr

        Catch ex As Exception

            Return MT8855.StatusCode.Failed
        End Try

        Return MT8855.StatusCode.Success
    End Function

#End Region
End Class
