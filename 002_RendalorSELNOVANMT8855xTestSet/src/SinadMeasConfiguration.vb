Imports System.Runtime.InteropServices
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI
Imports Rendalor.SELNOVAN.MT8855x.TestSet.Exceptions
Imports System.Collections.Generic

''' <summary>
''' Holds the SINAD averaging, limit-checking and lower-limit settings for one profile. Frequency
''' bounds are kept at ten times their value, so 25 is stored as 250.
''' </summary>
Friend Class SinadMeasConfiguration

    'Constant limits for measurement lower limit setting
    Private Const LIMIT_CHECK_SCALE As Integer = 10

    'Constant SINAD measurement lower limit defaults
    Private Const MEAS_LOWER_LIM_A2DP_NORMAL_DEFAULT As UInt16 = 25 * LIMIT_CHECK_SCALE
    Private Const MEAS_LOWER_LIM_A2DP_HIGH_DEFAULT As UInt16 = 15 * LIMIT_CHECK_SCALE
    ''' <summary>
    ''' 500 * 10 = 5000 is the largest bound here and fits in UInt16.
    ''' </summary>
    Private Const MEAS_UPPER_LIM_A2DP_DEFAULT As UInt16 = 500 * LIMIT_CHECK_SCALE

    ''' <summary>
    ''' These HFHS bounds serve every profile that is neither A2dp nor Analogue.
    ''' </summary>
    Private Const MEAS_LOWER_LIM_HFHS_DEFAULT As UInt16 = 30 * LIMIT_CHECK_SCALE
    Private Const MEAS_UPPER_LIM_HFHS_DEFAULT As UInt16 = 100 * LIMIT_CHECK_SCALE

    Private Const MEAS_LOWER_LIM_ANALOGUE_NORMAL_DEFAULT As UInt16 = 25 * LIMIT_CHECK_SCALE
    Private Const MEAS_LOWER_LIM_ANALOGUE_HIGH_DEFAULT As UInt16 = 15 * LIMIT_CHECK_SCALE
    Private Const MEAS_UPPER_LIM_ANALOGUE_DEFAULT As UInt16 = 500 * LIMIT_CHECK_SCALE

    'Constant SINAD meas config defaults
    Private Const AVG_STATE_DEFAULT As BinaryState = BinaryState.OffState
    Private Const AVG_NUM_DEFAULT As Byte = 16
    Private Const AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2
    Private Const AVG_NUM_UPPER_LIM_DEFAULT As Byte = 128

    'Constant SINAD meas limit defaults
    Private Const LOWER_LIMIT_DEFAULT As Integer = Nothing
    ''' <summary>
    ''' Nothing for an Integer constant is 0, so the lower limit defaults to 0 and can go no lower.
    ''' The top is 100 * 10 = 1000.
    ''' </summary>
    Private Const LOWER_LIMIT_LOWER_LIM_DEFAULT As Integer = Nothing
    Private Const LOWER_LIMIT_UPPER_LIM_DEFAULT As Integer = 100 * LIMIT_CHECK_SCALE

    'Constant SINAD easy names
    Private Const AVG_STATE_NAME As String = "Averaging State"
    Private Const AVG_NUM_NAME As String = "Averaging Number"
    Private Const LOWER_LIMIT_NAME As String = "Measurement Lower Limit"


    'Variables
    Private mUsbConnection As UsbConnection

    Private mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType

    'averaging state
    Private mAvgState As BinaryState
    ''' <summary>
    ''' This class only ever writes On or Off, so the throw is reached only if the field holds some
    ''' other BinaryState value.
    ''' </summary>
    Friend Property AvgState As Boolean

        Get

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
    ''' Gives the raw enum for the USB structure without going through the Boolean form of AvgState.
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

            ' A rejected value does not keep the previous one. The setting falls back to
            ' AVG_NUM_DEFAULT (16). The power-of-2 rule is not checked here; only
            ' ValidateConfiguration checks it.
            If (Not mAvgNum.SetValueTo(newVal)) Then
                mAvgNum.SetValueTo(AVG_NUM_DEFAULT)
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

    'measurement lower limit
    Private mLowerLimit As NumericSetting(Of Integer, NumericSettingHelpers)
    Friend Property LowerLimit As Integer
        Get
            Return mLowerLimit.Value
        End Get
        Private Set(ByVal newVal As Integer)

            If (Not mLowerLimit.SetValueTo(newVal)) Then
                mLowerLimit.SetValueTo(LOWER_LIMIT_DEFAULT)
            End If

        End Set
    End Property
    Friend ReadOnly Property LowerLimitLowerLim As Integer
        Get
            Return mLowerLimit.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property LowerLimitUpperLim As Integer
        Get
            Return mLowerLimit.UpperLimit
        End Get
    End Property

    'measurement lower/upper boundary
    Default Friend ReadOnly Property LowerMeasLimit(fftResolution As MT8855.FftResolution) As UInt16
        Get
            ' Profiles other than A2dp and Analogue take the HFHS bound whatever the FFT
            ' resolution.
            If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
                If (fftResolution = MT8855.FftResolution.Normal) Then
                    Return MEAS_LOWER_LIM_A2DP_NORMAL_DEFAULT
                Else
                    Return MEAS_LOWER_LIM_A2DP_HIGH_DEFAULT
                End If
            ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.Analogue) Then
                If (fftResolution = MT8855.FftResolution.Normal) Then
                    Return MEAS_LOWER_LIM_ANALOGUE_NORMAL_DEFAULT
                Else
                    Return MEAS_LOWER_LIM_ANALOGUE_HIGH_DEFAULT
                End If
            Else
                Return MEAS_LOWER_LIM_HFHS_DEFAULT
            End If
        End Get
    End Property

    Friend ReadOnly Property UpperMeasLimit() As UInt16
        Get
            If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
                Return MEAS_UPPER_LIM_A2DP_DEFAULT
            ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.Analogue) Then
                Return MEAS_UPPER_LIM_ANALOGUE_DEFAULT
            Else
                Return MEAS_UPPER_LIM_HFHS_DEFAULT
            End If
        End Get
    End Property

    'config validation
    Private Function ValidateAvgNumInRange(ByVal newVal As Byte) As Boolean
        ' The range check runs before the power-of-2 check, so a value gets at most one entry. For
        ' example, 1 is reported OutOfRange with bounds "2" and "128", and 3 is reported
        ' NotAPowerOf2.
        Return mAvgNum.IsInRange(newVal)
    End Function
    Private Function ValidateAvgNumIsPowerOf2(ByVal newVal As Byte) As Boolean
        Return Validate.IsPowerOf2(newVal)
    End Function

    'measurement limit validation
    Private Function ValidateLowerLimitInRange(ByVal newVal As Integer) As Boolean
        ' newVal must already be in the scaled form from dBToScaleddB. A failed conversion is also
        ' reported as OutOfRange, with the bounds turned back into dB strings. invalidList is only
        ' appended to, never cleared.
        Return mLowerLimit.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Connected and TestSetId are read from the stored connection each time a send happens. Preset
    ''' runs last so every setting starts at its default.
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
        ' New setting objects replace the old ones, so earlier values and bounds are dropped.
        mAvgNum = New NumericSetting(Of Byte, NumericSettingHelpers)(AVG_NUM_DEFAULT, _
                                                                     AVG_NUM_LOWER_LIM_DEFAULT, _
                                                                     AVG_NUM_UPPER_LIM_DEFAULT)
        ' Limit checking is always off after a preset.
        mLimitCheckingEnabled = False

        mLowerLimit = New NumericSetting(Of Integer, NumericSettingHelpers)(LOWER_LIMIT_DEFAULT, _
                                                                            LOWER_LIMIT_LOWER_LIM_DEFAULT, _
                                                                            LOWER_LIMIT_UPPER_LIM_DEFAULT)
    End Sub

    'Frequency range check 
    Friend Function FrequencyIsInRange(frequency As UInt16, fftResolution As MT8855.FftResolution) As Boolean
        ' Both bounds are inclusive. frequency is compared as given against the x10 constants, so
        ' it has to use that scale. For example, A2dp with Normal resolution accepts 250 through
        ' 5000, and with the other resolution 150 through 5000.
        Return (LowerMeasLimit(fftResolution) <= frequency) And _
               (frequency <= UpperMeasLimit)
    End Function

    'config validation
    Friend Function ValidateConfiguration(ByVal newCfg As MT8855.SinadMeasurementConfiguration, _
                                          ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean

        'setup a flag to indicate whether the new SINAD averaging number is valid
        '  -> init to true to be the default value
        Dim avgNumValid As Boolean = True

        'check new SINAD averaging number validity
        '  -> if invalid
        If (Not ValidateAvgNumInRange(newCfg.averagingNumber)) Then
            'add the invalid SINAD averaging number to the list of invalid settings
            '  -> not in range
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.SinadAveragingNumber, _
                                                          MT8855.SettingsStatusCode.OutOfRange, _
                                                          AvgNumLowerLim.ToString, _
                                                          AvgNumUpperLim.ToString))
            'set flag
            avgNumValid = False

        ElseIf (Not ValidateAvgNumIsPowerOf2(newCfg.averagingNumber)) Then
            'add the invalid SINAD averaging number to the list of invalid settings
            '  -> not a power of 2
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.SinadAveragingNumber, _
                                                          MT8855.SettingsStatusCode.NotAPowerOf2, Nothing, Nothing))
            'set flag
            avgNumValid = False

        End If

        'return validation status of current line
        Return avgNumValid
    End Function

    ''' <summary>
    ''' Values are applied without the checks in ValidateConfiguration. Only the range fallback
    ''' inside AvgNum applies here.
    ''' </summary>
    Friend Sub SetConfiguration(ByVal newCfg As MT8855.SinadMeasurementConfiguration)

        AvgState = newCfg.averagingEnabled
        AvgNum = newCfg.averagingNumber
        ' Limit checking stays in this object. SendConfigToTestSet does not send it.
        LimitCheckingEnabled = newCfg.limitCheckingEnabled

    End Sub

    Friend Sub GetConfiguration(ByRef cfg As MT8855.SinadMeasurementConfiguration)

        cfg.averagingEnabled = AvgState
        cfg.averagingNumber = AvgNum
        cfg.limitCheckingEnabled = LimitCheckingEnabled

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
        ' Only the averaging state and number go to the instrument. Limit checking and the lower
        ' limit stay here.
        Dim cfg As SinadMeasCfg

        'setup structure
        cfg.avgState = AvgStateInst
        cfg.avgNum = AvgNum

        'send configuration
        usbCmdCode = ConfigureSinadMeas(mUsbConnection.TestSetId, cfg)

        'check success
        If (usbCmdCode <> UsbCmdStatusCode.Success) Then
            ' Any USB status other than Success becomes a comms failure and the detailed code is
            ' dropped. The settings held here are unchanged by the failure.
            Return MT8855.StatusCode.TestSetCommsFailure
        End If

        Return MT8855.StatusCode.Success
    End Function

    'measurement limit validation
    Friend Function ValidateMeasurementLimits(ByVal newLimits As MT8855.SinadMeasurementLimits, _
                                              ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean

        'define variables
        Dim scaled_lowerLimit As Integer

        'setup a flag to indicate whether the new SINAD limits are valid
        '  -> init to true to be the default value
        Dim limitValid As Boolean = True

        'check new SINAD limits validity
        '  -> if invalid
        If (Not (Convert.dBToScaleddB(newLimits.lowerLimit, scaled_lowerLimit)) OrElse _
                Not ValidateLowerLimitInRange(scaled_lowerLimit)) Then

            'add the invalid SINAD limits to the list of invalid settings
            '  -> not in range
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.SinadLowerLimit, _
                                                          MT8855.SettingsStatusCode.OutOfRange, _
                                                          Convert.dBToString(LowerLimitLowerLim), _
                                                          Convert.dBToString(LowerLimitUpperLim)))
            'set flag
            limitValid = False

        End If

        'return validation status of current line
        Return limitValid
    End Function

    'Min limit
    Friend Sub SetMeasurementLimits(ByVal newLimits As MT8855.SinadMeasurementLimits)

        'define variables
        Dim scaled_lowerlimit As Integer

        'check if conversion was OK
        If (Not (Convert.dBToScaleddB(newLimits.lowerLimit, scaled_lowerlimit))) Then
            ' A failed conversion stores 0 (Nothing for Integer). That equals the default and lies
            ' inside the 0 to 1000 range.
            scaled_lowerlimit = Nothing
        End If

        'set new value
        LowerLimit = scaled_lowerlimit
    End Sub

    Friend Sub GetMeasurementLimits(ByRef measLimits As MT8855.SinadMeasurementLimits)
        ' Converts the stored scaled value back to dB for the caller.
        Convert.ScaleddBTodB(LowerLimit, measLimits.lowerLimit)
    End Sub

End Class
