' Holds one THD+N versus frequency measurement configuration for a single profile (HfHs, A2dp, or
' any other value treated as analogue), checks a proposed configuration, stores it, and builds the
' driver command that sends it to a connected test set. Preset, run by the constructor, creates
' bounded NumericSetting objects whose defaults and limits depend on the profile, which never
' changes after construction. ValidateConfiguration collects failing settings into the caller's
' list and also moves the start and stop frequency lower limits to suit the FFT resolution, so it
' should run before SetConfiguration. SendConfigToTestSet expands start frequency, step size and
' step count into an explicit frequency list.
Imports Rendalor.SELNOVAN.MT8855x.Driver

''' <summary>Holds, and provides access to, the set of parameters that are used to configure the MT8855xDriver's 
''' THD+Noise over Frequency Measurement.</summary>
Friend Class ThdPlusNvsFreqMeasConfiguration

    ' Private attributes to store the measurement configuration's defaults and limits.
    Private Const MEAS_UNITS_DEFAULT As MT8855xDriverAPI.MeasUnits = MT8855xDriverAPI.MeasUnits.dB
    Private Const AVG_STATE_DEFAULT As MT8855xDriverAPI.BinaryState = MT8855xDriverAPI.BinaryState.OffState

    ''' <summary>
    ''' Averaging count default and range; validation also demands a power of two, so within 2 to
    ''' 128 only 2, 4, 8, 16, 32, 64 and 128 pass.
    ''' </summary>
    Private Const AVG_NUM_DEFAULT As Byte = 16
    Private Const AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2
    Private Const AVG_NUM_UPPER_LIM_DEFAULT As Byte = 128

    Private Const START_A2DP_FREQUENCY_DEFAULT As UInt16 = 250
    ''' <summary>
    ''' Used as the start frequency lower limit in place of the normal minimum of 250 when the FFT
    ''' resolution is anything other than Normal.
    ''' </summary>
    Private Const START_A2DP_HIGH_RESOLUTION_FREQUENCY_MIN_DEFAULT As UInt16 = 150
    Private Const START_A2DP_FREQUENCY_MIN_DEFAULT As UInt16 = 250
    Private Const START_A2DP_FREQUENCY_MAX_DEFAULT As UInt16 = 5000

    Private Const STOP_A2DP_FREQUENCY_DEFAULT As UInt16 = 5000
    Private Const STOP_A2DP_HIGH_RESOLUTION_FREQUENCY_MIN_DEFAULT As UInt16 = 150
    Private Const STOP_A2DP_FREQUENCY_MIN_DEFAULT As UInt16 = 250
    Private Const STOP_A2DP_FREQUENCY_MAX_DEFAULT As UInt16 = 5000

    ''' <summary>
    ''' With the defaults below, 50 steps of 95 from 250 end exactly at 250 + 50 * 95 = 5000, the
    ''' stop default.
    ''' </summary>
    Private Const NUM_A2DP_STEPS_DEFAULT As Int32 = 50
    Private Const NUM_A2DP_STEPS_MIN_DEFAULT As Int32 = 2
    Private Const NUM_A2DP_STEPS_MAX_DEFAULT As Int32 = 200

    Private Const STEP_A2DP_SIZE_DEFAULT As UInt16 = 95
    Private Const STEP_A2DP_SIZE_MIN_DEFAULT As UInt16 = 1
    Private Const STEP_A2DP_SIZE_MAX_DEFAULT As UInt16 = 1000

    Private Const START_HSHF_FREQUENCY_DEFAULT As UInt16 = 300
    Private Const START_HSHF_FREQUENCY_MIN_DEFAULT As UInt16 = 300
    Private Const START_HSHF_FREQUENCY_MAX_DEFAULT As UInt16 = 1000

    Private Const STOP_HSHF_FREQUENCY_DEFAULT As UInt16 = 1000
    Private Const STOP_HSHF_FREQUENCY_MIN_DEFAULT As UInt16 = 300
    Private Const STOP_HSHF_FREQUENCY_MAX_DEFAULT As UInt16 = 1000

    Private Const NUM_HSHF_STEPS_DEFAULT As Int32 = 50
    Private Const NUM_HSHF_STEPS_MIN_DEFAULT As Int32 = 2
    Private Const NUM_HSHF_STEPS_MAX_DEFAULT As Int32 = 200

    ''' <summary>
    ''' With the HS/HF defaults, 50 steps of 14 from 300 end at 300 + 50 * 14 = 1000, the HS/HF stop
    ''' default.
    ''' </summary>
    Private Const STEP_HSHF_SIZE_DEFAULT As UInt16 = 14
    Private Const STEP_HSHF_SIZE_MIN_DEFAULT As UInt16 = 1
    Private Const STEP_HSHF_SIZE_MAX_DEFAULT As UInt16 = 1000

    Private Const START_ANALOG_FREQUENCY_DEFAULT As UInt16 = 250
    Private Const START_ANALOG_HIGH_RESOLUTION_FREQUENCY_MIN_DEFAULT As UInt16 = 150
    Private Const START_ANALOG_FREQUENCY_MIN_DEFAULT As UInt16 = 250
    Private Const START_ANALOG_FREQUENCY_MAX_DEFAULT As UInt16 = 5000

    Private Const STOP_ANALOG_FREQUENCY_DEFAULT As UInt16 = 5000
    Private Const STOP_ANALOG_HIGH_RESOLUTION_FREQUENCY_MIN_DEFAULT As UInt16 = 150
    Private Const STOP_ANALOG_FREQUENCY_MIN_DEFAULT As UInt16 = 250
    Private Const STOP_ANALOG_FREQUENCY_MAX_DEFAULT As UInt16 = 5000

    Private Const NUM_ANALOG_STEPS_DEFAULT As Int32 = 50
    Private Const NUM_ANALOG_STEPS_MIN_DEFAULT As Int32 = 2
    Private Const NUM_ANALOG_STEPS_MAX_DEFAULT As Int32 = 200

    Private Const STEP_ANALOG_SIZE_DEFAULT As UInt16 = 95
    Private Const STEP_ANALOG_SIZE_MIN_DEFAULT As UInt16 = 1
    Private Const STEP_ANALOG_SIZE_MAX_DEFAULT As UInt16 = 1000

    ''' <summary>
    ''' Two separate level ranges are kept: volts for an analogue stimulus and dBFS for a Bluetooth
    ''' stimulus; mStimulusIsBluetooth picks which one Level reads, writes and validates.
    ''' </summary>
    Private Const LEVEL_ANALOGUE_DEFAULT As Single = 1.0F 'V
    Private Const LEVEL_ANALOGUE_MIN_DEFAULT As Single = 0.001F
    Private Const LEVEL_ANALOGUE_MAX_DEFAULT As Single = 2.0F
    Private Const LEVEL_BLUETOOTH_DEFAULT As Single = -3.0F 'dBFS
    Private Const LEVEL_BLUETOOTH_MIN_DEFAULT As Single = -40.0F
    Private Const LEVEL_BLUETOOTH_MAX_DEFAULT As Single = 0.0F


    ' Names for reporting status in the Invalid Settings List
    Private Const MEAS_UNITS_NAME As String = "Measurement Units"
    Private Const AVG_STATE_NAME As String = "Averaging State"
    Private Const AVG_NUM_NAME As String = "Averaging Number"
    Private Const START_FREQUENCY_NAME As String = "Start Frequency"
    Private Const STOP_FREQUENCY_NAME As String = "Stop Frequency"
    Private Const STEP_FREQUENCY_NAME As String = "Frequency Step Size"
    Private Const NUM_STEPS_NAME As String = "Number of Frequency Steps"
    Private Const LEVEL_ANALOGUE_NAME As String = "Measurement Level (Analogue)"
    Private Const LEVEL_BLUETOOTH_NAME As String = "Measurement Level (Bluetooth)"


    ''' <summary>
    ''' Connection used only by SendConfigToTestSet, both to check that a test set is present and to
    ''' supply the TestSetId passed to the driver.
    ''' </summary>
    Private mUsbConnection As UsbConnection

    ''' <summary>
    ''' Assigned only in the constructor, so every profile-dependent default, limit and fallback in
    ''' this class is fixed for the object's lifetime.
    ''' </summary>
    Private mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType

    ' The settings group for the Measurement Params.
    Private mMeasUnits As MT8855xDriverAPI.MeasUnits
    Private mAvgState As MT8855xDriverAPI.BinaryState
    Private mAvgNum As NumericSetting(Of Byte, NumericSettingHelpers)
    Private mStartFrequency As NumericSetting(Of UInt16, NumericSettingHelpers)
    Private mStopFrequency As NumericSetting(Of UInt16, NumericSettingHelpers)
    ''' <summary>
    ''' Holds a step count, which is one less than the number of frequencies sent to the test set.
    ''' </summary>
    Private mNumberSteps As NumericSetting(Of UInt16, NumericSettingHelpers)
    ''' <summary>
    ''' Plain Single with no limits; ValidateConfiguration only rejects a proposed step size below
    ''' 1.0, and only when every earlier check has passed.
    ''' </summary>
    Private mStepSize As Single
    Private mLevelAnalogue As NumericSetting(Of Single, NumericSettingHelpers)
    Private mLevelBluetooth As NumericSetting(Of Single, NumericSettingHelpers)

    ''' <summary>
    ''' Set by Preset from the profile (True for HfHs and A2dp, False otherwise) but can be
    ''' overridden through StimulusIsBluetooth, which switches Level and its limits between the two
    ''' level settings.
    ''' </summary>
    Private mStimulusIsBluetooth As Boolean

    ''' <summary>
    ''' Maps the stored driver enum to the public result-units enum; the setter silently falls back
    ''' to dB for any value other than dB or Percent instead of throwing.
    ''' </summary>
    Friend Property MeasUnits As MT8855.ThdMeasurementResultUnits
        Get
            If mMeasUnits = MT8855xDriverAPI.MeasUnits.dB Then
                Return MT8855.ThdMeasurementResultUnits.dB
            ElseIf mMeasUnits = MT8855xDriverAPI.MeasUnits.Percent Then
                Return MT8855.ThdMeasurementResultUnits.Percent
            Else
                Throw New Exceptions.UnhandledSettingsConversionException(MEAS_UNITS_NAME)
            End If
        End Get
        Private Set(ByVal newVal As MT8855.ThdMeasurementResultUnits)
            If newVal = MT8855.ThdMeasurementResultUnits.dB Then
                mMeasUnits = MT8855xDriverAPI.MeasUnits.dB
            ElseIf newVal = MT8855.ThdMeasurementResultUnits.Percent Then
                mMeasUnits = MT8855xDriverAPI.MeasUnits.Percent
            Else
                mMeasUnits = MEAS_UNITS_DEFAULT
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the raw driver enum so SendConfigToTestSet can copy it into the command without
    ''' converting back.
    ''' </summary>
    Private ReadOnly Property MeasUnitsInst As MT8855xDriverAPI.MeasUnits
        Get
            Return mMeasUnits
        End Get
    End Property

    ''' <summary>
    ''' Translates between the driver's On/Off state and a Boolean; any state other than those two
    ''' makes the getter throw.
    ''' </summary>
    Friend Property AvgState As Boolean
        Get
            If mAvgState = MT8855xDriverAPI.BinaryState.OffState Then
                Return False
            ElseIf mAvgState = MT8855xDriverAPI.BinaryState.OnState Then
                Return True
            Else
                Throw New Exceptions.UnhandledSettingsConversionException(AVG_STATE_NAME)
            End If
        End Get
        Private Set(ByVal Value As Boolean)
            If Value Then
                mAvgState = MT8855xDriverAPI.BinaryState.OnState
            Else
                mAvgState = MT8855xDriverAPI.BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property AvgStateInst As MT8855xDriverAPI.BinaryState
        Get
            Return mAvgState
        End Get
    End Property

    ''' <summary>
    ''' A value rejected by SetValueTo is replaced by the default of 16 rather than leaving the
    ''' previous value in place.
    ''' </summary>
    Friend Property AvgNum As Byte
        Get
            Return mAvgNum.Value
        End Get
        Private Set(ByVal newVal As Byte)
            If Not mAvgNum.SetValueTo(newVal) Then mAvgNum.SetValueTo(AVG_NUM_DEFAULT)
        End Set
    End Property

    ''' <summary>
    ''' When SetValueTo rejects the value, the profile's start default is used (250 for A2dp and
    ''' analogue, 300 for HfHs); the lower limit it checks against is whatever ValidateConfiguration
    ''' last set for the FFT resolution.
    ''' </summary>
    Friend Property StartFrequency As UInt16
        Get
            Return mStartFrequency.Value
        End Get
        Set(ByVal newVal As UInt16)
            If Not mStartFrequency.SetValueTo(newVal) Then
                If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs Then
                    mStartFrequency.SetValueTo(START_HSHF_FREQUENCY_DEFAULT)
                ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
                    mStartFrequency.SetValueTo(START_A2DP_FREQUENCY_DEFAULT)
                Else
                    ' Set up for Analogue
                    mStartFrequency.SetValueTo(START_ANALOG_FREQUENCY_DEFAULT)
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Same fallback scheme as StartFrequency, using the profile's stop default (5000 for A2dp and
    ''' analogue, 1000 for HfHs).
    ''' </summary>
    Friend Property StopFrequency As UInt16
        Get
            Return mStopFrequency.Value
        End Get
        Set(ByVal newVal As UInt16)
            If Not mStopFrequency.SetValueTo(newVal) Then
                If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs Then
                    mStopFrequency.SetValueTo(STOP_HSHF_FREQUENCY_DEFAULT)
                ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
                    mStopFrequency.SetValueTo(STOP_A2DP_FREQUENCY_DEFAULT)
                Else
                    ' Set up for Analogue
                    mStopFrequency.SetValueTo(STOP_ANALOG_FREQUENCY_DEFAULT)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fallback on rejection is 50 steps for every profile, because the three step defaults are
    ''' equal.
    ''' </summary>
    Friend Property NumberOfSteps As UInt16
        Get
            Return mNumberSteps.Value
        End Get
        Set(ByVal newVal As UInt16)
            If Not mNumberSteps.SetValueTo(newVal) Then
                If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs Then
                    mNumberSteps.SetValueTo(NUM_HSHF_STEPS_DEFAULT)
                ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
                    mNumberSteps.SetValueTo(NUM_A2DP_STEPS_DEFAULT)
                Else
                    ' Set up for Analogue
                    mNumberSteps.SetValueTo(NUM_ANALOG_STEPS_DEFAULT)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; this value drives the frequency spacing built in SendConfigToTestSet.
    ''' </summary>
    Friend Property StepSize As Single
        Get
            Return mStepSize
        End Get
        Set(ByVal newVal As Single)
            mStepSize = newVal
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes whichever level setting matches the current stimulus, so a value written
    ''' while the stimulus is Bluetooth leaves the analogue level untouched, and the reverse.
    ''' </summary>
    Friend Property Level As Single
        Get
            If mStimulusIsBluetooth Then Return mLevelBluetooth.Value 'dBFS
            Return mLevelAnalogue.Value
        End Get
        Set(ByVal newVal As Single)
            If mStimulusIsBluetooth Then
                If Not mLevelBluetooth.SetValueTo(newVal) Then mLevelBluetooth.SetValueTo(LEVEL_BLUETOOTH_DEFAULT)
            Else
                If Not mLevelAnalogue.SetValueTo(newVal) Then mLevelAnalogue.SetValueTo(LEVEL_ANALOGUE_DEFAULT)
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
    ''' <summary>
    ''' Frequency limits report the current state of the settings, so after ValidateConfiguration
    ''' the lower limits reflect the FFT resolution it was given.
    ''' </summary>
    Friend ReadOnly Property StartFrequencyUpperLim As UInt16
        Get
            Return mStartFrequency.UpperLimit
        End Get
    End Property
    Friend ReadOnly Property StartFrequencyLowerLim As UInt16
        Get
            Return mStartFrequency.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property StopFrequencyUpperLim As UInt16
        Get
            Return mStopFrequency.UpperLimit
        End Get
    End Property
    Friend ReadOnly Property StopFrequencyLowerLim As UInt16
        Get
            Return mStopFrequency.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property NumStepsUpperLim As UInt16
        Get
            Return mNumberSteps.UpperLimit
        End Get
    End Property
    Friend ReadOnly Property NumStepsLowerLim As UInt16
        Get
            Return mNumberSteps.LowerLimit
        End Get
    End Property
    ''' <summary>
    ''' Level limits follow the stimulus: -40 to 0 dBFS for Bluetooth, 0.001 to 2.0 V otherwise.
    ''' </summary>
    Friend ReadOnly Property MeasurementLevelUpperLim As Single
        Get
            If mStimulusIsBluetooth Then Return mLevelBluetooth.UpperLimit
            Return mLevelAnalogue.UpperLimit
        End Get
    End Property
    Friend ReadOnly Property MeasurementLevelLowerLim As Single
        Get
            If mStimulusIsBluetooth Then Return mLevelBluetooth.LowerLimit
            Return mLevelAnalogue.LowerLimit
        End Get
    End Property

    ''' <summary>
    ''' Changing this after Preset changes which level setting Level, validation and
    ''' SendConfigToTestSet use; it does not reset either level.
    ''' </summary>
    Friend Property StimulusIsBluetooth As Boolean
        Get
            Return mStimulusIsBluetooth
        End Get
        Set(value As Boolean)
            mStimulusIsBluetooth = value
        End Set
    End Property

#Region " Validation "
    Private Function ValidateAvgNumInRange(ByVal newVal As Byte) As Boolean
        Return mAvgNum.IsInRange(newVal)
    End Function

    Private Function ValidateAvgNumIsPowerOf2(ByVal newVal As Byte) As Boolean
        Return Validate.IsPowerOf2(newVal)
    End Function

    ''' <summary>
    ''' Moves the start lower limit before checking, so the check uses the bounds for the given FFT
    ''' resolution; the changed limit stays in force for later calls to the StartFrequency setter.
    ''' </summary>
    Private Function ValidateStartFrequencyInRange(ByVal newVal As UInt16, ByVal fftResolution As MT8855.FftResolution) As Boolean
        ' Set the limits accordingly.
        SetStartFrequencyLowerLimit(fftResolution)
        Return mStartFrequency.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Mirrors ValidateStartFrequencyInRange for the stop frequency, with the same lasting change
    ''' to the lower limit.
    ''' </summary>
    Private Function ValidateStopFrequencyInRange(ByVal newVal As UInt16,
                                                  ByVal fftResolution As MT8855.FftResolution) As Boolean

        SetStopFrequencyLowerLimit(fftResolution)
        Return mStopFrequency.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Requires stop to be strictly greater than start, so equal values such as 1000 and 1000 fail.
    ''' </summary>
    Private Function ValidateStartStopFrequencyValid(ByVal startFreq As UInt16, ByVal stopFreq As UInt16) As Boolean
        Return stopFreq.CompareTo(startFreq) > 0
    End Function

    Private Function validateNumStepsInRange(ByVal newVal As UInt16) As Boolean
        Return mNumberSteps.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Checks against the range of the active stimulus only; the other level setting's range is
    ''' ignored.
    ''' </summary>
    Private Function validateLevelInRange(ByVal newval As Single) As Boolean
        If mStimulusIsBluetooth Then Return mLevelBluetooth.IsInRange(newval)
        Return mLevelAnalogue.IsInRange(newval)
    End Function

