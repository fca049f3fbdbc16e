Option Strict On

Imports Rendalor.SELNOVAN.MT8855x.Driver
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI
Imports Rendalor.SELNOVAN.MT8855x.TestSet.Exceptions
Imports System.Xml

''' <summary>
''' Each instance is bound to one profile and one USB connection for its whole life. Preset can
''' reset its values and sub-configurations, but it cannot change which profile or connection they
''' belong to.
''' </summary>
Friend Class InstrMeasurementConfiguration

    '----local constants-----
    Private Const REFERENCE_FREQ_DEFAULT As UShort = 997
    ''' <summary>
    ''' Lower bound of the reference frequency range for every profile. Only the upper bound varies
    ''' by profile, and Preset chooses it from the three constants below.
    ''' </summary>
    Private Const REFERENCE_FREQ_LOWER_LIM_DEFAULT As UShort = 20
    'profile specific
    Private Const REFERENCE_FREQ_UPPER_LIM_A2DP_DEFAULT As UShort = 20000
    ''' <summary>
    ''' Preset uses this upper limit for the HfHs profile, so there the reference frequency range
    ''' runs from 20 to 4000, and the 997 default still lies inside it.
    ''' </summary>
    Private Const REFERENCE_FREQ_UPPER_LIM_HFHS_DEFAULT As UShort = 4000
    ''' <summary>
    ''' Applied to every profile that is neither A2dp nor HfHs, because Preset's final Else branch
    ''' catches every other ConfigProfileType value.
    ''' </summary>
    Private Const REFERENCE_FREQ_UPPER_LIM_ANALOGUE_DEFAULT As UShort = 20000
    '
    Private Const FFT_RESOLUTION_DEFAULT As MT8855xDriverAPI.FftResolution = MT8855xDriverAPI.FftResolution.Normal
    '
    Private Const LEVEL_MEASUREMENT_STATE_DEFAULT As BinaryState = BinaryState.OnState
    ''' <summary>
    ''' Level (the line above) and THD+N start enabled after Preset. Together with FFT, these are
    ''' the only three measurements switched on by default.
    ''' </summary>
    Private Const THDN_MEASUREMENT_STATE_DEFAULT As BinaryState = BinaryState.OnState
    'profile specific
    Private Const FFT_MEASUREMENT_STATE_DEFAULT As BinaryState = BinaryState.OnState
    ''' <summary>
    ''' Initial state for every measurement that has no default of its own. THD, SINAD, stereo
    ''' separation, stereo phase, PESQ, frequency response and both THD+N sweeps all start off after
    ''' Preset.
    ''' </summary>
    Private Const GENERAL_MEASUREMENT_STATE_DEFAULT As BinaryState = BinaryState.OffState
    '
    Private Const LIMIT_CHECKING_STATE_DEFAULT As Boolean = False
    '
    Private Const REFERENCE_FREQ_NAME As String = "Reference Frequency"
    ''' <summary>
    ''' These display names are passed to UnhandledSettingsConversionException, so a failed
    ''' conversion in a property getter names the setting concerned. They are not the XML element
    ''' names declared further down.
    ''' </summary>
    Private Const FFT_RESOLUTION_NAME As String = "FFT Resolution"
    Private Const LEVEL_MEAS_ENABLED_NAME As String = "Level Measurement Enabled"
    Private Const THD_PLUS_N_MEAS_ENABLED_NAME As String = "THD+N Measurement Enabled"
    Private Const THD_MEAS_ENABLED_NAME As String = "THD Measurement Enabled"
    Private Const SINAD_MEAS_ENABLED_NAME As String = "SINAD Measurement Enabled"
    Private Const STEREO_SEP_MEAS_ENABLED_NAME As String = "Stereo Separation Measurement Enabled"
    Private Const STEREO_PHASE_MEAS_ENABLED_NAME As String = "Stereo Phase Measurement Enabled"
    Private Const PESQ_MEAS_ENABLED_NAME As String = "PESQ Measurement Enabled"
    Private Const FREQ_RESP_MEAS_ENABLED_NAME As String = "Frequency Response Measurement Enabled"
    Private Const FFT_MEAS_ENABLED_NAME As String = "FFT Measurement Enabled"
    Private Const THD_PLUS_N_VS_LEVEL_MEAS_ENABLED_NAME As String = "THD+N vs Level Measurement Enabled"
    Private Const THD_PLUS_N_VS_FREQ_MEAS_ENABLED_NAME As String = "THD+N vs Frequency Measurement Enabled"

    Private mCsvDelimiter As String = ","

    '----XML file measurement configuration-----

    Private Const mMeasurementConfigMaxElements As Integer = 11

    'element names
    Private Const mMeasurementConfigMeasurementEnabledElementName As String = "MeasurementEnabled"
    ''' <summary>
    ''' MeasurementSettings and MeasurementLimits, like the MeasurementEnabled, Averaging and
    ''' LimitChecking names around them, carry no measurement in their text. The per-measurement
    ''' section names further down, such as LevelMeasurementConfiguration, are what tell the
    ''' sections apart.
    ''' </summary>
    Private Const mMeasurementSettingsElementName As String = "MeasurementSettings"
    Private Const mMeasurementConfigAveragingEnabledElementName As String = "AveragingEnabled"
    Private Const mMeasurementConfigAveragingNumberElementName As String = "AveragingNumber"
    Private Const mMeasurementConfigLimitCheckingEnabledElementName As String = "LimitCheckingEnabled"
    Private Const mMeasurementLimitsElementName As String = "MeasurementLimits"

    ''' <summary>
    ''' Each MaxElements count pairs with the group of names declared after it. For example, the
    ''' numeric group lists exactly two child names, ReferenceFrequency and Resolution, matching
    ''' this count of 2.
    ''' </summary>
    Private Const mNumericMeasurementConfigMaxElements As Integer = 2
    Private Const mNumericMeasurementConfigElementName As String = "NumericMeasurementConfiguration"

    Private Const mNumericMeasurementConfigReferenceFrequencyElementName As String = "ReferenceFrequency"
    Private Const mNumericMeasurementConfigResolutionElementName As String = "Resolution"

    'Level
    Private Const mLevelMeasurementConfigMaxElements As Integer = 3
    Private Const mLevelMeasurementConfigElementName As String = "LevelMeasurementConfiguration"

    ''' <summary>
    ''' Eleven matches the eight FrequencyN and FrequencyNEnabled names below plus the shared
    ''' MeasurementEnabled, AveragingEnabled and AveragingNumber names declared above.
    ''' </summary>
    Private Const mLevelMeasurementSettingsMaxElements As Integer = 11

    Private Const mLevelMeasurementConfigFrequency1EnabledElementName As String = "Frequency1Enabled"
    Private Const mLevelMeasurementConfigFrequency1ElementName As String = "Frequency1"
    Private Const mLevelMeasurementConfigFrequency2EnabledElementName As String = "Frequency2Enabled"
    Private Const mLevelMeasurementConfigFrequency2ElementName As String = "Frequency2"
    Private Const mLevelMeasurementConfigFrequency3EnabledElementName As String = "Frequency3Enabled"
    Private Const mLevelMeasurementConfigFrequency3ElementName As String = "Frequency3"
    Private Const mLevelMeasurementConfigFrequency4EnabledElementName As String = "Frequency4Enabled"
    Private Const mLevelMeasurementConfigFrequency4ElementName As String = "Frequency4"

    ''' <summary>
    ''' Twelve limits: upper and lower reference frequency bounds for analogue and for Bluetooth
    ''' (four), followed by an upper and a lower bound for each of the four level frequencies
    ''' (eight).
    ''' </summary>
    Private Const mLevelMeasurementLimitsMaxElements As Integer = 12

    ''' <summary>
    ''' The analogue and Bluetooth pairs are stored under separate names. The level
    ''' sub-configuration is told which kind applies through the useBluetoothRefFreqLimits flag that
    ''' SetConfiguration computes.
    ''' </summary>
    Private Const mLevelMeasurementConfigReferenceFrequencyUpperLimitAnalogueElementName As String = "ReferenceFrequencyUpperLimitAnalogue"
    Private Const mLevelMeasurementConfigReferenceFrequencyLowerLimitAnalogueElementName As String = "ReferenceFrequencyLowerLimitAnalogue"
    Private Const mLevelMeasurementConfigReferenceFrequencyUpperLimitBluetoothElementName As String = "ReferenceFrequencyUpperLimitBluetooth"
    Private Const mLevelMeasurementConfigReferenceFrequencyLowerLimitBluetoothElementName As String = "ReferenceFrequencyLowerLimitBluetooth"
    Private Const mLevelMeasurementConfigFrequency1UpperLimitElementName As String = "Frequency1UpperLimit"
    Private Const mLevelMeasurementConfigFrequency1LowerLimitElementName As String = "Frequency1LowerLimit"
    Private Const mLevelMeasurementConfigFrequency2UpperLimitElementName As String = "Frequency2UpperLimit"
    Private Const mLevelMeasurementConfigFrequency2LowerLimitElementName As String = "Frequency2LowerLimit"
    Private Const mLevelMeasurementConfigFrequency3UpperLimitElementName As String = "Frequency3UpperLimit"
    Private Const mLevelMeasurementConfigFrequency3LowerLimitElementName As String = "Frequency3LowerLimit"
    Private Const mLevelMeasurementConfigFrequency4UpperLimitElementName As String = "Frequency4UpperLimit"
    Private Const mLevelMeasurementConfigFrequency4LowerLimitElementName As String = "Frequency4LowerLimit"

    'THD+N
    Private Const mThdPlusNMeasurementConfigMaxElements As Integer = 3
    Private Const mThdPlusNMeasurementConfigElementName As String = "ThdPlusNMeasurementConfiguration"

    Private Const mThdPlusNMeasurementSettingsMaxElements As Integer = 4
    ''' <summary>
    ''' This has the same text as the THD, THD+N vs level and THD+N vs frequency ResultUnits names,
    ''' so only the enclosing section element distinguishes them.
    ''' </summary>
    Private Const mThdPlusNMeasurementConfigResultUnitsElementName As String = "ResultUnits"

    Private Const mThdPlusNMeasurementLimitsMaxElements As Integer = 2
    ''' <summary>
    ''' UpperLimit and UpperLimitUnits also appear under THD, and UpperLimit appears again under
    ''' stereo phase and stereo separation, so the limit names are unique only within their section.
    ''' </summary>
    Private Const mThdPlusNMeasurementConfigUpperLimitElementName As String = "UpperLimit"
    Private Const mThdPlusNMeasurementConfigUpperLimitUnitsElementName As String = "UpperLimitUnits"

    'THD
    Private Const mThdMeasurementConfigMaxElements As Integer = 3
    Private Const mThdMeasurementConfigElementName As String = "ThdMeasurementConfiguration"

    Private Const mThdMeasurementSettingsMaxElements As Integer = 6
    Private Const mThdMeasurementConfigHarmonicSelectionElementName As String = "HarmonicSelection"
    Private Const mThdMeasurementConfigNumberOfHarmonicsElementName As String = "NumberOfHarmonics"
    Private Const mThdMeasurementConfigResultUnitsElementName As String = "ResultUnits"

    Private Const mThdMeasurementLimitsMaxElements As Integer = 2
    Private Const mThdMeasurementConfigUpperLimitElementName As String = "UpperLimit"
    Private Const mThdMeasurementConfigUpperLimitUnitsElementName As String = "UpperLimitUnits"

    'SINAD
    Private Const mSinadMeasurementConfigMaxElements As Integer = 3
    Private Const mSinadMeasurementConfigElementName As String = "SinadMeasurementConfiguration"

    Private Const mSinadMeasurementSettingsMaxElements As Integer = 3

    Private Const mSinadMeasurementLimitsMaxElements As Integer = 1

    ''' <summary>
    ''' SINAD's single-element limit group holds this lower limit, whereas stereo phase and stereo
    ''' separation each hold an upper limit in their single-element groups.
    ''' </summary>
    Private Const mSinadMeasurementConfigLowerLimitElementName As String = "LowerLimit"

    'Stereo Phase
    Private Const mStereoPhaseMeasurementConfigMaxElements As Integer = 3
    Private Const mStereoPhaseMeasurementConfigElementName As String = "StereoPhaseMeasurementConfiguration"

    Private Const mStereoPhaseMeasurementSettingsMaxElements As Integer = 3

    Private Const mStereoPhaseMeasurementLimitsMaxElements As Integer = 1
    Private Const mStereoPhaseMeasurementConfigUpperLimitElementName As String = "UpperLimit"

    'Stereo Separation
    Private Const mStereoSeparationMeasurementConfigMaxElements As Integer = 3
    Private Const mStereoSeparationMeasurementConfigElementName As String = "StereoSeparationMeasurementConfiguration"

    Private Const mStereoSeparationMeasurementSettingsMaxElements As Integer = 4
    Private Const mStereoSeparationMeasurementConfigMeasuredChannelElementName As String = "MeasuredChannel"

    Private Const mStereoSeparationMeasurementLimitsMaxElements As Integer = 1
    Private Const mStereoSeparationMeasurementConfigUpperLimitElementName As String = "UpperLimit"

    'Frequency Response
    Private Const mFrequencyResponseMeasurementConfigMaxElements As Integer = 3
    ''' <summary>
    ''' The text is FrequencyMeasurementConfiguration, which is shorter than the constant's name
    ''' suggests. Renaming the constant leaves the element text untouched, while editing the text
    ''' changes the element name itself.
    ''' </summary>
    Private Const mFrequencyResponseMeasurementConfigElementName As String = "FrequencyMeasurementConfiguration"

    Private Const mFrequencyResponseMeasurementSettingsMaxElements As Integer = 11
    Private Const mFrequencyResponseMeasurementConfigReferenceFrequencyElementName As String = "ReferenceFrequency"
    Private Const mFrequencyResponseMeasurementConfigSweepTypeElementName As String = "SweepType"
    Private Const mFrequencyResponseMeasurementConfigStartFrequencyElementName As String = "StartFrequency"
    Private Const mFrequencyResponseMeasurementConfigStopFrequencyElementName As String = "StopFrequency"
    Private Const mFrequencyResponseMeasurementConfigLinearStepSizeElementName As String = "LinearStepSize"
    Private Const mFrequencyResponseMeasurementConfigLogStepMultiplierElementName As String = "LogStepMultiplier"
    Private Const mFrequencyResponseMeasurementConfigFrequencyScaleElementName As String = "FrequencyScale"
    Private Const mFrequencyResponseMeasurementConfigNumberOfFrequencyStepsElementName As String = "NumberOfFrequencySteps"
    Private Const mFrequencyResponseMeasurementConfigFrequencyListElementName As String = "FrequencyList"

    ''' <summary>
    ''' Twenty-four limits: three segments, each with an upper and a lower line, and each line
    ''' described by a start limit, a stop limit, a start frequency and a stop frequency, giving 3 x
    ''' 2 x 4 = 24.
    ''' </summary>
    Private Const mFrequencyResponseMeasurementLimitsMaxElements As Integer = 24
    Private Const mFrequencyResponseMeasurementConfigSegment1UpperLimitStartElementName As String = "Segment1UpperLimitStart"
    Private Const mFrequencyResponseMeasurementConfigSegment1UpperLimitStopElementName As String = "Segment1UpperLimitStop"
    Private Const mFrequencyResponseMeasurementConfigSegment1UpperFrequencyStartElementName As String = "Segment1UpperFrequencyStart"
    Private Const mFrequencyResponseMeasurementConfigSegment1UpperFrequencyStopElementName As String = "Segment1UpperFrequencyStop"
    Private Const mFrequencyResponseMeasurementConfigSegment1LowerLimitStartElementName As String = "Segment1LowerLimitStart"
    Private Const mFrequencyResponseMeasurementConfigSegment1LowerLimitStopElementName As String = "Segment1LowerLimitStop"
    Private Const mFrequencyResponseMeasurementConfigSegment1LowerFrequencyStartElementName As String = "Segment1LowerFrequencyStart"
    Private Const mFrequencyResponseMeasurementConfigSegment1LowerFrequencyStopElementName As String = "Segment1LowerFrequencyStop"
    Private Const mFrequencyResponseMeasurementConfigSegment2UpperLimitStartElementName As String = "Segment2UpperLimitStart"
    Private Const mFrequencyResponseMeasurementConfigSegment2UpperLimitStopElementName As String = "Segment2UpperLimitStop"
    Private Const mFrequencyResponseMeasurementConfigSegment2UpperFrequencyStartElementName As String = "Segment2UpperFrequencyStart"
    Private Const mFrequencyResponseMeasurementConfigSegment2UpperFrequencyStopElementName As String = "Segment2UpperFrequencyStop"
    Private Const mFrequencyResponseMeasurementConfigSegment2LowerLimitStartElementName As String = "Segment2LowerLimitStart"
    Private Const mFrequencyResponseMeasurementConfigSegment2LowerLimitStopElementName As String = "Segment2LowerLimitStop"
    Private Const mFrequencyResponseMeasurementConfigSegment2LowerFrequencyStartElementName As String = "Segment2LowerFrequencyStart"
    Private Const mFrequencyResponseMeasurementConfigSegment2LowerFrequencyStopElementName As String = "Segment2LowerFrequencyStop"
    Private Const mFrequencyResponseMeasurementConfigSegment3UpperLimitStartElementName As String = "Segment3UpperLimitStart"
    Private Const mFrequencyResponseMeasurementConfigSegment3UpperLimitStopElementName As String = "Segment3UpperLimitStop"
    Private Const mFrequencyResponseMeasurementConfigSegment3UpperFrequencyStartElementName As String = "Segment3UpperFrequencyStart"
    Private Const mFrequencyResponseMeasurementConfigSegment3UpperFrequencyStopElementName As String = "Segment3UpperFrequencyStop"
    Private Const mFrequencyResponseMeasurementConfigSegment3LowerLimitStartElementName As String = "Segment3LowerLimitStart"
    Private Const mFrequencyResponseMeasurementConfigSegment3LowerLimitStopElementName As String = "Segment3LowerLimitStop"
    Private Const mFrequencyResponseMeasurementConfigSegment3LowerFrequencyStartElementName As String = "Segment3LowerFrequencyStart"
    Private Const mFrequencyResponseMeasurementConfigSegment3LowerFrequencyStopElementName As String = "Segment3LowerFrequencyStop"

    'FFT
    Private Const mFftMeasurementConfigMaxElements As Integer = 2
    Private Const mFftMeasurementConfigElementName As String = "FftMeasurementConfiguration"

    ''' <summary>
    ''' ToneFrequency is the FFT section's only settings name, and FFT declares no limits count,
    ''' unlike the other sections above.
    ''' </summary>
    Private Const mFftMeasurementSettingsMaxElements As Integer = 1
    Private Const mFftMeasurementConfigToneFrequencyElementName As String = "ToneFrequency"

    'THD+N vs Level
    Private Const mThdPlusNvsLevelMeasurementConfigMaxElements As Integer = 2
    Private Const mThdPlusNvsLevelMeasurementConfigElementName As String = "ThdPlusNvsLevelMeasurementConfiguration"

    Private Const mThdPlusNvsLevelMeasurementSettingsMaxElements As Integer = 11
    ''' <summary>
    ''' Start level, stop level and step size each have a separate units element, so the THD+N vs
    ''' level sweep is described by value and unit pairs rather than bare numbers.
    ''' </summary>
    Private Const mThdPlusNvsLevelMeasurementConfigFrequencyElementName As String = "Frequency"
    Private Const mThdPlusNvsLevelMeasurementConfigStartLevelElementName As String = "StartLevel"
    Private Const mThdPlusNvsLevelMeasurementConfigStartLevelUnitsElementName As String = "StartLevelUnits"
    Private Const mThdPlusNvsLevelMeasurementConfigStopLevelElementName As String = "StopLevel"
    Private Const mThdPlusNvsLevelMeasurementConfigStopLevelUnitsElementName As String = "StopLevelUnits"
    Private Const mThdPlusNvsLevelMeasurementConfigNumberOfLevelStepsElementName As String = "NumberOfLevelSteps"
    Private Const mThdPlusNvsLevelMeasurementConfigLevelStepSizeElementName As String = "LevelStepSize"
    Private Const mThdPlusNvsLevelMeasurementConfigLevelStepSizeUnitsElementName As String = "LevelStepSizeUnits"
    Private Const mThdPlusNvsLevelMeasurementConfigResultUnitsElementName As String = "ResultUnits"

    'THD+N vs Frequency
    Private Const mThdPlusNvsFrequencyMeasurementConfigMaxElements As Integer = 2
    Private Const mThdPlusNvsFrequencyMeasurementConfigElementName As String = "ThdPlusNvsFrequencyMeasurementConfiguration"

    Private Const mThdPlusNvsFrequencyMeasurementSettingsMaxElements As Integer = 9
    ''' <summary>
    ''' The THD+N vs frequency sweep holds the level fixed, with its own units, while the frequency
    ''' runs from StartFrequency to StopFrequency in the given number of steps or step size.
    ''' </summary>
    Private Const mThdPlusNvsFrequencyMeasurementConfigLevelElementName As String = "Level"
    Private Const mThdPlusNvsFrequencyMeasurementConfigLevelUnitsElementName As String = "LevelUnits"
    Private Const mThdPlusNvsFrequencyMeasurementConfigStartFrequencyElementName As String = "StartFrequency"
    Private Const mThdPlusNvsFrequencyMeasurementConfigStopFrequencyElementName As String = "StopFrequency"
    Private Const mThdPlusNvsFrequencyMeasurementConfigNumberOfFrequencyStepsElementName As String = "NumberOfFrequencySteps"
    Private Const mThdPlusNvsFrequencyMeasurementConfigFrequencyStepSizeElementName As String = "FrequencyStepSize"
    Private Const mThdPlusNvsFrequencyMeasurementConfigResultUnitsElementName As String = "ResultUnits"

    '----shared averaging defaults-----
    Friend Const MEAS_AVG_STATE_DEFAULT As BinaryState = BinaryState.OffState
    ''' <summary>
    ''' These averaging defaults are Friend and therefore visible across the assembly. Averaging
    ''' starts off, with 16 averages inside an allowed range of 2 to 128.
    ''' </summary>
    Friend Const MEAS_AVG_NUM_DEFAULT As Byte = 16
    Friend Const MEAS_AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2
    Friend Const MEAS_AVG_NUM_UPPER_LIM_DEFAULT As Byte = 128

    ''' <summary>
    ''' The same USB connection object is handed to every sub-configuration in Preset. Its Connected
    ''' flag and TestSetId decide whether settings are sent and which PESQ option checks apply.
    ''' </summary>
    Private mUsbConnection As UsbConnection
    Private mOptionControl As OptionControl
    ''' <summary>
    ''' Fixed at construction. Preset reads it to pick the reference frequency upper limit and
    ''' passes it to every sub-configuration.
    ''' </summary>
    Private mConfigProfile As ConfigProfileType
    ''' <summary>
    ''' Stays Nothing until BluetoothProfileConfiguration is assigned. The three Check functions
    ''' read it whenever mBluetoothConfigConnectionState is True, so it must be set before the
    ''' connection flag is.
    ''' </summary>
    Private mBluetoothProfileConfig As InstrBluetoothProfileConfiguration
    ''' <summary>
    ''' Selects the Bluetooth profile rules (True) or the analogue test set rules (False) in each
    ''' Check function and in FindReferenceFrequencyLevelValuesToUse.
    ''' </summary>
    Private mBluetoothConfigConnectionState As Boolean
    ''' <summary>
    ''' Read on the analogue branch of both stereo checks and on the microphone and input branches
    ''' of CheckPesqIsAllowed, so it must be assigned before those checks run.
    ''' </summary>
    Private mTestSetConfiguration As InstrTestSetConfiguration

    ''' <summary>
    ''' These three flags are cached by SettingsForceMeasStateUpdate and returned by the Applicable
    ''' properties. They start False, the Boolean default, until that method first runs.
    ''' </summary>
    Private mStereoPhaseMeasurementApplicable As Boolean
    Private mStereoSeparationMeasurementApplicable As Boolean
    Private mPesqMeasurementApplicable As Boolean

    ''' <summary>
    ''' Holds the value together with its profile-dependent range. Preset replaces it with a new
    ''' instance, so calling Preset discards any committed reference frequency.
    ''' </summary>
    Private mReferenceFrequency As NumericSetting(Of UShort, NumericSettingHelpers)
    ''' <summary>
    ''' Stored in the driver's enum so that SendConfigsToTestSet can pass it straight to
    ''' SetMeasurementResolution. FftResolution converts between this and the public MT8855 enum.
    ''' </summary>
    Private mFftResolution As MT8855xDriverAPI.FftResolution
    ''' <summary>
    ''' Every measurement flag is held as a driver BinaryState. The Boolean properties convert it
    ''' for callers, and the matching Inst properties hand the raw value to the driver.
    ''' </summary>
    Private mLevelMeasurementEnabled As BinaryState
    Private mThdPlusNMeasurementEnabled As BinaryState
    Private mThdMeasurementEnabled As BinaryState
    Private mSinadMeasurementEnabled As BinaryState
    Private mStereoSeparationMeasurementEnabled As BinaryState
    Private mStereoPhaseMeasurementEnabled As BinaryState
    Private mPesqMeasurementEnabled As BinaryState
    Private mFrequencyResponseMeasurementEnabled As BinaryState
    Private mFftMeasurementEnabled As BinaryState
    Private mThdPlusNvsLevelMeasurementEnabled As BinaryState
    Private mThdPlusNvsFrequencyMeasurementEnabled As BinaryState

    ''' <summary>
    ''' One sub-configuration per measurement, each owning that measurement's detailed settings and
    ''' limits along with its own validation and USB send. Preset rebuilds all of them.
    ''' </summary>
    Private mLevelMeasurementConfiguration As LevelMeasConfiguration
    Private mSinadMeasurementConfiguration As SinadMeasConfiguration
    Private mThdMeasurementConfiguration As ThdMeasConfiguration
    Private mThdPlusNMeasurementConfiguration As ThdPlusNMeasConfiguration
    Private mStereoSeparationMeasurementConfiguration As StereoSeparationMeasConfiguration
    Private mStereoPhaseMeasurementConfiguration As StereoPhaseMeasConfiguration
    Private mPesqMeasurementConfiguration As PesqMeasConfiguration
    Private mFftMeasurementConfiguration As FftMeasConfiguration
    Private mThdPlusNvsLevelMeasurementConfiguration As ThdPlusNvsLevelMeasConfiguration
    Private mThdPlusNvsFrequencyMeasurementConfiguration As ThdPlusNvsFreqMeasConfiguration
    ''' <summary>
    ''' Declared Friend rather than Private, so other code in the assembly can reach the frequency
    ''' response sub-configuration directly, not only through FrequencyResponseMeasurementLimits.
    ''' </summary>
    Friend mFrequencyResponseMeasurementConfiguration As FreqResponseMeasConfiguration

    ''' <summary>
    ''' Writes the same flag into both THD+N sweep sub-configurations. Preset creates new ones, so
    ''' the flag has to be set again after any Preset.
    ''' </summary>
    Friend WriteOnly Property ThdPlusNvsMeasurementsStimulusIsBluetooth() As Boolean
        Set(ByVal value As Boolean)
            mThdPlusNvsLevelMeasurementConfiguration.StimulusIsBluetooth = value
            mThdPlusNvsFrequencyMeasurementConfiguration.StimulusIsBluetooth = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the flag. Applicability is not recomputed until SettingsForceMeasStateUpdate is
    ''' called, so set the profile and test set configuration first and then call that method.
    ''' </summary>
    Friend WriteOnly Property BluetoothConnectionState() As Boolean
        Set(ByVal value As Boolean)
            mBluetoothConfigConnectionState = value
        End Set
    End Property

    ''' <summary>
    ''' Besides storing the profile, this forwards it to the PESQ sub-configuration so that object
    ''' can update its required calibration settings. The PESQ object exists from the constructor's
    ''' Preset onward, but a later Preset replaces it, so the profile must be pushed again
    ''' afterwards.
    ''' </summary>
    Friend WriteOnly Property BluetoothProfileConfiguration() As InstrBluetoothProfileConfiguration
        Set(ByVal value As InstrBluetoothProfileConfiguration)
            mBluetoothProfileConfig = value
            mPesqMeasurementConfiguration.UpdateRequiredCalSettings(mBluetoothProfileConfig)
        End Set
    End Property

    ''' <summary>
    ''' Works the same way as the profile setter. The test set configuration is also forwarded to
    ''' the PESQ sub-configuration, and it is lost from there if Preset runs afterwards.
    ''' </summary>
    Friend WriteOnly Property TestSetConfiguration() As InstrTestSetConfiguration
        Set(ByVal value As InstrTestSetConfiguration)
            mTestSetConfiguration = value
            mPesqMeasurementConfiguration.UpdateRequiredCalSettings(mTestSetConfiguration)
        End Set
    End Property

    ''' <summary>
    ''' Gives outside code write access to the otherwise private enable setter, without the
    ''' applicability check or validation that SetConfiguration performs.
    ''' </summary>
    Friend WriteOnly Property ModifyStereoSeparationEnable() As Boolean
        Set(ByVal value As Boolean)
            StereoSeparationMeasurementEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the stereo phase flag directly, with no check against CheckStereoPhaseIsAllowed and
    ''' no update event raised.
    ''' </summary>
    Friend WriteOnly Property ModifyStereoPhaseEnable() As Boolean
        Set(ByVal value As Boolean)
            StereoPhaseMeasurementEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Reflects the result of the most recent SettingsForceMeasStateUpdate call, not the current
    ''' profile. It only follows a profile change once that method has been called again.
    ''' </summary>
    Friend ReadOnly Property StereoSeparationMeasurementApplicable() As Boolean
        Get
            Return mStereoSeparationMeasurementApplicable
        End Get
    End Property

    Friend ReadOnly Property StereoPhaseMeasurementApplicable() As Boolean
        Get
            Return mStereoPhaseMeasurementApplicable
        End Get
    End Property

    ''' <summary>
    ''' Like the stereo flags, this is cached by SettingsForceMeasStateUpdate. It is False whenever
    ''' no Bluetooth connection was reported at the last update.
    ''' </summary>
    Friend ReadOnly Property PesqMeasurementApplicable() As Boolean
        Get
            Return mPesqMeasurementApplicable
        End Get
    End Property

    ''' <summary>
    ''' Reads the NumericSetting's value. The setter is Private, so after construction only
    ''' SetConfiguration changes the reference frequency.
    ''' </summary>
    Friend Property ReferenceFrequency() As UShort
        Get
            Return mReferenceFrequency.Value
        End Get
        Private Set(ByVal value As UShort)
            ' When SetValueTo returns False, the setting is forced to 997 rather than kept at its
            ' earlier value. SetConfiguration assigns only after IsInRange has passed, so this
            ' path matters only if SetValueTo rejects a value that IsInRange accepted.
            If Not mReferenceFrequency.SetValueTo(value) Then
                mReferenceFrequency.SetValueTo(REFERENCE_FREQ_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' These range ends build the OutOfRange entry in SetConfiguration. With the A2dp profile they
    ''' are 20 and 20000, and with HfHs they are 20 and 4000.
    ''' </summary>
    Friend ReadOnly Property ReferenceFrequencyLowerLim() As UShort
        Get
            Return mReferenceFrequency.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property ReferenceFrequencyUpperLim() As UShort
        Get
            Return mReferenceFrequency.UpperLimit
        End Get
    End Property

    ''' <summary>
    ''' Converts between the public MT8855 enum and the driver enum. Only High and Normal are mapped
    ''' on either side.
    ''' </summary>
    Friend Property FftResolution() As MT8855.FftResolution
        Get
            If mFftResolution = MT8855xDriverAPI.FftResolution.High Then
                Return MT8855.FftResolution.High
            ElseIf mFftResolution = MT8855xDriverAPI.FftResolution.Normal Then
                Return MT8855.FftResolution.Normal
            Else
                ' The setter and Preset only ever store High or Normal, but any other driver value
                ' is still rejected here, with the FFT resolution display name in the exception.
                Throw New UnhandledSettingsConversionException(FFT_RESOLUTION_NAME)
            End If
        End Get
        Private Set(ByVal value As MT8855.FftResolution)
            If value = MT8855.FftResolution.High Then
                mFftResolution = MT8855xDriverAPI.FftResolution.High
            ElseIf value = MT8855.FftResolution.Normal Then
                mFftResolution = MT8855xDriverAPI.FftResolution.Normal
            Else
                ' Any public value other than High or Normal is stored as Normal instead of
                ' raising, unlike the getter, which throws for unmapped values.
                mFftResolution = MT8855xDriverAPI.FftResolution.Normal
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hands the raw driver value to SendConfigsToTestSet without converting through the public
    ''' enum.
    ''' </summary>
    Private ReadOnly Property FftResolutionInst() As MT8855xDriverAPI.FftResolution
        Get
            Return mFftResolution
        End Get
    End Property

    ''' <summary>
    ''' Maps the BinaryState flag to a Boolean. The same getter and setter pattern repeats below for
    ''' every measurement flag, each naming its own setting in the exception.
    ''' </summary>
    Friend Property LevelMeasurementEnabled() As Boolean
        Get
            If mLevelMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mLevelMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                ' Reachable only if the field holds a BinaryState other than On or Off. The setter
                ' below and Preset only ever write those two.
                Throw New UnhandledSettingsConversionException(LEVEL_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mLevelMeasurementEnabled = BinaryState.OnState
            Else
                mLevelMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes the unconverted state to SetMeasurementState in SendConfigsToTestSet, at step 2 of
    ''' its sequence.
    ''' </summary>
    Private ReadOnly Property LevelMeasurementEnabledInst() As BinaryState
        Get
            Return mLevelMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' THD+N is on by default and is committed from newCfg by SetConfiguration. Before that, its
    ''' frequency was checked against the reference frequency and resolution.
    ''' </summary>
    Friend Property ThdPlusNMeasurementEnabled() As Boolean
        Get
            If mThdPlusNMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mThdPlusNMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(THD_PLUS_N_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mThdPlusNMeasurementEnabled = BinaryState.OnState
            Else
                mThdPlusNMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property ThdPlusNMeasurementEnabledInst() As BinaryState
        Get
            Return mThdPlusNMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' Enabling THD in SetConfiguration also updates the THD sub-configuration's harmonic limits
    ''' for the new reference frequency, before validation runs.
    ''' </summary>
    Friend Property ThdMeasurementEnabled() As Boolean
        Get
            If mThdMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mThdMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(THD_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mThdMeasurementEnabled = BinaryState.OnState
            Else
                mThdMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property ThdMeasurementEnabledInst() As BinaryState
        Get
            Return mThdMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' SINAD, like THD and THD+N, is rejected in SetConfiguration when the sub-configuration
    ''' reports that the reference frequency is out of range.
    ''' </summary>
    Friend Property SinadMeasurementEnabled() As Boolean
        Get
            If mSinadMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mSinadMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(SINAD_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mSinadMeasurementEnabled = BinaryState.OnState
            Else
                mSinadMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property SinadMeasurementEnabledInst() As BinaryState
        Get
            Return mSinadMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' Changed by SetConfiguration, by ModifyStereoSeparationEnable, and forced off by
    ''' SettingsForceMeasStateUpdate when the current setup does not allow stereo separation.
    ''' </summary>
    Friend Property StereoSeparationMeasurementEnabled() As Boolean
        Get
            If mStereoSeparationMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mStereoSeparationMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(STEREO_SEP_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mStereoSeparationMeasurementEnabled = BinaryState.OnState
            Else
                mStereoSeparationMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property StereoSeparationMeasurementEnabledInst() As BinaryState
        Get
            Return mStereoSeparationMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' Changed by SetConfiguration and ModifyStereoPhaseEnable, and forced off by
    ''' SettingsForceMeasStateUpdate when CheckStereoPhaseIsAllowed returns False.
    ''' </summary>
    Friend Property StereoPhaseMeasurementEnabled() As Boolean
        Get
            If mStereoPhaseMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mStereoPhaseMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(STEREO_PHASE_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mStereoPhaseMeasurementEnabled = BinaryState.OnState
            Else
                mStereoPhaseMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property StereoPhaseMeasurementEnabledInst() As BinaryState
        Get
            Return mStereoPhaseMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' Forced off by SettingsForceMeasStateUpdate when not allowed. SetConfiguration also stores it
    ''' as False when a connected test set lacks the PESQ option, whatever was requested.
    ''' </summary>
    Friend Property PesqMeasurementEnabled() As Boolean
        Get
            If mPesqMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mPesqMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(PESQ_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mPesqMeasurementEnabled = BinaryState.OnState
            Else
                mPesqMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property PesqMeasurementEnabledInst() As BinaryState
        Get
            Return mPesqMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' Frequency response is off by default. Its sub-configuration is validated and stored with
    ''' both settings and limits.
    ''' </summary>
    Friend Property FrequencyResponseMeasurementEnabled() As Boolean
        Get
            If mFrequencyResponseMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mFrequencyResponseMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(FREQ_RESP_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mFrequencyResponseMeasurementEnabled = BinaryState.OnState
            Else
                mFrequencyResponseMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property FrequencyResponseMeasurementEnabledInst() As BinaryState
        Get
            Return mFrequencyResponseMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' FFT is on by default, and its sub-configuration is stored in SetConfiguration without a
    ''' validation block of its own.
    ''' </summary>
    Friend Property FftMeasurementEnabled() As Boolean
        Get
            If mFftMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mFftMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(FFT_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mFftMeasurementEnabled = BinaryState.OnState
            Else
                mFftMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the frequency response sub-configuration's Limits object as it stands, without
    ''' copying it through GetConfiguration.
    ''' </summary>
    Friend ReadOnly Property FrequencyResponseMeasurementLimits() As FreqResponseMeasurementLimits
        Get
            Return mFrequencyResponseMeasurementConfiguration.Limits
        End Get
    End Property

    Private ReadOnly Property FftMeasurementEnabledInst() As BinaryState
        Get
            Return mFftMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' Both THD+N sweeps are off by default. Their sub-configurations are validated against
    ''' newCfg's FFT resolution.
    ''' </summary>
    Friend Property ThdPlusNvsLevelMeasurementEnabled() As Boolean
        Get
            If mThdPlusNvsLevelMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mThdPlusNvsLevelMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(THD_PLUS_N_VS_LEVEL_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mThdPlusNvsLevelMeasurementEnabled = BinaryState.OnState
            Else
                mThdPlusNvsLevelMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property ThdPlusNvsLevelMeasurementEnabledInst() As BinaryState
        Get
            Return mThdPlusNvsLevelMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' Sent to the test set at step 11 of SendConfigsToTestSet, immediately before the PESQ state.
    ''' </summary>
    Friend Property ThdPlusNvsFrequencyMeasurementEnabled() As Boolean
        Get
            If mThdPlusNvsFrequencyMeasurementEnabled = BinaryState.OffState Then
                Return False
            ElseIf mThdPlusNvsFrequencyMeasurementEnabled = BinaryState.OnState Then
                Return True
            Else
                Throw New UnhandledSettingsConversionException(THD_PLUS_N_VS_FREQ_MEAS_ENABLED_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
                mThdPlusNvsFrequencyMeasurementEnabled = BinaryState.OnState
            Else
                mThdPlusNvsFrequencyMeasurementEnabled = BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property ThdPlusNvsFrequencyMeasurementEnabledInst() As BinaryState
        Get
            Return mThdPlusNvsFrequencyMeasurementEnabled
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the NumericSetting built in Preset, whose limits are 20 and the profile's upper
    ''' limit.
    ''' </summary>
    Private Function ValidateReferenceFrequency(ByVal newVal As UShort) As Boolean
        Return mReferenceFrequency.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' The result is assigned to the function name, so a profile or audio type not listed in either
    ''' Select leaves the default False. Stereo separation is allowed only for A2DP over Bluetooth
    ''' or for a stereo analogue setup.
    ''' </summary>
    Private Function CheckStereoSeparationIsAllowed() As Boolean
        If mBluetoothConfigConnectionState Then
            ' Reads the profile object, which therefore has to be assigned whenever the connection
            ' flag is True.
            Select Case mBluetoothProfileConfig.ProfileType
                Case MT8855.BluetoothProfileType.A2dp
                    CheckStereoSeparationIsAllowed = True
                Case MT8855.BluetoothProfileType.Hfp, MT8855.BluetoothProfileType.Hsp, MT8855.BluetoothProfileType.ScoEscoOnly
                    CheckStereoSeparationIsAllowed = False
            End Select
        Else
            ' On the analogue path both mono variants disallow separation, whereas
            ' CheckStereoPhaseIsAllowed accepts MonoTwoSpeakers.
            Select Case mTestSetConfiguration.AnalogueAudioType
                Case MT8855.AnalogueAudioType.MonoOneSpeaker
                    CheckStereoSeparationIsAllowed = False
                Case MT8855.AnalogueAudioType.MonoTwoSpeakers
                    CheckStereoSeparationIsAllowed = False
                Case MT8855.AnalogueAudioType.Stereo
                    CheckStereoSeparationIsAllowed = True
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns True for A2DP; for SCO/eSCO-only as generator with TwoSpeakers; for HFP or HSP as
    ''' audio gateway with TwoSpeakers; and for analogue MonoTwoSpeakers or Stereo. Every other
    ''' path, including enum values not listed, reaches the final Return False.
    ''' </summary>
    Private Function CheckStereoPhaseIsAllowed() As Boolean
        If mBluetoothConfigConnectionState Then
            Select Case mBluetoothProfileConfig.ProfileType
                Case MT8855.BluetoothProfileType.A2dp
                    Return True
                Case MT8855.BluetoothProfileType.ScoEscoOnly
                    ' For SCO/eSCO-only, the test set function decides first. As analyser the
                    ' answer is False whatever the measurement target, and as generator the target
                    ' decides.
                    Select Case mBluetoothProfileConfig.TestSetFunction
                        Case MT8855.TestSetFunction.Analyser
                            Return False
                        Case MT8855.TestSetFunction.Generator
                            Select Case mBluetoothProfileConfig.DutMeasurementTarget
                                Case MT8855.DutMeasurementTarget.Microphone
                                    Return False
                                Case MT8855.DutMeasurementTarget.OneSpeaker
                                    Return False
                                Case MT8855.DutMeasurementTarget.TwoSpeakers
                                    Return True
                            End Select
                    End Select
                Case MT8855.BluetoothProfileType.Hfp, MT8855.BluetoothProfileType.Hsp
                    ' HFP and HSP are decided by the HS/HF role rather than the test set function.
                    ' In the Device role the answer is False whatever the target.
                    Select Case mBluetoothProfileConfig.TestSetHsHfRole
                        Case MT8855.HsHfTestSetRole.AudioGateway
                            Select Case mBluetoothProfileConfig.DutMeasurementTarget
                                Case MT8855.DutMeasurementTarget.Microphone
                                    Return False
                                Case MT8855.DutMeasurementTarget.OneSpeaker
                                    Return False
                                Case MT8855.DutMeasurementTarget.TwoSpeakers
                                    Return True
                            End Select
                        Case MT8855.HsHfTestSetRole.Device
                            Return False
                    End Select
            End Select
        Else
            Select Case mTestSetConfiguration.AnalogueAudioType
                Case MT8855.AnalogueAudioType.MonoOneSpeaker
                    Return False
                Case MT8855.AnalogueAudioType.MonoTwoSpeakers
                    Return True
                Case MT8855.AnalogueAudioType.Stereo
                    Return True
            End Select
        End If
        ' Catches every combination for which none of the Select blocks above returned.
        Return False
    End Function

    ''' <summary>
    ''' Conditions are tested in order and the first match decides. Example: HFP, audio gateway
    ''' role, target OneSpeaker, analogue input Off. It is not A2DP, not Device and not Microphone,
    ''' so the final input check returns False.
    ''' </summary>
    Private Function CheckPesqIsAllowed() As Boolean
        If Not mBluetoothConfigConnectionState Then
            Return False
        ElseIf mBluetoothProfileConfig.ProfileType = MT8855.BluetoothProfileType.A2dp Then
            Return False
        ElseIf mBluetoothProfileConfig.TestSetHsHfRole = MT8855.HsHfTestSetRole.Device Then
            Return False
        ElseIf mBluetoothProfileConfig.DutMeasurementTarget = MT8855.DutMeasurementTarget.Microphone Then
            ' When the DUT microphone is the target, the analogue output type decides. For any
            ' other target the analogue input type is checked instead.
            If mTestSetConfiguration.AnalogueAudioOutputType = MT8855.TestSetOutputMode.Off Then
                Return False
            Else
                Return True
            End If
        ElseIf mTestSetConfiguration.AnalogueAudioInputType = MT8855.TestSetInputSource.Off Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Selects the Bluetooth pair of reference frequency level limits in four cases: A2DP with the
    ''' test set as sink; HFP or HSP in the Device role with the analyser function; HFP or HSP as
    ''' audio gateway measuring the microphone; and SCO/eSCO-only as analyser. Disconnected, or any
    ''' other combination, yields the analogue pair.
    ''' </summary>
    Private Function FindReferenceFrequencyLevelValuesToUse(ByVal bluetoothConfigConnectionState As Boolean, ByVal bluetoothProfileConfig As InstrBluetoothProfileConfiguration) As Boolean
        ' Starts False, so the disconnected case and every unmatched profile fall through to the
        ' analogue limits. Only the parameters are read, not the fields.
        Dim useBluetoothValues As Boolean = False

        If bluetoothConfigConnectionState Then
            If bluetoothProfileConfig.ProfileType = MT8855.BluetoothProfileType.A2dp AndAlso bluetoothProfileConfig.TestSetA2dpRole = MT8855.A2dpTestSetRole.Sink Then
                useBluetoothValues = True
            ElseIf (bluetoothProfileConfig.ProfileType = MT8855.BluetoothProfileType.Hfp Or bluetoothProfileConfig.ProfileType = MT8855.BluetoothProfileType.Hsp) AndAlso bluetoothProfileConfig.TestSetHsHfRole = MT8855.HsHfTestSetRole.Device AndAlso bluetoothProfileConfig.TestSetFunction = MT8855.TestSetFunction.Analyser Then
                useBluetoothValues = True
            ElseIf (bluetoothProfileConfig.ProfileType = MT8855.BluetoothProfileType.Hfp Or bluetoothProfileConfig.ProfileType = MT8855.BluetoothProfileType.Hsp) AndAlso bluetoothProfileConfig.TestSetHsHfRole = MT8855.HsHfTestSetRole.AudioGateway AndAlso bluetoothProfileConfig.DutMeasurementTarget = MT8855.DutMeasurementTarget.Microphone Then
                useBluetoothValues = True
            ElseIf bluetoothProfileConfig.ProfileType = MT8855.BluetoothProfileType.ScoEscoOnly AndAlso bluetoothProfileConfig.TestSetFunction = MT8855.TestSetFunction.Analyser Then
                useBluetoothValues = True
            End If
        End If

        Return useBluetoothValues
    End Function

    ''' <summary>
    ''' Stores the connection, option control and profile, then calls Preset to build every default
    ''' and sub-configuration. The ByRef parameters are only read and copied into fields here.
    ''' </summary>
    Public Sub New(ByVal configType As ConfigProfileType, ByRef usb As UsbConnection, ByRef optControl As OptionControl)
        mUsbConnection = usb
        mOptionControl = optControl
        mConfigProfile = configType
        Preset()
    End Sub

    ''' <summary>
    ''' Raised after a successful commit in SetConfiguration and on UpdateObservers, each time
    ''' carrying a newly built configuration filled by GetConfiguration.
    ''' </summary>
    Public Event MeasurementConfigurationUpdated As MeasurementConfigurationUpdatedHandler
    ''' <summary>
    ''' Raised on every call to SettingsForceMeasStateUpdate, whether or not any applicability
    ''' actually changed.
    ''' </summary>
    Public Event ApplicableMeasurementsChanged As ApplicableMeasurementsChangedEventHandler

    ''' <summary>
    ''' Resets everything to the defaults for the stored profile. Because it creates new
    ''' sub-configurations, anything pushed into them earlier, such as the PESQ calibration inputs
    ''' and the THD+N stimulus flag, is lost and must be pushed again.
    ''' </summary>
    Friend Sub Preset()
        Dim upperLim As UShort

        ' Picks the reference frequency upper limit: 20000 for A2dp, 4000 for HfHs, and 20000 for
        ' anything else.
        If mConfigProfile = ConfigProfileType.A2dp Then
            upperLim = REFERENCE_FREQ_UPPER_LIM_A2DP_DEFAULT
        ElseIf mConfigProfile = ConfigProfileType.HfHs Then
            upperLim = REFERENCE_FREQ_UPPER_LIM_HFHS_DEFAULT
        Else
            upperLim = REFERENCE_FREQ_UPPER_LIM_ANALOGUE_DEFAULT
        End If

        ' Default 997 within a range of 20 to upperLim. For each of the three upper limits, the
        ' default lies inside the range.
        mReferenceFrequency = New NumericSetting(Of UShort, NumericSettingHelpers)(REFERENCE_FREQ_DEFAULT, REFERENCE_FREQ_LOWER_LIM_DEFAULT, upperLim)
        mFftResolution = FFT_RESOLUTION_DEFAULT

        mLevelMeasurementEnabled = LEVEL_MEASUREMENT_STATE_DEFAULT
        mThdPlusNMeasurementEnabled = THDN_MEASUREMENT_STATE_DEFAULT
        mThdMeasurementEnabled = GENERAL_MEASUREMENT_STATE_DEFAULT
        mSinadMeasurementEnabled = GENERAL_MEASUREMENT_STATE_DEFAULT
        mStereoSeparationMeasurementEnabled = GENERAL_MEASUREMENT_STATE_DEFAULT
        mStereoPhaseMeasurementEnabled = GENERAL_MEASUREMENT_STATE_DEFAULT
        mPesqMeasurementEnabled = GENERAL_MEASUREMENT_STATE_DEFAULT
        mFrequencyResponseMeasurementEnabled = GENERAL_MEASUREMENT_STATE_DEFAULT
        mFftMeasurementEnabled = FFT_MEASUREMENT_STATE_DEFAULT
        mThdPlusNvsLevelMeasurementEnabled = GENERAL_MEASUREMENT_STATE_DEFAULT
        mThdPlusNvsFrequencyMeasurementEnabled = GENERAL_MEASUREMENT_STATE_DEFAULT

        ' Every sub-configuration receives the same profile and USB connection. Only the PESQ one
        ' also receives the option control.
        mLevelMeasurementConfiguration = New LevelMeasConfiguration(mConfigProfile, mUsbConnection)
        mThdPlusNMeasurementConfiguration = New ThdPlusNMeasConfiguration(mConfigProfile, mUsbConnection)
        mThdMeasurementConfiguration = New ThdMeasConfiguration(mConfigProfile, mUsbConnection)
        mSinadMeasurementConfiguration = New SinadMeasConfiguration(mConfigProfile, mUsbConnection)
        mStereoSeparationMeasurementConfiguration = New StereoSeparationMeasConfiguration(mConfigProfile, mUsbConnection)
        mStereoPhaseMeasurementConfiguration = New StereoPhaseMeasConfiguration(mConfigProfile, mUsbConnection)
        mPesqMeasurementConfiguration = New PesqMeasConfiguration(mConfigProfile, mUsbConnection, mOptionControl)
        mFftMeasurementConfiguration = New FftMeasConfiguration(mConfigProfile, mUsbConnection)
        mThdPlusNvsLevelMeasurementConfiguration = New ThdPlusNvsLevelMeasConfiguration(mConfigProfile, mUsbConnection)
        mThdPlusNvsFrequencyMeasurementConfiguration = New ThdPlusNvsFreqMeasConfiguration(mConfigProfile, mUsbConnection)
        mFrequencyResponseMeasurementConfiguration = New FreqResponseMeasConfiguration(mConfigProfile, mUsbConnection)
    End Sub

    ''' <summary>
    ''' Recomputes which stereo and PESQ measurements the current setup allows, and disables any
    ''' that are not allowed. Returns True when at least one of the three is disallowed, even if it
    ''' was already off, so True means a disable was applied, not that a value changed.
    ''' </summary>
    Friend Function SettingsForceMeasStateUpdate() As Boolean
        Dim stateChanged As Boolean = False

        If CheckStereoSeparationIsAllowed() Then
            mStereoSeparationMeasurementApplicable = True
        Else
            ' Uses the private setter directly, so no validation runs and no
            ' MeasurementConfigurationUpdated event is raised. Callers can use UpdateObservers to
            ' publish the result.
            StereoSeparationMeasurementEnabled = False
            mStereoSeparationMeasurementApplicable = False
            stateChanged = True
        End If

        If CheckStereoPhaseIsAllowed() Then
            mStereoPhaseMeasurementApplicable = True
        Else
            StereoPhaseMeasurementEnabled = False
            mStereoPhaseMeasurementApplicable = False
            stateChanged = True
        End If

        If CheckPesqIsAllowed() Then
            mPesqMeasurementApplicable = True
        Else
            PesqMeasurementEnabled = False
            mPesqMeasurementApplicable = False
            stateChanged = True
        End If

        ' Listeners can re-read the three Applicable properties. The event fires even when all
        ' three are still allowed.
        OnApplicableMeasurementsChanged(EventArgs.Empty)

        Return stateChanged
    End Function

    ''' <summary>
    ''' Validates newCfg and commits it when it is valid and validateOnly is False. invalidList must
    ''' be a list supplied by the caller. Entries are appended and the list is never cleared, so
    ''' earlier contents stay. Any failure sets status to InvalidSetting and blocks the commit, but
    ''' validation continues so that every problem is reported.
    ''' </summary>
    Public Function SetConfiguration(ByVal newCfg As MT8855.MeasurementConfiguration, ByVal validateOnly As Boolean, ByVal settingsId As MT8855.MeasurementValidationSettingsId, ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As MT8855.StatusCode
        Dim tempList As List(Of MT8855.InvalidSettingInfo)
        Dim refFreqValid As Boolean
        Dim status As MT8855.StatusCode = MT8855.StatusCode.Success

        ' Scratch list reused for each sub-configuration call. It is cleared before every call, so
        ' only that call's entries are copied into invalidList.
        tempList = New List(Of MT8855.InvalidSettingInfo)

        ' Checked against the range currently held, as set up by Preset for the profile, and not
        ' against newCfg.
        refFreqValid = ValidateReferenceFrequency(newCfg.numericMeasurementConfiguration.referenceFrequency)

        ' Computed from the stored connection state and profile, not from newCfg. Both the level
        ' limit validation and the commit use it.
        Dim useBluetoothRefFreqLimits As Boolean = FindReferenceFrequencyLevelValuesToUse(mBluetoothConfigConnectionState, mBluetoothProfileConfig)

        If Not refFreqValid Then
            ' The entry carries the allowed range as formatted text, for example 20 and 4000 under
            ' the HfHs profile.
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ReferenceFrequency, MT8855.SettingsStatusCode.OutOfRange, Convert.FrequencyToString(ReferenceFrequencyLowerLim), Convert.FrequencyToString(ReferenceFrequencyUpperLim)))
            status = MT8855.StatusCode.InvalidSetting
        End If

        ' Frequency-dependent checks run only with a valid reference frequency. An out-of-range
        ' value produces just the single OutOfRange entry for these measurements.
        If refFreqValid Then
            ' Only enabled measurements are checked. The sub-configuration decides whether the
            ' reference frequency suits the requested FFT resolution, and the entry reports its
            ' minimum for that resolution and its upper measurement limit.
            If newCfg.thdPlusNMeasurementEnabled AndAlso Not mThdPlusNMeasurementConfiguration.FrequencyIsInRange(newCfg.numericMeasurementConfiguration.referenceFrequency, newCfg.numericMeasurementConfiguration.resolution) Then
                ' The sub-configuration's default indexed member, indexed by the requested
                ' resolution, supplies the minimum frequency shown in the entry.
                Dim minFreq As String = Convert.FrequencyToString(mThdPlusNMeasurementConfiguration(newCfg.numericMeasurementConfiguration.resolution))
                Dim maxFreq As String = Convert.FrequencyToString(mThdPlusNMeasurementConfiguration.UpperMeasLimit)
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNMeasurement, MT8855.SettingsStatusCode.InvalidMeasFreq, minFreq, maxFreq))
                status = MT8855.StatusCode.InvalidSetting
            End If

            If newCfg.thdMeasurementEnabled AndAlso Not mThdMeasurementConfiguration.FrequencyIsInRange(newCfg.numericMeasurementConfiguration.referenceFrequency, newCfg.numericMeasurementConfiguration.resolution) Then
                Dim minFreq As String = Convert.FrequencyToString(mThdMeasurementConfiguration(newCfg.numericMeasurementConfiguration.resolution))
                Dim maxFreq As String = Convert.FrequencyToString(mThdMeasurementConfiguration.UpperMeasLimit)
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdMeasurement, MT8855.SettingsStatusCode.InvalidMeasFreq, minFreq, maxFreq))
                status = MT8855.StatusCode.InvalidSetting
            End If

            If newCfg.sinadMeasurementEnabled AndAlso Not mSinadMeasurementConfiguration.FrequencyIsInRange(newCfg.numericMeasurementConfiguration.referenceFrequency, newCfg.numericMeasurementConfiguration.resolution) Then
                Dim minFreq As String = Convert.FrequencyToString(mSinadMeasurementConfiguration(newCfg.numericMeasurementConfiguration.resolution))
                Dim maxFreq As String = Convert.FrequencyToString(mSinadMeasurementConfiguration.UpperMeasLimit)
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.SinadMeasurement, MT8855.SettingsStatusCode.InvalidMeasFreq, minFreq, maxFreq))
                status = MT8855.StatusCode.InvalidSetting
            End If

            ' Stereo separation is reported either as NotAllowed or, when allowed, with a
            ' frequency error, never both, because the following check repeats the allowed test.
            If newCfg.stereoSeparationMeasurementEnabled AndAlso Not CheckStereoSeparationIsAllowed() Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.StereoSeparationMeasurement, MT8855.SettingsStatusCode.NotAllowed, "is not allowed for the current instrument configuration.", ""))
                status = MT8855.StatusCode.InvalidSetting
            End If

            If newCfg.stereoSeparationMeasurementEnabled AndAlso CheckStereoSeparationIsAllowed() AndAlso Not mStereoSeparationMeasurementConfiguration.FrequencyIsInRange(newCfg.numericMeasurementConfiguration.referenceFrequency, newCfg.numericMeasurementConfiguration.resolution) Then
                Dim minFreq As String = Convert.FrequencyToString(mStereoSeparationMeasurementConfiguration(newCfg.numericMeasurementConfiguration.resolution))
                Dim maxFreq As String = Convert.FrequencyToString(mStereoSeparationMeasurementConfiguration.UpperMeasLimit)
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.StereoSeparationMeasurement, MT8855.SettingsStatusCode.InvalidMeasFreq, minFreq, maxFreq))
                status = MT8855.StatusCode.InvalidSetting
            End If

            ' Follows the same split as stereo separation: NotAllowed first, and a frequency check
            ' only when the setup permits stereo phase.
            If newCfg.stereoPhaseMeasurementEnabled AndAlso Not CheckStereoPhaseIsAllowed() Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.StereoPhaseMeasurement, MT8855.SettingsStatusCode.NotAllowed, "is not allowed for the current instrument configuration.", ""))
                status = MT8855.StatusCode.InvalidSetting
            End If

            If newCfg.stereoPhaseMeasurementEnabled AndAlso CheckStereoPhaseIsAllowed() AndAlso Not mStereoPhaseMeasurementConfiguration.FrequencyIsInRange(newCfg.numericMeasurementConfiguration.referenceFrequency, newCfg.numericMeasurementConfiguration.resolution) Then
                Dim minFreq As String = Convert.FrequencyToString(mStereoPhaseMeasurementConfiguration(newCfg.numericMeasurementConfiguration.resolution))
                Dim maxFreq As String = Convert.FrequencyToString(mStereoPhaseMeasurementConfiguration.UpperMeasLimit)
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.StereoPhaseMeasurement, MT8855.SettingsStatusCode.InvalidMeasFreq, minFreq, maxFreq))
                status = MT8855.StatusCode.InvalidSetting
            End If
        End If

        ' With a test set connected but without the PESQ option, PESQ is rejected and its flag in
        ' newCfg is cleared. The NotAllowed check below and the PESQ sub-validation then see PESQ
        ' as disabled, so the request yields one entry. When disconnected, the option is not
        ' checked.
        If newCfg.pesqMeasurementEnabled AndAlso mUsbConnection.Connected AndAlso Not mPesqMeasurementConfiguration.MeasurementOptionEnabled Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.PesqMeasurement, MT8855.SettingsStatusCode.RuleError, "Measurements cannot be made as the option has not been enabled.", String.Empty))
            newCfg.pesqMeasurementEnabled = False
            status = MT8855.StatusCode.InvalidSetting
        End If

        If newCfg.pesqMeasurementEnabled AndAlso Not CheckPesqIsAllowed() Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.PesqMeasurement, MT8855.SettingsStatusCode.NotAllowed, "is not allowed for the current instrument configuration.", ""))
            status = MT8855.StatusCode.InvalidSetting
        End If

        ' Runs before THD validation so that the harmonic-count limits follow the new reference
        ' frequency. It changes the sub-configuration even when validateOnly is True or a later
        ' check fails.
        If refFreqValid AndAlso newCfg.thdMeasurementEnabled Then
            mThdMeasurementConfiguration.UpdateNumHarmonicsLimits(newCfg.numericMeasurementConfiguration.referenceFrequency)
        End If

        'Level
        If settingsId = MT8855.MeasurementValidationSettingsId.AllMeasurements OrElse settingsId = MT8855.MeasurementValidationSettingsId.Level Then
            ' settingsId limits which sub-configuration blocks run: AllMeasurements runs all of
            ' them, and a specific id runs only its own. The top-level checks above run in every
            ' case.
            tempList.Clear()
            ' Level validation also needs newCfg's enable flag and reference frequency, not only
            ' its level settings.
            If Not mLevelMeasurementConfiguration.ValidateConfiguration(newCfg.levelMeasurementConfiguration, newCfg.levelMeasurementEnabled, newCfg.numericMeasurementConfiguration.referenceFrequency, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If

            tempList.Clear()
            ' Limits are checked as Bluetooth or analogue reference frequency limits according to
            ' the flag computed from the current connection state.
            If Not mLevelMeasurementConfiguration.ValidateMeasurementLimits(newCfg.levelMeasurementLimits, useBluetoothRefFreqLimits, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
        End If

        'THD+N
        If settingsId = MT8855.MeasurementValidationSettingsId.AllMeasurements OrElse settingsId = MT8855.MeasurementValidationSettingsId.ThdPlusN Then
            tempList.Clear()
            If Not mThdPlusNMeasurementConfiguration.ValidateConfiguration(newCfg.thdPlusNMeasurementConfiguration, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
            tempList.Clear()
            ' Limits are checked against the result units requested in the same newCfg, not the
            ' stored units, so units and limits must change together.
            If Not mThdPlusNMeasurementConfiguration.ValidateMeasurementLimits(newCfg.thdPlusNMeasurementLimits, newCfg.thdPlusNMeasurementConfiguration.resultUnits, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
        End If

        'THD
        If settingsId = MT8855.MeasurementValidationSettingsId.AllMeasurements OrElse settingsId = MT8855.MeasurementValidationSettingsId.Thd Then
            tempList.Clear()
            If Not mThdMeasurementConfiguration.ValidateConfiguration(newCfg.thdMeasurementConfiguration, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
            tempList.Clear()
            ' THD limits are also validated against the result units requested in newCfg.
            If Not mThdMeasurementConfiguration.ValidateMeasurementLimits(newCfg.thdMeasurementLimits, newCfg.thdMeasurementConfiguration.resultUnits, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
        End If

        'SINAD
        If settingsId = MT8855.MeasurementValidationSettingsId.AllMeasurements OrElse settingsId = MT8855.MeasurementValidationSettingsId.Sinad Then
            tempList.Clear()
            If Not mSinadMeasurementConfiguration.ValidateConfiguration(newCfg.sinadMeasurementConfiguration, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
            tempList.Clear()
            If Not mSinadMeasurementConfiguration.ValidateMeasurementLimits(newCfg.sinadMeasurementLimits, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
        End If

        'Stereo Separation
        If settingsId = MT8855.MeasurementValidationSettingsId.AllMeasurements OrElse settingsId = MT8855.MeasurementValidationSettingsId.StereoSeparation Then
            tempList.Clear()
            If Not mStereoSeparationMeasurementConfiguration.ValidateConfiguration(newCfg.stereoSeparationMeasurementConfiguration, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
            tempList.Clear()
            If Not mStereoSeparationMeasurementConfiguration.ValidateMeasurementLimits(newCfg.stereoSeparationMeasurementLimits, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
        End If

        'Stereo Phase
        If settingsId = MT8855.MeasurementValidationSettingsId.AllMeasurements OrElse settingsId = MT8855.MeasurementValidationSettingsId.StereoPhase Then
            tempList.Clear()
            If Not mStereoPhaseMeasurementConfiguration.ValidateConfiguration(newCfg.stereoPhaseMeasurementConfiguration, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
            tempList.Clear()
            If Not mStereoPhaseMeasurementConfiguration.ValidateMeasurementLimits(newCfg.stereoPhaseMeasurementLimits, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
        End If

        'PESQ
        If settingsId = MT8855.MeasurementValidationSettingsId.AllMeasurements OrElse settingsId = MT8855.MeasurementValidationSettingsId.Pesq Then
            ' PESQ sub-validation is skipped only when a connected test set lacks the option, a
            ' case already reported above.
            If Not mUsbConnection.Connected OrElse (mUsbConnection.Connected AndAlso mPesqMeasurementConfiguration.MeasurementOptionEnabled) Then
                tempList.Clear()
                ' validateOnly is passed through, so the PESQ sub-configuration is told whether
                ' this call is a dry run.
                If Not mPesqMeasurementConfiguration.ValidateConfiguration(newCfg.pesqMeasurementEnabled, newCfg.pesqMeasurementConfiguration, validateOnly, tempList) Then
                    invalidList.AddRange(tempList)
                    status = MT8855.StatusCode.InvalidSetting
                End If
                tempList.Clear()
                If Not mPesqMeasurementConfiguration.ValidateMeasurementLimits(newCfg.pesqMeasurementLimits, tempList) Then
                    invalidList.AddRange(tempList)
                    status = MT8855.StatusCode.InvalidSetting
                End If
            End If
        End If

        'THD+N vs Level
        If settingsId = MT8855.MeasurementValidationSettingsId.AllMeasurements OrElse settingsId = MT8855.MeasurementValidationSettingsId.ThdPlusNssLevel Then
            tempList.Clear()
            ' The sweeps have no limits group. Only their settings are validated, together with
            ' newCfg's FFT resolution.
            If Not mThdPlusNvsLevelMeasurementConfiguration.ValidateConfiguration(newCfg.thdPlusNvsLevelMeasurementConfiguration, newCfg.numericMeasurementConfiguration.resolution, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
        End If

        'THD+N vs Frequency
        If settingsId = MT8855.MeasurementValidationSettingsId.AllMeasurements OrElse settingsId = MT8855.MeasurementValidationSettingsId.ThdPlusNvsFrequency Then
            tempList.Clear()
            If Not mThdPlusNvsFrequencyMeasurementConfiguration.ValidateConfiguration(newCfg.thdPlusNvsFrequencyMeasurementConfiguration, newCfg.numericMeasurementConfiguration.resolution, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
        End If

        'Frequency Response
        If settingsId = MT8855.MeasurementValidationSettingsId.AllMeasurements OrElse settingsId = MT8855.MeasurementValidationSettingsId.FrequencyResponse Then
            tempList.Clear()
            If Not mFrequencyResponseMeasurementConfiguration.ValidateConfiguration(newCfg.frequencyResponseMeasurementConfiguration, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
            tempList.Clear()
            If Not mFrequencyResponseMeasurementConfiguration.ValidateMeasurementLimits(newCfg.frequencyResponseMeasurementLimits, tempList) Then
                invalidList.AddRange(tempList)
                status = MT8855.StatusCode.InvalidSetting
            End If
        End If

        ' Commits only when no check failed and validateOnly is False. A dry run returns the same
        ' status without touching stored values, apart from the THD harmonic limits updated
        ' earlier.
        If status = MT8855.StatusCode.Success And Not validateOnly Then
            ' Assigned through the private setters, so the Boolean and public-enum inputs are
            ' converted into BinaryState and driver-enum form.
            ReferenceFrequency = newCfg.numericMeasurementConfiguration.referenceFrequency
            FftResolution = newCfg.numericMeasurementConfiguration.resolution

            LevelMeasurementEnabled = newCfg.levelMeasurementEnabled
            ThdPlusNMeasurementEnabled = newCfg.thdPlusNMeasurementEnabled
            ThdMeasurementEnabled = newCfg.thdMeasurementEnabled
            SinadMeasurementEnabled = newCfg.sinadMeasurementEnabled
            StereoSeparationMeasurementEnabled = newCfg.stereoSeparationMeasurementEnabled
            StereoPhaseMeasurementEnabled = newCfg.stereoPhaseMeasurementEnabled
            ' When connected without the option, PESQ is stored as disabled whatever was
            ' requested. When disconnected, the requested value is stored as given.
            If mUsbConnection.Connected Then
                If mPesqMeasurementConfiguration.MeasurementOptionEnabled Then
                    PesqMeasurementEnabled = newCfg.pesqMeasurementEnabled
                Else
                    PesqMeasurementEnabled = False
                End If
            Else
                PesqMeasurementEnabled = newCfg.pesqMeasurementEnabled
            End If
            FrequencyResponseMeasurementEnabled = newCfg.frequencyResponseMeasurementEnabled
            FftMeasurementEnabled = newCfg.fftMeasurementEnabled
            ThdPlusNvsLevelMeasurementEnabled = newCfg.thdPlusNvsLevelMeasurementEnabled
            ThdPlusNvsFrequencyMeasurementEnabled = newCfg.thdPlusNvsFrequencyMeasurementEnabled

            ' Every sub-configuration is stored here regardless of settingsId, so a commit after
            ' validating a single measurement also writes all the others from newCfg.
            mLevelMeasurementConfiguration.SetConfiguration(newCfg.levelMeasurementConfiguration)
            ' useBluetoothRefFreqLimits is computed from the current connection state whatever
            ' settingsId selects, so the limits are stored with the right type.
            mLevelMeasurementConfiguration.SetMeasurementLimits(newCfg.levelMeasurementLimits, useBluetoothRefFreqLimits)
            mThdPlusNMeasurementConfiguration.SetConfiguration(newCfg.thdPlusNMeasurementConfiguration)
            mThdPlusNMeasurementConfiguration.SetMeasurementLimits(newCfg.thdPlusNMeasurementLimits)
            mThdMeasurementConfiguration.SetConfiguration(newCfg.thdMeasurementConfiguration)
            mThdMeasurementConfiguration.SetMeasurementLimits(newCfg.thdMeasurementLimits)
            mSinadMeasurementConfiguration.SetConfiguration(newCfg.sinadMeasurementConfiguration)
            mSinadMeasurementConfiguration.SetMeasurementLimits(newCfg.sinadMeasurementLimits)
            mStereoSeparationMeasurementConfiguration.SetConfiguration(newCfg.stereoSeparationMeasurementConfiguration)
            mStereoSeparationMeasurementConfiguration.SetMeasurementLimits(newCfg.stereoSeparationMeasurementLimits)
            mStereoPhaseMeasurementConfiguration.SetConfiguration(newCfg.stereoPhaseMeasurementConfiguration)
            mStereoPhaseMeasurementConfiguration.SetMeasurementLimits(newCfg.stereoPhaseMeasurementLimits)
            ' PESQ settings and limits keep their previous values when a connected test set lacks
            ' the option, which matches the skipped PESQ validation above.
            If Not mUsbConnection.Connected OrElse (mUsbConnection.Connected AndAlso mPesqMeasurementConfiguration.MeasurementOptionEnabled) Then
                mPesqMeasurementConfiguration.SetConfiguration(newCfg.pesqMeasurementConfiguration)
                mPesqMeasurementConfiguration.SetMeasurementLimits(newCfg.pesqMeasurementLimits)
            End If
            ' FFT and the two THD+N sweeps store a configuration only, since they have no limits
            ' here.
            mFftMeasurementConfiguration.SetConfiguration(newCfg.fftMeasurementConfiguration)
            mFrequencyResponseMeasurementConfiguration.SetConfiguration(newCfg.frequencyResponseMeasurementConfiguration)
            mFrequencyResponseMeasurementConfiguration.SetMeasurementLimits(newCfg.frequencyResponseMeasurementLimits)
            mThdPlusNvsLevelMeasurementConfiguration.SetConfiguration(newCfg.thdPlusNvsLevelMeasurementConfiguration)
            mThdPlusNvsFrequencyMeasurementConfiguration.SetConfiguration(newCfg.thdPlusNvsFrequencyMeasurementConfiguration)

            ' Sent only when connected and the test set's code type is 77. A send failure
            ' overwrites status, while the values above stay committed and the event below still
            ' fires.
            If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
                status = SendConfigsToTestSet()
            End If

            ' Raised after the optional send, carrying the committed values as read back through
            ' GetConfiguration.
            OnMeasurementConfigurationUpdated()
        End If

        Return status
    End Function

    ''' <summary>
    ''' Fills cfg through the public properties, so the enum conversions run in reverse. A
    ''' BinaryState other than On or Off, or an unmapped FFT resolution, would throw from here.
    ''' </summary>
    Public Sub GetConfiguration(ByRef cfg As MT8855.MeasurementConfiguration)
        cfg.numericMeasurementConfiguration.referenceFrequency = ReferenceFrequency
        cfg.numericMeasurementConfiguration.resolution = FftResolution

        cfg.levelMeasurementEnabled = LevelMeasurementEnabled
        cfg.thdPlusNMeasurementEnabled = ThdPlusNMeasurementEnabled
        cfg.thdMeasurementEnabled = ThdMeasurementEnabled
        cfg.sinadMeasurementEnabled = SinadMeasurementEnabled
        cfg.stereoSeparationMeasurementEnabled = StereoSeparationMeasurementEnabled
        cfg.stereoPhaseMeasurementEnabled = StereoPhaseMeasurementEnabled
        cfg.pesqMeasurementEnabled = PesqMeasurementEnabled
        cfg.frequencyResponseMeasurementEnabled = FrequencyResponseMeasurementEnabled
        cfg.fftMeasurementEnabled = FftMeasurementEnabled
        cfg.thdPlusNvsLevelMeasurementEnabled = ThdPlusNvsLevelMeasurementEnabled
        cfg.thdPlusNvsFrequencyMeasurementEnabled = ThdPlusNvsFrequencyMeasurementEnabled

        ' Each sub-configuration fills its own part of cfg. FFT and the THD+N sweeps supply
        ' settings only.
        mLevelMeasurementConfiguration.GetConfiguration(cfg.levelMeasurementConfiguration)
        mLevelMeasurementConfiguration.GetMeasurementLimits(cfg.levelMeasurementLimits)
        mThdPlusNMeasurementConfiguration.GetConfiguration(cfg.thdPlusNMeasurementConfiguration)
        mThdPlusNMeasurementConfiguration.GetMeasurementLimits(cfg.thdPlusNMeasurementLimits)
        mThdMeasurementConfiguration.GetConfiguration(cfg.thdMeasurementConfiguration)
        mThdMeasurementConfiguration.GetMeasurementLimits(cfg.thdMeasurementLimits)
        mSinadMeasurementConfiguration.GetConfiguration(cfg.sinadMeasurementConfiguration)
        mSinadMeasurementConfiguration.GetMeasurementLimits(cfg.sinadMeasurementLimits)
        mStereoSeparationMeasurementConfiguration.GetConfiguration(cfg.stereoSeparationMeasurementConfiguration)
        mStereoSeparationMeasurementConfiguration.GetMeasurementLimits(cfg.stereoSeparationMeasurementLimits)
        mStereoPhaseMeasurementConfiguration.GetConfiguration(cfg.stereoPhaseMeasurementConfiguration)
        mStereoPhaseMeasurementConfiguration.GetMeasurementLimits(cfg.stereoPhaseMeasurementLimits)
        mPesqMeasurementConfiguration.GetConfiguration(cfg.pesqMeasurementConfiguration)
        mPesqMeasurementConfiguration.GetMeasurementLimits(cfg.pesqMeasurementLimits)
        mFftMeasurementConfiguration.GetConfiguration(cfg.fftMeasurementConfiguration)
        mFrequencyResponseMeasurementConfiguration.GetConfiguration(cfg.frequencyResponseMeasurementConfiguration)
        mFrequencyResponseMeasurementConfiguration.GetMeasurementLimits(cfg.frequencyResponseMeasurementLimits)
        mThdPlusNvsLevelMeasurementConfiguration.GetConfiguration(cfg.thdPlusNvsLevelMeasurementConfiguration)
        mThdPlusNvsFrequencyMeasurementConfiguration.GetConfiguration(cfg.thdPlusNvsFrequencyMeasurementConfiguration)
    End Sub

    ''' <summary>
    ''' Sends the top-level settings in a fixed 13-step sequence, then asks each sub-configuration
    ''' to send its own, stopping at the first failure. Returns NoTestSetConnected without sending
    ''' anything when disconnected or when the code type is 66.
    ''' </summary>
    Public Function SendConfigsToTestSet() As MT8855.StatusCode
        Dim cmdStatus As UsbCmdStatusCode
        Dim stepIndex As Integer
        Dim status As MT8855.StatusCode = MT8855.StatusCode.Success
        Dim keepGoing As Boolean = True

        stepIndex = 0

        If Not mUsbConnection.Connected Or MT8855.CodeType(mUsbConnection.TestSetId) = 66 Then
            Return MT8855.StatusCode.NoTestSetConnected
        End If

        ' Steps 0 and 1 send the reference frequency and resolution, and steps 2 to 12 each send
        ' one measurement state, PESQ last. After step 12 succeeds the index is 13, so Case Else
        ' clears keepGoing. cmdStatus still holds step 12's Success, so the index moves to 14 and
        ' the loop exits with status still Success.
        While keepGoing
            Select Case stepIndex
                Case 0
                    cmdStatus = MT8855xDriverAPI.SetReferenceFrequency(mUsbConnection.TestSetId, ReferenceFrequency)
                Case 1
                    cmdStatus = MT8855xDriverAPI.SetMeasurementResolution(mUsbConnection.TestSetId, FftResolutionInst)
                Case 2
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.Level, LevelMeasurementEnabledInst)
                Case 3
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.ThdPlusN, ThdPlusNMeasurementEnabledInst)
                Case 4
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.Thd, ThdMeasurementEnabledInst)
                Case 5
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.Sinad, SinadMeasurementEnabledInst)
                Case 6
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.StereoSeparation, StereoSeparationMeasurementEnabledInst)
                Case 7
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.StereoPhase, StereoPhaseMeasurementEnabledInst)
                Case 8
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.FreqResponse, FrequencyResponseMeasurementEnabledInst)
                Case 9
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.Fft, FftMeasurementEnabledInst)
                Case 10
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.ThdPlusNVsLevel, ThdPlusNvsLevelMeasurementEnabledInst)
                Case 11
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.ThdPlusNVsFreq, ThdPlusNvsFrequencyMeasurementEnabledInst)
                Case 12
                    cmdStatus = MT8855xDriverAPI.SetMeasurementState(mUsbConnection.TestSetId, MeasId.Pesq, PesqMeasurementEnabledInst)
                Case Else
                    keepGoing = False
            End Select

            ' Any driver status other than Success stops the loop at that step with
            ' TestSetCommsFailure, and later steps are not sent.
            If cmdStatus = UsbCmdStatusCode.Success Then
                stepIndex += 1
            Else
                keepGoing = False
                status = MT8855.StatusCode.TestSetCommsFailure
            End If
        End While

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' Sub-configurations are sent in a fixed order, level first and frequency response last.
        ' The first one not returning Success ends the method with its status, leaving the later
        ' ones unsent.
        status = mLevelMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mThdPlusNMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mThdMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mSinadMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mStereoSeparationMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mStereoPhaseMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' Called whatever the PESQ option state, unlike in SetConfiguration, where storing the
        ' PESQ sub-configuration depends on the option.
        status = mPesqMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mFftMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mThdPlusNvsLevelMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mThdPlusNvsFrequencyMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mFrequencyResponseMeasurementConfiguration.SendConfigToTestSet()
        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' Success here means all 13 steps and all 11 sub-configuration sends succeeded.
        Return status
    End Function

    ''' <summary>
    ''' Lets callers republish the current configuration, for example after
    ''' SettingsForceMeasStateUpdate has disabled measurements without raising the update event.
    ''' </summary>
    Public Sub UpdateObservers()
        OnMeasurementConfigurationUpdated()
    End Sub

    ''' <summary>
    ''' Builds a new configuration object on each call and fills it from the stored values, so
    ''' handlers receive an object separate from this class's fields.
    ''' </summary>
    Protected Sub OnMeasurementConfigurationUpdated()
        Dim cfg As MT8855.MeasurementConfiguration
        cfg = New MT8855.MeasurementConfiguration
        GetConfiguration(cfg)
        RaiseEvent MeasurementConfigurationUpdated(Me, New MeasurementConfigurationUpdatedEventArgs(cfg))
    End Sub

    ''' <summary>
    ''' Forwards the caller's arguments unchanged; SettingsForceMeasStateUpdate passes
    ''' EventArgs.Empty.
    ''' </summary>
    Protected Sub OnApplicableMeasurementsChanged(ByVal e As EventArgs)
        RaiseEvent ApplicableMeasurementsChanged(Me, e)
    End Sub

    Public Delegate Sub ApplicableMeasurementsChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Selects profile defaults in Preset, where Analogue and any value other than A2dp or HfHs are
    ''' treated alike.
    ''' </summary>
    Friend Enum ConfigProfileType As Integer
        A2dp = 0
        HfHs = 1
        Analogue = 2
    End Enum

    ''' <summary>
    ''' Handler signature for MeasurementConfigurationUpdated. The event arguments carry the
    ''' configuration filled by GetConfiguration.
    ''' </summary>
    Public Delegate Sub MeasurementConfigurationUpdatedHandler(ByVal sender As Object, ByVal e As MeasurementConfigurationUpdatedEventArgs)

End Class
