' Holds the level-measurement settings for one test set: the mode, four relative measurement
' frequencies with on/off states, averaging, a limit-checking flag, and pass/fail limits for the
' reference frequency and each of the four frequencies. SetConfiguration and SetMeasurementLimits
' store values, GetConfiguration and GetMeasurementLimits read them back, and the two Validate
' methods check a proposed set against the same stored ranges, appending one InvalidSettingInfo
' per problem. Private setters replace refused values with defaults, so callers learn of errors
' only through validation. SendConfigToTestSet sends the configuration, but not the limits, over
' the shared UsbConnection.
Imports Rendalor.SELNOVAN.MT8855x.Driver
Imports Rendalor.SELNOVAN.MT8855x.TestSet.Exceptions

''' <summary>
''' Holds the various settings for setting up the Level Meas:
''' </summary>
Friend Class LevelMeasConfiguration

#Region "Declarations"

    ''' <summary>
    ''' Defaults, bounds and fallbacks used by Preset and the private setters. A2DP and the analogue
    ''' frequency set are both 100, 300, 3000 and 15000 with an upper bound of 20000, while HfHs
    ''' uses 3400 for the fourth frequency and an upper bound of 4000.
    ''' </summary>
    Private Const MEAS_MODE_DEFAULT As MT8855xDriverAPI.LevelMeasMode = MT8855xDriverAPI.LevelMeasMode.Sequential
    ''' <summary>
    ''' One lower bound of 20 is shared by all four relative frequencies in every profile;
    ''' ValidateConfiguration raises it to 100 only in its error text for enabled multitone
    ''' frequencies.
    ''' </summary>
    Private Const REL_MEAS_LOWER_LIM_DEFAULT As UShort = 20
    Private Const REL_MEAS_UPPER_LIM_A2DP_DEFAULT As UShort = 20000
    Private Const REL_MEAS_UPPER_LIM_HFHS_DEFAULT As UShort = 4000
    Private Const REL_MEAS_UPPER_LIM_ANALOGUE_DEFAULT As UShort = 20000
    Private Const REL_MEAS1_FREQ_A2DP_DEFAULT As UShort = 100
    Private Const REL_MEAS2_FREQ_A2DP_DEFAULT As UShort = 300
    Private Const REL_MEAS3_FREQ_A2DP_DEFAULT As UShort = 3000
    Private Const REL_MEAS4_FREQ_A2DP_DEFAULT As UShort = 15000
    Private Const REL_MEAS1_FREQ_HFHS_DEFAULT As UShort = 100
    Private Const REL_MEAS2_FREQ_HFHS_DEFAULT As UShort = 300
    Private Const REL_MEAS3_FREQ_HFHS_DEFAULT As UShort = 3000
    Private Const REL_MEAS4_FREQ_HFHS_DEFAULT As UShort = 3400
    Private Const REL_MEAS1_FREQ_ANALOGUE_DEFAULT As UShort = 100
    Private Const REL_MEAS2_FREQ_ANALOGUE_DEFAULT As UShort = 300
    Private Const REL_MEAS3_FREQ_ANALOGUE_DEFAULT As UShort = 3000
    Private Const REL_MEAS4_FREQ_ANALOGUE_DEFAULT As UShort = 15000
    ''' <summary>
    ''' After Preset all four relative measurements are on and averaging is off.
    ''' </summary>
    Private Const REL_MEAS_STATE_DEFAULT As MT8855xDriverAPI.BinaryState = MT8855xDriverAPI.BinaryState.OnState
    Private Const AVG_STATE_DEFAULT As MT8855xDriverAPI.BinaryState = MT8855xDriverAPI.BinaryState.OffState
    ''' <summary>
    ''' Averaging number defaults to 16 within 2..128, and ValidateConfiguration also requires a
    ''' power of two, so the accepted values are 2, 4, 8, 16, 32, 64 and 128.
    ''' </summary>
    Private Const AVG_NUM_DEFAULT As Byte = 16
    Private Const AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2
    Private Const AVG_NUM_UPPER_LIM_DEFAULT As Byte = 128
    ''' <summary>
    ''' Bluetooth reference limits both live in -40..0 and are shown as dBFS in validation messages;
    ''' the upper default 0 and lower default -40 are the two ends of that range.
    ''' </summary>
    Private Const REFERENCE_UPPER_LIMIT_BT_DEFAULT As Single = 0.0F
    Private Const REFERENCE_UPPER_LIMIT_BT_MIN_DEFAULT As Single = -40.0F
    Private Const REFERENCE_UPPER_LIMIT_BT_MAX_DEFAULT As Single = 0.0F
    Private Const REFERENCE_LOWER_LIMIT_BT_DEFUALT As Single = -40.0F
    Private Const REFERENCE_LOWER_LIMIT_BT_MIN_DEFAULT As Single = -40.0F
    Private Const REFERENCE_LOWER_LIMIT_BT_MAX_DEFAULT As Single = 0.0F
    ''' <summary>
    ''' Analogue reference limits both live in 0.001..4 and are shown as volts in validation
    ''' messages; the defaults are again the two ends of the range.
    ''' </summary>
    Private Const REFERENCE_UPPER_LIMIT_ANALOG_DEFAULT As Single = 4.0F
    Private Const REFERENCE_UPPER_LIMIT_ANALOG_MIN_DEFAULT As Single = 0.001F
    Private Const REFERENCE_UPPER_LIMIT_ANALOG_MAX_DEFAULT As Single = 4.0F
    Private Const REFERENCE_LOWER_LIMIT_ANALOG_DEFAULT As Single = 0.001F
    Private Const REFERENCE_LOWER_LIMIT_ANALOG_MIN_DEFAULT As Single = 0.001F
    Private Const REFERENCE_LOWER_LIMIT_ANALOG_MAX_DEFAULT As Single = 4.0F
    ''' <summary>
    ''' Per-frequency limits share the range -40..40 and are shown as dBr; the upper defaults to 40
    ''' and the lower to -40, so a preset frequency starts with the widest window.
    ''' </summary>
    Private Const FREQUENCY_UPPER_LIMIT_DEFAULT As Single = 40.0F
    Private Const FREQUENCY_UPPER_LIMIT_MIN_DEFAULT As Single = -40.0F
    Private Const FREQUENCY_UPPER_LIMIT_MAX_DEFAULT As Single = 40.0F
    Private Const FREQUENCY_LOWER_LIMIT_DEFAULT As Single = -40.0F
    Private Const FREQUENCY_LOWER_LIMIT_MIN_DEFAULT As Single = -40.0F
    Private Const FREQUENCY_LOWER_LIMIT_MAX_DEFAULT As Single = 40.0F

    ''' <summary>
    ''' Multitone-only rules checked in ValidateConfiguration: the reference frequency and each
    ''' enabled tone must be at least 100, and neighbouring frequencies in sorted order at least 100
    ''' apart.
    ''' </summary>
    Private Const MULTITONE_MIN_FREQUENCY As UShort = 100
    Private Const MULTITONE_MIN_TONE_SEPARATION As UShort = 100
    ''' <summary>
    ''' The {0} placeholders are filled with Convert.FrequencyToString output when the error entry
    ''' is built.
    ''' </summary>
    Private Const MULTITONE_MIN_FREQ_ERR_MSG As String = "The minimum frequency for multitone level measurements is {0}."
    Private Const MULTITONE_MIN_TONE_SEPARATION_ERR_MSG As String = "The multitone measurement frequencies (including the Reference Frequency) must be at least {0} apart."

    ''' <summary>
    ''' Names passed to UnhandledSettingsConversionException so a failed enum-to-public conversion
    ''' identifies which setting held the unexpected value.
    ''' </summary>
    Private Const MEAS_MODE_NAME As String = "Measurement Mode"
    Private Const REL_MEAS1_STATE_NAME As String = "Relative Measurement 1 State"
    Private Const REL_MEAS2_STATE_NAME As String = "Relative Measurement 2 State"
    Private Const REL_MEAS3_STATE_NAME As String = "Relative Measurement 3 State"
    Private Const REL_MEAS4_STATE_NAME As String = "Relative Measurement 4 State"
    Private Const REL_MEAS1_FREQ_NAME As String = "Relative Measurement 1 Frequency"
    Private Const REL_MEAS2_FREQ_NAME As String = "Relative Measurement 2 Frequency"
    Private Const REL_MEAS3_FREQ_NAME As String = "Relative Measurement 3 Frequency"
    Private Const REL_MEAS4_FREQ_NAME As String = "Relative Measurement 4 Frequency"
    Private Const AVG_STATE_NAME As String = "Averaging State"
    Private Const AVG_NUM_NAME As String = "Averaging Number"
    Private Const REF_UPPER_LIMIT_BT_NAME As String = "Reference Upper Limit (Bluetooth)"
    Private Const REF_LOWER_LIMIT_BT_NAME As String = "Reference Lower Limit (Bluetooth)"
    Private Const REF_UPPER_LIMIT_ANALOG_NAME As String = "Reference Upper Limit (Analog)"
    Private Const REF_LOWER_LIMIT_ANALOG_NAME As String = "Reference Lower Limit (Analog)"
    Private Const FREQ_UPPER_LIMIT_NAME As String = "Frequency Upper Limit (Analog)"
    Private Const FREQ_LOWER_LIMIT_NAME As String = "Frequency Lower Limit (Analog)"


    Private mConnected As Boolean
    Private mTestSetId As Byte
    ''' <summary>
    ''' Supplied by the constructor; SendConfigToTestSet reads its Connected flag and TestSetId at
    ''' each call, so the connection state is checked at send time, not at construction.
    ''' </summary>
    Private mUsbConnection As UsbConnection
    ''' <summary>
    ''' Assigned only in the constructor, so the profile is fixed for the object's life; it picks
    ''' the frequency defaults and upper bound in Preset and the fallback values in the RelMeas
    ''' frequency setters.
    ''' </summary>
    Private mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType

    ''' <summary>
    ''' Mode and on/off states are kept in the driver's enum form so SendConfigToTestSet can copy
    ''' them straight into LevelMeasCfg; the Friend properties translate to and from the public
    ''' types.
    ''' </summary>
    Private mMeasMode As MT8855xDriverAPI.LevelMeasMode
    Private mRelMeas1State As MT8855xDriverAPI.BinaryState
    Private mRelMeas2State As MT8855xDriverAPI.BinaryState
    Private mRelMeas3State As MT8855xDriverAPI.BinaryState
    Private mRelMeas4State As MT8855xDriverAPI.BinaryState
    ''' <summary>
    ''' Each frequency's value and its allowed range are held together; Preset rebuilds these
    ''' objects, so the range changes only when Preset runs.
    ''' </summary>
    Private mRelMeas1Freq As NumericSetting(Of UInt16, NumericSettingHelpers)
    Private mRelMeas2Freq As NumericSetting(Of UInt16, NumericSettingHelpers)
    Private mRelMeas3Freq As NumericSetting(Of UInt16, NumericSettingHelpers)
    Private mRelMeas4Freq As NumericSetting(Of UInt16, NumericSettingHelpers)
    Private mAvgState As MT8855xDriverAPI.BinaryState
    Private mAvgNum As NumericSetting(Of Byte, NumericSettingHelpers)
    ''' <summary>
    ''' Only stored and reported back through GetConfiguration; SendConfigToTestSet does not include
    ''' it in the driver structure.
    ''' </summary>
    Private mLimitCheckingEnabled As Boolean
    Private mReferenceUpperLimitBluetoothLimit As NumericSetting(Of Single, NumericSettingHelpers)
    Private mReferenceLowerLimitBluetoothLimit As NumericSetting(Of Single, NumericSettingHelpers)
    Private mReferenceUpperLimitAnalogLimit As NumericSetting(Of Single, NumericSettingHelpers)
    Private mReferenceLowerLimitAnalogLimit As NumericSetting(Of Single, NumericSettingHelpers)
    ''' <summary>
    ''' Four elements, indices 0 to 3, one per measured frequency; they stay Nothing until Preset
    ''' fills them, which the constructor does before any other member can run.
    ''' </summary>
    Private mFrequencyUpperLimit() As NumericSetting(Of Single, NumericSettingHelpers) = New NumericSetting(Of Single, NumericSettingHelpers)(3) {}
    Private mFrequencyLowerLimit() As NumericSetting(Of Single, NumericSettingHelpers) = New NumericSetting(Of Single, NumericSettingHelpers)(3) {}

    ''' <summary>
    ''' Matches the four elements of the limit arrays and the four relative measurement frequencies.
    ''' </summary>
    Public Const Num_Frequencies As Integer = 4

    ''' <summary>
    ''' The getter returns the stored value; the private setter is reached through
    ''' SetMeasurementLimits, and when SetValueTo returns False the default 0.0 is stored, so a
    ''' refused value resets the limit instead of keeping the previous one.
    ''' </summary>
    Friend Property ReferenceUpperLimitBluetooth() As Single
        Get
            Return mReferenceUpperLimitBluetoothLimit.Value
        End Get
        Private Set(ByVal value As Single)
            If mReferenceUpperLimitBluetoothLimit.SetValueTo(value) = False Then
                mReferenceUpperLimitBluetoothLimit.SetValueTo(REFERENCE_UPPER_LIMIT_BT_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the Bluetooth upper limit, with -40 stored when SetValueTo refuses the
    ''' value.
    ''' </summary>
    Friend Property ReferenceLowerLimitBluetooth() As Single
        Get
            Return mReferenceLowerLimitBluetoothLimit.Value
        End Get
        Private Set(ByVal value As Single)
            If mReferenceLowerLimitBluetoothLimit.SetValueTo(value) = False Then
                mReferenceLowerLimitBluetoothLimit.SetValueTo(REFERENCE_LOWER_LIMIT_BT_DEFUALT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Analogue counterpart; a refused value resets the limit to 4.0.
    ''' </summary>
    Friend Property ReferenceUpperLimitAnalogue() As Single
        Get
            Return mReferenceUpperLimitAnalogLimit.Value
        End Get
        Private Set(ByVal value As Single)
            If mReferenceUpperLimitAnalogLimit.SetValueTo(value) = False Then
                mReferenceUpperLimitAnalogLimit.SetValueTo(REFERENCE_UPPER_LIMIT_ANALOG_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Analogue lower limit; a refused value resets it to 0.001.
    ''' </summary>
    Friend Property ReferenceLowerLimitAnalogue() As Single
        Get
            Return mReferenceLowerLimitAnalogLimit.Value
        End Get
        Private Set(ByVal value As Single)
            If mReferenceLowerLimitAnalogLimit.SetValueTo(value) = False Then
                mReferenceLowerLimitAnalogLimit.SetValueTo(REFERENCE_LOWER_LIMIT_ANALOG_DEFAULT)
            End If
        End Set
    End Property

    ' Check if a relative measurement frequency is in the range
    ' This means its greater than the lower limit and less than the upper limit
    Private Function ValidateRelMeasFrequency(ByVal newVal As UInt16, ByVal relMeasFreq As NumericSetting(Of UInt16, NumericSettingHelpers)) As Boolean
        Return relMeasFreq.IsInRange(newVal)
    End Function

    ' Check if averaging number is in the range
    Private Function ValidateAvgNumInRange(ByVal newVal As Byte) As Boolean
        Return mAvgNum.IsInRange(newVal)
    End Function

    ' Check if averaging number is a power of 2
    Private Function ValidateAvgNumIsPowerOf2(ByVal newVal As Byte) As Boolean
        ' ValidateConfiguration calls this only after the range check has passed, so values below
        ' 2, including 0, never reach the power-of-two test from there.
        Return Validate.IsPowerOf2(newVal)
    End Function

    ''' <summary>
    ''' The reference validators test a candidate against the range Preset gave each setting; they
    ''' do not compare it with the value currently stored or with the partner limit.
    ''' </summary>
    Private Function ValidateRefUpperLimitBTInRange(ByVal newVal As Single) As Boolean
        Return mReferenceUpperLimitBluetoothLimit.IsInRange(newVal)
    End Function

    Private Function ValidateRefLowerLimitBTInRange(ByVal newVal As Single) As Boolean
        Return mReferenceLowerLimitBluetoothLimit.IsInRange(newVal)
    End Function

    Private Function ValidateRefUpperLimitAnalogInRange(ByVal newVal As Single) As Boolean
        Return mReferenceUpperLimitAnalogLimit.IsInRange(newVal)
    End Function

    Private Function ValidateRefLowerLimitAnalogInRange(ByVal newVal As Single) As Boolean
        Return mReferenceLowerLimitAnalogLimit.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' The index goes straight into the array, so an index outside 0..3 raises the array's
    ''' IndexOutOfRangeException here rather than the ArgumentException thrown by the indexed
    ''' properties; ValidateMeasurementLimits passes only literal indices 0 to 3.
    ''' </summary>
    Private Function ValidateFreqUpperLimitInRange(ByVal idx As Integer, ByVal newVal As Single) As Boolean
        Return mFrequencyUpperLimit(idx).IsInRange(newVal)
    End Function

    Private Function ValidateFreqlowerLimitInRange(ByVal idx As Integer, ByVal newVal As Single) As Boolean
        Return mFrequencyLowerLimit(idx).IsInRange(newVal)
    End Function

    ''' <summary>
    ''' The profile is stored before Preset runs because Preset reads it to choose the frequency
    ''' defaults and the upper bound.
    ''' </summary>
    Public Sub New(ByVal configProfile As InstrMeasurementConfiguration.ConfigProfileType, _
                   ByRef usb As UsbConnection)
        mConfigProfile = configProfile
        mUsbConnection = usb
        ' Preset creates every NumericSetting; without it the Value and LowerLimit reads used by
        ' the properties would dereference Nothing.
        Me.Preset()
    End Sub


    ''' <summary>
    ''' Restores every setting to its default by building new NumericSetting objects, discarding
    ''' both the configuration and all limits; it can be called again at any time to reset the
    ''' object.
    ''' </summary>
    Friend Sub Preset()

        ' Note: Defaults for measurement frequencies and upper limits are
        '  profile-dependent
        Dim defaultRelMeas1Freq As UInt16
        Dim defaultRelMeas2Freq As UInt16
        Dim defaultRelMeas3Freq As UInt16
        Dim defaultRelMeas4Freq As UInt16
        Dim defaultRelMeasUpperLimit As UInt16

        ' Example: HfHs gives 100, 300, 3000 and 3400 with range 20..4000, while A2dp gives 100,
        ' 300, 3000 and 15000 with range 20..20000.
        If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then

            defaultRelMeas1Freq = REL_MEAS1_FREQ_A2DP_DEFAULT
            defaultRelMeas2Freq = REL_MEAS2_FREQ_A2DP_DEFAULT
            defaultRelMeas3Freq = REL_MEAS3_FREQ_A2DP_DEFAULT
            defaultRelMeas4Freq = REL_MEAS4_FREQ_A2DP_DEFAULT
            defaultRelMeasUpperLimit = REL_MEAS_UPPER_LIM_A2DP_DEFAULT

        ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then

            defaultRelMeas1Freq = REL_MEAS1_FREQ_HFHS_DEFAULT
            defaultRelMeas2Freq = REL_MEAS2_FREQ_HFHS_DEFAULT
            defaultRelMeas3Freq = REL_MEAS3_FREQ_HFHS_DEFAULT
            defaultRelMeas4Freq = REL_MEAS4_FREQ_HFHS_DEFAULT
            defaultRelMeasUpperLimit = REL_MEAS_UPPER_LIM_HFHS_DEFAULT

        Else

            ' Any other profile, analogue included, takes the A2DP constants, whose numbers equal
            ' the analogue frequency constants.
            defaultRelMeas1Freq = REL_MEAS1_FREQ_A2DP_DEFAULT
            defaultRelMeas2Freq = REL_MEAS2_FREQ_A2DP_DEFAULT
            defaultRelMeas3Freq = REL_MEAS3_FREQ_A2DP_DEFAULT
            defaultRelMeas4Freq = REL_MEAS4_FREQ_A2DP_DEFAULT
            defaultRelMeasUpperLimit = REL_MEAS_UPPER_LIM_A2DP_DEFAULT
        End If

        mMeasMode = MEAS_MODE_DEFAULT
        mRelMeas1State = REL_MEAS_STATE_DEFAULT
        mRelMeas2State = REL_MEAS_STATE_DEFAULT
        mRelMeas3State = REL_MEAS_STATE_DEFAULT
        mRelMeas4State = REL_MEAS_STATE_DEFAULT
        ' Each frequency is built from its profile default and the shared bounds, so in the HfHs
        ' profile all four frequencies are limited to 20..4000.
        mRelMeas1Freq = New NumericSetting(Of UInt16, NumericSettingHelpers)(defaultRelMeas1Freq, REL_MEAS_LOWER_LIM_DEFAULT, defaultRelMeasUpperLimit)
        mRelMeas2Freq = New NumericSetting(Of UInt16, NumericSettingHelpers)(defaultRelMeas2Freq, REL_MEAS_LOWER_LIM_DEFAULT, defaultRelMeasUpperLimit)
        mRelMeas3Freq = New NumericSetting(Of UInt16, NumericSettingHelpers)(defaultRelMeas3Freq, REL_MEAS_LOWER_LIM_DEFAULT, defaultRelMeasUpperLimit)
        mRelMeas4Freq = New NumericSetting(Of UInt16, NumericSettingHelpers)(defaultRelMeas4Freq, REL_MEAS_LOWER_LIM_DEFAULT, defaultRelMeasUpperLimit)
        mAvgState = AVG_STATE_DEFAULT
        mAvgNum = New NumericSetting(Of Byte, NumericSettingHelpers)(AVG_NUM_DEFAULT, AVG_NUM_LOWER_LIM_DEFAULT, AVG_NUM_UPPER_LIM_DEFAULT)
        ' Limit checking is off after a preset regardless of profile.
        mLimitCheckingEnabled = False
        mReferenceUpperLimitBluetoothLimit = New NumericSetting(Of Single, NumericSettingHelpers)(REFERENCE_UPPER_LIMIT_BT_DEFAULT, REFERENCE_UPPER_LIMIT_BT_MIN_DEFAULT, REFERENCE_UPPER_LIMIT_BT_MAX_DEFAULT)
        mReferenceLowerLimitBluetoothLimit = New NumericSetting(Of Single, NumericSettingHelpers)(REFERENCE_LOWER_LIMIT_BT_DEFUALT, REFERENCE_LOWER_LIMIT_BT_MIN_DEFAULT, REFERENCE_LOWER_LIMIT_BT_MAX_DEFAULT)
        mReferenceUpperLimitAnalogLimit = New NumericSetting(Of Single, NumericSettingHelpers)(REFERENCE_UPPER_LIMIT_ANALOG_DEFAULT, REFERENCE_UPPER_LIMIT_ANALOG_MIN_DEFAULT, REFERENCE_UPPER_LIMIT_ANALOG_MAX_DEFAULT)
        mReferenceLowerLimitAnalogLimit = New NumericSetting(Of Single, NumericSettingHelpers)(REFERENCE_LOWER_LIMIT_ANALOG_DEFAULT, REFERENCE_LOWER_LIMIT_ANALOG_MIN_DEFAULT, REFERENCE_LOWER_LIMIT_ANALOG_MAX_DEFAULT)

        ' Loops over all four array elements, giving every frequency the same -40..40 window with
        ' defaults -40 and 40.
        For i As Integer = 0 To 3
            mFrequencyUpperLimit(i) = New NumericSetting(Of Single, NumericSettingHelpers)(FREQUENCY_UPPER_LIMIT_DEFAULT, FREQUENCY_UPPER_LIMIT_MIN_DEFAULT, FREQUENCY_UPPER_LIMIT_MAX_DEFAULT)
            mFrequencyLowerLimit(i) = New NumericSetting(Of Single, NumericSettingHelpers)(FREQUENCY_LOWER_LIMIT_DEFAULT, FREQUENCY_LOWER_LIMIT_MIN_DEFAULT, FREQUENCY_LOWER_LIMIT_MAX_DEFAULT)
        Next i

    End Sub


#End Region

#Region "Measurement Mode"

    ''' <summary>
    ''' Translates between the public MT8855 mode enum and the driver's LevelMeasMode; only
    ''' Sequential and Multitone have a mapping.
    ''' </summary>
    Friend Property MeasMode() As MT8855.MultipleFrequencyLevelMeasMode
        Get
            If (mMeasMode = MT8855xDriverAPI.LevelMeasMode.Sequential) Then
                Return MT8855.MultipleFrequencyLevelMeasMode.Sequential
            ElseIf (mMeasMode = MT8855xDriverAPI.LevelMeasMode.Multitone) Then
                Return MT8855.MultipleFrequencyLevelMeasMode.Multitone
            Else
                ' Preset and the setter store only the two handled driver values, so reaching this
                ' branch means mMeasMode was changed by some other path.
                Throw New UnhandledSettingsConversionException(MEAS_MODE_NAME)
            End If
        End Get
        Set(ByVal value As MT8855.MultipleFrequencyLevelMeasMode)
            If (value = MT8855.MultipleFrequencyLevelMeasMode.Sequential) Then
                mMeasMode = MT8855xDriverAPI.LevelMeasMode.Sequential
            ElseIf (value = MT8855.MultipleFrequencyLevelMeasMode.Multitone) Then
                mMeasMode = MT8855xDriverAPI.LevelMeasMode.Multitone
            Else
                ' An unrecognised public value is stored as Sequential rather than raising, so
                ' SetConfiguration cannot fail on the mode.
                mMeasMode = MT8855xDriverAPI.LevelMeasMode.Sequential
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raw driver value, copied directly into LevelMeasCfg by SendConfigToTestSet.
    ''' </summary>
    Private ReadOnly Property MeasModeInst() As MT8855xDriverAPI.LevelMeasMode
        Get
            Return mMeasMode
        End Get

    End Property

#End Region

#Region "Rel Meas 1 State"

    ''' <summary>
    ''' Boolean view of the first frequency's state; the setter is private and reached through
    ''' SetConfiguration.
    ''' </summary>
    Friend Property RelMeas1State() As Boolean
        Get
            If (mRelMeas1State = MT8855xDriverAPI.BinaryState.OffState) Then
                Return False
            ElseIf (mRelMeas1State = MT8855xDriverAPI.BinaryState.OnState) Then
                Return True
            Else
                ' Only OnState and OffState are ever stored by Preset and the setter, so this
                ' branch guards against any other value.
                Throw New UnhandledSettingsConversionException(REL_MEAS1_STATE_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If (value) Then
                mRelMeas1State = MT8855xDriverAPI.BinaryState.OnState
            Else
                mRelMeas1State = MT8855xDriverAPI.BinaryState.OffState
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raw driver state for the first frequency, used when building LevelMeasCfg.
    ''' </summary>
    Private ReadOnly Property RelMeas1StateInst() As MT8855xDriverAPI.BinaryState
        Get
            Return mRelMeas1State
        End Get

    End Property

#End Region

#Region "Rel Meas 2 State"

    ''' <summary>
    ''' Same conversion as the first frequency's state, for the second frequency.
    ''' </summary>
    Friend Property RelMeas2State() As Boolean
        Get
            If (mRelMeas2State = MT8855xDriverAPI.BinaryState.OffState) Then
                Return False
            ElseIf (mRelMeas2State = MT8855xDriverAPI.BinaryState.OnState) Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(REL_MEAS2_STATE_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If (value) Then
                mRelMeas2State = MT8855xDriverAPI.BinaryState.OnState
            Else
                mRelMeas2State = MT8855xDriverAPI.BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property RelMeas2StateInst() As MT8855xDriverAPI.BinaryState
        Get
            Return mRelMeas2State
        End Get

    End Property

#End Region

#Region "Rel Meas 3 State"

    ''' <summary>
    ''' Same conversion, for the third frequency.
    ''' </summary>
    Friend Property RelMeas3State() As Boolean
        Get
            If (mRelMeas3State = MT8855xDriverAPI.BinaryState.OffState) Then
                Return False
            ElseIf (mRelMeas3State = MT8855xDriverAPI.BinaryState.OnState) Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(REL_MEAS3_STATE_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If (value) Then
                mRelMeas3State = MT8855xDriverAPI.BinaryState.OnState
            Else
                mRelMeas3State = MT8855xDriverAPI.BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property RelMeas3StateInst() As MT8855xDriverAPI.BinaryState
        Get
            Return mRelMeas3State
        End Get

    End Property

#End Region

#Region "Rel Meas 4 State"

    ''' <summary>
    ''' Same conversion, for the fourth frequency.
    ''' </summary>
    Friend Property RelMeas4State() As Boolean
        Get
            If (mRelMeas4State = MT8855xDriverAPI.BinaryState.OffState) Then
                Return False
            ElseIf (mRelMeas4State = MT8855xDriverAPI.BinaryState.OnState) Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(REL_MEAS4_STATE_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If (value) Then
                mRelMeas4State = MT8855xDriverAPI.BinaryState.OnState
            Else
                mRelMeas4State = MT8855xDriverAPI.BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property RelMeas4StateInst() As MT8855xDriverAPI.BinaryState
        Get
            Return mRelMeas4State
        End Get

    End Property

#End Region

#Region "Rel Meas 1 Freq"

    ''' <summary>
    ''' The getter returns the stored value; when SetValueTo returns False the setter stores the
    ''' profile's default, which is 100 for the first frequency in every profile, so the previous
    ''' value is lost.
    ''' </summary>
    Friend Property RelMeas1Freq() As UInt16
        Get
            Return mRelMeas1Freq.Value
        End Get
        Private Set(ByVal value As UInt16)
            If mRelMeas1Freq.SetValueTo(value) = False Then
                If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
                    mRelMeas1Freq.SetValueTo(REL_MEAS1_FREQ_A2DP_DEFAULT)
                ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then
                    mRelMeas1Freq.SetValueTo(REL_MEAS1_FREQ_HFHS_DEFAULT)
                Else
                    mRelMeas1Freq.SetValueTo(REL_MEAS1_FREQ_ANALOGUE_DEFAULT)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' 20 in every profile; reported as the lower bound in OutOfRange errors unless multitone
    ''' validation raises the reported value to 100.
    ''' </summary>
    Friend ReadOnly Property RelMeas1LowerLim() As UInt16
        Get
            Return mRelMeas1Freq.LowerLimit
        End Get
    End Property

    ''' <summary>
    ''' 20000 for A2dp and other profiles, 4000 for HfHs, as fixed by Preset.
    ''' </summary>
    Friend ReadOnly Property RelMeas1UpperLim() As UInt16
        Get
            Return mRelMeas1Freq.UpperLimit
        End Get
    End Property

#End Region

#Region "Rel Meas 2 Freq"

    ''' <summary>
    ''' Second frequency; its fallback is 300 in every profile.
    ''' </summary>
    Friend Property RelMeas2Freq() As UInt16
        Get
            Return mRelMeas2Freq.Value
        End Get
        Private Set(ByVal value As UInt16)
            If mRelMeas2Freq.SetValueTo(value) = False Then
                If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
                    mRelMeas2Freq.SetValueTo(REL_MEAS2_FREQ_A2DP_DEFAULT)
                ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then
                    mRelMeas2Freq.SetValueTo(REL_MEAS2_FREQ_HFHS_DEFAULT)
                Else
                    mRelMeas2Freq.SetValueTo(REL_MEAS2_FREQ_ANALOGUE_DEFAULT)
                End If
            End If
        End Set
    End Property

    Friend ReadOnly Property RelMeas2LowerLim() As UInt16
        Get
            Return mRelMeas2Freq.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property RelMeas2UpperLim() As UInt16
        Get
            Return mRelMeas2Freq.UpperLimit
        End Get
    End Property

#End Region

#Region "Rel Meas 3 Freq"

    ''' <summary>
    ''' Third frequency; its fallback is 3000 in every profile.
    ''' </summary>
    Friend Property RelMeas3Freq() As UInt16
        Get
            Return mRelMeas3Freq.Value
        End Get
        Private Set(ByVal value As UInt16)
            If mRelMeas3Freq.SetValueTo(value) = False Then
                If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
                    mRelMeas3Freq.SetValueTo(REL_MEAS3_FREQ_A2DP_DEFAULT)
                ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then
                    mRelMeas3Freq.SetValueTo(REL_MEAS3_FREQ_HFHS_DEFAULT)
                Else
                    mRelMeas3Freq.SetValueTo(REL_MEAS3_FREQ_ANALOGUE_DEFAULT)
                End If
            End If
        End Set
    End Property

    Friend ReadOnly Property RelMeas3LowerLim() As UInt16
        Get
            Return mRelMeas3Freq.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property RelMeas3UpperLim() As UInt16
        Get
            Return mRelMeas3Freq.UpperLimit
        End Get
    End Property

#End Region

#Region "Rel Meas 4 Freq"

    ''' <summary>
    ''' Fourth frequency; the fallback depends on the profile: 15000 for A2dp, 3400 for HfHs and
    ''' 15000 for any other profile.
    ''' </summary>
    Friend Property RelMeas4Freq() As UInt16
        Get
            Return mRelMeas4Freq.Value
        End Get
        Private Set(ByVal value As UInt16)
            If mRelMeas4Freq.SetValueTo(value) = False Then
                If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
                    mRelMeas4Freq.SetValueTo(REL_MEAS4_FREQ_A2DP_DEFAULT)
                ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then
                    mRelMeas4Freq.SetValueTo(REL_MEAS4_FREQ_HFHS_DEFAULT)
                Else
                    mRelMeas4Freq.SetValueTo(REL_MEAS4_FREQ_ANALOGUE_DEFAULT)
                End If
            End If
        End Set
    End Property

    Friend ReadOnly Property RelMeas4LowerLim() As UInt16
        Get
            Return mRelMeas4Freq.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property RelMeas4UpperLim() As UInt16
        Get
            Return mRelMeas4Freq.UpperLimit
        End Get
    End Property

#End Region

#Region "Averaging State"

    ''' <summary>
    ''' Boolean view of the averaging state, converted the same way as the relative measurement
    ''' states.
    ''' </summary>
    Friend Property AvgState() As Boolean
        Get
            If (mAvgState = MT8855xDriverAPI.BinaryState.OffState) Then
                Return False
            ElseIf (mAvgState = MT8855xDriverAPI.BinaryState.OnState) Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(AVG_STATE_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If (value) Then
                mAvgState = MT8855xDriverAPI.BinaryState.OnState
            Else
                mAvgState = MT8855xDriverAPI.BinaryState.OffState
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raw driver state copied into LevelMeasCfg.avgState.
    ''' </summary>
    Private ReadOnly Property AvgStateInst() As MT8855xDriverAPI.BinaryState
        Get
            Return mAvgState
        End Get

    End Property

#End Region

#Region "AvgNum"

    ''' <summary>
    ''' The setter guards only the range through SetValueTo; the power-of-two rule is enforced only
    ''' in ValidateConfiguration, and a refused value resets the number to 16.
    ''' </summary>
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
    ''' 2 and 128 from Preset; reported in ValidateConfiguration's OutOfRange entry for the
    ''' averaging number.
    ''' </summary>
    Friend ReadOnly Property AvgNumLowerLim() As Byte
        Get
            Return mAvgNum.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property AvgNumUpperLim() As Byte
        Get
            Return mAvgNum.UpperLimit
        End Get
    End Property

#End Region

#Region "Limit Checking"

    ''' <summary>
    ''' Plain stored flag with no conversion or fallback.
    ''' </summary>
    Friend Property LimitCheckingEnabled() As Boolean
        Get
            Return mLimitCheckingEnabled
        End Get
        Private Set(ByVal value As Boolean)
            mLimitCheckingEnabled = value
        End Set
    End Property

#End Region


#Region "ReferenceUpperLimitBluetooth"

    ''' <summary>
    ''' These bound properties return the constants rather than the NumericSetting's own limits; the
    ''' two agree because Preset builds the settings from the same constants.
    ''' </summary>
    Friend ReadOnly Property ReferenceUpperLimitBTLowerLim() As Single
        Get
            Return REFERENCE_UPPER_LIMIT_BT_MIN_DEFAULT
        End Get
    End Property

    Friend ReadOnly Property ReferenceUpperLimitBTUpperLim() As Single
        Get
            Return REFERENCE_UPPER_LIMIT_BT_MAX_DEFAULT
        End Get
    End Property

#End Region

#Region "ReferenceLowerLimitBluetooth"

    Friend ReadOnly Property ReferenceLowerLimitBTLowerLim() As Single
        Get
            Return REFERENCE_LOWER_LIMIT_BT_MIN_DEFAULT
        End Get
    End Property

    Friend ReadOnly Property ReferenceLowerLimitBTUpperLim() As Single
        Get
            Return REFERENCE_LOWER_LIMIT_BT_MAX_DEFAULT
        End Get
    End Property

#End Region

#Region "ReferenceUpperLimitAnalogue"

    Friend ReadOnly Property ReferenceUpperLimitAnalogLowerLim() As Single
        Get
            Return REFERENCE_UPPER_LIMIT_ANALOG_MIN_DEFAULT
        End Get
    End Property

    Friend ReadOnly Property ReferenceUpperLimitAnalogUpperLim() As Single
        Get
            Return REFERENCE_UPPER_LIMIT_ANALOG_MAX_DEFAULT
        End Get
    End Property

#End Region

#Region "ReferenceLowerLimitAnalogue"

    Friend ReadOnly Property ReferenceLowerLimitAnalogLowerLim() As Single
        Get
            Return REFERENCE_LOWER_LIMIT_ANALOG_MIN_DEFAULT
        End Get
    End Property

    Friend ReadOnly Property ReferenceLowerLimitAnalogUpperLim() As Single
        Get
            Return REFERENCE_LOWER_LIMIT_ANALOG_MAX_DEFAULT
        End Get
    End Property

#End Region

#Region "FrequencyLowerLimit(Index)"

    ''' <summary>
    ''' Index 0 to 3 selects frequency 1 to 4; any other index throws ArgumentException. A value
    ''' refused by SetValueTo resets that element to -40.
    ''' </summary>
    Friend Property FrequencyLowerLimit(ByVal idx As Integer) As Single
        Get
            If ((idx < 0) Or (idx >= 4)) Then
                Throw New ArgumentException(String.Format("Index must be 0 to {0} only.", 3))
            Else
                Return mFrequencyLowerLimit(idx).Value
            End If
        End Get
        Private Set(ByVal value As Single)
            If ((idx < 0) Or (idx >= 4)) Then
                Throw New ArgumentException(String.Format("Index must be 0 to {0} only.", 3))
            Else
                If mFrequencyLowerLimit(idx).SetValueTo(value) = False Then
                    mFrequencyLowerLimit(idx).SetValueTo(FREQUENCY_LOWER_LIMIT_DEFAULT)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Bounds of the range shared by all four lower limits, used in the dBr text of validation
    ''' errors.
    ''' </summary>
    Friend ReadOnly Property FrequencyLowerLimitLowerLim() As Single
        Get
            Return FREQUENCY_LOWER_LIMIT_MIN_DEFAULT
        End Get
    End Property

    Friend ReadOnly Property FrequencyLowerLimitUpperLim() As Single
        Get
            Return FREQUENCY_LOWER_LIMIT_MAX_DEFAULT
        End Get
    End Property

#End Region

#Region "FrequencyUpperLimit(Index)"

    ''' <summary>
    ''' Same indexing rule as FrequencyLowerLimit; a refused value resets the element to 40.
    ''' </summary>
    Friend Property FrequencyUpperLimit(ByVal idx As Integer) As Single
        Get
            If ((idx < 0) Or (idx >= 4)) Then
                Throw New ArgumentException(String.Format("Index must be 0 to {0} only.", 3))
            Else
                Return mFrequencyUpperLimit(idx).Value
            End If
        End Get
        Private Set(ByVal value As Single)
            If ((idx < 0) Or (idx >= 4)) Then
                Throw New ArgumentException(String.Format("Index must be 0 to {0} only.", 3))
            Else
                If mFrequencyUpperLimit(idx).SetValueTo(value) = False Then
                    mFrequencyUpperLimit(idx).SetValueTo(FREQUENCY_UPPER_LIMIT_DEFAULT)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Bounds of the range shared by all four upper limits, used in the dBr text of validation
    ''' errors.
    ''' </summary>
    Friend ReadOnly Property FrequencyUpperLimitLowerLim() As Single
        Get
            Return FREQUENCY_UPPER_LIMIT_MIN_DEFAULT
        End Get
    End Property

    Friend ReadOnly Property FrequencyUpperLimitUpperLim() As Single
        Get
            Return FREQUENCY_UPPER_LIMIT_MAX_DEFAULT
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Checks a proposed configuration without changing stored state. Entries are appended to
    ''' invalidList, which is not cleared, so the caller supplies a list and may collect several
    ''' validations in it; the result is True only when this call added nothing.
    ''' </summary>
    Friend Function ValidateConfiguration(ByVal newCfg As MT8855.LevelMeasurementConfiguration, _
                                          ByVal measEnabled As Boolean, _
                                          ByVal newReferenceFreq As UInt16, _
                                          ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean
        ' Clearing a freqNValid flag when the multitone minimum fails keeps the later range check
        ' from adding a second entry for the same frequency.
        Dim allValid As Boolean = True
        Dim freq1Valid As Boolean = True
        Dim freq2Valid As Boolean = True
        Dim freq3Valid As Boolean = True
        Dim freq4Valid As Boolean = True

        ' Lower bounds shown in OutOfRange messages; they start at the stored 20 and are raised to
        ' 100 only for frequencies enabled in an enabled multitone measurement.
        Dim rel1LowerLimit As UInt16 = Me.RelMeas1LowerLim
        Dim rel2LowerLimit As UInt16 = Me.RelMeas2LowerLim
        Dim rel3LowerLimit As UInt16 = Me.RelMeas3LowerLim
        Dim rel4LowerLimit As UInt16 = Me.RelMeas4LowerLim
        ' Five slots: the reference frequency plus up to four enabled tones; noOfFreq counts how
        ' many are in use.
        Dim freqArray As UInt16() = New UInt16(4) {}
        Dim noOfFreq As Integer

        ' The multitone rules apply only when the mode is Multitone and measEnabled is True;
        ' otherwise no minimum-frequency or spacing check runs, and only the range and averaging
        ' checks below apply.
        If (newCfg.measurementMode = MT8855.MultipleFrequencyLevelMeasMode.Multitone) Then
            If (measEnabled) Then
                ' The reference frequency always takes the first slot, so the spacing check
                ' includes it even when no tone is enabled.
                freqArray(0) = newReferenceFreq
                noOfFreq = 1
                If (newReferenceFreq < MULTITONE_MIN_FREQUENCY) Then
                    invalidList.Add(New MT8855.InvalidSettingInfo( _
                                                    MT8855.SettingsId.ReferenceFrequency, _
                                                    MT8855.SettingsStatusCode.RuleError, _
                                                    String.Format(MULTITONE_MIN_FREQ_ERR_MSG, Convert.FrequencyToString(MULTITONE_MIN_FREQUENCY)), _
                                                    Nothing))
                    allValid = False
                End If

                ' A disabled tone is neither held to the 100 minimum nor included in the spacing
                ' check.
                If (newCfg.frequency1Enabled) Then
                    rel1LowerLimit = MULTITONE_MIN_FREQUENCY
                    If (newCfg.frequency1 < rel1LowerLimit) Then
                        invalidList.Add(New MT8855.InvalidSettingInfo( _
                                                        MT8855.SettingsId.MultipleFrequencyLevelTestFrequency1, _
                                                        MT8855.SettingsStatusCode.RuleError, _
                                                        String.Format(MULTITONE_MIN_FREQ_ERR_MSG, Convert.FrequencyToString(rel1LowerLimit)), _
                                                        Nothing))
                        allValid = False
                        freq1Valid = False
                    End If
                    ' The tone is added to the spacing array even when it was below 100, so a low
                    ' tone can also produce a separation error.
                    freqArray(noOfFreq) = newCfg.frequency1
                    noOfFreq = noOfFreq + 1
                End If

                If (newCfg.frequency2Enabled) Then
                    rel2LowerLimit = MULTITONE_MIN_FREQUENCY
                    If (newCfg.frequency2 < rel2LowerLimit) Then
                        invalidList.Add(New MT8855.InvalidSettingInfo( _
                                                        MT8855.SettingsId.MultipleFrequencyLevelTestFrequency2, _
                                                        MT8855.SettingsStatusCode.RuleError, _
                                                        String.Format(MULTITONE_MIN_FREQ_ERR_MSG, Convert.FrequencyToString(rel2LowerLimit)), _
                                                        Nothing))
                        allValid = False
                        freq2Valid = False
                    End If
                    freqArray(noOfFreq) = newCfg.frequency2
                    noOfFreq = noOfFreq + 1
                End If

                If (newCfg.frequency3Enabled) Then
                    rel3LowerLimit = MULTITONE_MIN_FREQUENCY
                    If (newCfg.frequency3 < rel3LowerLimit) Then
                        invalidList.Add(New MT8855.InvalidSettingInfo( _
                                                        MT8855.SettingsId.MultipleFrequencyLevelTestFrequency3, _
                                                        MT8855.SettingsStatusCode.RuleError, _
                                                        String.Format(MULTITONE_MIN_FREQ_ERR_MSG, Convert.FrequencyToString(rel3LowerLimit)), _
                                                        Nothing))
                        allValid = False
                        freq3Valid = False
                    End If
                    freqArray(noOfFreq) = newCfg.frequency3
                    noOfFreq = noOfFreq + 1
                End If

                If (newCfg.frequency4Enabled) Then
                    rel4LowerLimit = MULTITONE_MIN_FREQUENCY
                    If (newCfg.frequency4 < rel4LowerLimit) Then
                        invalidList.Add(New MT8855.InvalidSettingInfo( _
                                                        MT8855.SettingsId.MultipleFrequencyLevelTestFrequency4, _
                                                        MT8855.SettingsStatusCode.RuleError, _
                                                        String.Format(MULTITONE_MIN_FREQ_ERR_MSG, Convert.FrequencyToString(rel4LowerLimit)), _
                                                        Nothing))
                        allValid = False
                        freq4Valid = False
                    End If
                    freqArray(noOfFreq) = newCfg.frequency4
                    noOfFreq = noOfFreq + 1
                End If

                Dim separation As Integer
                ' Example: reference 1000 with tones 100, 300 and 1050 sorts to 100, 300, 1000,
                ' 1050; the gaps are 200, 700 and 50, and the 50 adds one separation entry.
                If (noOfFreq > 1) Then
                    ' Only the first noOfFreq slots are sorted, so the zero-filled unused slots
                    ' never enter the comparison.
                    Array.Sort(freqArray, 0, noOfFreq)
                    For i As Integer = 0 To noOfFreq - 2
                        ' After the ascending sort each difference is zero or positive; two equal
                        ' frequencies give 0 and fail the check.
                        separation = CType(freqArray(i + 1) - freqArray(i), UInt16)
                        If (separation < MULTITONE_MIN_TONE_SEPARATION) Then
                            invalidList.Add(New MT8855.InvalidSettingInfo( _
                                                            MT8855.SettingsId.MultipleFrequencyLevelMultitoneSeparation, _
                                                            MT8855.SettingsStatusCode.RuleError, _
                                                            String.Format(MULTITONE_MIN_TONE_SEPARATION_ERR_MSG, Convert.FrequencyToString(MULTITONE_MIN_FREQUENCY)), _
                                                            Nothing))
                            allValid = False
                            ' Stops after the first close pair, so at most one separation entry is
                            ' added however many pairs are too close.
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        ' The range check covers every frequency, enabled or not and in either mode, and is
        ' skipped only when the multitone minimum already reported it. Example in the HfHs profile
        ' with multitone: frequency1 = 5000 passes the 100 minimum and then gets an OutOfRange
        ' entry showing 100 and 4000.
        If (freq1Valid) Then
            If (Not ValidateRelMeasFrequency(newCfg.frequency1, mRelMeas1Freq)) Then
                invalidList.Add(New MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.MultipleFrequencyLevelTestFrequency1, _
                                MT8855.SettingsStatusCode.OutOfRange, _
                                Convert.FrequencyToString(rel1LowerLimit), _
                                Convert.FrequencyToString(Me.RelMeas1UpperLim)))
                allValid = False
            End If
        End If

        If (freq2Valid) Then
            If (Not ValidateRelMeasFrequency(newCfg.frequency2, mRelMeas2Freq)) Then
                invalidList.Add(New MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.MultipleFrequencyLevelTestFrequency2, _
                                MT8855.SettingsStatusCode.OutOfRange, _
                                Convert.FrequencyToString(rel2LowerLimit), _
                                Convert.FrequencyToString(Me.RelMeas2UpperLim)))
                allValid = False
            End If
        End If

        If (freq3Valid) Then
            If (Not ValidateRelMeasFrequency(newCfg.frequency3, mRelMeas3Freq)) Then
                invalidList.Add(New MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.MultipleFrequencyLevelTestFrequency3, _
                                MT8855.SettingsStatusCode.OutOfRange, _
                                Convert.FrequencyToString(rel3LowerLimit), _
                                Convert.FrequencyToString(Me.RelMeas3UpperLim)))
                allValid = False
            End If
        End If

        If (freq4Valid) Then
            If (Not ValidateRelMeasFrequency(newCfg.frequency4, mRelMeas4Freq)) Then
                invalidList.Add(New MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.MultipleFrequencyLevelTestFrequency4, _
                                MT8855.SettingsStatusCode.OutOfRange, _
                                Convert.FrequencyToString(rel4LowerLimit), _
                                Convert.FrequencyToString(Me.RelMeas4UpperLim)))
                allValid = False
            End If
        End If

        ' The range is checked first and the power of two only when in range, so each bad number
        ' gives one entry: 200 gives OutOfRange with 2 and 128, 48 gives NotAPowerOf2, and 64
        ' passes.
        If (Not ValidateAvgNumInRange(newCfg.averagingNumber)) Then
            invalidList.Add(New MT8855.InvalidSettingInfo( _
                              MT8855.SettingsId.MultipleFrequencyLevelTestAveragingNumber, _
                              MT8855.SettingsStatusCode.OutOfRange, _
                              Me.AvgNumLowerLim.ToString(), _
                              Me.AvgNumUpperLim.ToString()))
            allValid = False
        Else
            If (Not ValidateAvgNumIsPowerOf2(newCfg.averagingNumber)) Then
                invalidList.Add(New MT8855.InvalidSettingInfo( _
                                  MT8855.SettingsId.MultipleFrequencyLevelTestAveragingNumber, _
                                  MT8855.SettingsStatusCode.NotAPowerOf2, _
                                  Nothing, Nothing))
                allValid = False
            End If
        End If

        Return allValid
    End Function


    ''' <summary>
    ''' Validates a proposed set of limits without storing them; the flag selects whether the
    ''' Bluetooth or the analogue reference pair is checked, and the other pair is not examined.
    ''' Every value is checked only against its own range, not against its partner limit.
    ''' </summary>
    Friend Function ValidateMeasurementLimits(ByVal newLimits As MT8855.LevelMeasurementLimits, _
                                              ByVal validateRefFreqBluetoothValues As Boolean, _
                                              ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean
        Dim allValid As Boolean = True

        If (validateRefFreqBluetoothValues) Then
            If (Not ValidateRefUpperLimitBTInRange(newLimits.referenceFrequencyUpperLimitBluetooth)) Then
                invalidList.Add(New MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.MultipleFrequencyLevelTestReferenceFrequencyUpperLimitBluetooth, _
                                MT8855.SettingsStatusCode.OutOfRange, _
                                Convert.dBFSToString(Me.ReferenceUpperLimitBTLowerLim), _
                                Convert.dBFSToString(Me.ReferenceUpperLimitBTUpperLim)))
                allValid = False
            End If

            If (Not ValidateRefLowerLimitBTInRange(newLimits.referenceFrequencyLowerLimitBluetooth)) Then
                invalidList.Add(New MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.MultipleFrequencyLevelTestReferenceFrequencyLowerLimitBluetooth, _
                                MT8855.SettingsStatusCode.OutOfRange, _
                                Convert.dBFSToString(Me.ReferenceLowerLimitBTLowerLim), _
                                Convert.dBFSToString(Me.ReferenceLowerLimitBTUpperLim)))
                allValid = False
            End If
        Else
            If (Not ValidateRefUpperLimitAnalogInRange(newLimits.referenceFrequencyUpperLimitAnalogue)) Then
                invalidList.Add(New MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.MultipleFrequencyLevelTestReferenceFrequencyUpperLimitAnalogue, _
                                MT8855.SettingsStatusCode.OutOfRange, _
                                Convert.VoltsToString(Me.ReferenceUpperLimitAnalogLowerLim), _
                                Convert.VoltsToString(Me.ReferenceUpperLimitAnalogUpperLim)))
                allValid = False
            End If

            If (Not ValidateRefLowerLimitAnalogInRange(newLimits.referenceFrequencyLowerLimitAnalogue)) Then
                invalidList.Add(New MT8855.InvalidSettingInfo( _
                                MT8855.SettingsId.MultipleFrequencyLevelTestReferenceFrequencyLowerLimitAnalogue, _
                                MT8855.SettingsStatusCode.OutOfRange, _
                                Convert.VoltsToString(Me.ReferenceLowerLimitAnalogLowerLim), _
                                Convert.VoltsToString(Me.ReferenceLowerLimitAnalogUpperLim)))
                allValid = False
            End If
        End If

        ' The four frequency limit pairs are always checked, with indices 0 to 3 standing for
        ' frequencies 1 to 4.
        If (Not ValidateFreqlowerLimitInRange(0, newLimits.frequency1LowerLimit)) Then
            invalidList.Add(New MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.MultipleFrequencyLevelTestFrequency1LowerLimit, _
                            MT8855.SettingsStatusCode.OutOfRange, _
                            Convert.dBrToString(Me.FrequencyLowerLimitLowerLim), _
                            Convert.dBrToString(Me.FrequencyLowerLimitUpperLim)))
            allValid = False
        End If

        If (Not ValidateFreqUpperLimitInRange(0, newLimits.frequency1UpperLimit)) Then
            invalidList.Add(New MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.MultipleFrequencyLevelTestFrequency1UpperLimit, _
                            MT8855.SettingsStatusCode.OutOfRange, _
                            Convert.dBrToString(Me.FrequencyUpperLimitLowerLim), _
                            Convert.dBrToString(Me.FrequencyUpperLimitUpperLim)))
            allValid = False
        End If

        If (Not ValidateFreqlowerLimitInRange(1, newLimits.frequency2LowerLimit)) Then
            invalidList.Add(New MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.MultipleFrequencyLevelTestFrequency2LowerLimit, _
                            MT8855.SettingsStatusCode.OutOfRange, _
                            Convert.dBrToString(Me.FrequencyLowerLimitLowerLim), _
                            Convert.dBrToString(Me.FrequencyLowerLimitUpperLim)))
            allValid = False
        End If

        If (Not ValidateFreqUpperLimitInRange(1, newLimits.frequency2UpperLimit)) Then
            invalidList.Add(New MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.MultipleFrequencyLevelTestFrequency2UpperLimit, _
                            MT8855.SettingsStatusCode.OutOfRange, _
                            Convert.dBrToString(Me.FrequencyUpperLimitLowerLim), _
                            Convert.dBrToString(Me.FrequencyUpperLimitUpperLim)))
            allValid = False
        End If

        If (Not ValidateFreqlowerLimitInRange(2, newLimits.frequency3LowerLimit)) Then
            invalidList.Add(New MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.MultipleFrequencyLevelTestFrequency3LowerLimit, _
                            MT8855.SettingsStatusCode.OutOfRange, _
                            Convert.dBrToString(Me.FrequencyLowerLimitLowerLim), _
                            Convert.dBrToString(Me.FrequencyLowerLimitUpperLim)))
            allValid = False
        End If

        If (Not ValidateFreqUpperLimitInRange(2, newLimits.frequency3UpperLimit)) Then
            invalidList.Add(New MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.MultipleFrequencyLevelTestFrequency3UpperLimit, _
                            MT8855.SettingsStatusCode.OutOfRange, _
                            Convert.dBrToString(Me.FrequencyUpperLimitLowerLim), _
                            Convert.dBrToString(Me.FrequencyUpperLimitUpperLim)))
            allValid = False
        End If

        If (Not ValidateFreqlowerLimitInRange(3, newLimits.frequency4LowerLimit)) Then
            invalidList.Add(New MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.MultipleFrequencyLevelTestFrequency4LowerLimit, _
                            MT8855.SettingsStatusCode.OutOfRange, _
                            Convert.dBrToString(Me.FrequencyLowerLimitLowerLim), _
                            Convert.dBrToString(Me.FrequencyLowerLimitUpperLim)))
            allValid = False
        End If

        If (Not ValidateFreqUpperLimitInRange(3, newLimits.frequency4UpperLimit)) Then
            invalidList.Add(New MT8855.InvalidSettingInfo( _
                            MT8855.SettingsId.MultipleFrequencyLevelTestFrequency4UpperLimit, _
                            MT8855.SettingsStatusCode.OutOfRange, _
                            Convert.dBrToString(Me.FrequencyUpperLimitLowerLim), _
                            Convert.dBrToString(Me.FrequencyUpperLimitUpperLim)))
            allValid = False
        End If

        ' True only when none of the checks above appended an entry.
        Return allValid
    End Function


    ''' <summary>
    ''' Stores a configuration without reporting errors: each private setter replaces a refused
    ''' value with its default, so ValidateConfiguration is where callers learn that a value was out
    ''' of range.
    ''' </summary>
    Friend Sub SetConfiguration(ByVal newCfg As MT8855.LevelMeasurementConfiguration)

        ' An unrecognised mode becomes Sequential through the MeasMode setter.
        Me.MeasMode = newCfg.measurementMode

        Me.RelMeas1State = newCfg.frequency1Enabled
        Me.RelMeas2State = newCfg.frequency2Enabled
        Me.RelMeas3State = newCfg.frequency3Enabled
        Me.RelMeas4State = newCfg.frequency4Enabled

        ' Each frequency falls back independently, so one refused frequency does not affect the
        ' others.
        Me.RelMeas1Freq = newCfg.frequency1
        Me.RelMeas2Freq = newCfg.frequency2
        Me.RelMeas3Freq = newCfg.frequency3
        Me.RelMeas4Freq = newCfg.frequency4

        Me.AvgState = newCfg.averagingEnabled
        ' A number outside 2..128 is replaced with 16; a non-power-of-two inside the range is
        ' stored as given.
        Me.AvgNum = newCfg.averagingNumber

        Me.LimitCheckingEnabled = newCfg.limitCheckingEnabled

    End Sub

    ''' <summary>
    ''' Reads the stored configuration into the caller's cfg; after SetConfiguration with a refused
    ''' value, the default shows here instead of the value that was passed.
    ''' </summary>
    Friend Sub GetConfiguration(ByRef cfg As MT8855.LevelMeasurementConfiguration)

        cfg.measurementMode = Me.MeasMode

        cfg.frequency1Enabled = Me.RelMeas1State
        cfg.frequency2Enabled = Me.RelMeas2State
        cfg.frequency3Enabled = Me.RelMeas3State
        cfg.frequency4Enabled = Me.RelMeas4State

        cfg.frequency1 = Me.RelMeas1Freq
        cfg.frequency2 = Me.RelMeas2Freq
        cfg.frequency3 = Me.RelMeas3Freq
        cfg.frequency4 = Me.RelMeas4Freq

        cfg.averagingEnabled = Me.AvgState
        cfg.averagingNumber = Me.AvgNum

        cfg.limitCheckingEnabled = Me.LimitCheckingEnabled

    End Sub

    ''' <summary>
    ''' Sends the stored configuration to the instrument and maps the driver's result to a public
    ''' status; the limits and the limit-checking flag are not part of what is sent.
    ''' </summary>
    Friend Function SendConfigToTestSet() As MT8855.StatusCode
        ' Without a connection the method returns at once and nothing is sent.
        If ((Not mUsbConnection.Connected)) Then
            Return MT8855.StatusCode.NoTestSetConnected

        ElseIf (MT8855.CodeType(mUsbConnection.TestSetId) = 66) Then
            Return MT8855.StatusCode.NoTestSetConnected

        Else


            Dim status As MT8855xDriverAPI.UsbCmdStatusCode
            Dim levelMeasCfg As MT8855xDriverAPI.LevelMeasCfg

            ' The Inst properties supply the raw driver enums, and the frequencies and averaging
            ' number are copied as they are stored.
            levelMeasCfg.measMode = Me.MeasModeInst
            levelMeasCfg.freq1State = Me.RelMeas1StateInst
            levelMeasCfg.freq2State = Me.RelMeas2StateInst
            levelMeasCfg.freq3State = Me.RelMeas3StateInst
            levelMeasCfg.freq4State = Me.RelMeas4StateInst
            levelMeasCfg.freq1 = Me.RelMeas1Freq
            levelMeasCfg.freq2 = Me.RelMeas2Freq
            levelMeasCfg.freq3 = Me.RelMeas3Freq
            levelMeasCfg.freq4 = Me.RelMeas4Freq
            levelMeasCfg.avgState = Me.AvgStateInst
            levelMeasCfg.avgNum = Me.AvgNum

            status = MT8855xDriverAPI.ConfigureMultipleFreqLevelMeas(mUsbConnection.TestSetId, levelMeasCfg)

            ' Any status other than Success becomes TestSetCommsFailure, so the driver's specific
            ' code is not passed on to the caller.
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return MT8855.StatusCode.TestSetCommsFailure
            Else
                Return MT8855.StatusCode.Success
            End If
        End If
    End Function

    ''' <summary>
    ''' Stores new limits through the private setters, where each refused value falls back to its
    ''' default; nothing is validated or reported here.
    ''' </summary>
    Friend Sub SetMeasurementLimits(ByVal newLimits As MT8855.LevelMeasurementLimits, ByVal useRefFreqBluetoothValues As Boolean)

        ' Only the selected reference pair is updated, and the other pair keeps its earlier value
        ' or its Preset default.
        If (Not useRefFreqBluetoothValues) Then
            ReferenceLowerLimitAnalogue = newLimits.referenceFrequencyLowerLimitAnalogue
            ReferenceUpperLimitAnalogue = newLimits.referenceFrequencyUpperLimitAnalogue
        Else
            ReferenceLowerLimitBluetooth = newLimits.referenceFrequencyLowerLimitBluetooth
            ReferenceUpperLimitBluetooth = newLimits.referenceFrequencyUpperLimitBluetooth
        End If

        ' Indices 0 to 3 stand for frequencies 1 to 4, matching the layout
        ' ValidateMeasurementLimits checks.
        FrequencyLowerLimit(0) = newLimits.frequency1LowerLimit
        FrequencyUpperLimit(0) = newLimits.frequency1UpperLimit

        FrequencyLowerLimit(1) = newLimits.frequency2LowerLimit
        FrequencyUpperLimit(1) = newLimits.frequency2UpperLimit

        FrequencyLowerLimit(2) = newLimits.frequency3LowerLimit
        FrequencyUpperLimit(2) = newLimits.frequency3UpperLimit

        FrequencyLowerLimit(3) = newLimits.frequency4LowerLimit
        FrequencyUpperLimit(3) = newLimits.frequency4UpperLimit
    End Sub

    ''' <summary>
    ''' Returns both reference pairs regardless of which family SetMeasurementLimits last updated,
    ''' along with all four frequency limit pairs.
    ''' </summary>
    Friend Sub GetMeasurementLimits(ByRef measLimits As MT8855.LevelMeasurementLimits)

        measLimits.referenceFrequencyLowerLimitBluetooth = ReferenceLowerLimitBluetooth
        measLimits.referenceFrequencyUpperLimitBluetooth = ReferenceUpperLimitBluetooth
        measLimits.referenceFrequencyLowerLimitAnalogue = ReferenceLowerLimitAnalogue
        measLimits.referenceFrequencyUpperLimitAnalogue = ReferenceUpperLimitAnalogue

        measLimits.frequency1LowerLimit = FrequencyLowerLimit(0)
        measLimits.frequency1UpperLimit = FrequencyUpperLimit(0)
        measLimits.frequency2LowerLimit = FrequencyLowerLimit(1)
        measLimits.frequency2UpperLimit = FrequencyUpperLimit(1)
        measLimits.frequency3LowerLimit = FrequencyLowerLimit(2)
        measLimits.frequency3UpperLimit = FrequencyUpperLimit(2)
        measLimits.frequency4LowerLimit = FrequencyLowerLimit(3)
        measLimits.frequency4UpperLimit = FrequencyUpperLimit(3)
    End Sub
End Class
