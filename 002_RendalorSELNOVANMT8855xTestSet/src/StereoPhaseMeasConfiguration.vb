' Holds the stereo phase measurement settings for one configuration profile: averaging on/off,
' averaging count, a limit-checking flag and a phase limit, all set to defaults by Preset.
' ValidateConfiguration and ValidateMeasurementLimits check incoming driver structures and append
' the reasons for any rejection to the caller's list. SetConfiguration and SetMeasurementLimits
' store the values; a setter that cannot store a value falls back to a default instead of failing.
' SendConfigToTestSet pushes the averaging state and count over the USB connection. LowerMeasLimit
' and UpperMeasLimit give the frequency window for FrequencyIsInRange, based on the profile and
' the FFT resolution.
Imports System.Runtime.InteropServices
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI
Imports Rendalor.SELNOVAN.MT8855x.TestSet.Exceptions
Imports System.Collections.Generic

Friend Class StereoPhaseMeasConfiguration

    'Constant stereo phase measurement lower limit defaults
    Private Const MEAS_LOWER_LIM_A2DP_NORMAL_DEFAULT As UInt16 = 25 * 10
    Private Const MEAS_LOWER_LIM_A2DP_HIGH_DEFAULT As UInt16 = 15 * 10
    Private Const MEAS_UPPER_LIM_A2DP_DEFAULT As UInt16 = 2000 * 10

    Private Const MEAS_LOWER_LIM_HFHS_NORMAL_DEFAULT As UInt16 = 25 * 10
    Private Const MEAS_LOWER_LIM_HFHS_HIGH_DEFAULT As UInt16 = 15 * 10
    Private Const MEAS_UPPER_LIM_HFHS_DEFAULT As UInt16 = 2000 * 10

    Private Const MEAS_LOWER_LIM_ANALOGUE_NORMAL_DEFAULT As UInt16 = 25 * 10
    Private Const MEAS_LOWER_LIM_ANALOGUE_HIGH_DEFAULT As UInt16 = 15 * 10
    Private Const MEAS_UPPER_LIM_ANALOGUE_DEFAULT As UInt16 = 2000 * 10

    'Constant stereo phase meas config defaults
    Private Const AVG_STATE_DEFAULT As BinaryState = BinaryState.OffState
    Private Const AVG_NUM_DEFAULT As Byte = 16
    ''' <summary>
    ''' The range 2 to 128 becomes the bounds of mAvgNum in Preset and is sent back as text when
    ''' ValidateConfiguration rejects a count.
    ''' </summary>
    Private Const AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2
    Private Const AVG_NUM_UPPER_LIM_DEFAULT As Byte = 128

    'Constant limit defaults
    Private Const LIMIT_DEFAULT As Int32 = 16
    ''' <summary>
    ''' The 0 to 90 range bounds mLimit and is reported through Convert.degreesToString when
    ''' ValidateMeasurementLimits rejects a value.
    ''' </summary>
    Private Const LIMIT_MIN_DEFAULT As Int32 = 0
    Private Const LIMIT_MAX_DEFAULT As Int32 = 90

    'Constant stereo phase easy names
    Private Const AVG_STATE_NAME As String = "Averaging State"
    Private Const AVG_NUM_NAME As String = "Averaging Number"
    Private Const LIMIT_NAME As String = "Measurement Limit"

    'Variables
    Private mUsbConnection As UsbConnection

    Private mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType


    'Averaging state
    Private mAvgState As BinaryState
    Friend Property AvgState As Boolean
        Get

            ' Converts the stored enum to a Boolean; any enum value other than On or Off raises
            ' UnhandledSettingsConversionException carrying AVG_STATE_NAME.
            If (mAvgState = BinaryState.OffState) Then
                'off
                Return False
            ElseIf (mAvgState = BinaryState.OnState) Then
                'on
                Return True
            Else
                Throw New UnhandledSettingsConversionException(AVG_STATE_NAME)
            End If
        End Get
        Private Set(ByVal newVal As Boolean)

            If (newVal) Then
                'on
                mAvgState = BinaryState.OnState
            Else
                'off
                mAvgState = BinaryState.OffState
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gives the raw enum so SendConfigToTestSet can fill the wire structure without going through
    ''' the Boolean conversion.
    ''' </summary>
    Private ReadOnly Property AvgStateInst As BinaryState
        Get
            Return mAvgState
        End Get
    End Property

    'averaging number
    Private mAvgNum As NumericSetting(Of Byte, NumericSettingHelpers)
    Friend Property AvgNum As Byte
        Get
            Return mAvgNum.Value
        End Get
        Private Set(ByVal newVal As Byte)

            ' If SetValueTo reports failure, for example for 200, which is outside 2 to 128, the
            ' setter quietly stores the fallback of 16. The caller only learns of bad input by
            ' calling ValidateConfiguration beforehand.
            If (Not mAvgNum.SetValueTo(newVal)) Then
                mAvgNum.SetValueTo(LIMIT_DEFAULT)
            End If
        End Set
    End Property

    Friend ReadOnly Property AvgNumLowerLim As Byte
        Get
            Return mAvgNum.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property AvgNumUpperLim As Byte
        Get
            Return mAvgNum.UpperLimit
        End Get
    End Property

    'limit checking
    Private mLimitCheckingEnabled As Boolean
    Friend Property LimitCheckingEnabled As Boolean
        Get
            Return mLimitCheckingEnabled
        End Get
        Private Set(ByVal newVal As Boolean)
            mLimitCheckingEnabled = newVal
        End Set
    End Property

    ''' <summary>
    ''' Default indexed property. In every profile it checks, Normal resolution gives 250 and any
    ''' other resolution gives 150. For a profile outside the three it checks, the getter reaches
    ''' End Get without a Return and yields 0.
    ''' </summary>
    Default Friend ReadOnly Property LowerMeasLimit(fftResolution As MT8855.FftResolution) As UInt16
        Get
            If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
                If (fftResolution = MT8855.FftResolution.Normal) Then
                    Return MEAS_LOWER_LIM_A2DP_NORMAL_DEFAULT
                Else
                    Return MEAS_LOWER_LIM_A2DP_HIGH_DEFAULT
                End If
            ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then
                If (fftResolution = MT8855.FftResolution.Normal) Then
                    Return MEAS_LOWER_LIM_HFHS_NORMAL_DEFAULT
                Else
                    Return MEAS_LOWER_LIM_HFHS_HIGH_DEFAULT
                End If
            ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.Analogue) Then
                If (fftResolution = MT8855.FftResolution.Normal) Then
                    Return MEAS_LOWER_LIM_A2DP_NORMAL_DEFAULT
                Else
                    Return MEAS_LOWER_LIM_A2DP_HIGH_DEFAULT
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives 20000 for each of the three profiles it checks; any other profile yields 0, and
    ''' FrequencyIsInRange then accepts only a frequency of 0.
    ''' </summary>
    Friend ReadOnly Property UpperMeasLimit() As UInt16
        Get
            If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
                Return MEAS_UPPER_LIM_A2DP_DEFAULT
            ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then
                Return MEAS_UPPER_LIM_HFHS_DEFAULT
            ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.Analogue) Then
                Return MEAS_UPPER_LIM_ANALOGUE_DEFAULT
            End If
        End Get
    End Property

    'config validation
    Private Function ValidateAvgNumInRange(ByVal newVal As Byte) As Boolean
        Return mAvgNum.IsInRange(newVal)
    End Function
    Private Function ValidateAvgNumIsPowerOf2(ByVal newVal As Byte) As Boolean
        Return Validate.IsPowerOf2(newVal)
    End Function

    'measurement limit validation
    Private Function ValidateLimitInRange(ByVal newVal As Int32) As Boolean
        Return mLimit.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Preset must run here because mAvgNum and mLimit are created only in Preset; without it, the
    ''' properties that read them would hit Nothing.
    ''' </summary>
    Public Sub New(configProfile As InstrMeasurementConfiguration.ConfigProfileType, ByRef usb As UsbConnection)
        mConfigProfile = configProfile
        mUsbConnection = usb
        Preset()
    End Sub

    'presetting
    Friend Sub Preset()
        'system variable presetting
        mAvgState = AVG_STATE_DEFAULT
        ' The averaging count starts at 16, inside its 2 to 128 bounds.
        mAvgNum = New NumericSetting(Of Byte, NumericSettingHelpers)(LIMIT_DEFAULT, _
                                                                     AVG_NUM_LOWER_LIM_DEFAULT, _
                                                                     AVG_NUM_UPPER_LIM_DEFAULT)

        ' The phase limit starts at 16, inside its 0 to 90 bounds.
        mLimit = New NumericSetting(Of Int32, NumericSettingHelpers)(LIMIT_DEFAULT, _
                                                                     LIMIT_MIN_DEFAULT, _
                                                                     LIMIT_MAX_DEFAULT)
    End Sub

    'Frequency range check 
    Friend Function FrequencyIsInRange(frequency As UInt16, fftResolution As MT8855.FftResolution) As Boolean
        ' Both comparisons are always evaluated because And does not short-circuit. Example: A2DP
        ' with frequency 200 gives False at Normal resolution, since 250 > 200, and True at High
        ' resolution, since 150 <= 200 <= 20000.
        Return (LowerMeasLimit(fftResolution) <= frequency) And _
               (frequency <= UpperMeasLimit)
    End Function

    'config validation
    Friend Function ValidateConfiguration(ByVal newCfg As MT8855.StereoPhaseMeasurementConfiguration, _
                                          ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean

        'setup a flag to indicate whether the new stereo phase averaging number is valid
        'init to true to be the default value
        Dim avgNumValid As Boolean = True

        ' The range is checked first, so the power-of-2 test runs only for counts that are in
        ' range and at most one entry is added. For example, 200 adds OutOfRange with "2" and
        ' "128", while 3 adds NotAPowerOf2 with no bounds.
        If (Not ValidateAvgNumInRange(newCfg.averagingNumber)) Then
            'add the invalid stereo phase averaging number to the list of invalid settings
            'not in range
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.StereoPhaseAveragingNumber, _
                                                          MT8855.SettingsStatusCode.OutOfRange, _
                                                          AvgNumLowerLim.ToString, _
                                                          AvgNumUpperLim.ToString))
            'set flag
            avgNumValid = False

        ElseIf (Not ValidateAvgNumIsPowerOf2(newCfg.averagingNumber)) Then
            'add the invalid stereo phase averaging number to the list of invalid settings
            'not a power of 2
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.StereoPhaseAveragingNumber, _
                                                          MT8855.SettingsStatusCode.NotAPowerOf2, Nothing, Nothing))
            'set flag
            avgNumValid = False

        End If

        'return validation status of current line
        Return avgNumValid
    End Function


    ''' <summary>
    ''' Adds one OutOfRange entry, with the current bounds as degree strings, when the limit falls
    ''' outside mLimit's range; for example, 95 is rejected against 0 to 90.
    ''' </summary>
    Friend Function ValidateMeasurementLimits(ByVal newLimits As MT8855.StereoPhaseMeasurementLimits, _
                                              ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean

        'setup a flag to indicate whether the new stereo phase limits are valid
        '  -> init to true to be the default value
        Dim limitValid As Boolean = True

        'check new stereo phase limits validity
        '  -> if invalid
        If (Not (ValidateLimitInRange(newLimits.limit))) Then

            'add the invalid stereo phase limits to the list of invalid settings
            '  -> not in range
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.StereoPhaseLimit, _
                                                          MT8855.SettingsStatusCode.OutOfRange, _
                                                          Convert.degreesToString(LimitLowerLim), _
                                                          Convert.degreesToString(LimitUpperLim)))
            'set flag
            limitValid = False

        End If

        'return validation status of current line
        Return limitValid
    End Function

    ''' <summary>
    ''' Does no validation itself; a count the AvgNum setter cannot store becomes 16, so run
    ''' ValidateConfiguration first to report problems.
    ''' </summary>
    Friend Sub SetConfiguration(ByVal newCfg As MT8855.StereoPhaseMeasurementConfiguration)

        AvgState = newCfg.averagingEnabled
        AvgNum = newCfg.averagingNumber
        LimitCheckingEnabled = newCfg.limitCheckingEnabled

    End Sub

    ''' <summary>
    ''' A limit that mLimit does not accept, for example 95, is replaced by 16 through the Limit
    ''' setter.
    ''' </summary>
    Friend Sub SetMeasurementLimits(ByVal newLimits As MT8855.StereoPhaseMeasurementLimits)
        Limit = newLimits.limit
    End Sub

    Friend Sub GetConfiguration(ByRef cfg As MT8855.StereoPhaseMeasurementConfiguration)

        cfg.averagingEnabled = AvgState
        cfg.averagingNumber = AvgNum
        cfg.limitCheckingEnabled = LimitCheckingEnabled

    End Sub

    ''' <summary>
    ''' Writes only the limit field of the caller's structure and leaves its other fields as they
    ''' were.
    ''' </summary>
    Friend Sub GetMeasurementLimits(ByRef measLimits As MT8855.StereoPhaseMeasurementLimits)
        measLimits.limit = Limit
    End Sub

    'send function
    Friend Function SendConfigToTestSet() As MT8855.StatusCode

        'check if the test set is connected
        If (Not mUsbConnection.Connected) Or (MT8855.CodeType(mUsbConnection.TestSetId) = 66) Then
            ' Either no connection or a test set whose CodeType is 66 counts as no test set.
            ' Nothing is sent in that case.
            Return MT8855.StatusCode.NoTestSetConnected
        End If

        'create configuration structure
        Dim usbCmdCode As UsbCmdStatusCode
        ' Only the averaging state and count go into this structure; the limit-checking flag and
        ' the phase limit are not sent by this method.
        Dim cfg As StereoPhaseMeasCfg

        'setup structure
        cfg.avgState = AvgStateInst
        cfg.avgNum = AvgNum

        'send configuration
        usbCmdCode = ConfigureStereoPhaseMeas(mUsbConnection.TestSetId, cfg)

        'check success
        If (usbCmdCode <> UsbCmdStatusCode.Success) Then
            ' Every USB status other than Success becomes TestSetCommsFailure, so the specific USB
            ' code is not passed back to the caller.
            Return MT8855.StatusCode.TestSetCommsFailure
        End If

        Return MT8855.StatusCode.Success
    End Function

    'limit
    Friend Property Limit As Int32
        Get
            Return mLimit.Value
        End Get
        Private Set(ByVal newVal As Int32)

            ' The same fallback applies as for AvgNum: a value that SetValueTo does not accept
            ' leaves mLimit holding 16.
            If (Not mLimit.SetValueTo(newVal)) Then
                mLimit.SetValueTo(LIMIT_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declared after the members that use it, which Visual Basic allows; it is created only in
    ''' Preset.
    ''' </summary>
    Private mLimit As NumericSetting(Of Int32, NumericSettingHelpers)

    Friend ReadOnly Property LimitLowerLim As Int32
        Get
            Return mLimit.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property LimitUpperLim As Int32
        Get
            Return mLimit.UpperLimit
        End Get
    End Property


End Class
