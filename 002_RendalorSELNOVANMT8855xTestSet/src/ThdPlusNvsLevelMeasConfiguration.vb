' Holds, checks and sends the settings for a THD+N measurement swept over a range of stimulus
' levels. Each level setting is kept twice: once in volts for an analogue stimulus and once in
' dBm0 for a Bluetooth stimulus. mStimulusIsBluetooth, fixed from the profile by Preset, decides
' which copy every level property, limit and validator reads or writes. Callers run
' ValidateConfiguration on a candidate first, then SetConfiguration to store it, then
' SendConfigToTestSet, which turns start level, step size and step count into an explicit level
' list for the driver. When a NumericSetting refuses a value in a setter, the matching default is
' stored instead.
Imports Rendalor.SELNOVAN.MT8855x.Driver

Friend Class ThdPlusNvsLevelMeasConfiguration

#Region "Default Values"
    ' Configuration parameter defaults and limits
    Const MEAS_UNITS_DEFAULT As Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.MeasUnits = MT8855xDriverAPI.MeasUnits.dB
    ''' <summary>
    ''' Averaging starts disabled; AVG_NUM_DEFAULT and its limits apply only once it is enabled.
    ''' </summary>
    Const AVG_STATE_DEFAULT As Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.BinaryState = MT8855xDriverAPI.BinaryState.OffState
    Const AVG_NUM_DEFAULT As Byte = 16
    Const AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2
    Const AVG_NUM_UPPER_LIM_DEFAULT As Byte = 128

    Const NUM_STEPS_DEFAULT As Integer = 50 'number of steps
    Const NUM_STEPS_MIN_DEFAULT As Integer = 2 'number of steps
    Const NUM_STEPS_MAX_DEFAULT As Integer = 200 'number of steps

    Const START_LEVEL_ANALOGUE_DEFAULT As Single = 0.001F 'volts
    Const START_LEVEL_MIN_ANALOGUE_DEFAULT As Single = 0.001F 'volts
    Const START_LEVEL_MAX_ANALOGUE_DEFAULT As Single = 2.0F 'volts

    Const STOP_LEVEL_ANALOGUE_DEFAULT As Single = 2.0F 'volts
    Const STOP_LEVEL_MIN_ANALOGUE_DEFAULT As Single = 0.001F 'volts
    Const STOP_LEVEL_MAX_ANALOGUE_DEFAULT As Single = 2.0F 'volts

    ''' <summary>
    ''' Equals (2.0 - 0.001) / 50. With the default 50 steps from 0.001 V, the last level
    ''' SendConfigToTestSet computes is 0.001 + 50 × 0.03998 = 2.0 V, the default stop level.
    ''' </summary>
    Const STEP_SIZE_ANALOGUE_DEFAULT As Single = 0.03997999999999999F 'volts
    Const STEP_SIZE_MIN_ANALOGUE_DEFAULT As Single = 0.001F 'volts
    Const STEP_SIZE_MAX_ANALOGUE_DEFAULT As Single = 1.0F 'volts


    Const START_LEVEL_BLUETOOTH_DEFAULT As Single = -20.0F 'dBm0
    Const START_LEVEL_MIN_BLUETOOTH_DEFAULT As Single = -40.0F 'dBm0
    Const START_LEVEL_MAX_BLUETOOTH_DEFAULT As Single = 0.0F 'dBm0

    Const STOP_LEVEL_BLUETOOTH_DEFAULT As Single = 0.0F 'dBm0
    Const STOP_LEVEL_MIN_BLUETOOTH_DEFAULT As Single = -40.0F 'dBm0
    Const STOP_LEVEL_MAX_BLUETOOTH_DEFAULT As Single = 0.0F 'dBm0

    ''' <summary>
    ''' 50 default steps of 0.4 dB run from the default start of -20 dBm0 to the default stop of 0
    ''' dBm0.
    ''' </summary>
    Const STEP_SIZE_BLUETOOTH_DEFAULT As Single = 0.4F 'dB
    Const STEP_SIZE_MIN_BLUETOOTH_DEFAULT As Single = 0.001F 'dB
    Const STEP_SIZE_MAX_BLUETOOTH_DEFAULT As Single = 1.0F 'dB

    ' Frequency
    Const FREQ_DEFAULT As UInt16 = 997 ' Hz
    ''' <summary>
    ''' Preset gives A2DP a 250–5000 Hz range; SetFrequencyLowerLimit may lower the bottom later
    ''' according to FFT resolution.
    ''' </summary>
    Const FREQ_A2DP_MIN_DEFAULT As UInt16 = 250 'Hz
    Const FREQ_A2DP_MAX_DEFAULT As UInt16 = 5000 'Hz
    Const FREQ_HSPHFP_MIN_DEFAULT As UInt16 = 300 'Hz
    Const FREQ_HSPHFP_MAX_DEFAULT As UInt16 = 1000 'Hz
    Const FREQ_A2DP_MIN_HIGH_RESOLUTION_DEFAULT As UInt16 = 150 'Hz
    Const FREQ_ANALOGUE_MIN_LOW_RESOLUTION_DEFAULT As UInt16 = 250 'Hz
    ''' <summary>
    ''' SetFrequencyLowerLimit uses this value for both the A2DP and analogue profiles whenever the
    ''' FFT resolution is not Normal.
    ''' </summary>
    Const FREQ_ANALOGUE_MIN_HIGH_RESOLUTION_DEFAULT As UInt16 = 150 'Hz
    Const FREQ_ANALOGUE_MAX_DEFAULT As UInt16 = 5000 'Hz
#End Region

#Region "Names"
    ''' <summary>
    ''' Only the units and averaging-state names are used, as the argument of
    ''' UnhandledSettingsConversionException in those getters.
    ''' </summary>
    Const MEAS_UNITS_NAME As String = "Measurement Units"
    Const AVG_STATE_NAME As String = "Averaging State"
    Const AVG_NUM_NAME As String = "Averaging Number"
    Const START_LEVEL_NAME As String = "Start Level"
    Const STOP_LEVEL_NAME As String = "Stop Level"
    Const STEP_LEVEL_NAME As String = "Level Step Size"
    Const NUM_STEPS_NAME As String = "Number of Level Steps"
    Const FREQ_NAME As String = "Measurement Frequency"
#End Region


#Region "Private"


    ''' <summary>
    ''' Shared with the creator; SendConfigToTestSet reads its Connected and TestSetId before
    ''' talking to the driver.
    ''' </summary>
    Dim mUsbConnection As Rendalor.SELNOVAN.MT8855x.TestSet.UsbConnection
    ''' <summary>
    ''' Chooses the frequency range in Preset and SetFrequencyLowerLimit, and the stimulus domain in
    ''' Preset.
    ''' </summary>
    Dim mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType

    Dim mMeasUnits As Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.MeasUnits
    Dim mAvgState As Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.BinaryState
    Dim mAvgNum As NumericSetting(Of Byte, NumericSettingHelpers)
    Dim mNumberSteps As NumericSetting(Of UInt16, NumericSettingHelpers)

    Dim mStartLevelAnalogue As NumericSetting(Of Single, NumericSettingHelpers)
    Dim mStopLevelAnalogue As NumericSetting(Of Single, NumericSettingHelpers)
    ''' <summary>
    ''' The step sizes are plain Singles with no limits; the only check on them is the below-0.001
    ''' test at the end of ValidateConfiguration.
    ''' </summary>
    Dim mStepSizeAnalogue As Single

    Dim mStartLevelBluetooth As NumericSetting(Of Single, NumericSettingHelpers)
    Dim mStopLevelBluetooth As NumericSetting(Of Single, NumericSettingHelpers)
    Dim mStepSizeBluetooth As Single

    ''' <summary>
    ''' Selects which level copy (Bluetooth dBm0 or analogue volts) every level member uses; Preset
    ''' sets it from the profile.
    ''' </summary>
    Dim mStimulusIsBluetooth As Boolean = False
    Dim mFrequency As NumericSetting(Of UInt16, NumericSettingHelpers)

#End Region

#Region "Accessors"
    Friend Property MeasUnits() As MT8855.ThdMeasurementResultUnits
        Get
            ' Converts the driver enum to the public result-units enum.
            If (mMeasUnits = MT8855xDriverAPI.MeasUnits.dB) Then
                Return MT8855.ThdMeasurementResultUnits.dB
            ElseIf (mMeasUnits = MT8855xDriverAPI.MeasUnits.Percent) Then
                Return MT8855.ThdMeasurementResultUnits.Percent
            End If
            ' Reached only when mMeasUnits holds something other than dB or Percent.
            Throw New TestSet.Exceptions.UnhandledSettingsConversionException(MEAS_UNITS_NAME)
        End Get
        Private Set(ByVal value As MT8855.ThdMeasurementResultUnits)
            If (value = MT8855.ThdMeasurementResultUnits.dB) Then
                mMeasUnits = MT8855xDriverAPI.MeasUnits.dB
            ElseIf (value = MT8855.ThdMeasurementResultUnits.Percent) Then
                mMeasUnits = MT8855xDriverAPI.MeasUnits.Percent
            Else
                ' Any unrecognised unit becomes dB, so this setter never stores a value the getter
                ' would reject.
                mMeasUnits = MEAS_UNITS_DEFAULT
            End If
        End Set
    End Property

    ''' <summary>
    ''' Driver-enum form, copied straight into the driver struct by SendConfigToTestSet.
    ''' </summary>
    Private ReadOnly Property MeasUnitsInst() As MT8855xDriverAPI.MeasUnits
        Get
            Return mMeasUnits
        End Get
    End Property

    Friend Property AvgState() As Boolean
        Get
            ' Converts the driver's binary state to a Boolean; any other state value falls through
            ' to the exception.
            If (mAvgState = MT8855xDriverAPI.BinaryState.OffState) Then
                Return False
            ElseIf (mAvgState = MT8855xDriverAPI.BinaryState.OnState) Then
                Return True
            End If
            Throw New TestSet.Exceptions.UnhandledSettingsConversionException(AVG_STATE_NAME)
        End Get
        Private Set(ByVal value As Boolean)
            If (value = True) Then
                mAvgState = MT8855xDriverAPI.BinaryState.OnState
            Else
                mAvgState = MT8855xDriverAPI.BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property AvgStateInst() As MT8855xDriverAPI.BinaryState
        Get
            Return mAvgState
        End Get
    End Property

    Friend Property AvgNum() As Byte
        Get
            Return mAvgNum.Value
        End Get
        Private Set(ByVal value As Byte)
            ' For example, 200 is above the upper limit of 128, so when SetValueTo fails the
            ' setting becomes 16.
            If Not mAvgNum.SetValueTo(value) Then
                mAvgNum.SetValueTo(AVG_NUM_DEFAULT)
            End If
        End Set
    End Property

    Friend Property StartLevel() As Single
        Get
            If (mStimulusIsBluetooth = True) Then
                Return mStartLevelBluetooth.Value
            Else
                Return mStartLevelAnalogue.Value
            End If
        End Get
        Set(ByVal value As Single)
            ' Writes only the copy for the current domain, so StimulusIsBluetooth must already be
            ' correct before a level is assigned.
            If (mStimulusIsBluetooth = True) Then
                If Not mStartLevelBluetooth.SetValueTo(value) Then
                    mStartLevelBluetooth.SetValueTo(START_LEVEL_BLUETOOTH_DEFAULT)
                End If
            Else
                If Not mStartLevelAnalogue.SetValueTo(value) Then
                    mStartLevelAnalogue.SetValueTo(START_LEVEL_ANALOGUE_DEFAULT)
                End If
            End If
        End Set
    End Property

    Friend Property StopLevel() As Single
        Get
            If (mStimulusIsBluetooth = True) Then
                Return mStopLevelBluetooth.Value
            Else
                Return mStopLevelAnalogue.Value
            End If
        End Get
        Set(ByVal value As Single)
            If (mStimulusIsBluetooth = True) Then
                If Not mStopLevelBluetooth.SetValueTo(value) Then
                    mStopLevelBluetooth.SetValueTo(STOP_LEVEL_BLUETOOTH_DEFAULT)
                End If
            Else
                If Not mStopLevelAnalogue.SetValueTo(value) Then
                    mStopLevelAnalogue.SetValueTo(STOP_LEVEL_ANALOGUE_DEFAULT)
                End If
            End If
        End Set
    End Property

    Friend Property NumberOfSteps() As UInt16
        Get
            Return mNumberSteps.Value
        End Get
        Set(ByVal value As UInt16)
            If Not mNumberSteps.SetValueTo(value) Then
                mNumberSteps.SetValueTo(NUM_STEPS_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored with no limit check, unlike the other numeric settings.
    ''' </summary>
    Friend Property StepSize() As Single
        Get
            If (mStimulusIsBluetooth = True) Then
                Return mStepSizeBluetooth
            Else
                Return mStepSizeAnalogue
            End If
        End Get
        Set(ByVal value As Single)
            If (mStimulusIsBluetooth = True) Then
                mStepSizeBluetooth = value
            Else
                mStepSizeAnalogue = value
            End If
        End Set
    End Property

    Friend Property StimulusIsBluetooth() As Boolean
        Get
            Return mStimulusIsBluetooth
        End Get
        Set(ByVal value As Boolean)
            ' Switching domain converts nothing; the other copy's values, limits and step size
            ' simply become the visible ones.
            mStimulusIsBluetooth = value
        End Set
    End Property

    Friend Property Frequency() As UInt16
        Get
            Return mFrequency.Value
        End Get
        Set(ByVal value As UInt16)
            If Not mFrequency.SetValueTo(value) Then
                mFrequency.SetValueTo(FREQ_DEFAULT)
            End If
        End Set
    End Property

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

    ''' <summary>
    ''' Like the other level limits, this follows the current domain: 0 dBm0 for Bluetooth, 2.0 V
    ''' for analogue with Preset values.
    ''' </summary>
    Friend ReadOnly Property StartLevelUpperLim() As Single
        Get
            If (mStimulusIsBluetooth = True) Then
                Return mStartLevelBluetooth.UpperLimit
            Else
                Return mStartLevelAnalogue.UpperLimit
            End If
        End Get
    End Property

    Friend ReadOnly Property StartLevelLowerLim() As Single
        Get
            If (mStimulusIsBluetooth = True) Then
                Return mStartLevelBluetooth.LowerLimit
            Else
                Return mStartLevelAnalogue.LowerLimit
            End If
        End Get
    End Property

    Friend ReadOnly Property StopLevelUpperLim() As Single
        Get
            If (mStimulusIsBluetooth = True) Then
                Return mStopLevelBluetooth.UpperLimit
            Else
                Return mStopLevelAnalogue.UpperLimit
            End If
        End Get
    End Property

    Friend ReadOnly Property StopLevelLowerLim() As Single
        Get
            If (mStimulusIsBluetooth = True) Then
                Return mStopLevelBluetooth.LowerLimit
            Else
                Return mStopLevelAnalogue.LowerLimit
            End If
        End Get
    End Property

    Friend ReadOnly Property NumStepsUpperLim() As UInt16
        Get
            Return mNumberSteps.UpperLimit
        End Get
    End Property

    Friend ReadOnly Property NumStepsLowerLim() As UInt16
        Get
            Return mNumberSteps.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property MeasurementFrequencyUpperLim() As UInt16
        Get
            Return mFrequency.UpperLimit
        End Get
    End Property

    Friend ReadOnly Property MeasurementFrequencyLowerLim() As UInt16
        Get
            Return mFrequency.LowerLimit
        End Get
    End Property
#End Region

#Region "Validation"
    Private Function ValidateAvgNumInRange(ByVal newVal As Byte) As Boolean
        Return mAvgNum.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Used only after the range check passes, so for 2–128 it accepts 2, 4, 8, 16, 32, 64 and 128.
    ''' </summary>
    Private Function ValidateAvgNumIsPowerOf2(ByVal newVal As Byte) As Boolean
        Return Validate.IsPowerOf2(newVal)
    End Function

    Private Function ValidateStartLevelInRange(ByVal newVal As Single) As Boolean
        If (mStimulusIsBluetooth = True) Then
            Return mStartLevelBluetooth.IsInRange(newVal)
        Else
            Return mStartLevelAnalogue.IsInRange(newVal)
        End If
    End Function

    Private Function ValidateStopLevelInRange(ByVal newVal As Single) As Boolean
        If (mStimulusIsBluetooth = True) Then
            Return mStopLevelBluetooth.IsInRange(newVal)
        Else
            Return mStopLevelAnalogue.IsInRange(newVal)
        End If
    End Function

    Private Function ValidateStartStopLevelValid(ByVal startLevel As Single, ByVal stopLevel As Single) As Boolean
        ' Requires a strictly rising sweep: start -20, stop -20 gives CompareTo = 0, so the pair
        ' is rejected.
        Return (stopLevel.CompareTo(startLevel) > 0)
    End Function

    Private Function validateNumStepsInRange(ByVal newVal As UInt16) As Boolean
        Return mNumberSteps.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Has a side effect: the frequency lower limit is rewritten for this profile and FFT
    ''' resolution, and it stays in force for later Frequency assignments until Preset rebuilds
    ''' mFrequency.
    ''' </summary>
    Private Function validateFrequencyInRange(ByVal newval As UInt16, ByVal fftResolution As MT8855.FftResolution) As Boolean
        SetFrequencyLowerLimit(fftResolution)
        Return mFrequency.IsInRange(newval)
    End Function

    Private Sub SetFrequencyLowerLimit(ByVal fftResolution As MT8855.FftResolution)
        Dim LowerLimit As UInt16
        ' A2DP: Normal resolution gives 250 Hz, otherwise 150 Hz. Analogue: Normal gives 250 Hz,
        ' otherwise 150 Hz. Any other profile gives 300 Hz, whatever the resolution.
        If (mConfigProfile = TestSet.InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
            If fftResolution = MT8855.FftResolution.Normal Then
                LowerLimit = FREQ_A2DP_MIN_DEFAULT
            Else
                LowerLimit = FREQ_ANALOGUE_MIN_HIGH_RESOLUTION_DEFAULT
            End If
        ElseIf mConfigProfile = TestSet.InstrMeasurementConfiguration.ConfigProfileType.Analogue Then
            If fftResolution = MT8855.FftResolution.Normal Then
                LowerLimit = FREQ_ANALOGUE_MIN_LOW_RESOLUTION_DEFAULT
            Else
                LowerLimit = FREQ_ANALOGUE_MIN_HIGH_RESOLUTION_DEFAULT
            End If
        Else
            LowerLimit = FREQ_HSPHFP_MIN_DEFAULT
        End If
        ' Keeps the upper limit Preset chose for the profile; only the bottom moves.
        mFrequency.SetLimits(LowerLimit, mFrequency.UpperLimit)
    End Sub


#End Region

#Region "PublicMethods"

    ''' <summary>
    ''' Presets at once, so all NumericSetting fields exist before any property is used.
    ''' </summary>
    Public Sub New(ByVal configProfile As InstrMeasurementConfiguration.ConfigProfileType, ByRef usb As TestSet.UsbConnection)
        mConfigProfile = configProfile
        mUsbConnection = usb
        Preset()
    End Sub

    ''' <summary>
    ''' Builds new NumericSetting objects rather than resetting values, which also drops any lower
    ''' frequency limit left by an earlier validation.
    ''' </summary>
    Friend Sub Preset()

        mMeasUnits = MEAS_UNITS_DEFAULT
        mAvgState = AVG_STATE_DEFAULT
        mAvgNum = New NumericSetting(Of Byte, NumericSettingHelpers)(AVG_NUM_DEFAULT, AVG_NUM_LOWER_LIM_DEFAULT, AVG_NUM_UPPER_LIM_DEFAULT)

        ' Level limits depend on the stimulus source - bluetooth or analogue
        mStartLevelAnalogue = New NumericSetting(Of Single, NumericSettingHelpers)(START_LEVEL_ANALOGUE_DEFAULT, START_LEVEL_MIN_ANALOGUE_DEFAULT, START_LEVEL_MAX_ANALOGUE_DEFAULT)
        mStartLevelBluetooth = New NumericSetting(Of Single, NumericSettingHelpers)(START_LEVEL_BLUETOOTH_DEFAULT, START_LEVEL_MIN_BLUETOOTH_DEFAULT, START_LEVEL_MAX_BLUETOOTH_DEFAULT)
        mStopLevelAnalogue = New NumericSetting(Of Single, NumericSettingHelpers)(STOP_LEVEL_ANALOGUE_DEFAULT, STOP_LEVEL_MIN_ANALOGUE_DEFAULT, STOP_LEVEL_MAX_ANALOGUE_DEFAULT)
        mStopLevelBluetooth = New NumericSetting(Of Single, NumericSettingHelpers)(STOP_LEVEL_BLUETOOTH_DEFAULT, STOP_LEVEL_MIN_BLUETOOTH_DEFAULT, STOP_LEVEL_MAX_BLUETOOTH_DEFAULT)

        mStepSizeAnalogue = STEP_SIZE_ANALOGUE_DEFAULT
        mStepSizeBluetooth = STEP_SIZE_BLUETOOTH_DEFAULT

        mNumberSteps = New NumericSetting(Of UInt16, NumericSettingHelpers)(NUM_STEPS_DEFAULT, NUM_STEPS_MIN_DEFAULT, NUM_STEPS_MAX_DEFAULT)


        'Hands-free/headset frequency setting
        If (mConfigProfile = TestSet.InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then
            ' Hands-free/headset allows 300–1000 Hz, A2DP 250–5000 Hz, and any other profile
            ' 250–5000 Hz; all start at 997 Hz.
            mFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(FREQ_DEFAULT, FREQ_HSPHFP_MIN_DEFAULT, FREQ_HSPHFP_MAX_DEFAULT)
            ' A2dp frequency setting
        ElseIf (mConfigProfile = TestSet.InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
            mFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(FREQ_DEFAULT, FREQ_A2DP_MIN_DEFAULT, FREQ_A2DP_MAX_DEFAULT)
        Else
            mFrequency = New NumericSetting(Of UInt16, NumericSettingHelpers)(FREQ_DEFAULT, FREQ_ANALOGUE_MIN_LOW_RESOLUTION_DEFAULT, FREQ_ANALOGUE_MAX_DEFAULT)
        End If


        ' Only the analogue profile drives an analogue stimulus; A2DP and every other profile use
        ' Bluetooth levels.
        If (mConfigProfile = TestSet.InstrMeasurementConfiguration.ConfigProfileType.Analogue) Then
            mStimulusIsBluetooth = False
        ElseIf (mConfigProfile = TestSet.InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
            mStimulusIsBluetooth = True
        Else
            mStimulusIsBluetooth = True
        End If


    End Sub

    ''' <summary>
    ''' Checks every field and appends one entry to invalidList for each failure rather than
    ''' stopping at the first, so invalidList must already exist. Level limits come from the current
    ''' stimulus domain and frequency limits from the profile and fftResolution. Nothing is stored
    ''' except the frequency lower limit, which validateFrequencyInRange sets.
    ''' </summary>
    Friend Function ValidateConfiguration(ByVal newCfg As MT8855.ThdPlusNvsLevelMeasurementConfiguration, ByVal fftResolution As MT8855.FftResolution, ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean
        Dim valid As Boolean = True, startLevelLowerLimStr As String
        Dim startLevelUpperLimStr As String, stopLevelLowerLimStr As String, stopLevelUpperLimStr As String

        ' Range is checked first; the power-of-2 test runs only for in-range values. For example,
        ' 1 gives OutOfRange and 48 gives NotAPowerOf2.
        If Not ValidateAvgNumInRange(newCfg.averagingNumber) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNAveragingNumber, MT8855.SettingsStatusCode.OutOfRange, AvgNumLowerLim.ToString(), AvgNumUpperLim.ToString()))
            valid = False
        ElseIf Not ValidateAvgNumIsPowerOf2(newCfg.averagingNumber) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNAveragingNumber, MT8855.SettingsStatusCode.NotAPowerOf2, Nothing, Nothing))
            valid = False
        End If

        If Not ValidateStartLevelInRange(newCfg.StartLevel) Then
            If (mStimulusIsBluetooth = True) Then
                ' Limits are formatted in the unit of the active domain: dBFS strings for
                ' Bluetooth and volts strings for analogue.
                startLevelLowerLimStr = Convert.dBFSToString(StartLevelLowerLim)
                startLevelUpperLimStr = Convert.dBFSToString(StartLevelUpperLim)
            Else
                startLevelLowerLimStr = Convert.VoltsToString(StartLevelLowerLim)
                startLevelUpperLimStr = Convert.VoltsToString(StartLevelUpperLim)
            End If
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsLevelStartLevel, MT8855.SettingsStatusCode.OutOfRange, startLevelLowerLimStr, startLevelUpperLimStr))
            valid = False
        End If

        If Not ValidateStopLevelInRange(newCfg.StopLevel) Then
            If (mStimulusIsBluetooth = True) Then
                stopLevelLowerLimStr = Convert.dBFSToString(StopLevelLowerLim)
                stopLevelUpperLimStr = Convert.dBFSToString(StopLevelUpperLim)
            Else
                stopLevelLowerLimStr = Convert.VoltsToString(StopLevelLowerLim)
                stopLevelUpperLimStr = Convert.VoltsToString(StopLevelUpperLim)
            End If
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsLevelStopLevel, MT8855.SettingsStatusCode.OutOfRange, stopLevelLowerLimStr, stopLevelUpperLimStr))
            valid = False
        End If

        ' check that start level is less than stop level
        If Not ValidateStartStopLevelValid(newCfg.StartLevel, newCfg.StopLevel) Then
            ' Runs even if either level was already out of range, so one bad level can add two
            ' entries.
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsLevelStartStopLevel, MT8855.SettingsStatusCode.OrderIncorrect, Nothing, Nothing))
            valid = False
        End If

        ' Validation runs before the limit strings are built, so the message shows the lower limit
        ' already adjusted for fftResolution (for example 150 rather than 250 Hz).
        If Not validateFrequencyInRange(newCfg.frequency, fftResolution) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsLevelFrequency, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(MeasurementFrequencyLowerLim), Convert.FrequencyToString(MeasurementFrequencyUpperLim)))
            valid = False
        End If

        If Not validateNumStepsInRange(newCfg.NumberOfLevelSteps) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsLevelNumberOfLevelSteps, MT8855.SettingsStatusCode.OutOfRange, NumStepsLowerLim.ToString(), NumStepsUpperLim.ToString()))
            valid = False
        End If

        ' Also check if the step size is too small for the start/stop level. Only do this if we've got this far.
        If (valid = True) Then
            ' Reached only when every earlier check passed. The failure is reported against the
            ' number-of-steps setting with NotAllowed.
            If (newCfg.LevelStepSize < 0.001) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNvsLevelNumberOfLevelSteps, MT8855.SettingsStatusCode.NotAllowed, " is too high for this level range. Try reducing the number of steps.", Nothing))
                valid = False
            End If
        End If

        Return valid
    End Function


    ''' <summary>
    ''' Stores without validating and leaves the stimulus domain unchanged, so levels and step size
    ''' go into the current domain's copy. Frequency is checked against whatever lower limit the
    ''' last ValidateConfiguration left.
    ''' </summary>
    Friend Sub SetConfiguration(ByVal newCfg As MT8855.ThdPlusNvsLevelMeasurementConfiguration)
        MeasUnits = newCfg.resultUnits
        AvgState = newCfg.averagingEnabled
        AvgNum = newCfg.averagingNumber
        Frequency = newCfg.frequency
        StartLevel = newCfg.StartLevel
        StopLevel = newCfg.StopLevel
        StepSize = newCfg.LevelStepSize
        NumberOfSteps = newCfg.NumberOfLevelSteps
    End Sub

    ''' <summary>
    ''' Levels and limits are read from the current domain, and the domain flag is returned so the
    ''' caller knows which unit the levels are in.
    ''' </summary>
    Friend Sub GetConfiguration(ByRef cfg As MT8855.ThdPlusNvsLevelMeasurementConfiguration)
        cfg.resultUnits = MeasUnits
        cfg.averagingEnabled = AvgState
        cfg.averagingNumber = AvgNum
        cfg.StartLevel = StartLevel
        cfg.StopLevel = StopLevel
        cfg.NumberOfLevelSteps = NumberOfSteps
        cfg.frequency = Frequency
        cfg.stimulusIsBluetooth = StimulusIsBluetooth
    End Sub

    ''' <summary>
    ''' Returns NoTestSetConnected before touching the driver if the link is down or unidentified,
    ''' TestSetCommsFailure if the driver reports anything but Success, and Success otherwise.
    ''' </summary>
    Friend Function SendConfigToTestSet() As MT8855.StatusCode

        Dim status As MT8855xDriverAPI.UsbCmdStatusCode
        Dim cfg As MT8855xDriverAPI.ThdPlusNVsLevelMeasCfg

        ' VB Or evaluates both operands, so TestSetId is read even when Connected is already
        ' False.
        If (mUsbConnection.Connected = False) Or (mUsbConnection.TestSetId = TestSet.Identification.IdentificationHelper.IdentificationCodeType.CODE_UNKNOWN) Then
            Return MT8855.StatusCode.NoTestSetConnected
        End If

        ' Copy current config into driver config struct
        cfg.units = MeasUnitsInst
        ' Averaging settings:
        cfg.avgState = AvgStateInst
        cfg.avgNum = AvgNum
        cfg.freq = Frequency

        ' Level setting
        ' Levels setting: should be list of magnitudes (unsigned positive integers) in mV or 10ths of dBFS, depending
        ' whether we are measuring analogue in or bluetooth.
        ' Note adding one to number of steps, so that start and end levels are included
        cfg.numLevels = NumberOfSteps + 1
        Dim levelUsh As UInt16
        Dim levelSingle As Single
        If mStimulusIsBluetooth = True Then 'bt level setting is in dbfs
            levelSingle = StartLevel
            ' 201 elements (indices 0–200) hold the largest allowed step count of 200 plus the
            ' start level; entries past NumberOfSteps stay zero.
            ReDim cfg.levelList(200) 'redim array to max length (planned mNumberSteps.upperlimit to allow recreate bug)
            ' The level is scaled by 100 and its sign removed, then narrowed to UInt16: -20 dBm0
            ' becomes 2000, and the next default step, -19.6, becomes 1960.
            levelUsh = Math.Abs(StartLevel * 100) 'x100 due to  (dbm0.1) units
            cfg.levelList(0) = levelUsh
            For cnt As Integer = 1 To NumberOfSteps Step 1
                ' Each level is computed from StartLevel rather than by adding to the previous
                ' one, so rounding does not build up across steps.
                levelSingle = StartLevel + (cnt * StepSize)
                levelUsh = Math.Abs(levelSingle * 100) 'x100 due to  (dbm0.1) units
                cfg.levelList(cnt) = levelUsh
            Next
        Else
            Dim levelVolts As Single
            levelVolts = StartLevel
            ReDim cfg.levelList(200) 'redim array to max length (planned mNumberSteps.upperlimit to allow recreate bug)
            ' Writes the millivolt magnitude back through levelUsh: 0.001 V becomes 1 mV, and 2.0
            ' V becomes 2000 mV.
            Convert.VoltsToUnsignedMilliVolts(StartLevel, levelUsh, Convert.MilliVoltsResolution.One) 'analogue level is in volts, convert to mv
            cfg.levelList(0) = levelUsh
            For cnt As Integer = 1 To NumberOfSteps Step 1
                levelVolts = StartLevel + (cnt * StepSize)
                Convert.VoltsToUnsignedMilliVolts(levelVolts, levelUsh, Convert.MilliVoltsResolution.One)
                cfg.levelList(cnt) = levelUsh
            Next
        End If

        ' Addresses the test set by its identification code; the driver status becomes the public
        ' status below.
        status = MT8855xDriverAPI.ConfigureThdPlusNVsLevelMeas(mUsbConnection.TestSetId, cfg)

        If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
            Return MT8855.StatusCode.TestSetCommsFailure
        Else
            Return MT8855.StatusCode.Success
        End If
    End Function

#End Region

End Class
