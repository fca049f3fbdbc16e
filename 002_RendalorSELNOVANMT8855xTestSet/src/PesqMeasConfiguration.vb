Imports System.IO
Imports Rendalor.SELNOVAN.MT8855x.Driver

''' <summary>
''' This class contains configuration settings for PESQ measurements.
''' </summary>
Friend Class PesqMeasConfiguration

#Region "Constant Members"
    Private Const REFERENCE_FILENAME_DEFAULT As String = ""
    ''' <summary>
    ''' This is Nothing rather than empty. GetConfiguration then reports no calibration file
    ''' after Preset.
    ''' </summary>
    Private Const CAL_FILE_NAME_DEFAULT As String = Nothing
    Private Const INPUT_RANGE_DEFAULT As Byte = 5
    Private Const INPUT_RANGE_LOWER_LIM_DEFAULT As Byte = 1
    Private Const INPUT_RANGE_UPPER_LIM_DEFAULT As Byte = 9
    Private Const OUTPUT_DAC_ATTENUATION_DEFAULT As UShort = 0
    Private Const OUTPUT_DAC_ATTENUATION_LOWER_LIM_DEFAULT As UShort = 0
    ''' <summary>
    ''' In tenths of a dB this is 1270, so the top of the range is 127.0 dB.
    ''' </summary>
    Private Const OUTPUT_DAC_ATTENUATION_UPPER_LIM_DEFAULT As UShort = &H4F6
    Private Const OUTPUT_RANGE_DEFAULT As Byte = 3
    Private Const OUTPUT_RANGE_LOWER_LIM_DEFAULT As Byte = 1
    Private Const OUTPUT_RANGE_UPPER_LIM_DEFAULT As Byte = 6
    Private Const DELAY_TIME_DEFAULT As UShort = 400
    Private Const DELAY_TIME_LOWER_LIM_DEFAULT As UShort = 400
    Private Const DELAY_TIME_UPPER_LIM_DEFAULT As UShort = 1000
    Private Const AVG_STATE_DEFAULT As MT8855xDriverAPI.BinaryState = MT8855xDriverAPI.BinaryState.OffState
    ''' <summary>
    ''' The default of 16 lies within 2 to 128 and is a power of two, so it passes both
    ''' averaging-number checks.
    ''' </summary>
    Private Const AVG_NUM_DEFAULT As Byte = 16
    Private Const AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2
    Private Const AVG_NUM_UPPER_LIM_DEFAULT As Byte = &H80
    Private Const PESQ_LOWER_LIMIT_DEFAULT As Single = 3
    Private Const PESQ_LOWER_LIMIT_LOWER_LIM_DEFAULT As Single = -0.5
    Private Const PESQ_LOWER_LIMIT_UPPER_LIM_DEFAULT As Single = 4.5
    Private Const MOS_LOWER_LIMIT_DEFAULT As Single = 3
    Private Const MOS_LOWER_LIMIT_LOWER_LIM_DEFAULT As Single = 0
    Private Const MOS_LOWER_LIMIT_UPPER_LIM_DEFAULT As Single = 5

    Private Const INPUT_RANGE_NAME As String = "Input Range"
    Private Const OUTPUT_DAC_ATTENUATION_NAME As String = "Output DAC Attenuation"
    Private Const OUTPUT_RANGE_NAME As String = "Output Range"
    Private Const DELAY_TIME_MS_NAME As String = "Delay Time"
    Private Const AVG_STATE_NAME As String = "Averaging State"
    Private Const AVG_NUM_NAME As String = "Averaging Number"
    Private Const PESQ_LOWER_LIMIT_NAME As String = "PESQ Measurement PESQ Lower Limit"
    Private Const MOS_LOWER_LIMIT_NAME As String = "PESQ Measurement MOS Lower Limit"
#End Region

#Region "Member Variables"
    Private mOptionControl As OptionControl

    ' Needed in order to query the Test Set software.
    Private mUsbConnection As UsbConnection

    ' Name of the measurement function configuration type.
    Private mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType

    ' File name of the reference WAV file.
    Private mReferenceFileName As String

    ' File name of the calibration file.
    Private mCalFileName As String

    ' The type of calibration needed - analogue input or analogue output.
    Private mRequiredCalType As PesqCalibration.CalibrationType

    ' The input/output mode necessary for the required calibration.
    Private mRequiredAnalogueInputSource As MT8855.TestSetInputSource
    Private mRequiredAnalogueOutputSource As MT8855.TestSetOutputMode

    ' Settings for drivers.
    ' Input Range setting.
    Private mInputRange As NumericSetting(Of Byte, NumericSettingHelpers)
    ' Output DAC Attenuation setting.
    Private mOutputDacAtten As NumericSetting(Of UShort, NumericSettingHelpers)
    ' Output Range setting.
    Private mOutputRange As NumericSetting(Of Byte, NumericSettingHelpers)
    ' Delay Time in ms setting.
    Private mDelayTimems As NumericSetting(Of UShort, NumericSettingHelpers)
    ' Averaging state setting.
    Private mAvgState As MT8855xDriverAPI.BinaryState
    ' Average number setting.
    Private mAvgNum As NumericSetting(Of Byte, NumericSettingHelpers)

    ' Limit checking enable.
    Private mLimitCheckingEnabled As Boolean

    ' Limit setting.
    Private mLimitTarget As MT8855.PesqLimitCheckTarget
    Private mPesqLowerLimit As NumericSetting(Of Single, NumericSettingHelpers)
    Private mMosLowerLimit As NumericSetting(Of Single, NumericSettingHelpers)
