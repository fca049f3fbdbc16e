' Holds, checks and sends the frequency-response measurement settings for one test-set connection.
' The constructor records a configuration profile and calls Preset. Preset builds range-checked
' NumericSetting holders and the upper and lower three-segment limit masks, using the HfHs
' defaults for that profile and the A2DP defaults for any other. ValidateConfiguration and
' ValidateMeasurementLimits put every problem they find into the caller's list and leave the
' stored settings as they were. SetConfiguration and SetMeasurementLimits then store values
' through the setters and SetLimits. SendConfigToTestSet turns the stored settings into a
' frequency list and a driver structure, while GetConfiguration and GetMeasurementLimits copy the
' stored values back out.
Imports Rendalor.SELNOVAN.MT8855x.TestSet.NumericSettingHelpers
Imports Rendalor.SELNOVAN.MT8855x.TestSet.Exceptions
Imports Rendalor.SELNOVAN.MT8855x.Driver
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

Friend Class FreqResponseMeasConfiguration
#Region "Constants"
    ''' <summary>
    ''' Preset builds exactly this many segments in each mask. ValidateMeasurementLimits and
    ''' GetMeasurementLimits index the segments as 0 to 2 directly instead of reading this count, so
    ''' changing the count alone does not change the masks.
    ''' </summary>
    Public Const NUM_LIMIT_SEGMENTS As Integer = 3              'Number of segments in the limit masks

    'measurement unit settings
    Private Const MEAS_UNITS_DEFAULT As MT8855xDriverAPI.MeasUnits = MT8855xDriverAPI.MeasUnits.dB
    ''' <summary>
    ''' Averaging is off after Preset. The value is kept in the driver's BinaryState type, and the
    ''' AvgState property converts it to and from Boolean.
    ''' </summary>
    Private Const AVG_STATE_DEFAULT As BinaryState = BinaryState.OffState

    'static settings
    Private Const AVG_NUM_DEFAULT As Byte = 16
    ''' <summary>
    ''' These limits become the range of mAvgNum, and ValidateAvgNumInRange checks against them.
    ''' ValidateConfiguration also calls Validate.IsPowerOf2, so an accepted averaging number must
    ''' pass both tests.
    ''' </summary>
    Private Const AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2
    Private Const AVG_NUM_UPPER_LIM_DEFAULT As Byte = 128

    ''' <summary>
    ''' Preset starts in Swept mode. In that mode SendConfigToTestSet computes the frequency list
    ''' from start, stop, step count and scale; any other sweep type sends the stored FrequencyList
    ''' as it is.
    ''' </summary>
    Private Const MEASUREMENT_SWEEP_DEFAULT As MT8855.FrequencyResponseMeasurementSweepType = MT8855.FrequencyResponseMeasurementSweepType.Swept

    'defaults and ranges for A2DP mode measurement funcitons
    Private Const REFERENCE_FREQUENCY_A2DP_DEFAULT As UInt16 = 997
    ''' <summary>
    ''' The A2DP reference frequency may be 20 to 20000 Hz. Preset chooses this set or the HfHs set
    ''' below according to the profile, and both default to 997.
    ''' </summary>
    Private Const REFERENCE_FREQUENCY_A2DP_MIN_DEFAULT As UInt16 = 20
    Private Const REFERENCE_FREQUENCY_A2DP_MAX_DEFAULT As UInt16 = 20000
    ''' <summary>
    ''' The HfHs reference range stops at 4000 Hz. The ReferenceFrequency setter falls back to the
    ''' default of whichever profile is active.
    ''' </summary>
    Private Const REFERENCE_FREQUENCY_HSHF_DEFAULT As UInt16 = 997
    Private Const REFERENCE_FREQUENCY_HSHF_MIN_DEFAULT As UInt16 = 20
    Private Const REFERENCE_FREQUENCY_HSHF_MAX_DEFAULT As UInt16 = 4000

    ''' <summary>
    ''' In both profiles the start frequency defaults to the bottom of its range, 20 Hz.
    ''' </summary>
    Private Const START_FREQ_A2DP_DEFAULT As UInt16 = 20
    Private Const START_FREQ_A2DP_MIN_DEFAULT As UInt16 = 20
    Private Const START_FREQ_A2DP_MAX_DEFAULT As UInt16 = 20000
    Private Const START_FREQ_HSHF_DEFAULT As UInt16 = 20
    Private Const START_FREQ_HSHF_MIN_DEFAULT As UInt16 = 20
    Private Const START_FREQ_HSHF_MAX_DEFAULT As UInt16 = 4000

    ''' <summary>
    ''' The stop defaults are the top of each profile's range, 20000 Hz for A2DP and 4000 Hz for
    ''' HfHs, so the preset sweep covers the whole band of the profile.
    ''' </summary>
    Private Const STOP_FREQ_A2DP_DEFAULT As UInt16 = 20000
    Private Const STOP_FREQ_A2DP_MIN_DEFAULT As UInt16 = 20
    Private Const STOP_FREQ_A2DP_MAX_DEFAULT As UInt16 = 20000
    Private Const STOP_FREQ_HSHF_DEFAULT As UInt16 = 4000
    Private Const STOP_FREQ_HSHF_MIN_DEFAULT As UInt16 = 20
    Private Const STOP_FREQ_HSHF_MAX_DEFAULT As UInt16 = 4000

    ''' <summary>
    ''' The step count counts intervals, not points. The maximum of 200 steps gives 201 points in a
    ''' linear sweep, which is the size of the array SendConfigToTestSet allocates.
    ''' </summary>
    Private Const NUM_FREQ_STEPS_DEFAULT As UInt16 = 50
    Private Const NUM_FREQ_STEPS_MIN_DEFAULT As UInt16 = 2
    Private Const NUM_FREQ_STEPS_MAX_DEFAULT As UInt16 = 200

    ''' <summary>
    ''' These ranges go into mFrequencyListEntry, which ValidateConfiguration uses to check each
    ''' entry of a user frequency list. The profile decides whether 20000 Hz or 4000 Hz is the top.
    ''' </summary>
    Private Const FREQUENCY_LIST_ENTRY_A2DP_DEFAULT As UInt16 = 20
    Private Const FREQUENCY_LIST_ENTRY_A2DP_MIN_DEFAULT As UInt16 = 20
    Private Const FREQUENCY_LIST_ENTRY_A2DP_MAX_DEFAULT As UInt16 = 20000
    Private Const FREQUENCY_LIST_ENTRY_HSHF_DEFAULT As UInt16 = 20
    Private Const FREQUENCY_LIST_ENTRY_HSHF_MIN_DEFAULT As UInt16 = 20
    Private Const FREQUENCY_LIST_ENTRY_HSHF_MAX_DEFAULT As UInt16 = 4000

    ''' <summary>
    ''' For the defaults, the linear step equals (stop - start) / steps. For A2DP that is (20000 -
    ''' 20) / 50 = 399.6, and for HfHs it is (4000 - 20) / 50 = 79.6. So 50 linear steps from the
    ''' default start end on the default stop.
    ''' </summary>
    Private Const LINEAR_FREQ_STEP_SIZE_A2DP_DEFAULT As Single = 399.6
    Private Const LINEAR_FREQ_STEP_SIZE_A2DP_MIN_DEFAULT As Single = 20
    Private Const LINEAR_FREQ_STEP_SIZE_A2DP_MAX_DEFAULT As Single = 10000
    Private Const LINEAR_FREQ_STEP_SIZE_HSHF_DEFAULT As Single = 79.6
    Private Const LINEAR_FREQ_STEP_SIZE_HSHF_MIN_DEFAULT As Single = 20
    Private Const LINEAR_FREQ_STEP_SIZE_HSHF_MAX_DEFAULT As Single = 2000

    ''' <summary>
    ''' Each log multiplier is about the 50th root of stop / start. 1.148154 raised to the 50th
    ''' power is about 1000, which takes 20 Hz to about 20000 Hz. 1.111785 raised to the 50th power
    ''' is about 200, which takes 20 Hz to about 4000 Hz.
    ''' </summary>
    Private Const LOG_STEP_MULTI_A2DP_DEFAULT As Single = 1.148154
    Private Const LOG_STEP_MULTI_A2DP_MIN_DEFAULT As Single = 1
    Private Const LOG_STEP_MULTI_A2DP_MAX_DEFAULT As Single = 50
    Private Const LOG_STEP_MULTI_HSHF_DEFAULT As Single = 1.111785
    Private Const LOG_STEP_MULTI_HSHF_MIN_DEFAULT As Single = 1
    Private Const LOG_STEP_MULTI_HSHF_MAX_DEFAULT As Single = 50

    'limit checking settings
    'limit checking state
    Private Const LIMIT_CHECKING_STATE_DEFAULT As Boolean = False

    'Segment settings
    'Frequency settings shared by upper and lower segments
    Private Const SEG_FREQ_A2DP_MIN As UInt16 = START_FREQ_A2DP_MIN_DEFAULT
    ''' <summary>
    ''' The segment frequency range is taken from the sweep start minimum and stop maximum. A2DP
    ''' segment points may therefore lie anywhere in 20 to 20000 Hz, and HfHs points in 20 to 4000
    ''' Hz.
    ''' </summary>
    Private Const SEG_FREQ_A2DP_MAX As UInt16 = STOP_FREQ_A2DP_MAX_DEFAULT

    'Upper segment settings
    'segment frequency limits
    Private Const UPPER_SEG1_START_FREQ_A2DP_DEFAULT As UInt16 = 20
    ''' <summary>
    ''' The default A2DP upper and lower masks use the same three bands: 20-1000, 1000-10000 and
    ''' 10000-20000 Hz. Each segment starts exactly where the previous one stops, which the
    ''' adjacency rule in ValidateMeasurementLimits allows, because segments may touch but not
    ''' overlap.
    ''' </summary>
    Private Const UPPER_SEG1_STOP_FREQ_A2DP_DEFAULT As UInt16 = 1000
    Private Const UPPER_SEG2_START_FREQ_A2DP_DEFAULT As UInt16 = 1000
    Private Const UPPER_SEG2_STOP_FREQ_A2DP_DEFAULT As UInt16 = 10000
    Private Const UPPER_SEG3_START_FREQ_A2DP_DEFAULT As UInt16 = 10000
    Private Const UPPER_SEG3_STOP_FREQ_A2DP_DEFAULT As UInt16 = 20000
    'Lower segment settings
    Private Const LOWER_SEG1_START_FREQ_A2DP_DEFAULT As UInt16 = 20
    Private Const LOWER_SEG1_STOP_FREQ_A2DP_DEFAULT As UInt16 = 1000
    Private Const LOWER_SEG2_START_FREQ_A2DP_DEFAULT As UInt16 = 1000
    Private Const LOWER_SEG2_STOP_FREQ_A2DP_DEFAULT As UInt16 = 10000
    Private Const LOWER_SEG3_START_FREQ_A2DP_DEFAULT As UInt16 = 10000
    Private Const LOWER_SEG3_STOP_FREQ_A2DP_DEFAULT As UInt16 = 20000

    ''' <summary>
    ''' The HfHs segment frequency range follows the HfHs sweep band, 20 to 4000 Hz.
    ''' </summary>
    Private Const SEG_FREQ_HSHF_MIN As UInt16 = START_FREQ_HSHF_MIN_DEFAULT
    Private Const SEG_FREQ_HSHF_MAX As UInt16 = STOP_FREQ_HSHF_MAX_DEFAULT

    ''' <summary>
    ''' The HfHs upper mask bands are 50-300, 300-3400 and 3400-4000 Hz. Here too each segment
    ''' starts where the previous one ends.
    ''' </summary>
    Private Const UPPER_SEG1_START_FREQ_HSHF_DEFAULT As UInt16 = 50
    Private Const UPPER_SEG1_STOP_FREQ_HSHF_DEFAULT As UInt16 = 300
    Private Const UPPER_SEG2_START_FREQ_HSHF_DEFAULT As UInt16 = 300
    Private Const UPPER_SEG2_STOP_FREQ_HSHF_DEFAULT As UInt16 = 3400
    Private Const UPPER_SEG3_START_FREQ_HSHF_DEFAULT As UInt16 = 3400
    Private Const UPPER_SEG3_STOP_FREQ_HSHF_DEFAULT As UInt16 = 4000

    ''' <summary>
    ''' The HfHs lower mask bands are 300-1000, 1000-3400 and 3400-4000 Hz. Its first band starts
    ''' higher than the upper mask's 50 Hz, so at the defaults the two masks cover different spans.
    ''' </summary>
    Private Const LOWER_SEG1_START_FREQ_HSHF_DEFAULT As UInt16 = 300
    Private Const LOWER_SEG1_STOP_FREQ_HSHF_DEFAULT As UInt16 = 1000
    Private Const LOWER_SEG2_START_FREQ_HSHF_DEFAULT As UInt16 = 1000
    Private Const LOWER_SEG2_STOP_FREQ_HSHF_DEFAULT As UInt16 = 3400
    Private Const LOWER_SEG3_START_FREQ_HSHF_DEFAULT As UInt16 = 3400
    Private Const LOWER_SEG3_STOP_FREQ_HSHF_DEFAULT As UInt16 = 4000
    'segment limit limits
    Private Const SEG_LIMIT_A2DP_MIN As Single = -40.0
    ''' <summary>
    ''' Every segment start and stop limit in either profile must lie within -40 to +40. Validation
    ''' messages format these values with Convert.dBrToString, and HfHs reuses this same range
    ''' below.
    ''' </summary>
    Private Const SEG_LIMIT_A2DP_MAX As Single = 40.0

    'Upper segment limit settings
    Private Const UPPER_SEG1_START_LIMIT_A2DP_DEFAULT As Single = 0.0
    ''' <summary>
    ''' The default A2DP upper line rises from 0 to 6 over segment 1, stays at 6 over segment 2 and
    ''' falls back to 0 over segment 3. Each segment's start limit equals the previous segment's
    ''' stop limit, so the line has no jumps.
    ''' </summary>
    Private Const UPPER_SEG1_STOP_LIMIT_A2DP_DEFAULT As Single = 6.0
    Private Const UPPER_SEG2_START_LIMIT_A2DP_DEFAULT As Single = 6.0
    Private Const UPPER_SEG2_STOP_LIMIT_A2DP_DEFAULT As Single = 6.0
    Private Const UPPER_SEG3_START_LIMIT_A2DP_DEFAULT As Single = 6.0
    Private Const UPPER_SEG3_STOP_LIMIT_A2DP_DEFAULT As Single = 0.0

    'Lower segment limit settings
    Private Const LOWER_SEG1_START_LIMIT_A2DP_DEFAULT As Single = -12.0
    ''' <summary>
    ''' The A2DP lower line mirrors the upper one: it rises from -12 to -6, stays flat at -6, then
    ''' falls to -12. It stays below the upper line, and ValidateMeasurementLimits reports an error
    ''' when a candidate lower line exceeds the upper line.
    ''' </summary>
    Private Const LOWER_SEG1_STOP_LIMIT_A2DP_DEFAULT As Single = -6.0
    Private Const LOWER_SEG2_START_LIMIT_A2DP_DEFAULT As Single = -6.0
    Private Const LOWER_SEG2_STOP_LIMIT_A2DP_DEFAULT As Single = -6.0
    Private Const LOWER_SEG3_START_LIMIT_A2DP_DEFAULT As Single = -6.0
    Private Const LOWER_SEG3_STOP_LIMIT_A2DP_DEFAULT As Single = -12.0


    ''' <summary>
    ''' The HfHs segment limits share the A2DP range of -40 to +40.
    ''' </summary>
    Private Const SEG_LIMIT_HSHF_MIN As Single = SEG_LIMIT_A2DP_MIN
    Private Const SEG_LIMIT_HSHF_MAX As Single = SEG_LIMIT_A2DP_MAX

    'Upper segment limit settings
    Private Const UPPER_SEG1_START_LIMIT_HSHF_DEFAULT As Single = -20.0
    ''' <summary>
    ''' The HfHs upper line runs from -20 at 50 Hz up to 4 at 300 Hz, stays at 4 until 3400 Hz, then
    ''' falls to 0 at 4000 Hz.
    ''' </summary>
    Private Const UPPER_SEG1_STOP_LIMIT_HSHF_DEFAULT As Single = 4.0
    Private Const UPPER_SEG2_START_LIMIT_HSHF_DEFAULT As Single = 4.0
    Private Const UPPER_SEG2_STOP_LIMIT_HSHF_DEFAULT As Single = 4.0
    Private Const UPPER_SEG3_START_LIMIT_HSHF_DEFAULT As Single = 4.0
    Private Const UPPER_SEG3_STOP_LIMIT_HSHF_DEFAULT As Single = 0.0

    'Lower segment limit settings
    Private Const LOWER_SEG1_START_LIMIT_HSHF_DEFAULT As Single = -12.0
    ''' <summary>
    ''' The HfHs lower line runs from -12 at 300 Hz up to -9 at 1000 Hz, stays at -9 until 3400 Hz,
    ''' then falls back to -12 at 4000 Hz.
    ''' </summary>
    Private Const LOWER_SEG1_STOP_LIMIT_HSHF_DEFAULT As Single = -9.0
    Private Const LOWER_SEG2_START_LIMIT_HSHF_DEFAULT As Single = -9.0
    Private Const LOWER_SEG2_STOP_LIMIT_HSHF_DEFAULT As Single = -9.0
    Private Const LOWER_SEG3_START_LIMIT_HSHF_DEFAULT As Single = -9.0
    Private Const LOWER_SEG3_STOP_LIMIT_HSHF_DEFAULT As Single = -12.0


    'setting names
    Private Const MEAS_UNITS_NAME As String = "Measurement Units"
    ''' <summary>
    ''' The getters of MeasUnits and AvgState pass these names to
    ''' UnhandledSettingsConversionException, so the error says which stored value could not be
    ''' converted.
    ''' </summary>
    Private Const AVG_STATE_NAME As String = "Averaging State"
    Private Const AVG_NUM_NAME As String = "Averaging Number"

    Private Const MEASUREMENT_TYPE_NAME As String = "Measurement Type"
    Private Const MEASUREMENT_SWEEP_NAME As String = "Sweep Type"

    Private Const START_FREQ_NAME As String = "Start Frequency"
    Private Const STOP_FREQ_NAME As String = "Stop Frequency"
    Private Const REF_FREQ_NAME As String = "Reference Frequency"
    Private Const NUM_FREQ_STEPS_NAME As String = "Number of Frequency Steps"
    Private Const LINEAR_FREQ_STEP_SIZE_NAME As String = "Linear Frequency Step Size"
    Private Const LOG_STEP_MULTI_NAME As String = "Log Step Multiplier"

    Private Const LIMIT_CHECK_STATE_NAME As String = "Limit Checking State"

    Private Const UPPER_SEG_START_FREQ_NAME As String = "Upper Segment Start Freq"
    Private Const UPPER_SEG_STOP_FREQ_NAME As String = "Upper Segment Stop Freq"
    Private Const UPPER_SEG_START_LIMIT_NAME As String = "Upper Segment Start Limit"
    Private Const UPPER_SEG_STOP_LIMIT_NAME As String = "Upper Segment Stop Limit"
    Private Const LOWER_SEG_START_FREQ_NAME As String = "Lower Segment Start Freq"
    Private Const LOWER_SEG_STOP_FREQ_NAME As String = "Lower Segment Stop Freq"
    Private Const LOWER_SEG_START_LIMIT_NAME As String = "Lower Segment Start Limit"
    Private Const LOWER_SEG_STOP_LIMIT_NAME As String = "Lower Segment Stop Limit"
#End Region

#Region "Member Variables"
    ''' <summary>
    ''' This is the connection handle given to the constructor. SendConfigToTestSet reads Connected
    ''' and TestSetId from it on every call rather than caching the id.
    ''' </summary>
    Private mUsbConnection As UsbConnection
    ''' <summary>
    ''' Preset and the StartFrequency, StopFrequency and ReferenceFrequency setters read this field.
    ''' Only HfHs selects the hands-free ranges and defaults; every other value selects A2DP. It is
    ''' set only in the constructor.
    ''' </summary>
    Private mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType 'sets the set of defaults to use

    'measurement unit settings
    Private mMeasUnits As MT8855xDriverAPI.MeasUnits
    ''' <summary>
    ''' Units and averaging state are stored in driver-layer enums. The Friend properties convert
    ''' them to and from the TestSet-layer types, and AvgStateInst passes the raw averaging value to
    ''' the driver structure.
    ''' </summary>
    Private mAvgState As BinaryState

    'static settings
    Private mAvgNum As NumericSetting(Of Byte, NumericSettingHelpers)

    'measurement type settings
    Private mSweepType As MT8855.FrequencyResponseMeasurementSweepType
    ''' <summary>
    ''' This chooses linear or logarithmic spacing for a computed sweep. Preset starts with
    ''' Logarithmic.
    ''' </summary>
    Private mFreqScale As MT8855.FrequencyResponseMeasurementFrequencyScale
    ''' <summary>
    ''' Each NumericSetting keeps a value together with its own lower and upper limit. Preset fixes
    ''' those limits by profile, and the validation methods and the limit properties report them.
    ''' </summary>
    Private mRefFrequency As NumericSetting(Of UInt16, NumericSettingHelpers)
    ''' <summary>
    ''' This is the user frequency list sent in non-swept mode. It is kept as an empty array rather
    ''' than Nothing, so UBound and Length can be used on it without a null test.
    ''' </summary>
    Private mFrequencyList() As UInt16
    ''' <summary>
    ''' This holder serves here for its range. Validation checks each list entry against its limits,
    ''' while the entries themselves live in mFrequencyList.
    ''' </summary>
    Private mFrequencyListEntry As NumericSetting(Of UInt16, NumericSettingHelpers)
    Private mStartFreq As NumericSetting(Of UInt16, NumericSettingHelpers)
    Private mStopFreq As NumericSetting(Of UInt16, NumericSettingHelpers)
    Private mNumberFreqSteps As NumericSetting(Of UInt16, NumericSettingHelpers)
    ''' <summary>
    ''' These are plain Singles with no range holder. SendConfigToTestSet uses whatever
    ''' SetConfiguration stored when it computes the sweep.
    ''' </summary>
    Private mLinearFreqStepSize As Single
    Private mLogStepMulti As Single

    'limit checking settings
    Private mLimitChecking As Boolean

    'Limit segment settings
    Private mLimits As FreqResponseMeasurementLimits
#End Region

#Region "GETTER / SETTER PROPERTIES"

    'Measurement Unit Settings
    Friend Property MeasUnits() As MT8855.ThdMeasurementResultUnits
        Get
            'convert from instrument code to TestSet layer code
            If (mMeasUnits = MT8855xDriverAPI.MeasUnits.dB) Then
                ' The getter maps the driver enum to the TestSet-layer enum and throws for any
                ' value other than dB or Percent. The setter maps the other way and stores the dB
                ' default for an unrecognised input, so the setter by itself never stores an
                ' unconvertible value.
                Return MT8855.ThdMeasurementResultUnits.dB
            ElseIf (mMeasUnits = MT8855xDriverAPI.MeasUnits.Percent) Then
                Return MT8855.ThdMeasurementResultUnits.Percent
            Else
                'invalid state - throw an exception
                Throw New Exceptions.UnhandledSettingsConversionException(MEAS_UNITS_NAME)
            End If
        End Get
        Private Set(value As MT8855.ThdMeasurementResultUnits)
            If (value = MT8855.ThdMeasurementResultUnits.dB) Then
                mMeasUnits = MT8855xDriverAPI.MeasUnits.dB
            ElseIf (value = MT8855.ThdMeasurementResultUnits.Percent) Then
                mMeasUnits = MT8855xDriverAPI.MeasUnits.Percent
            Else
                ' An unknown unit becomes the default instead of raising an error, so callers get
                ' no indication that their value was replaced.
                mMeasUnits = MEAS_UNITS_DEFAULT
            End If
        End Set
    End Property
    'Instrument layer helper properties to simplify drive instrument control
    Private ReadOnly Property MeasUnitsInst() As MT8855xDriverAPI.MeasUnits
        Get
            Return mMeasUnits
        End Get
    End Property
    Friend Property AvgState() As Boolean
        Get
            'convert from instrmanet code to test set code
            If (mAvgState = BinaryState.OffState) Then
                ' Only OffState and OnState convert. Any other BinaryState makes the getter throw
                ' UnhandledSettingsConversionException naming the averaging state.
                Return False
            ElseIf (mAvgState = BinaryState.OnState) Then
                Return True
            Else
                'unrecognized state - throw an exception
                Throw New UnhandledSettingsConversionException(AVG_STATE_NAME)
            End If
        End Get
        Private Set(value As Boolean)
            If (value) Then
                ' The setter can only produce the two states that the getter recognises.
                mAvgState = BinaryState.OnState
            Else
                mAvgState = BinaryState.OffState
            End If
        End Set
    End Property
    'Instrument layer helper properties to simplify drive instrument control
    Private ReadOnly Property AvgStateInst() As BinaryState
        Get
            ' This returns the driver-layer value with no conversion, for use in the
            ' FreqRespMeasCfg built by SendConfigToTestSet.
            Return mAvgState
        End Get
    End Property

    Friend Property AvgNum() As Byte
        Get
            Return mAvgNum.Value
        End Get
        Private Set(value As Byte)
            ' When SetValueTo returns False, the number becomes the default 16 rather than keeping
            ' its previous value. An unvalidated value that is refused therefore resets averaging
            ' instead of leaving it unchanged.
            If Not mAvgNum.SetValueTo(value) Then
                mAvgNum.SetValueTo(AVG_NUM_DEFAULT)
            End If
        End Set
    End Property
    Friend Property StartFrequency() As UInt16
        Get
            Return mStartFreq.Value
        End Get
        Set(value As UInt16)
            ' If the holder refuses the value, the start frequency falls back to the profile
            ' default, which is 20 in both profiles, not to the previous start. Nothing here
            ' compares start with stop; ValidateConfiguration does that.
            If Not mStartFreq.SetValueTo(value) Then
                If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs Then
                    mStartFreq.SetValueTo(START_FREQ_HSHF_DEFAULT)
                Else
                    mStartFreq.SetValueTo(START_FREQ_A2DP_DEFAULT)
                End If
            End If
        End Set
    End Property
    Friend Property StopFrequency() As UInt16
        Get
            Return mStopFreq.Value
        End Get
        Set(value As UInt16)
            ' The fallback depends on the profile: 4000 for HfHs and 20000 otherwise. A refused
            ' stop can therefore move to the top of the band even if the start is still low.
            If Not mStopFreq.SetValueTo(value) Then
                If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs Then
                    mStopFreq.SetValueTo(STOP_FREQ_HSHF_DEFAULT)
                Else
                    mStopFreq.SetValueTo(STOP_FREQ_A2DP_DEFAULT)
                End If
            End If
        End Set
    End Property
    Friend Property NumberOfFreqSteps() As UInt16
        Get
            Return mNumberFreqSteps.Value
        End Get
        Set(value As UInt16)
            ' A refused step count falls back to 50. The step range does not depend on the
            ' profile.
            If Not mNumberFreqSteps.SetValueTo(value) Then
                mNumberFreqSteps.SetValueTo(NUM_FREQ_STEPS_DEFAULT)
            End If
        End Set
    End Property
    Friend Property LinearFreqStepSize() As Single
        Get
            Return mLinearFreqStepSize
        End Get
        Set(value As Single)
            ' The value is stored as given. The only check is in ValidateConfiguration, which
            ' requires a linear step of at least 1.0.
            mLinearFreqStepSize = value
        End Set
    End Property
    Friend Property LogStepMultiplier() As Single
        Get
            Return mLogStepMulti
        End Get
        Set(value As Single)
            ' The value is stored as given. ValidateConfiguration's only check is that the first
            ' log step from the start frequency is at least 1 Hz.
            mLogStepMulti = value
        End Set
    End Property
    Friend Property ReferenceFrequency() As UInt16
        Get
            Return mRefFrequency.Value
        End Get
        Set(value As UInt16)
            ' The fallback is 997 in both profiles, although mRefFrequency holds a different range
            ' for each profile.
            If Not mRefFrequency.SetValueTo(value) Then
                If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs Then
                    mRefFrequency.SetValueTo(REFERENCE_FREQUENCY_HSHF_DEFAULT)
                Else
                    mRefFrequency.SetValueTo(REFERENCE_FREQUENCY_A2DP_DEFAULT)
                End If
            End If
        End Set
    End Property
    Friend Property FrequencyScale() As MT8855.FrequencyResponseMeasurementFrequencyScale
        Get
            Return mFreqScale
        End Get
        Set(value As MT8855.FrequencyResponseMeasurementFrequencyScale)
            mFreqScale = value
        End Set
    End Property
    ''' <summary>
    ''' This decides in SendConfigToTestSet whether the list is computed (Swept) or copied from
    ''' FrequencyList (any other value).
    ''' </summary>
    Friend Property SweepType() As MT8855.FrequencyResponseMeasurementSweepType
        Get
            Return mSweepType
        End Get
        Set(value As MT8855.FrequencyResponseMeasurementSweepType)
            mSweepType = value
        End Set
    End Property
    Friend Property FrequencyList() As UInt16()
        Get
            ' This returns the stored array itself, not a copy, so a caller that changes its
            ' elements changes what SendConfigToTestSet will send. SetConfiguration and
            ' GetConfiguration copy element by element instead.
            Return mFrequencyList
        End Get
        Set(value As UInt16())
            ' This stores the reference as given. The value should not be Nothing, because
            ' GetConfiguration calls UBound on it and SendConfigToTestSet reads its Length.
            mFrequencyList = value
        End Set
    End Property
    Friend Property LimitChecking() As Boolean
        Get
            Return mLimitChecking
        End Get
        Set(value As Boolean)
            mLimitChecking = value
        End Set
    End Property
    ''' <summary>
    ''' The limit properties report each holder's current range, so they follow the profile Preset
    ''' used. ValidateConfiguration quotes them in its OutOfRange items.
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
    Friend ReadOnly Property StartFreqUpperLim() As UInt16
        Get
            Return mStartFreq.UpperLimit
        End Get
    End Property
    Friend ReadOnly Property StartFreqLowerLim() As UInt16
        Get
            Return mStartFreq.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property StopFreqUpperLim() As UInt16
        Get
            Return mStopFreq.UpperLimit
        End Get
    End Property
    Friend ReadOnly Property StopFreqLowerLim() As UInt16
        Get
            Return mStopFreq.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property NumFreqStepsUpperLim() As UInt16
        Get
            Return mNumberFreqSteps.UpperLimit
        End Get
    End Property
    Friend ReadOnly Property NumFreqStepsLowerLim() As UInt16
        Get
            Return mNumberFreqSteps.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property FrequencyListEntryUpperLim() As UInt16
        Get
            Return mFrequencyListEntry.UpperLimit
        End Get
    End Property
    Friend ReadOnly Property FrequencyListEntryLowerLim() As UInt16
        Get
            Return mFrequencyListEntry.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property ReferenceFrequencyUpperLim() As UInt16
        Get
            Return mRefFrequency.UpperLimit
        End Get
    End Property
    Friend ReadOnly Property ReferenceFrequencyLowerLim() As UInt16
        Get
            Return mRefFrequency.LowerLimit
        End Get
    End Property
    ''' <summary>
    ''' This returns the live mask object, so changes made through it bypass
    ''' ValidateMeasurementLimits.
    ''' </summary>
    Friend ReadOnly Property Limits() As FreqResponseMeasurementLimits
        Get
            Return mLimits
        End Get
    End Property
#End Region

#Region "Validation Methods"

    ''' <summary>
    ''' Each of these wrappers asks the relevant holder whether a candidate value lies within its
    ''' limits, without storing the value.
    ''' </summary>
    Private Function ValidateAvgNumInRange(newVal As Byte) As Boolean
        Return mAvgNum.IsInRange(newVal)
    End Function
    ''' <summary>
    ''' This is called only after ValidateAvgNumInRange has passed, so a value reported as not a
    ''' power of 2 is already known to be in range.
    ''' </summary>
    Private Function ValidateAvgNumIsPowerOf2(newVal As Byte) As Boolean
        Return Validate.IsPowerOf2(newVal)
    End Function
    Private Function ValidateStartFreqInRange(newVal As UInt16) As Boolean
        Return mStartFreq.IsInRange(newVal)
    End Function
    Private Function ValidateStopFreqInRange(newVal As UInt16) As Boolean
        Return mStopFreq.IsInRange(newVal)
    End Function
    ''' <summary>
    ''' The comparison is strict, so equal values fail. Start 1000 with stop 1000 gives CompareTo 0
    ''' and returns False, while start 1000 with stop 1001 returns True. The same test is used for
    ''' each limit segment's start and stop.
    ''' </summary>
    Private Function ValidateStartStopFrequencyValid(startFreq As UInt16, stopFreq As UInt16) As Boolean
        'validity check - stop has to be > start
        Return (stopFreq.CompareTo(startFreq) > 0)
    End Function
    Private Function validateNumFreqStepsInRange(newVal As UInt16) As Boolean
        Return mNumberFreqSteps.IsInRange(newVal)
    End Function
    Private Function validateRefFrequencyInRange(newval As UInt16) As Boolean
        Return mRefFrequency.IsInRange(newval)
    End Function
    ''' <summary>
    ''' Each list entry is checked on its own against the profile's entry range. For example, 4500
    ''' fails for HfHs (20 to 4000) but passes for A2DP (20 to 20000).
    ''' </summary>
    Private Function validateFrequencyListEntryInRange(newval As UInt16) As Boolean
        Return mFrequencyListEntry.IsInRange(newval)
    End Function
#End Region

#Region "Constructor and Configuration Methods"

    Public Sub New(configProfile As InstrMeasurementConfiguration.ConfigProfileType, ByRef usb As UsbConnection)
        ' The profile must be stored before Preset runs, because Preset branches on mConfigProfile
        ' to choose ranges and defaults.
        mConfigProfile = configProfile
        mUsbConnection = usb
        Preset()
    End Sub
    'Initializes all of the settings to their default values
    Friend Sub Preset()
        'measurement unit settings
        mMeasUnits = MEAS_UNITS_DEFAULT
        'limit checking setting
        mLimitChecking = LIMIT_CHECKING_STATE_DEFAULT

        'average state
        mAvgState = AVG_STATE_DEFAULT
        ' Preset replaces every holder with a new NumericSetting and rebuilds mLimits, so it
        ' resets ranges as well as values. Code that still holds the old Limits object keeps
        ' seeing the old masks.
        mAvgNum = New NumericSetting(Of Byte, NumericSettingHelpers)(AVG_NUM_DEFAULT, AVG_NUM_LOWER_LIM_DEFAULT, AVG_NUM_UPPER_LIM_DEFAULT)

        'measurement type
        mSweepType = MEASUREMENT_SWEEP_DEFAULT
        mFreqScale = MT8855.FrequencyResponseMeasurementFrequencyScale.Logarithmic
        ' This is an empty array with upper bound -1 and length 0. With it, GetConfiguration's
        ' UBound and Array.Copy and SendConfigToTestSet's Array.Copy handle the empty case without
        ' a special branch.
        mFrequencyList = New UInt16(-1) {}
        ' The step-count range does not depend on the profile, so it is created outside the
        ' profile branch.
        mNumberFreqSteps = New NumericSetting(Of UInt16, NumericSettingHelpers)(NUM_FREQ_STEPS_DEFAULT, NUM_FREQ_STEPS_MIN_DEFAULT, NUM_FREQ_STEPS_MAX_DEFAULT)

        'limit segments

        If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then
            'freq response hshf valid range is 20 to 4000
            mStartFreq = New NumericSetting(Of UInt16, NumericSettingHelpers)(START_FREQ_HSHF_DEFAULT, START_FREQ_HSHF_MIN_DEFAULT, START_FREQ_HSHF_MAX_DEFAULT)
            ' In the HfHs branch each segment gets four holders: start and stop frequency limited
            ' to 20 to 4000, and start and stop limit limited to -40 to 40. The upper-segment
            ' array is passed to FreqResponseMeasurementLimits first and the lower-segment array
            ' second.
            mStopFreq = New NumericSetting(Of UInt16, NumericSettingHelpers)(STOP_FREQ_HSHF_DEFAULT, STOP_FREQ_HSHF_MIN_DEFAULT, STOP_FREQ_HSHF_MAX_DEFAULT)

            'Set up limit masks
            mLimits = New FreqResponseMeasurementLimits( _
                    New FreqResponseLimitSegment() { _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG1_START_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG1_STOP_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG1_START_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG1_STOP_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX)), _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG2_START_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG2_STOP_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG2_START_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG2_STOP_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX)), _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG3_START_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG3_STOP_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG3_START_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG3_STOP_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX)) _
                        }, _
                    New FreqResponseLimitSegment() { _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG1_START_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG1_STOP_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG1_START_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG1_STOP_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX)), _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG2_START_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG2_STOP_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG2_START_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG2_STOP_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX)), _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG3_START_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG3_STOP_FREQ_HSHF_DEFAULT, SEG_FREQ_HSHF_MIN, SEG_FREQ_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG3_START_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG3_STOP_LIMIT_HSHF_DEFAULT, SEG_LIMIT_HSHF_MIN, SEG_LIMIT_HSHF_MAX)) _
                        } _
                    )
            'Linear frequency step size
            mLinearFreqStepSize = LINEAR_FREQ_STEP_SIZE_HSHF_DEFAULT
            'log step multiplier
            mLogStepMulti = LOG_STEP_MULTI_HSHF_DEFAULT
            'reference frequency
            mRefFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(REFERENCE_FREQUENCY_HSHF_DEFAULT, REFERENCE_FREQUENCY_HSHF_MIN_DEFAULT, REFERENCE_FREQUENCY_HSHF_MAX_DEFAULT)

            'frequency list
            mFrequencyListEntry = New NumericSetting(Of UInt16, NumericSettingHelpers)(FREQUENCY_LIST_ENTRY_HSHF_DEFAULT, FREQUENCY_LIST_ENTRY_HSHF_MIN_DEFAULT, FREQUENCY_LIST_ENTRY_HSHF_MAX_DEFAULT)

        Else

            'freq response a2dp valid range is 20 to 20000
            mStartFreq = New NumericSetting(Of UInt16, NumericSettingHelpers)(START_FREQ_A2DP_DEFAULT, START_FREQ_A2DP_MIN_DEFAULT, START_FREQ_A2DP_MAX_DEFAULT)
            ' The A2DP branch is taken for every profile other than HfHs. It has the same shape,
            ' with the 20 to 20000 Hz ranges and the A2DP default lines.
            mStopFreq = New NumericSetting(Of UInt16, NumericSettingHelpers)(STOP_FREQ_A2DP_DEFAULT, STOP_FREQ_A2DP_MIN_DEFAULT, STOP_FREQ_A2DP_MAX_DEFAULT)

            'Set up limit masks
            mLimits = New FreqResponseMeasurementLimits( _
                    New FreqResponseLimitSegment() { _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG1_START_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG1_STOP_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG1_START_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG1_STOP_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX)), _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG2_START_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG2_STOP_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG2_START_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG2_STOP_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX)), _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG3_START_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(UPPER_SEG3_STOP_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG3_START_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(UPPER_SEG3_STOP_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX)) _
                        }, _
                    New FreqResponseLimitSegment() { _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG1_START_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG1_STOP_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG1_START_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG1_STOP_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX)), _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG2_START_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG2_STOP_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG2_START_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG2_STOP_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX)), _
                        New FreqResponseLimitSegment(New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG3_START_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of UInt16, NumericSettingHelpers)(LOWER_SEG3_STOP_FREQ_A2DP_DEFAULT, SEG_FREQ_A2DP_MIN, SEG_FREQ_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG3_START_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX), New NumericSetting(Of Single, NumericSettingHelpers)(LOWER_SEG3_STOP_LIMIT_A2DP_DEFAULT, SEG_LIMIT_A2DP_MIN, SEG_LIMIT_A2DP_MAX)) _
                        } _
                    )
            'Linear frequency step size
            mLinearFreqStepSize = LINEAR_FREQ_STEP_SIZE_A2DP_DEFAULT
            'log step multiplier
            mLogStepMulti = LOG_STEP_MULTI_A2DP_DEFAULT
            'reference frequency
            mRefFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(REFERENCE_FREQUENCY_A2DP_DEFAULT, REFERENCE_FREQUENCY_A2DP_MIN_DEFAULT, REFERENCE_FREQUENCY_A2DP_MAX_DEFAULT)

            'frequency list
            mFrequencyListEntry = New NumericSetting(Of UInt16, NumericSettingHelpers)(FREQUENCY_LIST_ENTRY_A2DP_DEFAULT, FREQUENCY_LIST_ENTRY_A2DP_MIN_DEFAULT, FREQUENCY_LIST_ENTRY_A2DP_MAX_DEFAULT)

        End If
    End Sub
    'Validates that all of the settings defined in the settings struct are valid for the
    'current state of the bluetooth mode 
    'Inputs:
    ' newCfg - the configuration to be validated
    'returns: true if all of the settings defined in the config struct are valid
    Friend Function ValidateConfiguration(newCfg As MT8855.FrequencyResponseMeasurementConfiguration, ByRef invalidList As System.Collections.Generic.List(Of MT8855.InvalidSettingInfo)) As Boolean
        ' This checks a candidate configuration without storing it and adds one InvalidSettingInfo
        ' to invalidList for each problem; the caller must pass an existing list. Checking
        ' continues after a failure, so one call reports as many problems as it can. The step-size
        ' checks run only when every earlier check has passed, so they see start and stop values
        ' already known to be in range and in order.
        Dim allSettingsValid As Boolean = True
        'MeasUnits are always valid

        'validate Average Number
        If Not ValidateAvgNumInRange(newCfg.averagingNumber) Then
            ' OutOfRange items carry the holder's limits as text, so the caller can show the
            ' allowed range.
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseAveragingNumber, MT8855.SettingsStatusCode.OutOfRange, AvgNumLowerLim.ToString(), AvgNumUpperLim.ToString()))
            allSettingsValid = False
        Else
            'the average range is ok, but now we need to test if it is a power of 2
            If Not ValidateAvgNumIsPowerOf2(newCfg.averagingNumber) Then
                ' A value such as 200, which is above 128, gets only the OutOfRange item, because
                ' this power-of-2 branch is skipped when the range check fails.
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseAveragingNumber, MT8855.SettingsStatusCode.NotAPowerOf2, Nothing, Nothing))
                allSettingsValid = False
            End If
        End If

        'validate reference Frequency
        If Not validateRefFrequencyInRange(newCfg.referenceFrequency) Then
            ' Frequencies in messages are formatted with Convert.FrequencyToString; the other
            ' settings use ToString.
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseReferenceFrequency, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(ReferenceFrequencyLowerLim), Convert.FrequencyToString(ReferenceFrequencyUpperLim)))
            allSettingsValid = False
        End If

        'validate frequency Start
        If Not ValidateStartFreqInRange(newCfg.StartFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseStartFrequency, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(StartFreqLowerLim), Convert.FrequencyToString(StartFreqUpperLim)))
            allSettingsValid = False
        End If
        'Validate frequency stop
        If Not ValidateStopFreqInRange(newCfg.StopFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseStopFrequency, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(StopFreqLowerLim), Convert.FrequencyToString(StopFreqUpperLim)))
            allSettingsValid = False
        End If
        'validate frequency stop is > frequency start
        If Not ValidateStartStopFrequencyValid(newCfg.StartFrequency, newCfg.StopFrequency) Then
            ' This check runs even when start or stop is out of range, so one bad value can
            ' produce two items. For example, with A2DP, start 30000 and stop 20000 give an
            ' OutOfRange item for start and an OrderIncorrect item for the pair.
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseStartStopFrequency, MT8855.SettingsStatusCode.OrderIncorrect, Nothing, Nothing))
            allSettingsValid = False
        End If
        'validate frequency number of steps
        If Not validateNumFreqStepsInRange(newCfg.NumberOfFrequencySteps) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseNumberOfFrequencySteps, MT8855.SettingsStatusCode.OutOfRange, NumFreqStepsLowerLim.ToString(), NumFreqStepsUpperLim.ToString()))
            allSettingsValid = False

        End If

        ' The sweep-spacing checks run only when nothing above has failed, so a single call never
        ' reports both a range problem and a step-size problem.
        If allSettingsValid Then
            'validate number of linear frequency points if the frequency scale is linear
            If newCfg.FrequencyScale = MT8855.FrequencyResponseMeasurementFrequencyScale.Linear Then
                'validate the linear frequency step size combined with the start and stop frequency to make sure we have at least 1 Hz frequency step size
                If (1.0 > (newCfg.LinearStepSize)) Then
                    ' A linear step below 1.0 is refused whatever the start and stop are: 0.5 is
                    ' rejected and 1.0 passes. The item is filed under the number-of-steps
                    ' setting, and its message talks about reducing steps.
                    invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseNumberOfFrequencySteps, MT8855.SettingsStatusCode.NotAllowed, " is too high for this frequency range. Try reducing the number of steps.", Nothing))
                    allSettingsValid = False
                End If
            ElseIf (newCfg.StartFrequency * newCfg.LogarithmicStepSize - newCfg.StartFrequency < 1.0) Then
                'validate the log frequency step size to make sure the first log frequency step is > 1 Hz
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseNumberOfFrequencySteps, MT8855.SettingsStatusCode.NotAllowed, " is too high for this frequency range. Try reducing the number of steps.", Nothing))
                ' Any scale other than Linear takes this branch. The first log step, start *
                ' multiplier - start, must be at least 1 Hz. With start 20, a multiplier of 1.04
                ' gives 0.8 Hz and is refused, while 1.1 gives 2 Hz and passes.
                allSettingsValid = False
            End If
        End If

        'validate frequency list
        If Not IsNothing(newCfg.frequencyList) AndAlso newCfg.sweepType <> MT8855.FrequencyResponseMeasurementSweepType.Swept AndAlso newCfg.frequencyList.Length > MAX_GRAPH_MEAS_POINTS Then
            ' The length limit applies only when the sweep is not Swept, because only then is the
            ' list what gets sent. A swept configuration may carry a longer list without error
            ' here.
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseFrequencyList, MT8855.SettingsStatusCode.NotAllowed, " has too many entries. Try reducing the number of entries.", Nothing))
            allSettingsValid = False
        End If
        If Not IsNothing(newCfg.frequencyList) Then
            ' Every entry is range-checked, and each failing entry adds its own OutOfRange item,
            ' so a list with three bad entries produces three items.
            For index As Integer = 0 To UBound(newCfg.frequencyList) Step 1
                'make sure the entries are in the valid range
                If Not validateFrequencyListEntryInRange(newCfg.frequencyList(index)) Then
                    invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseFrequencyList, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(FrequencyListEntryLowerLim), Convert.FrequencyToString(FrequencyListEntryUpperLim)))
                    allSettingsValid = False
                End If

                'Make sure the entries are listed in increasing order
                If (index > 0) Then
                    'if the value in the list is < the value before it, we have a problem
                    If (newCfg.frequencyList(index) < newCfg.frequencyList(index - 1)) Then
                        ' Only a strict decrease counts as an error, so repeated values such as
                        ' 100, 100 pass.
                        invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseStartStopFrequency, MT8855.SettingsStatusCode.OrderIncorrect, Nothing, Nothing))
                        allSettingsValid = False
                        ' Leaving the loop here also skips the range checks on later entries. For
                        ' the list 100, 50, 30000, the order error at index 1 ends the loop and
                        ' 30000 is never range-checked.
                        Exit For
                    End If

                End If

            Next index

        End If

        ' The result is True only if no check added an item. The stored configuration is unchanged
        ' either way; SetConfiguration is what stores it.
        Return allSettingsValid
    End Function
    'Validates that all of the limits defined in the limits struct are valid 
    'Inputs:
    ' newLimits - The limits to be validated
    'returns: true if all of the limits are valid
    Friend Function ValidateMeasurementLimits(newLimits As MT8855.FrequencyResponseMeasurementLimits, ByRef invalidList As System.Collections.Generic.List(Of MT8855.InvalidSettingInfo)) As Boolean
        ' The check has three stages. First, each of the 24 values is compared with the range of
        ' the matching holder in mLimits. Next come the ordering rules within and between
        ' segments. Last, the candidate is applied to mLimits on trial to test the lower line
        ' against the upper line. The last two stages run only if every range check passed.
        Dim allSettingsValid As Boolean = True

        ' ValidateSegments fills this with the index, 0 to 2, of the segment pair that failed. The
        ' If chain below maps that index to the setting id and to the upper-line points quoted in
        ' the message.
        Dim segmentId As Integer
        Dim invalidSettingId As MT8855.SettingsId

        ' These hold the failing upper segment's start and stop limit, quoted as the line the
        ' lower segment should stay under.
        Dim invalidLimit As Single
        Dim invalidLimit2 As Single
        'Validate the lower segment settings
        'Lower segment 1
        If Not mLimits.LowerSegments(0).startFrequency.IsInRange(newLimits.LowerSegment1StartFrequency) Then
            ' The ranges come from the holders Preset built, so allowed frequencies follow the
            ' profile. For example, a lower segment start of 5000 fails for HfHs but passes for
            ' A2DP.
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment1FrequencyStart, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.LowerSegments(0).startFrequency.LowerLimit), Convert.FrequencyToString(mLimits.LowerSegments(0).startFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.LowerSegments(0).stopFrequency.IsInRange(newLimits.LowerSegment1StopFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment1FrequencyStop, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.LowerSegments(0).stopFrequency.LowerLimit), Convert.FrequencyToString(mLimits.LowerSegments(0).stopFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.LowerSegments(0).startLimit.IsInRange(newLimits.LowerSegment1StartLimit) Then
            ' Limit values are formatted with Convert.dBrToString. Every segment limit shares the
            ' -40 to 40 range set in Preset.
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment1LimitStart, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.LowerSegments(0).startLimit.LowerLimit), Convert.dBrToString(mLimits.LowerSegments(0).startLimit.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.LowerSegments(0).stopLimit.IsInRange(newLimits.LowerSegment1StopLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment1LimitStop, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.LowerSegments(0).stopLimit.LowerLimit), Convert.dBrToString(mLimits.LowerSegments(0).stopLimit.UpperLimit)))
            allSettingsValid = False
        End If

        'Lower segment 2
        If Not mLimits.LowerSegments(1).startFrequency.IsInRange(newLimits.LowerSegment2StartFrequency) Then
            ' Segments 2 and 3 repeat the same four range checks against their own holders, each
            ' with its own setting id.
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment2FrequencyStart, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.LowerSegments(1).startFrequency.LowerLimit), Convert.FrequencyToString(mLimits.LowerSegments(1).startFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.LowerSegments(1).stopFrequency.IsInRange(newLimits.LowerSegment2StopFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment2FrequencyStop, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.LowerSegments(1).stopFrequency.LowerLimit), Convert.FrequencyToString(mLimits.LowerSegments(1).stopFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.LowerSegments(1).startLimit.IsInRange(newLimits.LowerSegment2StartLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment2LimitStart, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.LowerSegments(1).startLimit.LowerLimit), Convert.dBrToString(mLimits.LowerSegments(1).startLimit.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.LowerSegments(1).stopLimit.IsInRange(newLimits.LowerSegment2StopLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment2LimitStop, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.LowerSegments(1).stopLimit.LowerLimit), Convert.dBrToString(mLimits.LowerSegments(1).stopLimit.UpperLimit)))
            allSettingsValid = False
        End If

        'Lower segment 3
        If Not mLimits.LowerSegments(2).startFrequency.IsInRange(newLimits.LowerSegment3StartFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment3FrequencyStart, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.LowerSegments(2).startFrequency.LowerLimit), Convert.FrequencyToString(mLimits.LowerSegments(2).startFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.LowerSegments(2).stopFrequency.IsInRange(newLimits.LowerSegment3StopFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment3FrequencyStop, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.LowerSegments(2).stopFrequency.LowerLimit), Convert.FrequencyToString(mLimits.LowerSegments(2).stopFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.LowerSegments(2).startLimit.IsInRange(newLimits.LowerSegment3StartLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment3LimitStart, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.LowerSegments(2).startLimit.LowerLimit), Convert.dBrToString(mLimits.LowerSegments(2).startLimit.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.LowerSegments(2).stopLimit.IsInRange(newLimits.LowerSegment3StopLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment3LimitStop, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.LowerSegments(2).stopLimit.LowerLimit), Convert.dBrToString(mLimits.LowerSegments(2).stopLimit.UpperLimit)))
            allSettingsValid = False
        End If

        'Validate the upper segment settings
        'upper Segment 1
        If Not mLimits.UpperSegments(0).startFrequency.IsInRange(newLimits.UpperSegment1StartFrequency) Then
            ' The upper segments are checked the same way against UpperSegments(0) to
            ' UpperSegments(2).
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment1FrequencyStart, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.UpperSegments(0).startFrequency.LowerLimit), Convert.FrequencyToString(mLimits.UpperSegments(0).startFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.UpperSegments(0).stopFrequency.IsInRange(newLimits.UpperSegment1StopFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment1FrequencyStop, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.UpperSegments(0).stopFrequency.LowerLimit), Convert.FrequencyToString(mLimits.UpperSegments(0).stopFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.UpperSegments(0).startLimit.IsInRange(newLimits.UpperSegment1StartLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment1LimitStart, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.UpperSegments(0).startLimit.LowerLimit), Convert.dBrToString(mLimits.UpperSegments(0).startLimit.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.UpperSegments(0).stopLimit.IsInRange(newLimits.UpperSegment1StopLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment1LimitStop, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.UpperSegments(0).stopLimit.LowerLimit), Convert.dBrToString(mLimits.UpperSegments(0).stopLimit.UpperLimit)))
            allSettingsValid = False
        End If

        'Upper segment 2
        If Not mLimits.UpperSegments(1).startFrequency.IsInRange(newLimits.UpperSegment2StartFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment2FrequencyStart, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.UpperSegments(1).startFrequency.LowerLimit), Convert.FrequencyToString(mLimits.UpperSegments(1).startFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.UpperSegments(1).stopFrequency.IsInRange(newLimits.UpperSegment2StopFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment2FrequencyStop, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.UpperSegments(1).stopFrequency.LowerLimit), Convert.FrequencyToString(mLimits.UpperSegments(1).stopFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.UpperSegments(1).startLimit.IsInRange(newLimits.UpperSegment2StartLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment2LimitStart, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.UpperSegments(1).startLimit.LowerLimit), Convert.dBrToString(mLimits.UpperSegments(1).startLimit.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.UpperSegments(1).stopLimit.IsInRange(newLimits.UpperSegment2StopLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment2LimitStop, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.UpperSegments(1).stopLimit.LowerLimit), Convert.dBrToString(mLimits.UpperSegments(1).stopLimit.UpperLimit)))
            allSettingsValid = False
        End If

        'Upper segment 3
        If Not mLimits.UpperSegments(2).startFrequency.IsInRange(newLimits.UpperSegment3StartFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment3FrequencyStart, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.UpperSegments(2).startFrequency.LowerLimit), Convert.FrequencyToString(mLimits.UpperSegments(2).startFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.UpperSegments(2).stopFrequency.IsInRange(newLimits.UpperSegment3StopFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment3FrequencyStop, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(mLimits.UpperSegments(2).stopFrequency.LowerLimit), Convert.FrequencyToString(mLimits.UpperSegments(2).stopFrequency.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.UpperSegments(2).startLimit.IsInRange(newLimits.UpperSegment3StartLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment3LimitStart, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.UpperSegments(2).startLimit.LowerLimit), Convert.dBrToString(mLimits.UpperSegments(2).startLimit.UpperLimit)))
            allSettingsValid = False
        End If
        If Not mLimits.UpperSegments(2).stopLimit.IsInRange(newLimits.UpperSegment3StopLimit) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment3LimitStop, MT8855.SettingsStatusCode.OutOfRange, Convert.dBrToString(mLimits.UpperSegments(2).stopLimit.LowerLimit), Convert.dBrToString(mLimits.UpperSegments(2).stopLimit.UpperLimit)))
            allSettingsValid = False
        End If
        'the individual limit settings have passed - now we know if we should check the relationships between the settings
        If allSettingsValid Then
            'Verify that the lower/upper settings are still valid - the start frequencies can't be greater than the stop frequency in each segment

            'lower segments
            If Not ValidateStartStopFrequencyValid(newLimits.LowerSegment1StartFrequency, newLimits.LowerSegment1StopFrequency) Then
                ' Within each segment the start must be strictly below the stop, so a zero-width
                ' segment such as 1000 to 1000 is refused.
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment1StartAndStopFrequency, MT8855.SettingsStatusCode.OrderIncorrect, Nothing, Nothing))
                allSettingsValid = False
            End If
            If Not ValidateStartStopFrequencyValid(newLimits.LowerSegment2StartFrequency, newLimits.LowerSegment2StopFrequency) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment2StartAndStopFrequency, MT8855.SettingsStatusCode.OrderIncorrect, Nothing, Nothing))
                allSettingsValid = False
            End If
            If Not ValidateStartStopFrequencyValid(newLimits.LowerSegment3StartFrequency, newLimits.LowerSegment3StopFrequency) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment3StartAndStopFrequency, MT8855.SettingsStatusCode.OrderIncorrect, Nothing, Nothing))
                allSettingsValid = False
            End If

            'upper segments
            If Not ValidateStartStopFrequencyValid(newLimits.UpperSegment1StartFrequency, newLimits.UpperSegment1StopFrequency) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment1StartAndStopFrequency, MT8855.SettingsStatusCode.OrderIncorrect, Nothing, Nothing))
                allSettingsValid = False
            End If
            If Not ValidateStartStopFrequencyValid(newLimits.UpperSegment2StartFrequency, newLimits.UpperSegment2StopFrequency) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment2StartAndStopFrequency, MT8855.SettingsStatusCode.OrderIncorrect, Nothing, Nothing))
                allSettingsValid = False
            End If
            If Not ValidateStartStopFrequencyValid(newLimits.UpperSegment3StartFrequency, newLimits.UpperSegment3StopFrequency) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment3StartAndStopFrequency, MT8855.SettingsStatusCode.OrderIncorrect, Nothing, Nothing))
                allSettingsValid = False
            End If

            'verify that the frequency curves are still ok        
            'lower
            If (newLimits.LowerSegment2StartFrequency < newLimits.LowerSegment1StopFrequency) Then
                ' Neighbouring segments may touch but not overlap; segment 2 may start exactly at
                ' segment 1's stop. Segment 1 stopping at 1000 with segment 2 starting at 900
                ' fails. The message suggests segment 1's stop through segment 3's start as the
                ' allowed range.
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment2FrequencyStartsBeforeSegment1StopFrequency, MT8855.SettingsStatusCode.RuleError, "The correct range is: " & Convert.FrequencyToString(newLimits.LowerSegment1StopFrequency) & " to " & Convert.FrequencyToString(newLimits.LowerSegment3StartFrequency), Nothing))
                allSettingsValid = False
            End If
            ' The last segment has no later neighbour, so the suggested range ends at the upper
            ' limit of segment 3's stop-frequency holder.
            If (newLimits.LowerSegment3StartFrequency < newLimits.LowerSegment2StopFrequency) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseLowerSegment3FrequencyStartsBeforeSegment2StopFrequency, MT8855.SettingsStatusCode.RuleError, "The correct range is: " & Convert.FrequencyToString(newLimits.LowerSegment2StopFrequency) & " to " & Convert.FrequencyToString(mLimits.LowerSegments(2).stopFrequency.UpperLimit), Nothing))
                allSettingsValid = False
            End If
            'upper
            If (newLimits.UpperSegment2StartFrequency < newLimits.UpperSegment1StopFrequency) Then
                ' The upper mask follows the same overlap rules as the lower mask, with its own
                ' setting ids.
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment2FrequencyStartsBeforeSegment1StopFrequency, MT8855.SettingsStatusCode.RuleError, "The correct range is: " & Convert.FrequencyToString(newLimits.UpperSegment1StopFrequency) & " to " & Convert.FrequencyToString(newLimits.UpperSegment3StartFrequency), Nothing))
                allSettingsValid = False
            End If
            If (newLimits.UpperSegment3StartFrequency < newLimits.UpperSegment2StopFrequency) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.FrequencyResponseUpperSegment3FrequencyStartsBeforeSegment2StopFrequency, MT8855.SettingsStatusCode.RuleError, "The correct range is: " & Convert.FrequencyToString(newLimits.UpperSegment2StopFrequency) & " to " & Convert.FrequencyToString(mLimits.UpperSegments(2).stopFrequency.UpperLimit), Nothing))
                allSettingsValid = False
            End If

            'determine if the lower limits will fit the new upper limits and determine the constraints if they don't work 
            Dim savedLimits As MT8855.FrequencyResponseMeasurementLimits
            ' The stored limits are copied first because the lower-versus-upper test works on
            ' mLimits itself. The copy is written back at the end of this block whether or not
            ' SetLimits or ValidateSegments succeed.
            GetMeasurementLimits(savedLimits)
            ' The crossing test runs only if SetLimits accepts the candidate. It can also run when
            ' an ordering check above has just failed, so one call may report both kinds of
            ' problem.
            If (True = mLimits.SetLimits(newLimits)) Then
                ' When ValidateSegments returns False, it sets segmentId to the index of the
                ' segment pair that failed.
                If (False = mLimits.ValidateSegments(segmentId)) Then
                    'if the limits segments setlimits()/validateSegments() function returns false (this is the "If" branch) then
                    'there is a bad set of segments

                    'segment determines the lower/upper limit that needs to change and by how much
                    If (segmentId = 0) Then
                        ' Index 0 means segment 1. The item quotes that upper segment's start and
                        ' stop limit, so the caller can see the line the lower limit must not
                        ' exceed.
                        invalidSettingId = MT8855.SettingsId.FrequencyResponseLowerSegment1LimitAboveUpperSegment1
                        invalidLimit = newLimits.UpperSegment1StartLimit
                        invalidLimit2 = newLimits.UpperSegment1StopLimit
                    ElseIf (segmentId = 1) Then
                        invalidSettingId = MT8855.SettingsId.FrequencyResponseLowerSegment2LimitAboveUpperSegment2
                        invalidLimit = newLimits.UpperSegment2StartLimit
                        invalidLimit2 = newLimits.UpperSegment2StopLimit
                    ElseIf (segmentId = 2) Then
                        invalidSettingId = MT8855.SettingsId.FrequencyResponseLowerSegment3LimitAboveUpperSegment3
                        invalidLimit = newLimits.UpperSegment3StartLimit
                        invalidLimit2 = newLimits.UpperSegment3StopLimit
                    End If

                    ' The second text field puts the two upper-line points on a new indented line.
                    ' For the A2DP default segment 2, both points are 6 formatted by dBrToString.
                    invalidList.Add(New MT8855.InvalidSettingInfo(invalidSettingId, MT8855.SettingsStatusCode.RuleError, "The specified level for the lower segment should not exceed the limits defined by the line between points ", vbCrLf & vbTab & Convert.dBrToString(invalidLimit) & " and " & Convert.dBrToString(invalidLimit2)))
                    allSettingsValid = False
                End If
                'if the limits are set ok and the limits are validated ok, then we are done and can return true
            End If
            ' Writing the copy back leaves the stored limits as they were, so validation has no
            ' lasting effect; SetMeasurementLimits is what keeps new limits.
            mLimits.SetLimits(savedLimits)

        End If

        ' The result is True only if every range, ordering and crossing check passed.
        Return allSettingsValid
    End Function

#End Region

#Region "Sending configuration to the test set"
    'Sets all of the settings defined in the configuration struct into the radio
    'Requires that all of the settings have been validated
    Friend Sub SetConfiguration(newCfg As MT8855.FrequencyResponseMeasurementConfiguration)
        'averaging state
        AvgState = newCfg.averagingEnabled
        'average num
        AvgNum = newCfg.averagingNumber

        'limit checking state
        LimitChecking = newCfg.limitCheckingEnabled

        'measurement type
        SweepType = newCfg.sweepType
        ' The scale must be stored before the step-size branch below, because that branch reads
        ' the FrequencyScale property rather than newCfg.
        FrequencyScale = newCfg.FrequencyScale
        'reference frequency
        ReferenceFrequency = newCfg.referenceFrequency
        'frequency List
        If IsNothing(newCfg.frequencyList) Then
            'handle the case where the frquency list has been cleared
            FrequencyList = New UInt16(-1) {}
        Else
            'create an initialize a new array and copy the contents to it
            Dim tempList(UBound(newCfg.frequencyList)) As UInt16
            ' The new array is sized from the source's upper bound: a 3-entry list has upper bound
            ' 2 and gives a 3-element array. The stored list therefore shares no elements with the
            ' caller's array.
            FrequencyList = tempList
            Array.Copy(newCfg.frequencyList, FrequencyList, newCfg.frequencyList.Length)
        End If

        'start and stop frequency
        StartFrequency = newCfg.StartFrequency
        ' Each setter falls back to the profile default when its holder refuses a value, so an
        ' unvalidated configuration is stored with some values defaulted rather than rejected.
        ' Start and stop are set one after the other and are not compared here.
        StopFrequency = newCfg.StopFrequency
        'linear and log freq step size
        If (FrequencyScale = MT8855.FrequencyResponseMeasurementFrequencyScale.Linear) Then
            ' Only the step for the active scale is replaced. The other keeps its earlier value
            ' and is used again if the scale is switched back later.
            LinearFreqStepSize = newCfg.LinearStepSize
        Else
            LogStepMultiplier = newCfg.LogarithmicStepSize
        End If

        ' A refused step count falls back to 50. SendConfigToTestSet uses the stored count for
        ' numFreqs.
        NumberOfFreqSteps = newCfg.NumberOfFrequencySteps

    End Sub
    Friend Sub SetMeasurementLimits(newLimits As MT8855.FrequencyResponseMeasurementLimits)
        ' This applies limits straight to the live mask with no check here.
        ' ValidateMeasurementLimits tries the same SetLimits call on trial before restoring the
        ' old limits.
        mLimits.SetLimits(newLimits)
    End Sub

#End Region

#Region "Get Configuration Values"
    'Copies all of the current settings into the configuration struct
    Friend Sub GetConfiguration(ByRef cfg As MT8855.FrequencyResponseMeasurementConfiguration)
        ' This writes stored values into the caller's structure through the Friend properties, so
        ' the AvgState getter can throw if the stored state is unrecognised. Fields not assigned
        ' here keep whatever value cfg had on entry.
        cfg.FrequencyScale = FrequencyScale
        cfg.StartFrequency = StartFrequency
        cfg.StopFrequency = StopFrequency
        cfg.NumberOfFrequencySteps = NumberOfFreqSteps
        'create an initialize a new array and copy the contents to it
        Dim tempList(UBound(FrequencyList)) As UInt16
        ' The caller gets a copy, so it cannot reach the stored array through cfg. An empty stored
        ' list gives UBound -1 and a zero-length copy.
        cfg.frequencyList = tempList
        Array.Copy(FrequencyList, cfg.frequencyList, FrequencyList.Length)

        cfg.averagingEnabled = AvgState
        cfg.averagingNumber = AvgNum
        cfg.limitCheckingEnabled = LimitChecking
        cfg.sweepType = SweepType
        cfg.referenceFrequency = ReferenceFrequency

    End Sub
    Friend Sub GetMeasurementLimits(ByRef measLimits As MT8855.FrequencyResponseMeasurementLimits)
        'Transfer the values to the local memory storage
        measLimits.UpperSegment1StartFrequency = mLimits.UpperSegments(0).startFrequency.Value
        ' Indices 0 to 2 of each segment array map to segments 1 to 3 of the structure, and each
        ' field receives the holder's current Value. ValidateMeasurementLimits uses this method to
        ' take its copy before a trial.
        measLimits.UpperSegment1StopFrequency = mLimits.UpperSegments(0).stopFrequency.Value
        measLimits.UpperSegment1StartLimit = mLimits.UpperSegments(0).startLimit.Value
        measLimits.UpperSegment1StopLimit = mLimits.UpperSegments(0).stopLimit.Value
        measLimits.UpperSegment2StartFrequency = mLimits.UpperSegments(1).startFrequency.Value
        measLimits.UpperSegment2StopFrequency = mLimits.UpperSegments(1).stopFrequency.Value
        measLimits.UpperSegment2StartLimit = mLimits.UpperSegments(1).startLimit.Value
        measLimits.UpperSegment2StopLimit = mLimits.UpperSegments(1).stopLimit.Value
        measLimits.UpperSegment3StartFrequency = mLimits.UpperSegments(2).startFrequency.Value
        measLimits.UpperSegment3StopFrequency = mLimits.UpperSegments(2).stopFrequency.Value
        measLimits.UpperSegment3StartLimit = mLimits.UpperSegments(2).startLimit.Value
        measLimits.UpperSegment3StopLimit = mLimits.UpperSegments(2).stopLimit.Value

        measLimits.LowerSegment1StartFrequency = mLimits.LowerSegments(0).startFrequency.Value
        measLimits.LowerSegment1StopFrequency = mLimits.LowerSegments(0).stopFrequency.Value
        measLimits.LowerSegment1StartLimit = mLimits.LowerSegments(0).startLimit.Value
        measLimits.LowerSegment1StopLimit = mLimits.LowerSegments(0).stopLimit.Value
        measLimits.LowerSegment2StartFrequency = mLimits.LowerSegments(1).startFrequency.Value
        measLimits.LowerSegment2StopFrequency = mLimits.LowerSegments(1).stopFrequency.Value
        measLimits.LowerSegment2StartLimit = mLimits.LowerSegments(1).startLimit.Value
        measLimits.LowerSegment2StopLimit = mLimits.LowerSegments(1).stopLimit.Value
        measLimits.LowerSegment3StartFrequency = mLimits.LowerSegments(2).startFrequency.Value
        measLimits.LowerSegment3StopFrequency = mLimits.LowerSegments(2).stopFrequency.Value
        measLimits.LowerSegment3StartLimit = mLimits.LowerSegments(2).startLimit.Value
        measLimits.LowerSegment3StopLimit = mLimits.LowerSegments(2).stopLimit.Value
    End Sub
#End Region

#Region "Send Configuration to Test Set"

    ''' <summary>
    ''' This builds one FreqRespMeasCfg from the stored settings and sends it with a single driver
    ''' call. Every outcome is reduced to Success, NoTestSetConnected or TestSetCommsFailure.
    ''' </summary>
    Friend Function SendConfigToTestSet() As MT8855.StatusCode
        'Need to make sure the test set is currently connected
        If (False = mUsbConnection.Connected) Or (MT8855.CodeType(mUsbConnection.TestSetId) = 66) Then
            ' This is returned before anything is built when the connection reports not connected
            ' or when CodeType of the id equals 66. The driver is not called in that case.
            Return MT8855.StatusCode.NoTestSetConnected
        End If
        Dim result As UsbCmdStatusCode
        Dim cfg As New FreqRespMeasCfg
        ' The averaging state goes in as the driver's BinaryState, while the averaging number and
        ' the reference frequency go in as stored.
        cfg.avgState = AvgStateInst
        cfg.avgNum = AvgNum
        cfg.refFreq = ReferenceFrequency
        ' The measurement type is always Relative here, and no stored setting changes it.
        cfg.measType = FreqRespMeasType.Relative
        ' Both sweep loops use index. After the log loop it holds the number of points written.
        Dim index As Integer = 0
        ReDim cfg.freqList(200)  'werid work around to deal with the fact that redim preserve does not seem to work on a zero length array (if you try it crashes your application)
        ' A sweep reports NumberOfFreqSteps + 1 points, because steps count the gaps between
        ' points: 50 steps give 51 frequencies at indices 0 to 50. In list mode the stored list is
        ' copied as is, and numFreqs is its length. Validation refuses a list longer than the 201
        ' slots.
        If SweepType = MT8855.FrequencyResponseMeasurementSweepType.Swept Then
            'calculate the list of frequencies
            If (FrequencyScale = MT8855.FrequencyResponseMeasurementFrequencyScale.Linear) Then
                ' Each point is computed from the start and the index rather than by adding the
                ' step repeatedly, so rounding in the Single step does not build up. With start 20
                ' and step 399.6, index 1 gives 419.6 and index 50 gives 20000.
                Dim currentFrequency As Double = StartFrequency
                'linear step
                cfg.freqList(0) = currentFrequency
                'step the list of frequencies by the frequency step size to the end of the desired frequency range
                For index = 1 To NumberOfFreqSteps Step 1
                    'calculate the next frequency value 
                    currentFrequency = StartFrequency + index * LinearFreqStepSize

                    cfg.freqList(index) = currentFrequency

                Next index
            ElseIf (FrequencyScale = MT8855.FrequencyResponseMeasurementFrequencyScale.Logarithmic) Then
                'log step
                'caculate the list of frequencies
                Dim currentFrequency As Double = StartFrequency
                Do
                    ' The first point is written before any test, so the start frequency is always
                    ' in the list.
                    cfg.freqList(index) = currentFrequency
                    ' Each later point is the previous one times the multiplier. With the A2DP
                    ' default the list runs 20, about 22.96, about 26.37, and so on.
                    currentFrequency = currentFrequency * LogStepMultiplier
                    ' The Loop While test checks the next point, not yet written, after CUShort
                    ' rounds it to a whole number. The last stored point is therefore the last one
                    ' whose rounded value is not above the stop frequency.
                    index += 1

                    ' Leaving here, before the Loop While test, matters because CUShort throws
                    ' OverflowException for values beyond the UInt16 range. The conversion is
                    ' therefore never reached with such a value.
                    If (currentFrequency > UInt16.MaxValue) Then
                        'overflow - exit the loop
                        Exit Do
                    End If
                Loop While (CUShort(currentFrequency) <= StopFrequency)
            End If

            'setting up the frequency stimulus is done - update the number of frequencies in the frequency list to be sent to the test set
            cfg.numFreqs = NumberOfFreqSteps + 1

        Else
            'a list was specified - copy the list to the cfg structure
            Array.Copy(FrequencyList, cfg.freqList, FrequencyList.Length)
            ' In list mode the count is the stored list's length, so an empty list sends numFreqs
            ' 0.
            cfg.numFreqs = FrequencyList.Length
        End If

        'apply the configuration and the frquency list
        result = MT8855xDriverAPI.ConfigureFreqResponseMeas(mUsbConnection.TestSetId, cfg)

        'handle the error cases
        If (result <> UsbCmdStatusCode.Success) Then
            ' Any driver status other than Success is reported the same way, so the caller cannot
            ' tell one driver failure from another.
            Return MT8855.StatusCode.TestSetCommsFailure
        End If

        Return MT8855.StatusCode.Success

    End Function

#End Region

End Class