#End Region ' Validation

    ' The Frequency Start & Stop ranges change when the FFT (analysis) Frequency Resolution value is changed
    Private Sub SetStartFrequencyLowerLimit(ByVal fftResolution As MT8855.FftResolution)
        ' Only the lower limit changes; the upper limit is passed back unchanged from the current
        ' setting.
        Dim minFreq As UInt16

        ' A2dp and analogue use a minimum of 250 at Normal resolution and 150 at any other
        ' resolution; HfHs ignores the resolution and keeps 300.
        If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
            ' Set up for A2DP
            If fftResolution = MT8855.FftResolution.Normal Then
                minFreq = START_A2DP_FREQUENCY_MIN_DEFAULT
            Else
                minFreq = START_A2DP_HIGH_RESOLUTION_FREQUENCY_MIN_DEFAULT
            End If
        ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.Analogue Then
            ' Set up for Analogue
            If fftResolution = MT8855.FftResolution.Normal Then
                minFreq = START_ANALOG_FREQUENCY_MIN_DEFAULT
            Else
                minFreq = START_ANALOG_HIGH_RESOLUTION_FREQUENCY_MIN_DEFAULT
            End If
        Else
            ' Set up for HS/HF
            minFreq = START_HSHF_FREQUENCY_MIN_DEFAULT
        End If

        ' The limit persists until Preset rebuilds the setting, so validating with a finer
        ' resolution and then a Normal one moves it back up to 250.
        mStartFrequency.SetLimits(minFreq, mStartFrequency.UpperLimit)
    End Sub

    ''' <summary>
    ''' Same profile and resolution rules as SetStartFrequencyLowerLimit, applied to the stop
    ''' frequency.
    ''' </summary>
    Private Sub SetStopFrequencyLowerLimit(ByVal fftResolution As MT8855.FftResolution)
        Dim minFreq As UInt16

        If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
            ' Set up for A2DP
            If fftResolution = MT8855.FftResolution.Normal Then
                minFreq = STOP_A2DP_FREQUENCY_MIN_DEFAULT
            Else
                minFreq = STOP_A2DP_HIGH_RESOLUTION_FREQUENCY_MIN_DEFAULT
            End If
        ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.Analogue Then
            ' Set up for Analogue
            If fftResolution = MT8855.FftResolution.Normal Then
                minFreq = STOP_ANALOG_FREQUENCY_MIN_DEFAULT
            Else
                minFreq = STOP_ANALOG_HIGH_RESOLUTION_FREQUENCY_MIN_DEFAULT
            End If
        Else
            ' Set up for HS/HF
            minFreq = STOP_HSHF_FREQUENCY_MIN_DEFAULT
        End If

        mStopFrequency.SetLimits(minFreq, mStopFrequency.UpperLimit)
    End Sub

    ''' <summary>
    ''' The connection argument is kept as a reference for later sends; Preset must run here because
    ''' every setting object is created there.
    ''' </summary>
    Sub New(ByVal configProfile As InstrMeasurementConfiguration.ConfigProfileType,
            ByRef usb As UsbConnection)
        mConfigProfile = configProfile
        mUsbConnection = usb
        Preset()
    End Sub

    ''' <summary>
    ''' Creates new setting objects, which resets both values and limits, including any lower
    ''' frequency limits moved by earlier validation, and resets the stimulus type to match the
    ''' profile.
    ''' </summary>
    Friend Sub Preset()
        ' Preset the measure params
        mMeasUnits = MT8855xDriverAPI.MeasUnits.dB
        mAvgState = MT8855xDriverAPI.BinaryState.OffState

        mAvgNum = New NumericSetting(Of Byte, NumericSettingHelpers)(
       AVG_NUM_DEFAULT, AVG_NUM_LOWER_LIM_DEFAULT, AVG_NUM_UPPER_LIM_DEFAULT)

        ' The profile chooses frequency ranges, step defaults and stimulus type; any profile that
        ' is neither HfHs nor A2dp takes the analogue branch.
        If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then
            mStartFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            START_HSHF_FREQUENCY_DEFAULT, START_HSHF_FREQUENCY_MIN_DEFAULT, START_HSHF_FREQUENCY_MAX_DEFAULT)
            mStopFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            STOP_HSHF_FREQUENCY_DEFAULT, STOP_HSHF_FREQUENCY_MIN_DEFAULT, STOP_HSHF_FREQUENCY_MAX_DEFAULT)
            mStepSize = STEP_HSHF_SIZE_DEFAULT
            mNumberSteps = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            NUM_HSHF_STEPS_DEFAULT, NUM_HSHF_STEPS_MIN_DEFAULT, NUM_HSHF_STEPS_MAX_DEFAULT)

            mStimulusIsBluetooth = True

        ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
            mStartFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            START_A2DP_FREQUENCY_DEFAULT, START_A2DP_FREQUENCY_MIN_DEFAULT, START_A2DP_FREQUENCY_MAX_DEFAULT)
            mStopFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            STOP_A2DP_FREQUENCY_DEFAULT, STOP_A2DP_FREQUENCY_MIN_DEFAULT, STOP_A2DP_FREQUENCY_MAX_DEFAULT)
            mStepSize = STEP_A2DP_SIZE_DEFAULT
            mNumberSteps = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            NUM_A2DP_STEPS_DEFAULT, NUM_A2DP_STEPS_MIN_DEFAULT, NUM_A2DP_STEPS_MAX_DEFAULT)

            mStimulusIsBluetooth = True
        Else
            ' Set up for Analogue
            mStartFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            START_ANALOG_FREQUENCY_DEFAULT, START_ANALOG_FREQUENCY_MIN_DEFAULT, START_ANALOG_FREQUENCY_MAX_DEFAULT)
            mStopFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            STOP_ANALOG_FREQUENCY_DEFAULT, STOP_ANALOG_FREQUENCY_MIN_DEFAULT, STOP_ANALOG_FREQUENCY_MAX_DEFAULT)
            mStepSize = STEP_ANALOG_SIZE_DEFAULT
            mNumberSteps = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            NUM_ANALOG_STEPS_DEFAULT, NUM_ANALOG_STEPS_MIN_DEFAULT, NUM_ANALOG_STEPS_MAX_DEFAULT)

            mStimulusIsBluetooth = False
        End If

        ' Both level settings are built for every profile so the stimulus can be switched later
        ' without missing a range.
        mLevelAnalogue = New NumericSetting(Of Single, NumericSettingHelpers)(LEVEL_ANALOGUE_DEFAULT, LEVEL_ANALOGUE_MIN_DEFAULT, LEVEL_ANALOGUE_MAX_DEFAULT)
        mLevelBluetooth = New NumericSetting(Of Single, NumericSettingHelpers)(LEVEL_BLUETOOTH_DEFAULT, LEVEL_BLUETOOTH_MIN_DEFAULT, LEVEL_BLUETOOTH_MAX_DEFAULT)

    End Sub

    ' Validate settings in group
    Friend Function ValidateConfiguration(ByVal newCfg As MT8855.ThdPlusNvsFrequencyMeasurementConfiguration,
                                          ByVal fftResolution As MT8855.FftResolution,
                                          ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean
        ' Each check runs independently and adds its own entry, so one call can report several
        ' failures; result becomes False on the first failure and stays so.
        Dim result As Boolean = True
        ' The power-of-two check runs only when the count is in range, so a value gets at most one
        ' entry: 1 is reported as out of range, while 48 is in range but not a power of two.
        If Not ValidateAvgNumInRange(newCfg.averagingNumber) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsFrequencyAveragingNumber, MT8855.SettingsStatusCode.OutOfRange, AvgNumLowerLim.ToString, AvgNumUpperLim.ToString))
            result = False
        ElseIf Not ValidateAvgNumIsPowerOf2(newCfg.averagingNumber) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsFrequencyAveragingNumber, MT8855.SettingsStatusCode.NotAPowerOf2, Nothing, Nothing))
            result = False
        End If

        ' These calls also adjust the frequency lower limits, so the limits reported in the entry
        ' already reflect the requested FFT resolution.
        If Not ValidateStartFrequencyInRange(newCfg.StartFrequency, fftResolution) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsFrequencyStartFrequency, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(StartFrequencyLowerLim), Convert.FrequencyToString(StartFrequencyUpperLim)))
            result = False
        End If

        If Not ValidateStopFrequencyInRange(newCfg.StopFrequency, fftResolution) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsFrequencyStopFrequency, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(StopFrequencyLowerLim), Convert.FrequencyToString(StopFrequencyUpperLim)))
            result = False
        End If

        ' check start frequency is less than stop frequency
        If Not ValidateStartStopFrequencyValid(newCfg.StartFrequency, newCfg.StopFrequency) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsFrequencyStartStopFrequency, MT8855.SettingsStatusCode.OrderIncorrect, Nothing, Nothing))
            result = False
        End If

        ' check number of steps, step size only checked if other settings valid
        If Not validateNumStepsInRange(newCfg.NumberOfFrequencySteps) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsFrequencyNumberOfFrequencySteps, MT8855.SettingsStatusCode.OutOfRange, NumStepsLowerLim.ToString, NumStepsUpperLim.ToString))
            result = False
        ElseIf result Then
            ' Check that number of steps is not too high for this figure.
            If newCfg.FrequencyStepSize < 1.0F Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsFrequencyNumberOfFrequencySteps,
                                                MT8855.SettingsStatusCode.NotAllowed, " is too high for this frequency range. Try reducing the number of steps.", Nothing))
                result = False
            End If
        End If

        ' check level
        If Not validateLevelInRange(newCfg.level) Then
            Dim loVal As String
            Dim hiVal As String
            ' Limits are formatted in the units of the active stimulus, dBFS for Bluetooth and
            ' volts otherwise.
            If mStimulusIsBluetooth Then
                loVal = Convert.dBFSToString(MeasurementLevelLowerLim)
                hiVal = Convert.dBFSToString(MeasurementLevelUpperLim)
            Else
                loVal = Convert.VoltsToString(MeasurementLevelLowerLim)
                hiVal = Convert.VoltsToString(MeasurementLevelUpperLim)
            End If

            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsFrequencyLevel, MT8855.SettingsStatusCode.OutOfRange, loVal, hiVal))
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Order matters for Level, which goes to whichever level setting the current stimulus selects;
    ''' each setter replaces a rejected value with its default instead of failing, so call
    ''' ValidateConfiguration first to learn about rejections.
    ''' </summary>
    Friend Sub SetConfiguration(ByVal newCfg As MT8855.ThdPlusNvsFrequencyMeasurementConfiguration)
        MeasUnits = newCfg.resultUnits
        AvgState = newCfg.averagingEnabled ' Averaging applied to results
        AvgNum = newCfg.averagingNumber ' Averaging number
        Level = newCfg.level
        StartFrequency = newCfg.StartFrequency
        StopFrequency = newCfg.StopFrequency
        StepSize = newCfg.FrequencyStepSize
        NumberOfSteps = newCfg.NumberOfFrequencySteps
    End Sub

    ''' <summary>
    ''' Values come back through the public properties, so units and averaging state are converted
    ''' to the public forms and Level reflects the current stimulus.
    ''' </summary>
    Friend Sub GetConfiguration(ByRef cfg As MT8855.ThdPlusNvsFrequencyMeasurementConfiguration)
        cfg.resultUnits = MeasUnits
        cfg.averagingEnabled = AvgState
        cfg.averagingNumber = AvgNum
        cfg.StartFrequency = StartFrequency
        cfg.StopFrequency = StopFrequency
        cfg.NumberOfFrequencySteps = NumberOfSteps
        cfg.level = Level
        cfg.stimulusIsBluetooth = StimulusIsBluetooth
    End Sub

    ''' <summary>
    ''' Returns NoTestSetConnected without sending when the connection check fails; otherwise any
    ''' driver status other than Success becomes TestSetCommsFailure.
    ''' </summary>
    Friend Function SendConfigToTestSet() As MT8855.StatusCode

        Dim cmdStatus As MT8855xDriverAPI.UsbCmdStatusCode

        ' A test set whose CodeType is 66 is reported as not connected, and nothing is sent to it.
        If Not mUsbConnection.Connected Or MT8855.CodeType(mUsbConnection.TestSetId) = 66 _
        Then
            Return MT8855.StatusCode.NoTestSetConnected
        End If

        ' Filled entirely from the stored settings, so the configuration should be set before this
        ' is called.
        Dim cfg As New MT8855xDriverAPI.ThdPlusNVsFreqMeasCfg

        ' Gather the values.
        cfg.units = MeasUnitsInst
        cfg.avgState = AvgStateInst
        cfg.avgNum = AvgNum
        ' The Bluetooth range never goes above 0 dBFS, so only the magnitude of the converted
        ' value is sent in the unsigned level field.
        If StimulusIsBluetooth Then
            ' Copy in a dBFS value
            Dim levdBFS10 As Int32
            Convert.dBFSToScaleddBFS(Level, levdBFS10)
            cfg.level = CUShort(System.Math.Abs(levdBFS10))
        Else
            ' Get the amplitude value (in mV)
            Dim levMV As UInt16
            Convert.VoltsToUnsignedMilliVolts(Level, levMV, Convert.MilliVoltsResolution.One)
            cfg.level = levMV
        End If


        ' One more frequency than steps, because the start frequency is entry 0; with 50 steps, 51
        ' frequencies are sent, and the 200-step maximum gives 201, which still fits in a Byte.
        cfg.numFreqs = CByte(NumberOfSteps + 1)
        ' Fixed 201-entry array (indices 0 to 200) matching the 200-step maximum; entries past the
        ' last frequency stay 0.
        cfg.freqList = New UInt16(200) {}
        ' Generate the Stimulus freqList 
        Dim nextFreq As UInt16 = StartFrequency
        cfg.freqList(0) = StartFrequency
        ' Each frequency is measured from the start, not from the previous entry, so rounding does
        ' not build up: start 250, step 95, index 3 gives 250 + Math.Round(285) = 535. Math.Round
        ' sends halves to the even neighbour.
        For index As Integer = 1 To NumberOfSteps
            nextFreq = StartFrequency + CUShort(Math.Round(index * StepSize))
            cfg.freqList(index) = nextFreq
        Next

        ' Send the Thd Measurement settings.
        cmdStatus = MT8855xDriverAPI.ConfigureThdPlusNVsFreqMeas(mUsbConnection.TestSetId, cfg)


        ' Maps the USB command status to the public status code.
        If cmdStatus = MT8855xDriverAPI.UsbCmdStatusCode.Success Then
            Return MT8855.StatusCode.Success
        Else
            Return MT8855.StatusCode.TestSetCommsFailure
        End If


    End Function

End Class