#End Region

#Region "Properties"
    ''' <summary>
    ''' The option state is queried on every access, so a change in the option control takes
    ''' effect at the next validation.
    ''' </summary>
    Public ReadOnly Property MeasurementOptionEnabled() As Boolean
        Get
            Return mOptionControl.GetOptionState(MT8855xDriverAPI.OptionIdentity.PesqMeasurement)
        End Get
    End Property

    Public ReadOnly Property ArtificialSpeechOptionEnabled() As Boolean
        Get
            Return mOptionControl.GetOptionState(MT8855xDriverAPI.OptionIdentity.AstsFiles)
        End Get
    End Property

    ''' <summary>
    ''' The filename and path of the PESQ reference WAV file.
    ''' </summary>
    Friend Property ReferenceFileName() As String
        Get
            Return mReferenceFileName
        End Get
        Private Set(ByVal value As String)
            mReferenceFileName = value
        End Set
    End Property

    ''' <summary>
    ''' The filename and path of the calibration file.
    ''' </summary>
    Friend Property CalFileName() As String
        Get
            Return mCalFileName
        End Get
        Private Set(ByVal value As String)
            mCalFileName = value
        End Set
    End Property

    ''' <summary>
    ''' The input range.
    ''' </summary>
    Friend Property InputRange() As Byte
        Get
            Return mInputRange.Value
        End Get
        Private Set(ByVal value As Byte)
            ' A rejected value falls back to the default, not to the value held before. The
            ' same applies to every NumericSetting setter in this class.
            If mInputRange.SetValueTo(value) = False Then
                mInputRange.SetValueTo(INPUT_RANGE_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The output DAC attenuation.
    ''' </summary>
    Friend Property OutputDacAttenuation() As UShort
        Get
            Return mOutputDacAtten.Value
        End Get
        Private Set(ByVal value As UShort)
            If mOutputDacAtten.SetValueTo(value) = False Then
                mOutputDacAtten.SetValueTo(OUTPUT_DAC_ATTENUATION_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Minimum allowed value of Output DAC Attenuation in 10xdB.
    ''' </summary>
    Friend ReadOnly Property OutputDacAttenuationLowerLim() As UShort
        Get
            Return mOutputDacAtten.LowerLimit
        End Get
    End Property

    ''' <summary>
    ''' Maximum allowed value of Output DAC Attenuation in 10xdB.
    ''' </summary>
    Friend ReadOnly Property OutputDacAttenuationUpperLim() As UShort
        Get
            Return mOutputDacAtten.UpperLimit
        End Get
    End Property

    ''' <summary>
    ''' The output range.
    ''' </summary>
    Friend Property OutputRange() As Byte
        Get
            Return mOutputRange.Value
        End Get
        Private Set(ByVal value As Byte)
            If mOutputRange.SetValueTo(value) = False Then
                mOutputRange.SetValueTo(OUTPUT_RANGE_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The requested time between the start of the measurement and the start
    ''' of the playback of the reference signal (in ms).
    ''' </summary>
    Friend Property DelayTimeInms() As UShort
        Get
            Return mDelayTimems.Value
        End Get
        Private Set(ByVal value As UShort)
            If mDelayTimems.SetValueTo(value) = False Then
                mDelayTimems.SetValueTo(DELAY_TIME_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Minimum allowed value of Delay Time in ms.
    ''' </summary>
    Friend ReadOnly Property DelayTimeInmsLowerLim() As UShort
        Get
            Return mDelayTimems.LowerLimit
        End Get
    End Property

    ''' <summary>
    ''' Maximum allowed value of Delay Time in ms.
    ''' </summary>
    Friend ReadOnly Property DelayTimeInmsUpperLim() As UShort
        Get
            Return mDelayTimems.UpperLimit
        End Get
    End Property

    ''' <summary>
    ''' The state if the averaging method is to be used.
    ''' </summary>
    Friend Property AvgState() As Boolean
        Get
            ' A BinaryState that is neither on nor off cannot be mapped to a Boolean, so it
            ' raises an exception instead of guessing.
            If (mAvgState = MT8855xDriverAPI.BinaryState.OffState) Then
                Return False
            ElseIf (mAvgState = MT8855xDriverAPI.BinaryState.OnState) Then
                Return True
            Else
                Throw (New  _
                    TestSet.Exceptions.UnhandledSettingsConversionException(AVG_STATE_NAME))
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If (value = True) Then
                mAvgState = MT8855xDriverAPI.BinaryState.OnState
            Else
                mAvgState = MT8855xDriverAPI.BinaryState.OffState
            End If
        End Set
    End Property

    ''' <summary>
    ''' State if the averaging method is to be used (driver type).
    ''' </summary>
    Private ReadOnly Property AvgStateInst() As MT8855xDriverAPI.BinaryState
        Get
            ' This is the raw driver value for SendConfigToTestSet, so it never throws the
            ' conversion exception that AvgState can.
            Return mAvgState
        End Get
    End Property

    ''' <summary>
    ''' The averaging Number, that determines how many times the PESQ measurement
    ''' is repeated.
    ''' </summary>
    ''' <remarks>Value must be a power of two between 2 and 128.</remarks>
    Friend Property AvgNum() As Byte
        Get
            Return mAvgNum.Value
        End Get
        Private Set(ByVal value As Byte)
            If mAvgNum.SetValueTo(value) = False Then
                mAvgNum.SetValueTo(AVG_NUM_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Minimum allowed value of AvgNum.
    ''' </summary>
    Friend ReadOnly Property AvgNumLowerLim() As Byte
        Get
            Return mAvgNum.LowerLimit
        End Get
    End Property

    ''' <summary>
    ''' Maximum allowed value of AvgNum.
    ''' </summary>
    Friend ReadOnly Property AvgNumUpperLim() As Byte
        Get
            Return mAvgNum.UpperLimit
        End Get
    End Property

    ''' <summary>
    ''' State of measurement limit checking.
    ''' </summary>
    Friend Property LimitCheckingEnabled() As Boolean
        Get
            Return mLimitCheckingEnabled
        End Get
        Private Set(ByVal value As Boolean)
            mLimitCheckingEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' The limit checking target - PESQ or MOS.
    ''' </summary>
    Friend Property LimitCheckTarget() As MT8855.PesqLimitCheckTarget
        Get
            Return mLimitTarget
        End Get
        Set(ByVal value As MT8855.PesqLimitCheckTarget)
            ' This setter has no range check. Any enum value is stored, and any value other
            ' than PesqScore selects the MOS limit.
            mLimitTarget = value
        End Set
    End Property

    ''' <summary>
    ''' The lower measurement limit.
    ''' </summary>
    Friend Property LowerLimit() As Single
        Get
            ' The PESQ and MOS limits are stored separately and are not converted into each
            ' other. Switching the target returns whatever was last stored for the new target.
            If mLimitTarget = MT8855.PesqLimitCheckTarget.PesqScore Then
                Return mPesqLowerLimit.Value
            Else
                Return mMosLowerLimit.Value
            End If
        End Get
        Private Set(ByVal value As Single)
            ' An out-of-range value resets the limit for the current target to its default of
            ' 3, not to the previous value.
            If (mLimitTarget = MT8855.PesqLimitCheckTarget.PesqScore) Then
                If mPesqLowerLimit.SetValueTo(value) = False Then
                    mPesqLowerLimit.SetValueTo(PESQ_LOWER_LIMIT_DEFAULT)
                End If
            Else
                If mMosLowerLimit.SetValueTo(value) = False Then
                    mMosLowerLimit.SetValueTo(MOS_LOWER_LIMIT_DEFAULT)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Minimum allowed value of PESQ Lower Limit.
    ''' </summary>
    Friend ReadOnly Property PesqLowerLimitLowerLim() As Single
        Get
            Return mPesqLowerLimit.LowerLimit
        End Get
    End Property

    ''' <summary>
    ''' Maximum allowed value of PESQ Lower Limit.
    ''' </summary>
    Friend ReadOnly Property PesqLowerLimitUpperLim() As Single
        Get
            Return mPesqLowerLimit.UpperLimit
        End Get
    End Property

    ''' <summary>
    ''' Minimum allowed value of MOS Lower Limit.
    ''' </summary>
    Friend ReadOnly Property MosLowerLimitLowerLim() As Single
        Get
            Return mMosLowerLimit.LowerLimit
        End Get
    End Property

    ''' <summary>
    ''' Maximum allowed value of MOS Lower Limit.
    ''' </summary>
    Friend ReadOnly Property MosLowerLimitUpperLim() As Single
        Get
            Return mMosLowerLimit.UpperLimit
        End Get
    End Property
#End Region

#Region "Utility methods"
    ''' <summary>
    ''' Checks that the requested input range is within range.
    ''' </summary>
    Private Function ValidateInputRange(ByVal newVal As Byte) As Boolean
        Return mInputRange.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Checks that the requested output DAC attenuation is within range.
    ''' </summary>
    Private Function ValidateOutputDacAttenuation(ByVal newVal As UShort) As Boolean
        Return mOutputDacAtten.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Checks that the requested output range is within range.
    ''' </summary>
    Private Function ValidateOutputRange(ByVal newVal As Byte) As Boolean
        Return mOutputRange.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Checks that the requested value is within range.
    ''' </summary>
    Private Function ValidateDelayTimeInms(ByVal newVal As UShort) As Boolean
        Return mDelayTimems.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Checks that the requested value is in range.
    ''' </summary>
    Private Function ValidateAvgNumInRange(ByVal newVal As Byte) As Boolean
        Return mAvgNum.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Checks that the requested value is a power of 2.
    ''' </summary>
    Private Function ValidateAvgNumIsPowerOf2(ByVal newVal As Byte) As Boolean
        Return Validate.IsPowerOf2(newVal)
    End Function

    ''' <summary>
    ''' Check the lower PESQ limit is in range.
    ''' </summary>
    Private Function ValidatePesqLowerLimitInRange(ByVal newVal As Single) As Boolean
        Return mPesqLowerLimit.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Check the lower MOS limit is in range.
    ''' </summary>
    Private Function ValidateMosLowerLimitInRange(ByVal newVal As Single) As Boolean
        Return mMosLowerLimit.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Convert the input and output mode to a readable string.
    ''' </summary>
    Private Function GenerateRequiredCalMessage() As String
        ' Any input source other than Line is named Microphone, and any output mode other than
        ' Lineout is named Speaker.
        Dim readableType As String
        Dim msg As String

        If (mRequiredCalType = PesqCalibration.CalibrationType.analogueInput) Then
            If mRequiredAnalogueInputSource = MT8855.TestSetInputSource.Line Then
                readableType = "Line Input"
            Else
                readableType = "Microphone"
            End If
        Else
            If mRequiredAnalogueOutputSource = MT8855.TestSetOutputMode.Lineout Then
                readableType = "Line Output"
            Else
                readableType = "Speaker"
            End If
        End If

        msg = String.Format("A {0} calibration is required.", readableType)
        Return msg
    End Function
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal configProfile As InstrMeasurementConfiguration.ConfigProfileType, _
                   ByRef usb As UsbConnection, ByRef optControl As OptionControl)
        ' Store parameters passed in.
        mConfigProfile = configProfile
        ' These are stored as references and shared with the caller, not copied.
        mUsbConnection = usb
        mOptionControl = optControl
        ' Set default values for all parameters.
        Preset()
    End Sub

    ''' <summary>
    ''' Set default values for all parameters.
    ''' </summary>
    ''' <remarks>Default values defined in PESQ software.</remarks>
    Friend Sub Preset()
        ' Preset creates new NumericSetting objects and resets the limit target to PESQ. The
        ' required calibration settings, the connection and the option control are left as
        ' they are.
        mReferenceFileName = REFERENCE_FILENAME_DEFAULT
        mCalFileName = CAL_FILE_NAME_DEFAULT

        mInputRange = New  _
            NumericSetting(Of Byte, NumericSettingHelpers)( _
            INPUT_RANGE_DEFAULT, INPUT_RANGE_LOWER_LIM_DEFAULT, _
            INPUT_RANGE_UPPER_LIM_DEFAULT)
        mOutputDacAtten = New  _
            NumericSetting(Of UShort, NumericSettingHelpers)( _
            OUTPUT_DAC_ATTENUATION_DEFAULT, _
            OUTPUT_DAC_ATTENUATION_LOWER_LIM_DEFAULT, _
            OUTPUT_DAC_ATTENUATION_UPPER_LIM_DEFAULT)
        mOutputRange = New  _
            NumericSetting(Of Byte, NumericSettingHelpers)( _
            OUTPUT_RANGE_DEFAULT, OUTPUT_RANGE_LOWER_LIM_DEFAULT, _
            OUTPUT_RANGE_UPPER_LIM_DEFAULT)
        mDelayTimems = New  _
            NumericSetting(Of UShort, NumericSettingHelpers)( _
            DELAY_TIME_DEFAULT, DELAY_TIME_LOWER_LIM_DEFAULT, _
            DELAY_TIME_UPPER_LIM_DEFAULT)
        mAvgState = AVG_STATE_DEFAULT
        mAvgNum = New  _
            NumericSetting(Of Byte, NumericSettingHelpers)( _
            AVG_NUM_DEFAULT, AVG_NUM_LOWER_LIM_DEFAULT, _
            AVG_NUM_UPPER_LIM_DEFAULT)
        mLimitCheckingEnabled = False
        mLimitTarget = MT8855.PesqLimitCheckTarget.PesqScore
        mPesqLowerLimit = New  _
            NumericSetting(Of Single, NumericSettingHelpers)( _
            PESQ_LOWER_LIMIT_DEFAULT, PESQ_LOWER_LIMIT_LOWER_LIM_DEFAULT, _
            PESQ_LOWER_LIMIT_UPPER_LIM_DEFAULT)
        mMosLowerLimit = New  _
            NumericSetting(Of Single, NumericSettingHelpers)( _
            MOS_LOWER_LIMIT_DEFAULT, MOS_LOWER_LIMIT_LOWER_LIM_DEFAULT, _
            MOS_LOWER_LIMIT_UPPER_LIM_DEFAULT)
    End Sub

    ''' <summary>
    ''' Checks that the requested PESQ settings are valid.
    ''' </summary>
    ''' <param name="measurementEnabled">Whether or not the measurement
    ''' it to be enabled.</param>
    ''' <param name="newCfg">new PESQ configuration settings.</param>
    ''' <param name="nullFilesOk">If True, then null files should be accepted as
    ''' valid, since they will be changed to default values.</param>
    ''' <param name="invalidList">A list that will be populated if invalid
    ''' settings are found.</param>
    ''' <returns>True if the measurement is valid and false otherwise.</returns>
    Friend Function ValidateConfiguration(ByVal measurementEnabled As Boolean, _
            ByVal newCfg As MT8855.PesqMeasurementConfiguration, _
            ByVal nullFilesOk As Boolean, _
            ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean
        Dim reader As WavFileReader
        Dim calFileLoaded As Boolean
        Dim pesqCal As PesqCalibration
        Dim callStatus As MT8855.StatusCode
        Dim statusCode As MT8855.SettingsStatusCode
        Dim invalidSetting As MT8855.InvalidSettingInfo
        Dim settingsOK As Boolean = True
        Dim delayTimems As UShort
        Dim delayTimeLowS As Single
        Dim delayTimeHighS As Single

        ' If measurement type considered, then all configuration is relevant.
        If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) _
            OrElse (mConfigProfile = _
                        InstrMeasurementConfiguration.ConfigProfileType.Analogue) Then
            ' PESQ not applicable to either of these measurement types.
            Return True
        End If

        ' Validate all parameters based upon given Measurement Type in turn.

        ' No need to check values stored in CallSetupParameters.

        ' Check the Reference File.
        If measurementEnabled Then
            ' With the option disabled, neither file is examined and no entry is added. With
            ' nullFilesOk, an empty name or Nothing is accepted here. Otherwise Nothing fails
            ' File.Exists and is reported as FileDoesNotExist.
            If (Not MeasurementOptionEnabled) OrElse _
                (nullFilesOk AndAlso ((newCfg.referenceFilename = String.Empty) OrElse _
                                        (newCfg.referenceFilename Is Nothing))) _
                    Then
                ' File does not exist, but will be changed to default value.
            Else
                ' Existence is checked before the extension, so a missing .asts file is
                ' reported as FileDoesNotExist rather than as a disabled option.
                If File.Exists(newCfg.referenceFilename) = False Then
                    invalidSetting = New  _
                        MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.PesqReferenceFile, _
                            MT8855.SettingsStatusCode.FileDoesNotExist, Nothing, _
                            Nothing)
                    invalidList.Add(invalidSetting)
                    settingsOK = False
                ElseIf (System.IO.Path.GetExtension(newCfg.referenceFilename) = ".asts") _
                    AndAlso (ArtificialSpeechOptionEnabled = False) Then
                    invalidSetting = New  _
                        MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.PesqReferenceFile, _
                            MT8855.SettingsStatusCode.AstsFilesOptionNotEnabled, Nothing, _
                            Nothing)
                    invalidList.Add(invalidSetting)
                    settingsOK = False
                Else
                    ' An .asts file accepted above is also opened as a WAV file, so it must
                    ' pass the same format and sample-rate checks.
                    reader = New WavFileReader(newCfg.referenceFilename)
                    If (reader.IsValid = False) Then
                        Select Case reader.StatusCode
                            Case WavFileBase.Status.TooManySamples, WavFileBase.Status.NotEnoughMemory
                                statusCode = MT8855.SettingsStatusCode.FileTooBig
                            Case WavFileBase.Status.InvalidWavFile
                                statusCode = MT8855.SettingsStatusCode.InvalidPesqReferenceFile

                            Case WavFileBase.Status.NullFileName, WavFileBase.Status.InvalidFileName, _
                                WavFileBase.Status.InvalidFileNameFormat
                                statusCode = MT8855.SettingsStatusCode.InvalidFileName

                            Case WavFileBase.Status.DirectoryNotFound, WavFileBase.Status.FilePathTooLong
                                statusCode = MT8855.SettingsStatusCode.InvalidFilePath
                            Case WavFileBase.Status.FileDoesNotExist
                                statusCode = MT8855.SettingsStatusCode.FileDoesNotExist
                            Case WavFileBase.Status.UnauthorizedAccess, WavFileBase.Status.IOError
                                statusCode = MT8855.SettingsStatusCode.FileCouldNotBeRead

                        End Select

                        invalidSetting = New  _
                            MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.PesqReferenceFile, statusCode, Nothing, _
                            Nothing)
                        invalidList.Add(invalidSetting)
                        settingsOK = False
                    Else
                        ' Only 8000 Hz is accepted. Any other rate is reported with the same
                        ' code as a malformed WAV file.
                        If (reader.SampleRate <> 8000) Then
                            invalidSetting = New  _
                                MT8855.InvalidSettingInfo( _
                                    MT8855.SettingsId.PesqReferenceFile, _
                                    MT8855.SettingsStatusCode.InvalidPesqReferenceFile, _
                                    Nothing, Nothing)
                            invalidList.Add(invalidSetting)
                            settingsOK = False
                        End If
                    End If
                End If
            End If

            ' Check the Calibration File, if specified.
            If (Not MeasurementOptionEnabled) OrElse _
                (nullFilesOk AndAlso ((newCfg.calibrationFilename = String.Empty) _
                                        OrElse (newCfg.calibrationFilename Is Nothing))) _
                    Then
                ' File does not exist, but will be changed to default value.
            Else
                ' calFileLoaded is reset on every call, so the type and source checks below
                ' only see a file read in this call.
                calFileLoaded = False
                pesqCal = New PesqCalibration()

                If File.Exists(newCfg.calibrationFilename) = False Then
                    invalidSetting = New  _
                        MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.PesqCalibrationFile, _
                            MT8855.SettingsStatusCode.FileDoesNotExist, Nothing, _
                            Nothing)
                    invalidList.Add(invalidSetting)
                    settingsOK = False
                Else
                    ' Only corrupt data and a failed CRC reject the file here. Every other
                    ' status counts as loaded.
                    callStatus = pesqCal.ReadCalibrationFile(newCfg.calibrationFilename)
                    If (callStatus = MT8855.StatusCode.FileDataCorrupt) OrElse _
                        (callStatus = MT8855.StatusCode.FileCRCCheckFailed) Then
                        invalidSetting = New  _
                            MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.PesqCalibrationFile, _
                                MT8855.SettingsStatusCode.InvalidFile, Nothing, Nothing)
                        invalidList.Add(invalidSetting)
                        settingsOK = False
                    Else
                        calFileLoaded = True
                    End If
                End If

                ' Check if the Calibration file is appropriate for the required
                ' conditions.
                If (calFileLoaded) AndAlso (pesqCal.CalType <> mRequiredCalType) Then
                    invalidSetting = New  _
                        MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.PesqCalibrationFile, _
                            MT8855.SettingsStatusCode.IncorrectPesqCalibration, _
                            GenerateRequiredCalMessage(), Nothing)
                    invalidList.Add(invalidSetting)
                    settingsOK = False
                    ' This is cleared so the source check below is skipped, and a file of the
                    ' wrong type produces only one entry.
                    calFileLoaded = False
                End If

                ' An input calibration is compared with the required input source, and an
                ' output calibration with the required output source. The message names
                ' whichever of the two the required type selects.
                If calFileLoaded Then
                    If (pesqCal.CalType = PesqCalibration.CalibrationType.analogueInput) _
                        AndAlso (pesqCal.InputSource <> mRequiredAnalogueInputSource) Then
                        invalidSetting = New  _
                            MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.PesqCalibrationFile, _
                                MT8855.SettingsStatusCode.IncorrectPesqCalibration, _
                                GenerateRequiredCalMessage(), Nothing)
                        invalidList.Add(invalidSetting)
                        settingsOK = False
                    ElseIf (pesqCal.CalType = PesqCalibration.CalibrationType.analogueOutput) _
                        AndAlso (pesqCal.OutputSource <> mRequiredAnalogueOutputSource) Then
                        invalidSetting = New  _
                            MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.PesqCalibrationFile, _
                                MT8855.SettingsStatusCode.IncorrectPesqCalibration, _
                                GenerateRequiredCalMessage(), Nothing)
                        invalidList.Add(invalidSetting)
                        settingsOK = False
                    End If
                End If

            End If

        End If


        ' Check Delay Time.
        If (Not (Convert.SecondsToMilliseconds(newCfg.delayTime, delayTimems))) _
            OrElse (Not (ValidateDelayTimeInms(delayTimems))) _
            Then
            ' Out of range.
            Convert.MillisecondsToSeconds(DelayTimeInmsLowerLim, delayTimeLowS)
            Convert.MillisecondsToSeconds(DelayTimeInmsUpperLim, delayTimeHighS)
            ' The delay limits are reported in seconds, so 400 and 1000 ms become 0.4 s and
            ' 1.0 s. This check runs even when measurementEnabled is False.
            invalidSetting = New  _
                MT8855.InvalidSettingInfo( _
                    MT8855.SettingsId.PesqDelayTime, MT8855.SettingsStatusCode.OutOfRange, _
                    Convert.SecondsToString(delayTimeLowS), _
                    Convert.SecondsToString(delayTimeHighS))
            invalidList.Add(invalidSetting)
            settingsOK = False
        End If

        ' Check Average Number.
        If (Not (ValidateAvgNumInRange(newCfg.averagingNumber))) Then
            invalidSetting = New  _
                MT8855.InvalidSettingInfo( _
                    MT8855.SettingsId.PesqAveragingNumber, _
                    MT8855.SettingsStatusCode.OutOfRange, AvgNumLowerLim.ToString, _
                    AvgNumUpperLim.ToString)
            invalidList.Add(invalidSetting)
            settingsOK = False
        ElseIf (Not (ValidateAvgNumIsPowerOf2(newCfg.averagingNumber))) Then
            invalidSetting = New  _
                MT8855.InvalidSettingInfo( _
                    MT8855.SettingsId.PesqAveragingNumber, _
                    MT8855.SettingsStatusCode.NotAPowerOf2, Nothing, Nothing)
            invalidList.Add(invalidSetting)
            settingsOK = False
        End If

        ' invalidList is only appended to and never cleared, so entries from earlier calls
        ' remain. It must not be Nothing once any check fails.
        Return settingsOK
    End Function

    ''' <summary>
    ''' Change all PESQ input and output settings to the levels specified.
    ''' </summary>
    ''' <param name="newCfg">New measurement PESQ configuration information.</param>
    ''' <remarks>SetConfig() must be called on the settings object. Method updates
    ''' any dependent settings.</remarks>
    Friend Sub SetConfiguration(ByVal newCfg As  _
                                    MT8855.PesqMeasurementConfiguration)
        Dim calInfo As PesqCalibration = Nothing
        Dim delayTime As UShort
        Dim calFileLoaded As Boolean = False

        ' The conversion result is not checked here. DelayTimeInms falls back to the 400 ms
        ' default when the value it receives is outside 400 to 1000.
        Convert.SecondsToMilliseconds(newCfg.delayTime, delayTime)

        ' File names are stored as given, without any check. Callers are expected to have run
        ' ValidateConfiguration first.
        ReferenceFileName = newCfg.referenceFilename
        CalFileName = newCfg.calibrationFilename
        DelayTimeInms = delayTime
        AvgState = newCfg.averagingEnabled
        AvgNum = newCfg.averagingNumber
        LimitCheckingEnabled = newCfg.limitCheckingEnabled

        ' Only Nothing skips reading. CAL_FILE_NAME_DEFAULT is Nothing, so a preset
        ' configuration passed back in reads no file.
        If (CalFileName IsNot Nothing) Then
            calInfo = New PesqCalibration
            ' The status returned here is not used. Valid alone decides whether the file's
            ' ranges are applied.
            calInfo.ReadCalibrationFile(CalFileName)

            calFileLoaded = calInfo.Valid
        Else
            calFileLoaded = False
        End If

        ' Without a valid file the ranges drop to their lower limits (1, 0 and 1), not to the
        ' Preset defaults (5, 0 and 3).
        If (calFileLoaded = True) Then
            ' Values from the calibration file still pass through the range checks, and any
            ' out-of-range value becomes the default.
            InputRange = calInfo.InputRange
            OutputDacAttenuation = calInfo.OutputDacAtten
            OutputRange = calInfo.OutputRange
        Else
            ' No valid cal file, use the lower limits.
            InputRange = INPUT_RANGE_LOWER_LIM_DEFAULT
            OutputDacAttenuation = OUTPUT_DAC_ATTENUATION_LOWER_LIM_DEFAULT
            OutputRange = OUTPUT_RANGE_LOWER_LIM_DEFAULT
        End If
    End Sub

    ''' <summary>
    ''' Get all PESQ output settings as specified in the Test Set.
    ''' </summary>
    ''' <param name="cfg">Output parameter - the configuration of the Test Set.</param>
    Friend Sub GetConfiguration(ByRef cfg As MT8855.PesqMeasurementConfiguration)

        Dim delayTimeS As Single

        Convert.MillisecondsToSeconds(DelayTimeInms, delayTimeS)

        ' Only the file names, delay, averaging and limit-checking flag are returned. The
        ' ranges and the lower limit are not part of this structure.
        cfg.referenceFilename = ReferenceFileName
        cfg.calibrationFilename = CalFileName
        cfg.delayTime = delayTimeS
        cfg.averagingEnabled = AvgState
        cfg.averagingNumber = AvgNum
        cfg.limitCheckingEnabled = LimitCheckingEnabled
    End Sub

    ''' <summary>
    ''' Send the current setting of all parameters to the Test Set.
    ''' </summary>
    ''' <returns>Status code summarising the status of the operation.</returns>
    Friend Function SendConfigToTestSet() As MT8855.StatusCode
        Dim ccRes As MT8855xDriverAPI.UsbCmdStatusCode
        Dim measCfg As MT8855xDriverAPI.PesqMeasCfg
        Dim callStatus As MT8855.StatusCode

        ' Or evaluates both operands, so TestSetId is passed to CodeType even when the
        ' connection is down. A code type of 66 is reported the same as no connection.
        If ((mUsbConnection.Connected = False) Or _
            (MT8855.CodeType(mUsbConnection.TestSetId) = 66)) Then
            callStatus = MT8855.StatusCode.NoTestSetConnected
        Else
            ' Only these five values reach the instrument. File names, delay time and limits
            ' are not sent by this call, and the averaging number is sent even when averaging
            ' is off.
            measCfg.inputRange = InputRange
            measCfg.outputDacAtten = OutputDacAttenuation
            measCfg.outputRange = OutputRange
            measCfg.avgState = AvgStateInst
            measCfg.avgNum = AvgNum

            ' Any driver status other than Success is reported as a comms failure.
            ccRes = MT8855xDriverAPI.ConfigurePesqMeas(mUsbConnection.TestSetId, measCfg)
            If (ccRes <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                callStatus = MT8855.StatusCode.TestSetCommsFailure
            Else
                callStatus = MT8855.StatusCode.Success
            End If
        End If

        ' Return status code.
        Return callStatus
    End Function


    ''' <summary>
    ''' Check that PESQ measurement limit settings are valid.
    ''' </summary>
    ''' <param name="newLimits">New measurement limit settings.</param>
    ''' <param name="invalidList">A list that will be populated if invalid
    ''' settings are found.</param>
    ''' <returns>True if the measurement is valid and false otherwise.</returns>
    Friend Function ValidateMeasurementLimits(ByVal newLimits As  _
                                                  MT8855.PesqMeasurementLimits, _
                ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean

        Dim settingsOK As Boolean = True
        Dim invalidSetting As MT8855.InvalidSettingInfo

        ' Any target other than PesqScore is checked against the MOS range, which matches how
        ' LowerLimit picks its setting.
        If (newLimits.target = MT8855.PesqLimitCheckTarget.PesqScore) Then

            ' Lower PESQ limit is in range.
            If (Not (ValidatePesqLowerLimitInRange(newLimits.lowerLimit))) Then
                ' The limits are shown with one decimal, for example "-0.5" and "4.5" for
                ' PESQ, or "0.0" and "5.0" for MOS.
                invalidSetting = New  _
                    MT8855.InvalidSettingInfo( _
                        MT8855.SettingsId.PesqLowerLimit, _
                        MT8855.SettingsStatusCode.OutOfRange, _
                        String.Format("{0:F1}", PesqLowerLimitLowerLim), _
                        String.Format("{0:F1}", PesqLowerLimitUpperLim))
                invalidList.Add(invalidSetting)
                settingsOK = False
            End If
        Else
            ' Lower MOS limit is in range.
            If (Not (ValidateMosLowerLimitInRange(newLimits.lowerLimit))) Then
                invalidSetting = New  _
                    MT8855.InvalidSettingInfo( _
                        MT8855.SettingsId.MosLowerLimit, _
                        MT8855.SettingsStatusCode.OutOfRange, _
                        String.Format("{0:F1}", MosLowerLimitLowerLim), _
                        String.Format("{0:F1}", MosLowerLimitUpperLim))
                invalidList.Add(invalidSetting)
                settingsOK = False
            End If
        End If

        Return settingsOK
    End Function

    ''' <summary>
    ''' Set PESQ measurement limit settings.
    ''' </summary>
    ''' <param name="newLimits">New measurement limit settings.</param>
    Friend Sub SetMeasurementLimits(ByVal newLimits As MT8855.PesqMeasurementLimits)

        ' The target must be assigned before LowerLimit, because the LowerLimit setter picks
        ' the PESQ or MOS setting from mLimitTarget. In the reverse order the value would be
        ' written to the other setting.
        LimitCheckTarget = newLimits.target
        LowerLimit = newLimits.lowerLimit
    End Sub

    ''' <summary>
    ''' Get PESQ measurement limit settings.
    ''' </summary>
    ''' <param name="measLimits">Measurement limit settings.</param>
    Friend Sub GetMeasurementLimits(ByRef measLimits As MT8855.PesqMeasurementLimits)

        ' LowerLimit is read after the target so it returns the limit stored for that target.
        measLimits.target = LimitCheckTarget
        measLimits.lowerLimit = LowerLimit
    End Sub

    ''' <summary>
    ''' Set the PESQ settings that will determine whether or not a calibration
    ''' is required.
    ''' </summary>
    ''' <param name="newTestSetConfig">New Test Set configuration.</param>
    Friend Sub UpdateRequiredCalSettings( _
            ByVal newTestSetConfig As InstrTestSetConfiguration)
        ' Only the sources are set here. The calibration type comes from the other overload,
        ' so both must have run before ValidateConfiguration gives a meaningful result.
        mRequiredAnalogueInputSource = newTestSetConfig.AnalogueAudioInputType
        mRequiredAnalogueOutputSource = newTestSetConfig.AnalogueAudioOutputType
    End Sub

    ''' <summary>
    ''' Set the PESQ settings that will determine whether or not a calibration
    ''' is required.
    ''' </summary>
    ''' <param name="newBluetoothProfileConfig">New Bluetooth Profile 
    ''' configuration.</param>
    Friend Sub UpdateRequiredCalSettings( _
            ByVal newBluetoothProfileConfig As InstrBluetoothProfileConfiguration)
        ' In the audio gateway role, a microphone target needs an output calibration and any
        ' other target needs an input one. In other roles, the analyser function needs an
        ' output calibration and anything else needs an input one.
        If newBluetoothProfileConfig.TestSetHsHfRole = MT8855.HsHfTestSetRole.AudioGateway Then
            If newBluetoothProfileConfig.DutMeasurementTarget = MT8855.DutMeasurementTarget.Microphone Then
                mRequiredCalType = PesqCalibration.CalibrationType.analogueOutput
            Else
                mRequiredCalType = PesqCalibration.CalibrationType.analogueInput
            End If
        Else
            If newBluetoothProfileConfig.TestSetFunction = MT8855.TestSetFunction.Analyser Then
                mRequiredCalType = PesqCalibration.CalibrationType.analogueOutput
            Else
                mRequiredCalType = PesqCalibration.CalibrationType.analogueInput
            End If
        End If
    End Sub

    ''' <summary>
    ''' Map a PESQ score to a MOS score.
    ''' </summary>
    ''' <param name="pesqScore">PESQ score to convert.</param>
    ''' <returns>The mapped MOS score.</returns>
    Public Shared Function MapPesqToMos(ByVal pesqScore As Single) As Single
        Dim mappedVal As Double
        Dim exponent As Double
        Dim mos As Single

        ' The result is a logistic curve between 0.999 and 4.999, reached only at the extremes
        ' of the PESQ score. For example, PESQ 3.0 gives an exponent of 0.1772 and a MOS of
        ' 4.0 / (1 + 1.1939) + 0.999 = about 2.82.
        mappedVal = 4.999 - 0.999
        exponent = -1.4945 * pesqScore + 4.6607
        mappedVal = mappedVal / (1 + Math.E ^ exponent)
        mappedVal = mappedVal + 0.999

        ' This narrows the Double result to Single precision.
        mos = mappedVal

        Return mos
    End Function

    ''' <summary>
    ''' Map a MOS score to a PESQ score.
    ''' </summary>
    ''' <param name="mosScore">MOS score to convert.</param>
    ''' <returns>The mapped PESQ score.</returns>
    Public Shared Function MapMosToPesq(ByVal mosScore As Single) As Single
        Dim mappedVal As Double
        Dim pesq As Single

        ' This is the inverse of MapPesqToMos and is defined only for a MOS strictly between
        ' 0.999 and 4.999. At 0.999 the result is negative infinity, at 4.999 it is positive
        ' infinity, and outside that interval the logarithm yields NaN. For example, MOS 2.822
        ' gives a ratio of 2.177 / 1.823 = 1.1942, a log of 0.1775, and PESQ (4.6607 - 0.1775)
        ' / 1.4945 = about 3.0.
        mappedVal = (4.999 - mosScore) / (mosScore - 0.999)
        mappedVal = Math.Log(mappedVal)
        mappedVal = 4.6607 - mappedVal
        mappedVal = mappedVal / 1.4945

        ' This narrows the Double result to Single precision, including an infinity or NaN
        ' from outside the domain.
        pesq = mappedVal

        Return pesq
    End Function
#End Region

End Class
