' Holds the audio test set's settings in memory, range-checks requested changes and sends them to
' the instrument over USB through the driver API. Each setting lives in a private field, many of
' them a NumericSetting with its own limits built by Preset. Friend properties translate between
' the public test-set enums and the driver enums, and the private Inst properties pass raw driver
' values to the send routines. SetConfiguration and the single-setting Set methods validate first,
' add each failure to the caller's list, and commit only when nothing failed. After committing
' they can push the state with SendCurrentConfigurationToTestSet and the calibration senders. The
' system mode given to the constructor sets the pass-through defaults and restrictions for the
' object's whole life.
#Region " Imports "

Imports System.IO

Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

#End Region

#Region " Class InstrTestSetConfiguration "

''' <summary>
''' Responsible for storing, verifying and sending settings to the instrument.
''' </summary>
''' <remarks>Should only be used through the interface class.</remarks>
Friend Class InstrTestSetConfiguration

#Region "Constants"

    ' Define defaults
    Private Const ANALOGUE_AUDIO_INPUT_TYPE_DEFAULT As AnalogueInType = AnalogueInType.Microphone
    ''' <summary>
    ''' Preset uses these two instead of the microphone and speaker defaults when the mode is
    ''' PassThrough. This matches SetConfiguration, which accepts only line input and line output in
    ''' that mode.
    ''' </summary>
    Private Const ANALOGUE_AUDIO_INPUT_TYPE_PASS_THROUGH_DEFAULT As AnalogueInType = AnalogueInType.LineIn
    ''' <summary>
    ''' Phantom power starts off. Even when it is stored as on, PhantomPowerSupplyStateInst still
    ''' sends off whenever the input is line-in.
    ''' </summary>
    Private Const PHANTOM_POWER_SUPPLY_STATE_DEFAULT As BinaryState = BinaryState.OffState
    Private Const MICROPHONE_INPUT_RANGING_TYPE_DEFAULT As ParamSelection = ParamSelection.Automatic
    Private Const LINEIN_INPUT_RANGING_TYPE_DEFAULT As ParamSelection = ParamSelection.Automatic
    Private Const ANALOGUE_AUDIO_OUTPUT_TYPE_DEFAULT As AnalogueOutType = AnalogueOutType.Speaker
    Private Const ANALOGUE_AUDIO_OUTPUT_TYPE_PASS_THROUGH_DEFAULT As AnalogueOutType = AnalogueOutType.LineOut
    Private Const MONITOR_SRC_DEFAULT As AudioMonitorSrc = AudioMonitorSrc.MonitorOff
    ''' <summary>
    ''' Microphone manual ranges run 1 to 8, one number per Range1..Range8.
    ''' MicrophoneManualInputRange's getter throws for any other stored number, so these limits and
    ''' that Select must be changed together.
    ''' </summary>
    Private Const MICROPHONE_INPUT_RANGE_DEFAULT As Byte = 1
    Private Const MICROPHONE_INPUT_RANGE_LOWER_LIM_DEFAULT As Byte = 1
    Private Const MICROPHONE_INPUT_RANGE_UPPER_LIM_DEFAULT As Byte = 8
    ''' <summary>
    ''' Line-in manual ranges run 1 to 9, one more than the microphone because of Range9.
    ''' LineInManualInputRange maps each number to its enum and throws outside that set.
    ''' </summary>
    Private Const LINEIN_INPUT_RANGE_DEFAULT As Byte = 1
    Private Const LINEIN_INPUT_RANGE_LOWER_LIM_DEFAULT As Byte = 1
    Private Const LINEIN_INPUT_RANGE_UPPER_LIM_DEFAULT As Byte = 9
    ''' <summary>
    ''' Speaker volume is kept in millivolts, from 0 to 2830 with a default of 1000.
    ''' GetConfiguration and GetOutputLevel turn it back into volts through
    ''' Convert.MilliVoltsToVolts.
    ''' </summary>
    Private Const SPEAKER_VOL_DEFAULT As UInt16 = 1000
    Private Const SPEAKER_VOL_LOWER_LIM_DEFAULT As UInt16 = 0
    Private Const SPEAKER_VOL_UPPER_LIM_DEFAULT As UInt16 = 2830
    ''' <summary>
    ''' Line-out level is also in millivolts, from 1 to 2000. The setter falls back to the 1000
    ''' default when NumericSetting rejects a value.
    ''' </summary>
    Private Const LINE_OUT_LEVEL_DEFAULT As UInt16 = 1000
    Private Const LINE_OUT_LEVEL_LOWER_LIM_DEFAULT As UInt16 = 1
    Private Const LINE_OUT_LEVEL_UPPER_LIM_DEFAULT As UInt16 = 2000
    ''' <summary>
    ''' These are the limits for the digital full-scale line-in level. ValidateFullScaleVoltage also
    ''' uses them for any input source other than Off and Microphone.
    ''' </summary>
    Private Const DIGITAL_FS_LINE_IN_LEVEL_DEFAULT As UInt16 = 1000
    Private Const DIGITAL_FS_LINE_IN_LEVEL_LOWER_LIM_DEFAULT As UInt16 = 10
    Private Const DIGITAL_FS_LINE_IN_LEVEL_UPPER_LIM_DEFAULT As UInt16 = 4000
    ''' <summary>
    ''' These are the microphone full-scale limits, 1 to 200 mV. They are used only by
    ''' mDigitalFSMicLevelmV, which the constructor builds after Preset has run.
    ''' </summary>
    Private Const DIGITAL_FS_MIC_LEVEL_DEFAULT As UInt16 = 10
    Private Const DIGITAL_FS_MIC_LEVEL_LOWER_LIM_DEFAULT As UInt16 = 1
    Private Const DIGITAL_FS_MIC_LEVEL_UPPER_LIM_DEFAULT As UInt16 = 200
    ''' <summary>
    ''' The Bluetooth peak level is held in the scaled form that Convert.dBFSToScaleddBFS produces.
    ''' These bounds are therefore in that scaled unit, not plain dBFS, and GetConfiguration
    ''' converts them back with ScaleddBFSTodBFS.
    ''' </summary>
    Private Const BLUETOOTH_DIGITAL_OUTPUT_PEAK_LEVEL_DEFAULT As Int16 = -300
    Private Const BLUETOOTH_DIGITAL_OUTPUT_PEAK_LEVEL_LOWER_LIM_DEFAULT As Int16 = -4000
    Private Const BLUETOOTH_DIGITAL_OUTPUT_PEAK_LEVEL_UPPER_LIM_DEFAULT As Int16 = 0
    ''' <summary>
    ''' The user-facing monitor volume is a percentage from 0 to 100, defaulting to 30. All four
    ''' per-source monitor settings share these limits.
    ''' </summary>
    Private Const MONITOR_SPKR_VOL_DEFAULT As Byte = 30
    Private Const MONITOR_SPKR_VOL_LOWER_LIM_DEFAULT As Byte = 0
    Private Const MONITOR_SPKR_VOL_UPPER_LIM_DEFAULT As Byte = 100
    ''' <summary>
    ''' These are instrument-side monitor volume bounds, used only by CurrentMonitorSpeakerVolInstr
    ''' to map a percentage onto the value sent to the test set. Each pair spans 55 steps: 94-39,
    ''' 102-47 and 96-41.
    ''' </summary>
    Private Const BT_MONITOR_SPKR_VOL_LOWER_LIM_INSTR As Byte = 39
    Private Const BT_MONITOR_SPKR_VOL_UPPER_LIM_INSTR As Byte = 94
    Private Const LINEIN_MONITOR_SPKR_VOL_LOWER_LIM_INSTR As Byte = 47
    Private Const LINEIN_MONITOR_SPKR_VOL_UPPER_LIM_INSTR As Byte = 102
    Private Const LINEOUT_MONITOR_SPKR_VOL_LOWER_LIM_INSTR As Byte = 41
    Private Const LINEOUT_MONITOR_SPKR_VOL_UPPER_LIM_INSTR As Byte = 96
    ''' <summary>
    ''' LCD contrast runs 1 to 10, default 5. The same limits feed the OutOfRange entries that
    ''' SetConfiguration and SetLcdContrast report.
    ''' </summary>
    Private Const LCD_CONTRAST_DEFAULT As Byte = 5
    Private Const LCD_CONTRAST_LOWER_LIM_DEFAULT As Byte = 1
    Private Const LCD_CONTRAST_UPPER_LIM_DEFAULT As Byte = 10

    ''' <summary>
    ''' These display names go into UnhandledSettingsConversionException, so the thrown exception
    ''' says which setting held an unmappable value.
    ''' </summary>
    Private Const TEST_SET_INPUT_SOURCE_NAME As String = "Test Set Input Source"
    Private Const TEST_SET_ANALOGUE_AUDIO_TYPE_NAME As String = "Analogue Audio Type"
    Private Const PHANTOM_POWER_SUPPLY_STATE_NAME As String = "Phantom Power Supply State"
    Private Const TEST_SET_INPUT_RANGE_NAME As String = "Test Set Input Range"
    Private Const MICROPHONE_MANUAL_INPUT_RANGE_NAME As String = "Microphone Manual Input Range"
    Private Const LINEIN_MANUAL_INPUT_RANGE_NAME As String = "Line In Manual Input Range"
    Private Const TEST_SET_OUTPUT_TYPE_NAME As String = "Test Set Output Type"
    Private Const SPEAKER_VOLUME_NAME As String = "Speaker Volume"
    Private Const LINE_OUT_LEVEL_NAME As String = "Line Out Level"
    Private Const DIGITAL_FS_LINE_IN_LEVEL_NAME As String = "Line In Level"
    Private Const BLUETOOTH_DIGITAL_OUTPUT_PEAK_LEVEL_NAME As String = "Bluetooth Digital Output Peak Level"
    Private Const MONITOR_SOURCE_NAME As String = "Monitor Source"
    Private Const MONITOR_VOLUME_NAME As String = "Monitor Volume"
    Private Const MONITOR_VOLUME_AUDIO_IN_NAME As String = "Monitor Volume Audio In"
    Private Const MONITOR_VOLUME_AUDIO_OUT_NAME As String = "Monitor Volume Audio Out"
    Private Const MONITOR_VOLUME_RX_BLUETOOTH_NAME As String = "Monitor Volume Rx Bluetooth"
    Private Const MONITOR_VOLUME_TX_BLUETOOTH_NAME As String = "Monitor Volume Tx Bluetooth"
    Private Const LCD_CONTRAST_NAME As String = "LCD Contrast"

    Private mCsvDelimiter As String = ","


    ' Test set configuration file.
    ' Minimize mis-spellings by using constants, but, note that these cannot be globalized if they are revised.
    Private Const mTestSetConfigElementName As String = "TestSetConfiguration"
    Private Const mTestSetConfigMaxElements As Integer = 20
    Private Const mTestSetConfigAnalogueAudioTypeName As String = "AnalogueAudioType"
    Private Const mTestSetConfigInputSourceElementName As String = "InputSource"
    Private Const mTestSetConfigPhantomPowerOnElementName As String = "PhantomPowerOn"
    Private Const mTestSetConfigMicrophoneInputRangeElementName As String = "MicrophoneInputRange"
    Private Const mTestSetConfigMicrophoneManualInputRangeElementName As String = "MicrophoneManualInputRange"
    Private Const mTestSetConfigLineInInputRangeElementName As String = "LineInInputRange"
    Private Const mTestSetConfigLineInManualInputRangeElementName As String = "LineInManualInputRange"
    Private Const mTestSetConfigOutputModeElementName As String = "OutputMode"
    Private Const mTestSetConfigLineOutLevelElementName As String = "LineOutLevel"
    Private Const mTestSetConfigSpeakerVolumeElementName As String = "SpeakerVolume"
    Private Const mTestSetConfigMonitorSourceElementName As String = "MonitorSource"
    Private Const mTestSetConfigMonitorAnalogueInputLevelElementName As String = "MonitorAnalogueInputLevel"
    Private Const mTestSetConfigMonitorAnalogueOutputLevelElementName As String = "MonitorAnalogueOutputLevel"
    Private Const mTestSetConfigMonitorRxBluetoothLevelElementName As String = "MonitorRxBluetoothLevel"
    Private Const mTestSetConfigMonitorTxBluetoothLevelElementName As String = "MonitorTxBluetoothLevel"
    Private Const mTestSetConfigLcdContrastElementName As String = "LcdContrast"
    Private Const mTestSetConfigSpeakerCorrectionEnabledElementName As String = "SpeakerCorrectionEnabled"
    Private Const mTestSetConfigSpeakerCalibrationFilePathElementName As String = "SpeakerCalibrationFilePath"
    Private Const mTestSetConfigMicrophoneCorrectionEnabledElementName As String = "MicrophoneCorrectionEnabled"
    Private Const mTestSetConfigMicrophoneCalibrationFilePathElementName As String = "MicrophoneCalibrationFilePath"


#End Region

#Region "Types"
    ''' <summary>
    ''' Only PassThrough changes behaviour in this class: it switches defaults and fallbacks to
    ''' line-in and line-out, and SetConfiguration then rejects other input, output and monitor
    ''' choices. The other two modes are treated alike here.
    ''' </summary>
    Friend Enum ConfigSystemMode
        BluetoothMeasurement
        PassThrough
        AnalogueMeasurement
    End Enum

#End Region

#Region " Member Variables "
    ''' <summary>
    ''' Every routine that talks to the instrument first checks that this connection is Connected
    ''' and that MT8855.CodeType of its TestSetId equals 77. Otherwise it does nothing and keeps its
    ''' initial status.
    ''' </summary>
    Private mUsbConnection As UsbConnection
    ''' <summary>
    ''' Set once by the constructor. Preset and the input and output setters read it to choose
    ''' pass-through fallbacks, so it must be assigned before Preset runs.
    ''' </summary>
    Private mConfigSystemMode As ConfigSystemMode
    ''' <summary>
    ''' Supplies ReadCalibrationFile to the speaker and microphone calibration senders.
    ''' </summary>
    Private mFileAccess As FileAccess

#Region "Analogue Audio Input"
    ' Analogue Audio Input
    '***************************************
    Private mAnalogueAudioInputType As AnalogueInType
    '***************************************
#End Region

#Region "Analogue Audio Type"
    ' Analogue Audio Type
    '***************************************
    Private mAnalogueAudioType As Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.AnalogueAudioType
    '***************************************
#End Region

#Region "Phantom Power Supply"
    ' Phantom Power Supply
    '***************************************
    Private mPhantomPowerSupplyState As BinaryState
    '***************************************
#End Region

#Region "Microphone Input Range"
    ' Microphone Input Range
    '***************************************
    Private mMicrophoneInputRangingType As ParamSelection
    ''' <summary>
    ''' Holds the microphone manual range as a number limited to 1..8. MicrophoneManualInputRange
    ''' converts it to and from the public enum, and MicrophoneManualInputRangeInst sends the raw
    ''' byte.
    ''' </summary>
    Private mMicrophoneInputRange As NumericSetting(Of Byte, NumericSettingHelpers)
    '***************************************
#End Region

#Region "LineIn Input Range"
    ' Line In Input Range
    '***************************************
    Private mLineInInputRangingType As ParamSelection
    ''' <summary>
    ''' Holds the line-in manual range as a number limited to 1..9.
    ''' SendCurrentConfigurationToTestSet sends it instead of the microphone range only when the
    ''' input source is Line.
    ''' </summary>
    Private mLineInInputRange As NumericSetting(Of Byte, NumericSettingHelpers)
    '***************************************
#End Region

#Region "Digital Full Scale Line Input Level"
    ' Digital Full Scale Line Input Level
    '***************************************
    Private mDigitalFSLineInputLevelmV As NumericSetting(Of UInt16, NumericSettingHelpers)
    '***************************************
#End Region

#Region "Analogue Audio Output Level"
    ''' <summary>
    ''' Selects which of the speaker volume and the line-out level SetOutputLevel changes and
    ''' GetOutputLevel reports. With Off, neither one is touched.
    ''' </summary>
    Private mAnalogueAudioOutputType As AnalogueOutType

    ''' <summary>
    ''' Replaced with a fresh NumericSetting by each Preset call, so anyone holding the old instance
    ''' would no longer see changes.
    ''' </summary>
    Private mSpeakerVolmV As NumericSetting(Of UInt16, NumericSettingHelpers)   ' mV

    Private mLineOutLevelmV As NumericSetting(Of UInt16, NumericSettingHelpers)   ' mV
    '***************************************
#End Region

#Region "Bluetooth Digital Output Peak Level"
    Private mBluetoothDigitalOutputPeakLeveldBFS As NumericSetting(Of Int16, NumericSettingHelpers)
    '***************************************
#End Region

#Region "Monitor Speaker Source"
    ' Monitor Speaker Source
    '***************************************
    Private mMonitorSrc As AudioMonitorSrc
    '***************************************
#End Region

#Region "Monitor Speaker Volume"
    ' Monitor Speaker Volume
    '***************************************
    Private mMonitorSpkrVolAudioIn As NumericSetting(Of Byte, NumericSettingHelpers)
    ''' <summary>
    ''' Keeps a separate monitor volume for each monitor source, so changing MonitorSrc swaps which
    ''' stored level is current without losing the others.
    ''' </summary>
    Private mMonitorSpkrVolAudioOut As NumericSetting(Of Byte, NumericSettingHelpers)
    Private mMonitorSpkrVolAudioRxBT As NumericSetting(Of Byte, NumericSettingHelpers)
    Private mMonitorSpkrVolAudioTxBT As NumericSetting(Of Byte, NumericSettingHelpers)
    '***************************************
#End Region

#Region "LCD Contrast"
    ' LCD Contrast
    '***************************************
    Private mLcdContrast As NumericSetting(Of Byte, NumericSettingHelpers)
    '***************************************
#End Region

#Region "Calibration"
    ' Calibration
    '***************************************
    Private mMicrophoneCorrectionEnabled As Boolean
    ''' <summary>
    ''' The correction flags decide whether SetConfiguration sends calibration data after the main
    ''' configuration. The paths are checked for existence only when their flag is set.
    ''' </summary>
    Private mSpeakerCorrectionEnabled As Boolean
    Private mMicrophoneCalibrationFilePath As String
    Private mSpeakerCalibrationFilePath As String
    '***************************************
#End Region

#Region "TestSet Digital Full Scale Mic Input Level"
    ''' <summary>
    ''' Created in the constructor, not in Preset, so calling Preset again leaves it unchanged. It
    ''' is read only by ValidateDigitalFSMicLevelmV.
    ''' </summary>
    Private mDigitalFSMicLevelmV As NumericSetting(Of UInt16, NumericSettingHelpers)
#End Region

#End Region

#Region " Helper Methods "
#Region "Analogue Audio Input Type"
    ' Analogue Audio Input Type
    '***************************************
    Friend Property AnalogueAudioInputType() As TestSetInputSource
        Get
            ' Converts the stored driver enum to the public TestSetInputSource. The setter and
            ' Preset store only these three driver values, so the throwing branch guards against
            ' anything else reaching the field.
            Select Case mAnalogueAudioInputType
                Case AnalogueInType.InputOff
                    Return TestSetInputSource.Off
                Case AnalogueInType.LineIn
                    Return TestSetInputSource.Line
                Case AnalogueInType.Microphone
                    Return TestSetInputSource.Microphone
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(TEST_SET_INPUT_SOURCE_NAME))
            End Select

        End Get
        Set(ByVal value As TestSetInputSource)
            ' Validate of input parmaters.
            Select Case value
                ' This setter is Friend, not Private, so callers can change the input without
                ' SetConfiguration's pass-through check. An unknown enum value does not fail; it
                ' falls back by mode.
                Case TestSetInputSource.Off
                    mAnalogueAudioInputType = AnalogueInType.InputOff
                Case TestSetInputSource.Line
                    mAnalogueAudioInputType = AnalogueInType.LineIn
                Case TestSetInputSource.Microphone
                    mAnalogueAudioInputType = AnalogueInType.Microphone
                Case Else
                    ' Out of range.   When in Pass Through System Mode, set default to LineIn else set default to Microphone
                    If (mConfigSystemMode = ConfigSystemMode.PassThrough) Then
                        ' A pass-through object falls back to line-in, matching its Preset
                        ' default. Other modes fall back to the microphone.
                        mAnalogueAudioInputType = AnalogueInType.LineIn
                    Else
                        mAnalogueAudioInputType = AnalogueInType.Microphone
                    End If
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Gives SendCurrentConfigurationToTestSet the raw driver value without converting through the
    ''' public enum.
    ''' </summary>
    Private ReadOnly Property AnalogueAudioInputTypeInst() As AnalogueInType
        Get
            Return mAnalogueAudioInputType
        End Get
    End Property
    '***************************************
#End Region

#Region "Analogue Audio Type"
    ' Analogue Audio Type
    '***************************************
    Friend Property AnalogueAudioType() As MT8855.AnalogueAudioType
        Get
            ' Maps the driver audio type to the public MT8855 enum with the same member names. Any
            ' other stored value throws.
            Select Case mAnalogueAudioType
                Case Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.AnalogueAudioType.MonoOneSpeaker
                    Return MT8855.AnalogueAudioType.MonoOneSpeaker
                Case Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.AnalogueAudioType.MonoTwoSpeakers
                    Return MT8855.AnalogueAudioType.MonoTwoSpeakers
                Case Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.AnalogueAudioType.Stereo
                    Return MT8855.AnalogueAudioType.Stereo
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(TEST_SET_ANALOGUE_AUDIO_TYPE_NAME))
            End Select
        End Get
        Private Set(ByVal value As MT8855.AnalogueAudioType)
            ' An unrecognised public value is stored as MonoOneSpeaker and no error is raised.
            ' SetConfiguration does not validate this field, so this fallback is the only guard.
            Select Case value
                Case MT8855.AnalogueAudioType.MonoOneSpeaker
                    mAnalogueAudioType = Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.AnalogueAudioType.MonoOneSpeaker
                Case MT8855.AnalogueAudioType.MonoTwoSpeakers
                    mAnalogueAudioType = Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.AnalogueAudioType.MonoTwoSpeakers
                Case MT8855.AnalogueAudioType.Stereo
                    mAnalogueAudioType = Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.AnalogueAudioType.Stereo
                Case Else
                    mAnalogueAudioType = Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.AnalogueAudioType.MonoOneSpeaker
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Passes the driver value directly to SetAnalogueAudioType during a full configuration send.
    ''' </summary>
    Private ReadOnly Property AnalogueAudioTypeInst() As Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.AnalogueAudioType
        Get
            Return mAnalogueAudioType
        End Get
    End Property
    '***************************************
#End Region

#Region "Phantom Power Supply"
    ' Phantom Power Supply 
    '***************************************
    Friend Property PhantomPowerSupplyState() As Boolean
        Get
            ' Reports the stored request, not what is sent. A configuration with phantom power on
            ' and line-in input still reads back as True here.
            Select Case mPhantomPowerSupplyState
                Case BinaryState.OffState
                    Return False
                Case BinaryState.OnState
                    Return True
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(PHANTOM_POWER_SUPPLY_STATE_NAME))
            End Select
        End Get
        Private Set(ByVal value As Boolean)
            ' Validate of input parmaters.
            If value = False Then
                ' Phantom Power Supply requires the Line In Audio Input Source to be turned OFF
                mPhantomPowerSupplyState = BinaryState.OffState
            Else
                ' Preset sets this field back to OffState, so the on state lasts only until the
                ' next Preset.
                mPhantomPowerSupplyState = BinaryState.OnState
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sends OffState whenever the input is line-in, whatever the stored request. For example, with
    ''' phantom on and input Line the instrument receives off; switching the input to Microphone
    ''' sends on again without re-setting phantom.
    ''' </summary>
    Private ReadOnly Property PhantomPowerSupplyStateInst() As BinaryState
        Get
            If (mAnalogueAudioInputType = AnalogueInType.LineIn) Then
                Return BinaryState.OffState
            Else
                Return mPhantomPowerSupplyState
            End If
        End Get
    End Property
    '***************************************
#End Region

#Region "Microphone Input Ranging"
    ' Microphone Input Ranging
    '***************************************
    Friend Property MicrophoneInputRangingType() As TestSetInputRange
        Get
            ' Converts the stored ParamSelection to the public Auto or Manual value. Any other
            ' stored value throws with the input range name.
            Select Case mMicrophoneInputRangingType
                Case ParamSelection.Automatic
                    Return TestSetInputRange.Auto
                Case ParamSelection.Manual
                    Return TestSetInputRange.Manual
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(TEST_SET_INPUT_RANGE_NAME))
            End Select
        End Get
        Private Set(ByVal value As TestSetInputRange)
            ' Validate of input parmaters.
            Select Case value
                ' Unknown public values become Automatic, the same as the Preset default, rather
                ' than being reported as invalid.
                Case TestSetInputRange.Auto
                    mMicrophoneInputRangingType = ParamSelection.Automatic
                Case TestSetInputRange.Manual
                    mMicrophoneInputRangingType = ParamSelection.Manual
                Case Else
                    mMicrophoneInputRangingType = ParamSelection.Automatic
            End Select
        End Set
    End Property

    ''' <summary>
    ''' This raw value is sent with the microphone manual range when the input is not Line.
    ''' </summary>
    Private ReadOnly Property MicrophoneInputRangingTypeInst() As ParamSelection
        Get
            Return mMicrophoneInputRangingType
        End Get
    End Property

    Friend Property MicrophoneManualInputRange() As TestSetManualInputRange
        Get
            ' Reads the number held by the NumericSetting and turns it back into an enum. For
            ' example, 3 becomes Range3; a number outside 1..8 cannot come from the setter and
            ' throws here.
            Select Case mMicrophoneInputRange.Value
                Case 1
                    Return TestSetManualInputRange.Range1
                Case 2
                    Return TestSetManualInputRange.Range2
                Case 3
                    Return TestSetManualInputRange.Range3
                Case 4
                    Return TestSetManualInputRange.Range4
                Case 5
                    Return TestSetManualInputRange.Range5
                Case 6
                    Return TestSetManualInputRange.Range6
                Case 7
                    Return TestSetManualInputRange.Range7
                Case 8
                    Return TestSetManualInputRange.Range8
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(MICROPHONE_MANUAL_INPUT_RANGE_NAME))
            End Select
        End Get
        Private Set(ByVal value As TestSetManualInputRange)
            ' Validate of input parmaters.
            Dim outOfRange As Boolean = False
            ' newVal is used only when outOfRange stays False, so its default zero is never
            ' written into the setting.
            Dim newVal As Byte
            Select Case value
                Case TestSetManualInputRange.Range1
                    newVal = 1
                Case TestSetManualInputRange.Range2
                    newVal = 2
                Case TestSetManualInputRange.Range3
                    newVal = 3
                Case TestSetManualInputRange.Range4
                    newVal = 4
                Case TestSetManualInputRange.Range5
                    newVal = 5
                Case TestSetManualInputRange.Range6
                    newVal = 6
                Case TestSetManualInputRange.Range7
                    newVal = 7
                Case TestSetManualInputRange.Range8
                    newVal = 8
                Case Else
                    outOfRange = True
            End Select

            ' The enum mapping alone is not enough. SetValueTo also applies the NumericSetting
            ' limits and reports False if the number falls outside them.
            If Not outOfRange Then
                If Not mMicrophoneInputRange.SetValueTo(newVal) Then
                    outOfRange = True
                End If
            End If
            ' Reset If Out Of Range
            If outOfRange Then
                ' Any failure, whether from an unknown enum or a rejected number, resets the range
                ' to 1. For example, an undefined enum value leaves the range at Range1 and raises
                ' no error.
                mMicrophoneInputRange.SetValueTo(MICROPHONE_INPUT_RANGE_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sent as the raw byte 1..8 to SetAnalogueInputRange when the microphone is the active input.
    ''' </summary>
    Private ReadOnly Property MicrophoneManualInputRangeInst() As Byte
        Get
            Return mMicrophoneInputRange.Value
        End Get
    End Property

    ' Line In Input Ranging
    '***************************************
    Friend Property LineInInputRangingType() As TestSetInputRange
        Get
            ' Same conversion as the microphone ranging type, but on the separate line-in field,
            ' so the two inputs keep independent ranging choices.
            Select Case mLineInInputRangingType
                Case ParamSelection.Automatic
                    Return TestSetInputRange.Auto
                Case ParamSelection.Manual
                    Return TestSetInputRange.Manual
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(TEST_SET_INPUT_RANGE_NAME))
            End Select
        End Get
        Private Set(ByVal value As TestSetInputRange)
            ' Validate of input parmaters.
            Select Case value
                Case TestSetInputRange.Auto
                    mLineInInputRangingType = ParamSelection.Automatic
                Case TestSetInputRange.Manual
                    mLineInInputRangingType = ParamSelection.Manual
                Case Else
                    ' Unknown values fall back to Automatic, matching Preset's line-in ranging
                    ' default.
                    mLineInInputRangingType = ParamSelection.Automatic
            End Select
        End Set
    End Property

    Private ReadOnly Property LineInInputRangingTypeInst() As ParamSelection
        Get
            Return mLineInInputRangingType
        End Get
    End Property

    Friend Property LineInManualInputRange() As TestSetManualInputRange
        Get
            ' Accepts 1..9, one more case than the microphone version, because the line-in
            ' setting's upper limit is 9.
            Select Case mLineInInputRange.Value
                Case 1
                    Return TestSetManualInputRange.Range1
                Case 2
                    Return TestSetManualInputRange.Range2
                Case 3
                    Return TestSetManualInputRange.Range3
                Case 4
                    Return TestSetManualInputRange.Range4
                Case 5
                    Return TestSetManualInputRange.Range5
                Case 6
                    Return TestSetManualInputRange.Range6
                Case 7
                    Return TestSetManualInputRange.Range7
                Case 8
                    Return TestSetManualInputRange.Range8
                Case 9
                    Return TestSetManualInputRange.Range9
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(LINEIN_MANUAL_INPUT_RANGE_NAME))
            End Select
        End Get
        Private Set(ByVal value As TestSetManualInputRange)
            ' Validate of input parmaters.
            Dim outOfRange As Boolean = False
            ' newVal is written only when outOfRange is False, so its zero default never reaches
            ' the setting.
            Dim newVal As Byte
            Select Case value
                Case TestSetManualInputRange.Range1
                    newVal = 1
                Case TestSetManualInputRange.Range2
                    newVal = 2
                Case TestSetManualInputRange.Range3
                    newVal = 3
                Case TestSetManualInputRange.Range4
                    newVal = 4
                Case TestSetManualInputRange.Range5
                    newVal = 5
                Case TestSetManualInputRange.Range6
                    newVal = 6
                Case TestSetManualInputRange.Range7
                    newVal = 7
                Case TestSetManualInputRange.Range8
                    newVal = 8
                Case TestSetManualInputRange.Range9
                    newVal = 9
                Case Else
                    outOfRange = True
            End Select

            If Not outOfRange Then
                ' SetValueTo rechecks against the 1..9 limits. A False result falls through to the
                ' reset to 1 below.
                If Not mLineInInputRange.SetValueTo(newVal) Then
                    outOfRange = True
                End If
            End If
            ' Reset If Out Of Range
            If outOfRange Then
                mLineInInputRange.SetValueTo(LINEIN_INPUT_RANGE_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raw byte sent with LineInInputRangingTypeInst when AnalogueAudioInputType is Line.
    ''' </summary>
    Private ReadOnly Property LineInManualInputRangeInst() As Byte
        Get
            Return mLineInInputRange.Value
        End Get
    End Property
    '***************************************
#End Region

#Region "Digital Full Scale Line In Level"

    ''' <summary>
    ''' Holds millivolts. SetConfiguration converts the caller's volts with
    ''' Convert.VoltsToUnsignedMilliVolts at one-millivolt resolution before assigning here.
    ''' </summary>
    Friend Property DigitalFSLineInLevelmV() As UInt16
        Get
            Return mDigitalFSLineInputLevelmV.Value
        End Get
        Private Set(value As UInt16)
            ' A value outside 10..4000 mV is replaced by the 1000 mV default instead of raising an
            ' error. SetConfiguration validates first, so this fallback only catches direct
            ' misuse.
            If Not mDigitalFSLineInputLevelmV.SetValueTo(value) Then
                mDigitalFSLineInputLevelmV.SetValueTo(DIGITAL_FS_LINE_IN_LEVEL_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' These limits feed the OutOfRange message built in SetConfiguration, after being formatted
    ''' with Convert.MilliVoltsToString.
    ''' </summary>
    Friend ReadOnly Property DigitalFSLineInLevelmVLowerLim() As UInt16
        Get
            Return mDigitalFSLineInputLevelmV.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property DigitalFSLineInLevelmVUpperLim() As UInt16
        Get
            Return mDigitalFSLineInputLevelmV.UpperLimit
        End Get
    End Property


#End Region

#Region "Analogue Audio Output Level"
    Friend Property AnalogueAudioOutputType() As TestSetOutputMode
        Get
            ' Converts the stored driver output type to the public mode. The setter and Preset
            ' store only LineOut, Speaker or OutputOff, so other values reach the throw only if
            ' the field is corrupted.
            Select Case mAnalogueAudioOutputType
                Case AnalogueOutType.LineOut
                    Return TestSetOutputMode.Lineout
                Case AnalogueOutType.Speaker
                    Return TestSetOutputMode.Speaker
                Case AnalogueOutType.OutputOff
                    Return TestSetOutputMode.Off

                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(TEST_SET_OUTPUT_TYPE_NAME))
            End Select
        End Get
        Set(ByVal value As TestSetOutputMode)
            ' Validate of input parameters.
            Select Case value
                Case TestSetOutputMode.Lineout
                    mAnalogueAudioOutputType = AnalogueOutType.LineOut
                Case TestSetOutputMode.Speaker
                    mAnalogueAudioOutputType = AnalogueOutType.Speaker
                Case TestSetOutputMode.Off
                    mAnalogueAudioOutputType = AnalogueOutType.OutputOff
                Case Else
                    ' An unknown mode falls back by system mode: LineOut in pass-through, Speaker
                    ' otherwise, matching Preset.
                    If mConfigSystemMode = ConfigSystemMode.PassThrough Then
                        mAnalogueAudioOutputType = AnalogueOutType.LineOut
                    Else
                        mAnalogueAudioOutputType = AnalogueOutType.Speaker
                    End If
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Raw driver value used by SendCurrentConfigurationToTestSet at step 6.
    ''' </summary>
    Private ReadOnly Property AnalogueAudioOutputTypeInst() As AnalogueOutType
        Get
            Return mAnalogueAudioOutputType
        End Get
    End Property


    '' Speaker Volume
    '' Ideally these - and the other Getters would be Private.
    ''
    ''***************************************

    Friend Property SpeakerVolmV() As UInt16
        Get
            ' Returns millivolts. SetConfiguration fills it from volts at ten-millivolt
            ' resolution, while SetOutputLevel uses one-millivolt resolution.
            Return mSpeakerVolmV.Value
        End Get
        Private Set(ByVal value As UInt16)
            ' If SetValueTo rejects the value, the volume resets to 1000 mV rather than keeping
            ' its previous value.
            If Not mSpeakerVolmV.SetValueTo(value) Then
                mSpeakerVolmV.SetValueTo(SPEAKER_VOL_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Limits from the NumericSetting, formatted for OutOfRange entries in SetConfiguration and
    ''' SetOutputLevel.
    ''' </summary>
    Friend ReadOnly Property SpeakerVolmVLowerLim() As UInt16
        Get
            Return mSpeakerVolmV.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property SpeakerVolmVUpperLim() As UInt16
        Get
            Return mSpeakerVolmV.UpperLimit
        End Get
    End Property

    '' Line Out Level
    ''***************************************
    Friend Property LineOutLevelmV() As UInt16
        Get
            ' Millivolts from 1 to 2000. Both SetConfiguration and SetOutputLevel convert at
            ' one-millivolt resolution before assigning.
            Return mLineOutLevelmV.Value
        End Get
        Private Set(ByVal value As UInt16)
            ' Validate of input parameters.
            If Not mLineOutLevelmV.SetValueTo(value) Then
                ' A rejected value resets the level to the 1000 mV default; the previous value is
                ' not restored.
                mLineOutLevelmV.SetValueTo(LINE_OUT_LEVEL_DEFAULT)
            End If
        End Set
    End Property

    Friend ReadOnly Property LineOutLevelmVLowerLim() As UInt16
        Get
            Return mLineOutLevelmV.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property LineOutLevelmVUpperLim() As UInt16
        Get
            Return mLineOutLevelmV.UpperLimit
        End Get
    End Property

    '' End analogue audio output level'' 

#End Region

#Region "Bluetooth Digital Output Peak Level"

    ''' <summary>
    ''' Returns the scaled value. SendCurrentConfigurationToTestSet sends it as is at step 14, and
    ''' GetConfiguration converts it back to dBFS for callers.
    ''' </summary>
    Friend Property BluetoothDigitalOutputPeakLeveldBFS() As Int16
        Get
            Return mBluetoothDigitalOutputPeakLeveldBFS.Value
        End Get
        Private Set(value As Int16)
            If Not mBluetoothDigitalOutputPeakLeveldBFS.SetValueTo(value) Then
                mBluetoothDigitalOutputPeakLeveldBFS.SetValueTo(SPEAKER_VOL_DEFAULT)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Converted with Convert.dBFSToString for the OutOfRange entry that SetConfiguration builds.
    ''' </summary>
    Friend ReadOnly Property BluetoothDigitalOutputPeakLeveldBFSLowerLim() As Int16
        Get
            Return mBluetoothDigitalOutputPeakLeveldBFS.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property BluetoothDigitalOutputPeakLeveldBFSUpperLim() As Int16
        Get
            Return mBluetoothDigitalOutputPeakLeveldBFS.UpperLimit
        End Get
    End Property

#End Region

#Region "Monitor Speaker Source"
    ' Monitor Source
    '***************************************
    Friend Property MonitorSrc() As TestSetMonitorSource
        Get
            ' Converts each driver monitor source to the matching public value.
            ' CurrentMonitorSpeakerVol and the limit properties use the same five cases to pick a
            ' volume setting.
            Select Case mMonitorSrc
                Case AudioMonitorSrc.MonitorOff
                    Return TestSetMonitorSource.Off
                Case AudioMonitorSrc.AudioIn
                    Return TestSetMonitorSource.AnalogueAudioInput
                Case AudioMonitorSrc.AudioOut
                    Return TestSetMonitorSource.AnalogueAudioOutput
                Case AudioMonitorSrc.RxBluetooth
                    Return TestSetMonitorSource.ReceivedBluetoothAudio
                Case AudioMonitorSrc.TxBluetooth
                    Return TestSetMonitorSource.TransmittedBluetoothAudio
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(MONITOR_SOURCE_NAME))
            End Select
        End Get
        Set(ByVal value As TestSetMonitorSource)
            ' Validate of input parmaters.
            Select Case value
                ' Any unknown public value silently becomes MonitorOff, which also makes
                ' CurrentMonitorSpeakerVol read 0.
                Case TestSetMonitorSource.Off
                    mMonitorSrc = AudioMonitorSrc.MonitorOff

                Case TestSetMonitorSource.AnalogueAudioInput
                    mMonitorSrc = AudioMonitorSrc.AudioIn

                Case TestSetMonitorSource.AnalogueAudioOutput
                    mMonitorSrc = AudioMonitorSrc.AudioOut

                Case TestSetMonitorSource.ReceivedBluetoothAudio
                    mMonitorSrc = AudioMonitorSrc.RxBluetooth

                Case TestSetMonitorSource.TransmittedBluetoothAudio
                    mMonitorSrc = AudioMonitorSrc.TxBluetooth

                Case Else
                    ' Out of range
                    mMonitorSrc = AudioMonitorSrc.MonitorOff
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Sent at step 9 of the configuration send, one step before the volume, which is computed for
    ''' this source.
    ''' </summary>
    Private ReadOnly Property MonitorSrcInst() As AudioMonitorSrc
        Get
            Return mMonitorSrc
        End Get
    End Property
    '***************************************
#End Region

#Region "Monitor Speaker Volume"
    ' Monitor Speaker Volume: %
    '***************************************

    ''''' CurrentMonitorSpeakerVol is the value that the UI and tests see. 
    ''''' This UI value has to be converted to an Instrument range value for sending to the instrument,
    ''''' and converting back from the Instrument range to the UI for GetMonitorVolume

#Region "CurrentMonitorSpeakerVol Property"
    ''' <summary>
    ''' Returns the percentage stored for whichever source is selected, or 0 when monitoring is off.
    ''' GetMonitorLevel reports this value and CurrentMonitorSpeakerVolInstr scales it.
    ''' </summary>
    Friend Property CurrentMonitorSpeakerVol() As Byte
        Get
            Select Case mMonitorSrc
                Case AudioMonitorSrc.MonitorOff
                    Return 0
                Case AudioMonitorSrc.AudioIn
                    Return mMonitorSpkrVolAudioIn.Value
                Case AudioMonitorSrc.AudioOut
                    Return mMonitorSpkrVolAudioOut.Value
                Case AudioMonitorSrc.RxBluetooth
                    Return mMonitorSpkrVolAudioRxBT.Value
                Case AudioMonitorSrc.TxBluetooth
                    Return mMonitorSpkrVolAudioTxBT.Value
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(MONITOR_VOLUME_NAME))
            End Select
        End Get
        Private Set(ByVal value As Byte)
            ' Validate of input parmaters.
            Select Case mMonitorSrc
                ' Each source writes only its own setting. A rejected value resets that source's
                ' volume to the 30 percent default.
                Case AudioMonitorSrc.AudioIn
                    If Not mMonitorSpkrVolAudioIn.SetValueTo(value) Then
                        mMonitorSpkrVolAudioIn.SetValueTo(MONITOR_SPKR_VOL_DEFAULT)
                    End If

                Case AudioMonitorSrc.AudioOut
                    If Not mMonitorSpkrVolAudioOut.SetValueTo(value) Then
                        mMonitorSpkrVolAudioOut.SetValueTo(MONITOR_SPKR_VOL_DEFAULT)
                    End If

                Case AudioMonitorSrc.RxBluetooth
                    If Not mMonitorSpkrVolAudioRxBT.SetValueTo(value) Then
                        mMonitorSpkrVolAudioRxBT.SetValueTo(MONITOR_SPKR_VOL_DEFAULT)
                    End If

                Case AudioMonitorSrc.TxBluetooth
                    If Not mMonitorSpkrVolAudioTxBT.SetValueTo(value) Then
                        mMonitorSpkrVolAudioTxBT.SetValueTo(MONITOR_SPKR_VOL_DEFAULT)
                    End If

                ' With monitoring off there is no per-source setting to update, so the value is
                ' discarded without an error.
                Case AudioMonitorSrc.MonitorOff
                    ' Nothing to do.

                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(MONITOR_VOLUME_NAME))
            End Select
        End Set
    End Property
#End Region

#Region "CurrentMonitorSpeakerVolInstr Property"
    ' CurrentMonitorSpeakerVolInstr range value defined by: Firmware and MT8852.
    ' This is total conversion sequence: MonitorSpeakerVol -> CurrentMonitorSpeakerVolInstr -> GPIBMessage
    ' Converts from byte to byte
    Private ReadOnly Property CurrentMonitorSpeakerVolInstr() As Byte
        Get
            ' These hold the instrument range for the selected source. Both Bluetooth sources
            ' share one range.
            Dim outputRangeSpanMin As Byte
            Dim outputRangeSpanMax As Byte

            ' MonitorOff returns 0 at once, before the scaling below runs.
            Select Case mMonitorSrc
                Case AudioMonitorSrc.MonitorOff
                    Return 0
                Case AudioMonitorSrc.AudioIn
                    outputRangeSpanMax = LINEIN_MONITOR_SPKR_VOL_UPPER_LIM_INSTR
                    outputRangeSpanMin = LINEIN_MONITOR_SPKR_VOL_LOWER_LIM_INSTR
                Case AudioMonitorSrc.AudioOut
                    outputRangeSpanMax = LINEOUT_MONITOR_SPKR_VOL_UPPER_LIM_INSTR
                    outputRangeSpanMin = LINEOUT_MONITOR_SPKR_VOL_LOWER_LIM_INSTR
                Case AudioMonitorSrc.RxBluetooth, AudioMonitorSrc.TxBluetooth
                    outputRangeSpanMax = BT_MONITOR_SPKR_VOL_UPPER_LIM_INSTR
                    outputRangeSpanMin = BT_MONITOR_SPKR_VOL_LOWER_LIM_INSTR
            End Select

            'Determine instrument value
            If (CurrentMonitorSpeakerVol > 0) Then
                'value = outputRangeSpanMin + ((input - 1) * (Instr output per percent))
                'this produces a value from outputRangeSpanMin to instrument limit value
                Dim instrumentValueOutputPerPercent As Single
                Dim value As Byte

                ' The span is taken as Bytes and divided by 100 to give instrument steps per
                ' percent. For audio-in, (102 - 47) / 100 = 0.55.
                instrumentValueOutputPerPercent = CSng((outputRangeSpanMax - outputRangeSpanMin) / 100)
                ' Steps are rounded up. For example, the 30 percent default on audio-in gives
                ' Ceiling(29 × 0.55) = Ceiling(15.95) = 16, so 47 + 16 = 63 is sent. 1 percent
                ' gives 47, and 100 percent gives Ceiling(54.45) = 55, or 102. 0 percent skips
                ' this branch and sends 0.
                value = CByte(Math.Ceiling((CurrentMonitorSpeakerVol - 1) * instrumentValueOutputPerPercent))
                Return CByte(outputRangeSpanMin + value)
            Else
                Return 0
            End If

        End Get

    End Property
#End Region



#Region "Calibration"

    ' Calibration
    '***************************************
    Friend Property MicrophoneCorrectionEnabled() As Boolean
        Get
            ' The correction properties are plain storage with no validation. SetConfiguration
            ' checks the paths before assigning, and only when correction is enabled.
            Return mMicrophoneCorrectionEnabled
        End Get
        Set(value As Boolean)
            mMicrophoneCorrectionEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' Checked after SendCurrentConfigurationToTestSet succeeds. When True, SendSpeakerCalToTestSet
    ''' follows. The flag itself is also sent at step 12 of the configuration send.
    ''' </summary>
    Friend Property SpeakerCorrectionEnabled() As Boolean
        Get
            Return mSpeakerCorrectionEnabled
        End Get
        Set(value As Boolean)
            mSpeakerCorrectionEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' The path is read again by SendMicrophoneCalToTestSet when it runs, so the file must still
    ''' exist then, not only when SetConfiguration checked it.
    ''' </summary>
    Friend Property MicrophoneCalibrationFilePath() As String
        Get
            Return mMicrophoneCalibrationFilePath
        End Get
        Set(value As String)
            mMicrophoneCalibrationFilePath = value
        End Set
    End Property
    ''' <summary>
    ''' SendSpeakerCalToTestSet reads this path at send time through
    ''' mFileAccess.ReadCalibrationFile.
    ''' </summary>
    Friend Property SpeakerCalibrationFilePath() As String
        Get
            Return mSpeakerCalibrationFilePath
        End Get
        Set(value As String)
            mSpeakerCalibrationFilePath = value
        End Set
    End Property

#End Region



    '' CurrentMonitorSpeakerVol upper and lower limit methods
    Friend ReadOnly Property CurrentMonitorSpeakerVolLowerLim() As UInt16
        Get
            ' Gives the lower limit of the selected source's volume widened to UInt16, or 0 when
            ' monitoring is off. The upper limit property below follows the same rule.
            Select Case mMonitorSrc
                Case AudioMonitorSrc.MonitorOff
                    Return 0
                Case AudioMonitorSrc.AudioIn
                    Return mMonitorSpkrVolAudioIn.LowerLimit
                Case AudioMonitorSrc.AudioOut
                    Return mMonitorSpkrVolAudioOut.LowerLimit
                Case AudioMonitorSrc.RxBluetooth
                    Return mMonitorSpkrVolAudioRxBT.LowerLimit
                Case AudioMonitorSrc.TxBluetooth
                    Return mMonitorSpkrVolAudioTxBT.LowerLimit
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(MONITOR_VOLUME_NAME))
            End Select
        End Get
    End Property
    Friend ReadOnly Property CurrentMonitorSpeakerVolUpperLim() As UInt16
        Get
            ' Returns 0 for MonitorOff, so with monitoring off both limits read 0.
            Select Case mMonitorSrc
                Case AudioMonitorSrc.MonitorOff
                    Return 0
                Case AudioMonitorSrc.AudioIn
                    Return mMonitorSpkrVolAudioIn.UpperLimit
                Case AudioMonitorSrc.AudioOut
                    Return mMonitorSpkrVolAudioOut.UpperLimit
                Case AudioMonitorSrc.RxBluetooth
                    Return mMonitorSpkrVolAudioRxBT.UpperLimit
                Case AudioMonitorSrc.TxBluetooth
                    Return mMonitorSpkrVolAudioTxBT.UpperLimit
                Case Else
                    Throw (New Exceptions.UnhandledSettingsConversionException(MONITOR_VOLUME_NAME))
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Sets the audio-in monitor level whatever source is currently selected. SetConfiguration uses
    ''' this to store all four levels at once.
    ''' </summary>
    Friend Property MonitorSpkrVolAudioIn() As Byte
        Get
            Return mMonitorSpkrVolAudioIn.Value
        End Get
        Private Set(ByVal value As Byte)
            ' Validate of input parmaters.
            If Not mMonitorSpkrVolAudioIn.SetValueTo(value) Then
                mMonitorSpkrVolAudioIn.SetValueTo(MONITOR_SPKR_VOL_DEFAULT)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Limits are widened from Byte to UInt16 and given to Convert.pctToString or
    ''' Convert.dBToString when reporting a range error.
    ''' </summary>
    Friend ReadOnly Property MonitorSpkrVolAudioInLowerLim() As UInt16
        Get
            Return mMonitorSpkrVolAudioIn.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property MonitorSpkrVolAudioInUpperLim() As UInt16
        Get
            Return mMonitorSpkrVolAudioIn.UpperLimit
        End Get
    End Property


    ''' <summary>
    ''' Same pattern as audio-in. A rejected value resets the audio-out monitor level to 30.
    ''' </summary>
    Friend Property MonitorSpkrVolAudioOut() As Byte
        Get
            Return mMonitorSpkrVolAudioOut.Value
        End Get
        Private Set(ByVal value As Byte)
            ' Validate of input parmaters.
            If Not mMonitorSpkrVolAudioOut.SetValueTo(value) Then
                mMonitorSpkrVolAudioOut.SetValueTo(MONITOR_SPKR_VOL_DEFAULT)
            End If
        End Set
    End Property
    Friend ReadOnly Property MonitorSpkrVolAudioOutLowerLim() As UInt16
        Get
            Return mMonitorSpkrVolAudioOut.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property MonitorSpkrVolAudioOutUpperLim() As UInt16
        Get
            Return mMonitorSpkrVolAudioOut.UpperLimit
        End Get
    End Property

    ''' <summary>
    ''' The Bluetooth receive monitor level keeps its own percentage. The instrument value for it is
    ''' computed with the shared Bluetooth range of 39 to 94.
    ''' </summary>
    Friend Property MonitorSpkrVolRxBluetooth() As Byte
        Get
            Return mMonitorSpkrVolAudioRxBT.Value
        End Get
        Private Set(ByVal value As Byte)
            ' Validate of input parmaters.
            If Not mMonitorSpkrVolAudioRxBT.SetValueTo(value) Then
                mMonitorSpkrVolAudioRxBT.SetValueTo(MONITOR_SPKR_VOL_DEFAULT)
            End If
        End Set
    End Property

    Friend ReadOnly Property MonitorSpkrVolRxBluetoothLowerLim() As UInt16
        Get
            Return mMonitorSpkrVolAudioRxBT.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property MonitorSpkrVolRxBluetoothUpperLim() As UInt16
        Get
            Return mMonitorSpkrVolAudioRxBT.UpperLimit
        End Get
    End Property

    ''' <summary>
    ''' The transmit Bluetooth level is stored separately from receive, although both map through
    ''' the same instrument range.
    ''' </summary>
    Friend Property MonitorSpkrVolTxBluetooth() As Byte
        Get
            Return mMonitorSpkrVolAudioTxBT.Value
        End Get
        Private Set(ByVal value As Byte)
            ' Validate of input parmaters.
            If Not mMonitorSpkrVolAudioTxBT.SetValueTo(value) Then
                mMonitorSpkrVolAudioTxBT.SetValueTo(MONITOR_SPKR_VOL_DEFAULT)
            End If
        End Set
    End Property
    Friend ReadOnly Property MonitorSpkrVolTxBluetoothLowerLim() As UInt16
        Get
            Return mMonitorSpkrVolAudioTxBT.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property MonitorSpkrVolTxBluetoothUpperLim() As UInt16
        Get
            Return mMonitorSpkrVolAudioTxBT.UpperLimit
        End Get
    End Property
    '***************************************
#End Region

#Region "LCD Contrast"
    ' LCD Contrast
    '***************************************
    Friend Property LcdContrast() As Byte
        Get
            ' The setter is Private, but GetLcdContrastFromTestSet also writes through it when it
            ' passes the property to the driver.
            Return mLcdContrast.Value
        End Get
        Private Set(ByVal value As Byte)
            ' Validate of input parmaters.
            If Not mLcdContrast.SetValueTo(value) Then
                mLcdContrast.SetValueTo(LCD_CONTRAST_DEFAULT)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Limits shown unformatted with ToString in the OutOfRange entries of SetConfiguration and
    ''' SetLcdContrast.
    ''' </summary>
    Friend ReadOnly Property LcdContrastLowerLim() As Byte
        Get
            Return mLcdContrast.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property LcdContrastUpperLim() As Byte
        Get
            Return mLcdContrast.UpperLimit
        End Get
    End Property

    '***************************************
#End Region

#Region "Validation Methods"

    ' Performs range checking on test set settings.
    Private Function ValidateDigitalFSLineInputLevelmV(ByVal newVal As UInt16) As Boolean

        ' Checks the range without changing the stored value. The Set methods rely on this to
        ' validate every field before committing any of them.
        Return (mDigitalFSLineInputLevelmV.IsInRange(newVal))

    End Function


#Region "Analogue Audio Output Level"

    ''' <summary>
    ''' Also used by ValidateFullScaleVoltage for the Speaker output mode.
    ''' </summary>
    Private Function ValidateSpeakerVolmV(ByVal newVal As UInt16) As Boolean

        Return (mSpeakerVolmV.IsInRange(newVal))

    End Function

    ''' <summary>
    ''' Also used by ValidateFullScaleVoltage for any output mode other than Off and Speaker.
    ''' </summary>
    Private Function ValidateLineOutLevelmV(ByVal newVal As UInt16) As Boolean

        Return (mLineOutLevelmV.IsInRange(newVal))

    End Function

#End Region

    ''' <summary>
    ''' Takes an Integer because dBFSToScaleddBFS produces one. Values outside the Int16 range are
    ''' rejected here before CShort could overflow. For example, 40000 returns False instead of
    ''' throwing.
    ''' </summary>
    Private Function ValidateBluetoothDigitalOutputPeakLeveldBFS(ByVal newVal As Integer) As Boolean
        If newVal < Int16.MinValue OrElse newVal > Int16.MaxValue Then
            Return False
        Else
            ' The CShort here cannot overflow, because the bounds were checked on the line above.
            Return (mBluetoothDigitalOutputPeakLeveldBFS.IsInRange(CShort(newVal)))
        End If
    End Function

    ''' <summary>
    ''' Checks against the selected source's limits and accepts anything when monitoring is off.
    ''' SetMonitorLevel checks the per-source validators directly instead.
    ''' </summary>
    Private Function ValidateCurrentMonitorSpeakerVol(ByVal newVal As Byte) As Boolean

        Select Case mMonitorSrc
            Case AudioMonitorSrc.MonitorOff
                Return True
            Case AudioMonitorSrc.AudioIn
                Return (mMonitorSpkrVolAudioIn.IsInRange(newVal))
            Case AudioMonitorSrc.AudioOut
                Return (mMonitorSpkrVolAudioOut.IsInRange(newVal))
            Case AudioMonitorSrc.RxBluetooth
                Return (mMonitorSpkrVolAudioRxBT.IsInRange(newVal))
            Case AudioMonitorSrc.TxBluetooth
                Return (mMonitorSpkrVolAudioTxBT.IsInRange(newVal))
            Case Else
                Throw (New Exceptions.UnhandledSettingsConversionException(MONITOR_VOLUME_NAME))
        End Select

    End Function

    ''' <summary>
    ''' Audio-in monitor percentage, limited to 0..100. SetConfiguration checks it even when another
    ''' source is selected.
    ''' </summary>
    Private Function ValidateMonitorSpkrVolAudioIn(ByVal newVal As Byte) As Boolean

        Return (mMonitorSpkrVolAudioIn.IsInRange(newVal))

    End Function

    Private Function ValidateMonitorSpkrVolAudioOut(ByVal newVal As Byte) As Boolean

        Return (mMonitorSpkrVolAudioOut.IsInRange(newVal))

    End Function

    Private Function ValidateMonitorSpkrVolRxBluetooth(ByVal newVal As Byte) As Boolean

        Return (mMonitorSpkrVolAudioRxBT.IsInRange(newVal))

    End Function

    Private Function ValidateMonitorSpkrVolTxBluetooth(ByVal newVal As Byte) As Boolean

        Return (mMonitorSpkrVolAudioTxBT.IsInRange(newVal))

    End Function

    ''' <summary>
    ''' Checks against the 1..10 NumericSetting limits. SetConfiguration and SetLcdContrast both
    ''' call it before committing.
    ''' </summary>
    Private Function ValidateLcdContrast(ByVal newVal As Byte) As Boolean

        Return (mLcdContrast.IsInRange(newVal))

    End Function


    Private Function ValidateCalibrationFilePath(ByVal filePath As String) As Boolean
        ' File.Exists returns False for Nothing, an empty or malformed path, or a file the process
        ' cannot see, so all of these are reported as InvalidFilePath.
        Return File.Exists(filePath)
    End Function
    Private Function ValidateMicrophoneManualInputRange(ByVal manualInputRange As TestSetManualInputRange) As Boolean
        ' Accepts exactly the eight enum values that the microphone setter maps. Any other integer
        ' cast to the enum fails and is reported with Range1 and Range8 as bounds.
        Select Case manualInputRange
            Case TestSetManualInputRange.Range1, _
                TestSetManualInputRange.Range2, _
                TestSetManualInputRange.Range3, _
                TestSetManualInputRange.Range4, _
                TestSetManualInputRange.Range5, _
                TestSetManualInputRange.Range6, _
                TestSetManualInputRange.Range7, _
                TestSetManualInputRange.Range8
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function ValidateDigitalFSMicLevelmV(ByVal newVal As UInt16) As Boolean
        ' Uses the microphone full-scale limits of 1..200 mV built in the constructor. It is
        ' reached only through ValidateFullScaleVoltage.
        Return (mDigitalFSMicLevelmV.IsInRange(newVal))
    End Function

#End Region

#End Region

#Region " Construction "
    ''' <summary>
    ''' The stored fields must be assigned before Preset, because Preset reads mConfigSystemMode to
    ''' pick pass-through defaults. usb is ByRef, but only its reference is kept.
    ''' </summary>
    Public Sub New(ByVal configSystemMode As ConfigSystemMode, ByVal FileAccessInstance As FileAccess, ByRef usb As UsbConnection)
        mUsbConnection = usb
        mFileAccess = FileAccessInstance
        mConfigSystemMode = configSystemMode
        ' Preset creates every other NumericSetting. The microphone full-scale setting is added
        ' after it and is not rebuilt by later Preset calls.
        Preset()
        ' Built with the 10 mV default inside limits of 1 to 200 mV.
        mDigitalFSMicLevelmV = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            DIGITAL_FS_MIC_LEVEL_DEFAULT,
            DIGITAL_FS_MIC_LEVEL_LOWER_LIM_DEFAULT,
            DIGITAL_FS_MIC_LEVEL_UPPER_LIM_DEFAULT
            )
    End Sub
#End Region

#Region " Other Methods "

    ''' <summary>
    ''' Resets the in-memory state to defaults without sending anything to the instrument. It builds
    ''' new NumericSetting objects, so their limits come back as well. It does not touch the
    ''' analogue audio type, the calibration flags and paths, or the microphone full-scale level.
    ''' </summary>
    Friend Sub Preset()
        ' Analogue Audio Input Type
        If mConfigSystemMode = ConfigSystemMode.PassThrough Then
            ' Pass-through input defaults to line-in, matching the mode restriction that
            ' SetConfiguration enforces.
            mAnalogueAudioInputType = ANALOGUE_AUDIO_INPUT_TYPE_PASS_THROUGH_DEFAULT
        Else
            mAnalogueAudioInputType = ANALOGUE_AUDIO_INPUT_TYPE_DEFAULT
        End If

        ' Line In Input Ranging
        mLineInInputRangingType = LINEIN_INPUT_RANGING_TYPE_DEFAULT

        ' Phantom Power Supply State
        mPhantomPowerSupplyState = PHANTOM_POWER_SUPPLY_STATE_DEFAULT

        ' Microphone Input Ranging
        mMicrophoneInputRangingType = MICROPHONE_INPUT_RANGING_TYPE_DEFAULT

        ' Microphone ManualInputRange
        mMicrophoneInputRange = New NumericSetting(Of Byte, NumericSettingHelpers)(
            MICROPHONE_INPUT_RANGE_DEFAULT,
            MICROPHONE_INPUT_RANGE_LOWER_LIM_DEFAULT,
            MICROPHONE_INPUT_RANGE_UPPER_LIM_DEFAULT
            )

        ' Input Ranging
        mLineInInputRange = New NumericSetting(Of Byte, NumericSettingHelpers)(
            LINEIN_INPUT_RANGE_DEFAULT,
            LINEIN_INPUT_RANGE_LOWER_LIM_DEFAULT,
            LINEIN_INPUT_RANGE_UPPER_LIM_DEFAULT
            )

        ' Digital Full Scale Line Input Level
        mDigitalFSLineInputLevelmV = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            DIGITAL_FS_LINE_IN_LEVEL_DEFAULT,
            DIGITAL_FS_LINE_IN_LEVEL_LOWER_LIM_DEFAULT,
            DIGITAL_FS_LINE_IN_LEVEL_UPPER_LIM_DEFAULT
            )


        ' Analogue Audio Output Type
        If mConfigSystemMode = ConfigSystemMode.PassThrough Then
            ' Pass-through output defaults to line out. Other modes use the speaker.
            mAnalogueAudioOutputType = ANALOGUE_AUDIO_OUTPUT_TYPE_PASS_THROUGH_DEFAULT
        Else
            mAnalogueAudioOutputType = AnalogueOutType.Speaker
        End If

        ' Speaker Volume mV
        mSpeakerVolmV = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            SPEAKER_VOL_DEFAULT,
            SPEAKER_VOL_LOWER_LIM_DEFAULT,
            SPEAKER_VOL_UPPER_LIM_DEFAULT
            )

        ' Line Out Level mV
        mLineOutLevelmV = New NumericSetting(Of UInt16, NumericSettingHelpers)(
            LINE_OUT_LEVEL_DEFAULT,
            LINE_OUT_LEVEL_LOWER_LIM_DEFAULT,
            LINE_OUT_LEVEL_UPPER_LIM_DEFAULT
            )

        ' Bluetooth Digital Output Peak Level dBFS
        mBluetoothDigitalOutputPeakLeveldBFS = New NumericSetting(Of Int16, NumericSettingHelpers)(
            BLUETOOTH_DIGITAL_OUTPUT_PEAK_LEVEL_DEFAULT,
            BLUETOOTH_DIGITAL_OUTPUT_PEAK_LEVEL_LOWER_LIM_DEFAULT,
            BLUETOOTH_DIGITAL_OUTPUT_PEAK_LEVEL_UPPER_LIM_DEFAULT
            )

        ' Monitor Speaker Source
        mMonitorSrc = MONITOR_SRC_DEFAULT

        ' Monitor Speaker Volume
        mMonitorSpkrVolAudioIn = New NumericSetting(Of Byte, NumericSettingHelpers)(
            MONITOR_SPKR_VOL_DEFAULT,
            MONITOR_SPKR_VOL_LOWER_LIM_DEFAULT,
            MONITOR_SPKR_VOL_UPPER_LIM_DEFAULT
            )
        mMonitorSpkrVolAudioOut = New NumericSetting(Of Byte, NumericSettingHelpers)(
            MONITOR_SPKR_VOL_DEFAULT,
            MONITOR_SPKR_VOL_LOWER_LIM_DEFAULT,
            MONITOR_SPKR_VOL_UPPER_LIM_DEFAULT
            )

        mMonitorSpkrVolAudioRxBT = New NumericSetting(Of Byte, NumericSettingHelpers)(
            MONITOR_SPKR_VOL_DEFAULT,
            MONITOR_SPKR_VOL_LOWER_LIM_DEFAULT,
            MONITOR_SPKR_VOL_UPPER_LIM_DEFAULT
            )

        mMonitorSpkrVolAudioTxBT = New NumericSetting(Of Byte, NumericSettingHelpers)(
            MONITOR_SPKR_VOL_DEFAULT,
            MONITOR_SPKR_VOL_LOWER_LIM_DEFAULT,
            MONITOR_SPKR_VOL_UPPER_LIM_DEFAULT
            )

        ' LCD contrast
        mLcdContrast = New NumericSetting(Of Byte, NumericSettingHelpers)(
            LCD_CONTRAST_DEFAULT,
            LCD_CONTRAST_LOWER_LIM_DEFAULT,
            LCD_CONTRAST_UPPER_LIM_DEFAULT
            )

    End Sub


    ''' <summary>
    ''' Set Test Set state as desired. Values are verified and will report invalid values.
    ''' Note that state is still reset even if certain parts of the state are invalid.
    ''' </summary>
    ''' <returns> StatusCode.Success 
    '''         OR StatusCode.InvalidSetting    Invalid parameter setting encountered.
    '''             A list of each invalid setting parameter is returned in the InvalidSettingInfo list.
    ''' NOTE that the newCfg structure cannot be passed as a Reference, due to compatibility between the .NET Switch
    ''' and .Net test executive.</returns>
    ''' <remarks></remarks>
    Public Function SetConfiguration(ByVal newCfg As TestSetConfiguration, ByRef invalidList As List(Of InvalidSettingInfo), ByVal updateTestSet As Boolean) As StatusCode

        ' Starts as Success and becomes InvalidSetting on any failed check. Later checks still
        ' run, so the caller receives every problem in one call.
        Dim returnCode As StatusCode = StatusCode.Success
        ' Declared as Integer so an out-of-range result from dBFSToScaleddBFS reaches the
        ' validator instead of overflowing an Int16.
        Dim newBluetoothDigitalOutputPeakLeveldBFS As Integer
        Dim newDigitalFSLineInLevelmV As UInt16
        Dim newLineOutLevelmV As UInt16
        Dim newSpeakerVolmV As UInt16

        ' Checked in order with the other rules. invalidList must already exist, because entries
        ' are added to it and it is never cleared here.
        If (newCfg.inputSource <> TestSetInputSource.Line) AndAlso (mConfigSystemMode = ConfigSystemMode.PassThrough) Then
            ' Input can only be  LineIn in PassThrough 
            invalidList.Add(New InvalidSettingInfo(SettingsId.AnalogueInputType, SettingsStatusCode.NotAllowed, "can only be set to Line when in Pass Through mode.", Nothing))
            ' Setting this status does not stop the checks; every later check still runs and can
            ' add its own entry.
            returnCode = StatusCode.InvalidSetting
        End If

        ' Only the microphone manual range is checked against its enum here. Ranging types, the
        ' audio type, phantom power and the line-in manual range rely on their setters' fallbacks.
        If Not ValidateMicrophoneManualInputRange(newCfg.microphoneManualInputRange) Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.MicrophoneManualInputRange, SettingsStatusCode.OutOfRange, TestSetManualInputRange.Range1.ToString(), TestSetManualInputRange.Range8.ToString()))
            returnCode = StatusCode.InvalidSetting
        End If

        ' OrElse skips the range check when the conversion fails, so an unconvertible value is
        ' still reported as OutOfRange with the millivolt limits.
        If Not Convert.VoltsToUnsignedMilliVolts(newCfg.digitalFullScaleLineInputLevel, newDigitalFSLineInLevelmV, Convert.MilliVoltsResolution.One) OrElse
           Not ValidateDigitalFSLineInputLevelmV(newDigitalFSLineInLevelmV) Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.LineInputLevel, SettingsStatusCode.OutOfRange, Convert.MilliVoltsToString(DigitalFSLineInLevelmVLowerLim), Convert.MilliVoltsToString(DigitalFSLineInLevelmVUpperLim)))
            returnCode = StatusCode.InvalidSetting
        End If

        ' In pass-through mode only Lineout is accepted. Speaker and Off are both reported as
        ' NotAllowed.
        If (newCfg.outputMode <> TestSetOutputMode.Lineout) AndAlso (mConfigSystemMode = ConfigSystemMode.PassThrough) Then
            ' A Pass Through instrument can only output LineOut.
            invalidList.Add(New InvalidSettingInfo(SettingsId.AnalogueOutputType, SettingsStatusCode.NotAllowed, "can only be set to Lineout when in Pass Through mode.", Nothing))
            returnCode = StatusCode.InvalidSetting
        End If

        ' In pass-through mode monitoring must be Off. Any other source is reported as NotAllowed,
        ' with no upper-bound text.
        If (newCfg.monitorSource <> TestSetMonitorSource.Off) AndAlso (mConfigSystemMode = ConfigSystemMode.PassThrough) Then
            ' Monitor source can only be Off in PassThrough 
            invalidList.Add(New InvalidSettingInfo(SettingsId.MonitorSource, SettingsStatusCode.NotAllowed, "can only be set to Off when in Pass Through mode.", Nothing))
            returnCode = StatusCode.InvalidSetting
        End If

        ' The speaker volume is converted at ten-millivolt resolution, unlike the one-millivolt
        ' conversions for the line levels.
        If Not Convert.VoltsToUnsignedMilliVolts(newCfg.speakerVolume, newSpeakerVolmV, Convert.MilliVoltsResolution.Ten) OrElse
           Not ValidateSpeakerVolmV(newSpeakerVolmV) Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.SpeakerVolume, SettingsStatusCode.OutOfRange, Convert.MilliVoltsToString(SpeakerVolmVLowerLim), Convert.MilliVoltsToString(SpeakerVolmVUpperLim)))
            returnCode = StatusCode.InvalidSetting
        End If

        If Not Convert.VoltsToUnsignedMilliVolts(newCfg.lineOutputLevel, newLineOutLevelmV, Convert.MilliVoltsResolution.One) OrElse
           Not ValidateLineOutLevelmV(newLineOutLevelmV) Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.LineOutputLevel, SettingsStatusCode.OutOfRange, Convert.MilliVoltsToString(LineOutLevelmVLowerLim), Convert.MilliVoltsToString(LineOutLevelmVUpperLim)))
            returnCode = StatusCode.InvalidSetting
        End If

        ' Both the conversion and the Int16-aware range check must pass. The bounds in the report
        ' are converted back to dBFS text.
        If Not Convert.dBFSToScaleddBFS(newCfg.bluetoothDigitalOutputPeakLevel, newBluetoothDigitalOutputPeakLeveldBFS) OrElse
            Not ValidateBluetoothDigitalOutputPeakLeveldBFS(newBluetoothDigitalOutputPeakLeveldBFS) Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.BluetoothDigitalOutputPeakLevel, SettingsStatusCode.OutOfRange, Convert.dBFSToString(BluetoothDigitalOutputPeakLeveldBFSLowerLim), Convert.dBFSToString(BluetoothDigitalOutputPeakLeveldBFSUpperLim)))
            returnCode = StatusCode.InvalidSetting
        End If


        ' All four monitor levels are checked here, whatever monitor source is selected, so a
        ' stored level is always valid when its source is later chosen.
        If Not ValidateMonitorSpkrVolAudioIn(newCfg.monitorAnalogueInputLevel) Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.MonitorAnalogueInputLevel, SettingsStatusCode.OutOfRange, Convert.pctToString(MonitorSpkrVolAudioInLowerLim), Convert.pctToString(MonitorSpkrVolAudioInUpperLim)))
            returnCode = StatusCode.InvalidSetting
        End If

        If Not ValidateMonitorSpkrVolAudioOut(newCfg.monitorAnalogueOutputLevel) Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.MonitorAnalogueOutputLevel, SettingsStatusCode.OutOfRange, Convert.pctToString(MonitorSpkrVolAudioOutLowerLim), Convert.pctToString(MonitorSpkrVolAudioOutUpperLim)))
            returnCode = StatusCode.InvalidSetting
        End If

        If Not ValidateMonitorSpkrVolRxBluetooth(newCfg.monitorRxBluetoothLevel) Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.MonitorRxBluetoothLevel, SettingsStatusCode.OutOfRange, Convert.pctToString(MonitorSpkrVolRxBluetoothLowerLim), Convert.pctToString(MonitorSpkrVolRxBluetoothUpperLim)))
            returnCode = StatusCode.InvalidSetting
        End If

        If Not ValidateMonitorSpkrVolTxBluetooth(newCfg.monitorTxBluetoothLevel) Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.MonitorTxBluetoothLevel, SettingsStatusCode.OutOfRange, Convert.pctToString(MonitorSpkrVolTxBluetoothLowerLim), Convert.pctToString(MonitorSpkrVolTxBluetoothUpperLim)))
            returnCode = StatusCode.InvalidSetting
        End If

        If Not ValidateLcdContrast(newCfg.lcdContrast) Then
            ' LCD bounds are reported as plain numbers, without unit formatting.
            invalidList.Add(New InvalidSettingInfo(SettingsId.LcdContrast, SettingsStatusCode.OutOfRange, LcdContrastLowerLim.ToString, LcdContrastUpperLim.ToString))
            returnCode = StatusCode.InvalidSetting
        End If

        ' Calibration
        If newCfg.microphoneCorrectionEnabled AndAlso Not ValidateCalibrationFilePath(newCfg.microphoneCalibrationFilePath) Then
            ' The path is checked only when its correction flag is on. With correction off, a
            ' missing path passes and is still stored below.
            invalidList.Add(New InvalidSettingInfo(SettingsId.MicrophoneCalibrationFilePath, SettingsStatusCode.InvalidFilePath, "", ""))
            returnCode = StatusCode.InvalidSetting
        End If
        If newCfg.speakerCorrectionEnabled AndAlso Not ValidateCalibrationFilePath(newCfg.speakerCalibrationFilePath) Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.SpeakerCalibrationFilePath, SettingsStatusCode.InvalidFilePath, "", ""))
            returnCode = StatusCode.InvalidSetting
        End If

        ' All input parameters have passed validation, so commit to this configuration.
        If returnCode = StatusCode.Success Then

            ' Set config
            AnalogueAudioInputType = newCfg.inputSource
            ' Nothing is committed until every check has passed, so a failed call leaves the
            ' previous configuration untouched. The input source is committed before anything that
            ' depends on it, such as PhantomPowerSupplyStateInst.
            AnalogueAudioType = newCfg.analogueAudioType
            PhantomPowerSupplyState = newCfg.phantomPowerOn
            ' The unchecked fields are committed through their setters, which map unknown enum
            ' values to defaults instead of failing.
            MicrophoneInputRangingType = newCfg.microphoneInputRangeType
            MicrophoneManualInputRange = newCfg.microphoneManualInputRange
            LineInInputRangingType = newCfg.lineInInputRangeType
            LineInManualInputRange = newCfg.lineInManualInputRange
            ' The converted millivolt values computed during validation are reused here, so each
            ' one is converted only once.
            DigitalFSLineInLevelmV = newDigitalFSLineInLevelmV
            AnalogueAudioOutputType = newCfg.outputMode
            SpeakerVolmV = newSpeakerVolmV
            LineOutLevelmV = newLineOutLevelmV


            ' CShort cannot overflow here, because ValidateBluetoothDigitalOutputPeakLeveldBFS has
            ' already confirmed the value fits in an Int16.
            BluetoothDigitalOutputPeakLeveldBFS = CShort(newBluetoothDigitalOutputPeakLeveldBFS)
            ' The source is set before the four levels, but each level setter writes its own
            ' field, so the order of those assignments does not change the result.
            MonitorSrc = newCfg.monitorSource
            MonitorSpkrVolAudioIn = newCfg.monitorAnalogueInputLevel
            MonitorSpkrVolAudioOut = newCfg.monitorAnalogueOutputLevel
            MonitorSpkrVolRxBluetooth = newCfg.monitorRxBluetoothLevel
            MonitorSpkrVolTxBluetooth = newCfg.monitorTxBluetoothLevel
            LcdContrast = newCfg.lcdContrast
            ' Calibration
            MicrophoneCorrectionEnabled = newCfg.microphoneCorrectionEnabled
            ' The flags are committed before the send below, which reads them to decide whether
            ' calibration files go out.
            SpeakerCorrectionEnabled = newCfg.speakerCorrectionEnabled
            MicrophoneCalibrationFilePath = newCfg.microphoneCalibrationFilePath
            SpeakerCalibrationFilePath = newCfg.speakerCalibrationFilePath

            ' Send config to test set if desired
            If updateTestSet AndAlso mUsbConnection.Connected AndAlso
            MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
                ' Only send setting that we have.

                returnCode = SendCurrentConfigurationToTestSet()
                ' Calibration follows only after a successful full send: speaker first, then
                ' microphone, stopping at the first failure. A communication failure does not undo
                ' the local commit, so the stored state can differ from the instrument's.
                If returnCode = StatusCode.Success Then
                    ' Send speaker calibration data if speaker correction is enabled
                    If SpeakerCorrectionEnabled Then
                        returnCode = SendSpeakerCalToTestSet()
                    End If
                    ' Send microphone calibration data if microphone correction is enabled
                    If returnCode = StatusCode.Success AndAlso MicrophoneCorrectionEnabled Then
                        returnCode = SendMicrophoneCalToTestSet()
                    End If
                End If

            End If
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Reads the speaker calibration file and sends its points to the instrument. When not
    ''' connected, or when CodeType is not 77, it returns Success without reading anything.
    ''' </summary>
    Public Function SendSpeakerCalToTestSet() As StatusCode
        Dim returnCode As StatusCode = StatusCode.Success
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then

            ' Get speaker calibration data from file.
            Dim speakerCalData() As MT8855.CalibrationData = Nothing
            ' A failure status from ReadCalibrationFile is returned unchanged and nothing is sent.
            returnCode = mFileAccess.ReadCalibrationFile(SpeakerCalibrationFilePath, speakerCalData)
            If returnCode = StatusCode.Success Then

                ' The array is sized to match the file's points. An empty file gives an array of
                ' length zero, and SetCalData is then called with count 0.
                Dim driverCalibrationData(speakerCalData.Length - 1) As Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.CalibrationData  '.net driver call defined structure
                ' Each point is converted separately. The frequency must fit a UInt16 or the
                ' conversion throws. The response is multiplied by 100 and rounded to an Integer;
                ' for example, 1.234 becomes 123.
                For index As Integer = 0 To driverCalibrationData.Length - 1
                    ' Converter UInt16 required for driver call.
                    driverCalibrationData(index).Frequency = CType(speakerCalData(index).frequency, UInt16)
                    ' Convert to % 
                    driverCalibrationData(index).Response = CType(speakerCalData(index).response * 100, Integer)
                Next

                ' Send speaker calibration data to test set.
                Dim usbStatus As UsbCmdStatusCode
                ' Sends the whole array in one call with its length. Any status other than Success
                ' becomes TestSetCommsFailure.
                usbStatus = SetCalData(mUsbConnection.TestSetId, CalibrationType.Speaker, driverCalibrationData.Length, driverCalibrationData)
                If usbStatus <> UsbCmdStatusCode.Success Then
                    returnCode = StatusCode.TestSetCommsFailure
                End If
            End If
        End If
        Return returnCode
    End Function

    ''' <summary>
    ''' Same flow as the speaker sender, but it reads MicrophoneCalibrationFilePath and tags the
    ''' data as CalibrationType.Microphone.
    ''' </summary>
    Public Function SendMicrophoneCalToTestSet() As StatusCode
        Dim returnCode As StatusCode = StatusCode.Success
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then

            ' Get microphone calibration data from file.
            Dim micCalData() As MT8855.CalibrationData = Nothing
            ' The path comes from the stored configuration, not from a parameter, so
            ' SetConfiguration must have committed it first.
            returnCode = mFileAccess.ReadCalibrationFile(MicrophoneCalibrationFilePath, micCalData)
            If returnCode = StatusCode.Success Then

                Dim driverCalibrationData(micCalData.Length - 1) As Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.CalibrationData  '.net driver call defined structure
                For index As Integer = 0 To driverCalibrationData.Length - 1
                    ' Converter UInt16 required for driver call.
                    driverCalibrationData(index).Frequency = CType(micCalData(index).frequency, UInt16)
                    ' Convert to % 
                    driverCalibrationData(index).Response = CType(micCalData(index).response * 100, Integer)
                Next

                ' Send microphone calibration data to test set.
                Dim usbStatus As UsbCmdStatusCode
                ' Only the transport status is checked. Any other outcome becomes
                ' TestSetCommsFailure.
                usbStatus = SetCalData(mUsbConnection.TestSetId, CalibrationType.Microphone, driverCalibrationData.Length, driverCalibrationData)
                If usbStatus <> UsbCmdStatusCode.Success Then
                    returnCode = StatusCode.TestSetCommsFailure
                End If
            End If
        End If
        Return returnCode
    End Function


    ''' <summary>
    ''' Sends the stored state as fixed steps, from 0 to 14, and stops at the first step that does
    ''' not succeed. Earlier steps stay applied on the instrument, and nothing is rolled back
    ''' locally.
    ''' </summary>
    Public Function SendCurrentConfigurationToTestSet() As StatusCode
        Dim returnCode As StatusCode = StatusCode.Success
        Dim usbStatus As UsbCmdStatusCode

        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            ' Send each setting and reset configuration if a failure occurs.

            Dim idx As Integer
            ' idx selects the next step. A failure, or stepping past the last case, clears okay
            ' and ends the loop.
            Dim okay As Boolean = True
            idx = 0
            While okay
                Select Case idx

                    Case 0
                        ' The input source goes first, so that phantom power and input ranging are
                        ' applied to an input the instrument already has selected.
                        usbStatus = SetAnalogueAudioInput(mUsbConnection.TestSetId, AnalogueAudioInputTypeInst)
                    Case 1
                        usbStatus = SetAnalogueAudioType(mUsbConnection.TestSetId, AnalogueAudioTypeInst)
                    Case 2
                        ' The sampling frequency is always sent as 48 kHz; it is not a stored
                        ' setting.
                        usbStatus = SetAnalogueAudioSamplingFrequency(mUsbConnection.TestSetId, SamplingFreq.kHz48)
                    Case 3
                        ' Sends the Inst value, which forces off while the input is line-in.
                        usbStatus = SetPhantomPowerSupplyState(mUsbConnection.TestSetId, PhantomPowerSupplyStateInst)
                    Case 4
                        ' Only the ranging for the active input is sent. The other input's stored
                        ' ranging stays in memory until its input is selected.
                        If (AnalogueAudioInputType = TestSetInputSource.Line) Then
                            usbStatus = SetAnalogueInputRange(mUsbConnection.TestSetId, LineInInputRangingTypeInst, LineInManualInputRangeInst)
                        Else
                            usbStatus = SetAnalogueInputRange(mUsbConnection.TestSetId, MicrophoneInputRangingTypeInst, MicrophoneManualInputRangeInst)
                        End If
                    Case 5
                        ' Bug fix on PCXXX-11075 - volume range change sets values to min or max
                        usbStatus = SetDigitalFullScaleLineInLevel(mUsbConnection.TestSetId, DigitalFSLineInLevelmV)

                    Case 6
                        ' The output type is sent before the speaker volume and the line-out
                        ' level. Both levels are then sent, whichever output is selected.
                        usbStatus = SetAnalogueAudioOutput(mUsbConnection.TestSetId, AnalogueAudioOutputTypeInst)
                    Case 7
                        usbStatus = SetSpeakerOutputVolume(mUsbConnection.TestSetId, SpeakerVolmV)
                    Case 8
                        usbStatus = SetLineOutLevel(mUsbConnection.TestSetId, LineOutLevelmV)
                    Case 9
                        ' The source must reach the instrument before step 10, because that step
                        ' sends a volume scaled for this source.
                        usbStatus = SetMonitorSpkrSrc(mUsbConnection.TestSetId, MonitorSrcInst)
                    Case 10
                        ' Sends the instrument-scaled value, not the percentage; for example, 30
                        ' percent on audio-in is sent as 63.
                        usbStatus = SetMonitorSpkrVolume(mUsbConnection.TestSetId, CurrentMonitorSpeakerVolInstr)
                    Case 11
                        ' Fully qualified because this class has its own SetLcdContrast with a
                        ' different signature. An unqualified call would resolve to the class
                        ' method.
                        usbStatus = Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.SetLcdContrast(mUsbConnection.TestSetId, LcdContrast)
                    Case 12
                        ' The flags are sent even when correction is disabled. The calibration
                        ' data itself is sent separately by SetConfiguration.
                        usbStatus = SetSpeakerMicrophoneCalibrationEnabled(mUsbConnection.TestSetId, CalibrationType.Speaker, SpeakerCorrectionEnabled)
                    Case 13
                        usbStatus = SetSpeakerMicrophoneCalibrationEnabled(mUsbConnection.TestSetId, CalibrationType.Microphone, MicrophoneCorrectionEnabled)
                    Case 14
                        usbStatus = SetBluetoothDigitalOutputPeakLevel(mUsbConnection.TestSetId, BluetoothDigitalOutputPeakLeveldBFS)
                    ' After step 14, idx reaches 15 and the loop stops with usbStatus still
                    ' Success from step 14, so returnCode stays Success.
                    Case Else
                        okay = False
                End Select
                ' Only Success moves on to the next step. Any other status ends the loop with
                ' TestSetCommsFailure.
                If usbStatus = UsbCmdStatusCode.Success Then
                    idx += 1
                Else
                    okay = False
                    returnCode = StatusCode.TestSetCommsFailure
                End If
            End While

        End If
        Return returnCode
    End Function
    ''' <summary>
    ''' Validates and commits only the contrast, then sends just that one command when updateTestSet
    ''' is True. Nothing else in the configuration changes.
    ''' </summary>
    Public Function SetLcdContrast(ByVal newLcdContrast As Byte, ByRef invalidList As List(Of InvalidSettingInfo), ByVal updateTestSet As Boolean) As StatusCode

        Dim returnCode As StatusCode = StatusCode.Success
        Dim usbStatus As UsbCmdStatusCode

        ' Validate of input parmaters.
        If Not ValidateLcdContrast(newLcdContrast) Then
            ' invalidList must already exist. At most one entry is added here.
            invalidList.Add(New InvalidSettingInfo(SettingsId.LcdContrast, SettingsStatusCode.OutOfRange, LcdContrastLowerLim.ToString, LcdContrastUpperLim.ToString))
            returnCode = StatusCode.InvalidSetting
        End If

        ' All input parameters have passed validation, so commit to this configuration.
        If returnCode = StatusCode.Success Then

            ' Set config
            LcdContrast = newLcdContrast

            ' Send config to test set if desired
            If updateTestSet AndAlso mUsbConnection.Connected AndAlso
            MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
                ' Only send setting that we have.

                usbStatus = Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.SetLcdContrast(mUsbConnection.TestSetId, LcdContrast)
                ' A failed send leaves the new contrast committed locally, while the instrument
                ' keeps its previous value.
                If usbStatus <> UsbCmdStatusCode.Success Then
                    returnCode = StatusCode.TestSetCommsFailure
                End If
            End If
        End If

        Return returnCode
    End Function
    ''' <summary>
    ''' Reads the contrast back from the instrument. When not connected, it returns Success and the
    ''' stored value stays unchanged.
    ''' </summary>
    Public Function GetLcdContrastFromTestSet() As StatusCode

        Dim returnCode As StatusCode = StatusCode.Success

        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then

            Dim usbStatus As UsbCmdStatusCode
            ' LcdContrast is passed as the argument. Where the driver parameter is ByRef, VB
            ' copies the result back through the Private setter, which replaces an out-of-range
            ' reading with 5.
            usbStatus = Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.GetLcdContrast(mUsbConnection.TestSetId, LcdContrast)

            If usbStatus <> UsbCmdStatusCode.Success Then
                returnCode = StatusCode.TestSetCommsFailure
            End If
        End If
        Return returnCode
    End Function

    ''' <summary>
    ''' Changes only the level of the selected monitor source, then sends the scaled level. It does
    ''' not change the source.
    ''' </summary>
    Public Function SetMonitorLevel(ByVal newMonitorLevel As Byte, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode

        Dim returnCode As StatusCode = StatusCode.Success
        Dim usbStatus As UsbCmdStatusCode

        ' Validate of input parmaters.
        Select Case MonitorSrc

            ' Each source is checked with its own validator before it is stored, so a rejected
            ' value leaves the stored level as it was.
            Case TestSetMonitorSource.AnalogueAudioInput
                If Not ValidateMonitorSpkrVolAudioIn(newMonitorLevel) Then
                    ' These bounds are formatted with Convert.dBToString, whereas SetConfiguration
                    ' formats the same limits with pctToString.
                    invalidList.Add(New InvalidSettingInfo(SettingsId.MonitorAnalogueInputLevel, SettingsStatusCode.OutOfRange, Convert.dBToString(MonitorSpkrVolAudioInLowerLim, False, 0), Convert.dBToString(MonitorSpkrVolAudioInUpperLim, False, 0)))
                    returnCode = StatusCode.InvalidSetting
                Else
                    MonitorSpkrVolAudioIn = newMonitorLevel
                End If

            Case TestSetMonitorSource.AnalogueAudioOutput
                If Not ValidateMonitorSpkrVolAudioOut(newMonitorLevel) Then
                    invalidList.Add(New InvalidSettingInfo(SettingsId.MonitorAnalogueOutputLevel, SettingsStatusCode.OutOfRange, Convert.dBToString(MonitorSpkrVolAudioOutLowerLim, False, 0), Convert.dBToString(MonitorSpkrVolAudioOutUpperLim, False, 0)))
                    returnCode = StatusCode.InvalidSetting
                Else
                    MonitorSpkrVolAudioOut = newMonitorLevel
                End If

            Case TestSetMonitorSource.ReceivedBluetoothAudio
                If Not ValidateMonitorSpkrVolRxBluetooth(newMonitorLevel) Then
                    invalidList.Add(New InvalidSettingInfo(SettingsId.MonitorRxBluetoothLevel, SettingsStatusCode.OutOfRange, Convert.dBToString(MonitorSpkrVolRxBluetoothLowerLim, False, 0), Convert.dBToString(MonitorSpkrVolRxBluetoothUpperLim, False, 0)))
                    returnCode = StatusCode.InvalidSetting
                Else
                    MonitorSpkrVolRxBluetooth = newMonitorLevel
                End If

            Case TestSetMonitorSource.TransmittedBluetoothAudio
                If Not ValidateMonitorSpkrVolTxBluetooth(newMonitorLevel) Then
                    invalidList.Add(New InvalidSettingInfo(SettingsId.MonitorTxBluetoothLevel, SettingsStatusCode.OutOfRange, Convert.dBToString(MonitorSpkrVolTxBluetoothLowerLim, False, 0), Convert.dBToString(MonitorSpkrVolTxBluetoothUpperLim, False, 0)))
                    returnCode = StatusCode.InvalidSetting
                Else
                    MonitorSpkrVolTxBluetooth = newMonitorLevel
                End If

            ' With monitoring off, the call fails with InvalidSetting but adds nothing to
            ' invalidList.
            Case Else
                returnCode = StatusCode.InvalidSetting
        End Select

        ' Send selected config to test set if returnCode is Success
        If returnCode = StatusCode.Success AndAlso (mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77) Then
            ' Only send setting that we have
            usbStatus = SetMonitorSpkrVolume(mUsbConnection.TestSetId, CurrentMonitorSpeakerVolInstr)
            ' Because the level was stored before sending, a failed send leaves memory and the
            ' instrument out of step.
            If usbStatus <> UsbCmdStatusCode.Success Then
                returnCode = StatusCode.TestSetCommsFailure
            End If
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Interprets the volts according to the current output mode. It updates and sends either the
    ''' line-out level or the speaker volume, never both.
    ''' </summary>
    Public Function SetOutputLevel(ByVal newOutputLevel As Single, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode

        Dim returnCode As StatusCode = StatusCode.Success
        Dim usbStatus As UsbCmdStatusCode

        ' Uses the public enum from the property, so an unmappable stored value would throw here.
        Select Case AnalogueAudioOutputType
            Case TestSetOutputMode.Lineout
                Dim verifiedLineOutLevelmV As UInt16
                ' Converts at one-millivolt resolution. If conversion or the range check fails, it
                ' reports OutOfRange with the millivolt limits.
                If Not Convert.VoltsToUnsignedMilliVolts(newOutputLevel, verifiedLineOutLevelmV, Convert.MilliVoltsResolution.One) OrElse
                   Not ValidateLineOutLevelmV(verifiedLineOutLevelmV) Then
                    invalidList.Add(New InvalidSettingInfo(SettingsId.LineOutputLevel, SettingsStatusCode.OutOfRange, Convert.MilliVoltsToString(LineOutLevelmVLowerLim), Convert.MilliVoltsToString(LineOutLevelmVUpperLim)))
                    returnCode = StatusCode.InvalidSetting

                Else
                    ' Set config
                    LineOutLevelmV = verifiedLineOutLevelmV

                    ' The value is committed before the connection check, so when no instrument is
                    ' connected it is kept locally and returns Success.
                    If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
                        ' Only send setting that we have.
                        usbStatus = SetLineOutLevel(mUsbConnection.TestSetId, LineOutLevelmV)
                        If usbStatus <> UsbCmdStatusCode.Success Then
                            returnCode = StatusCode.TestSetCommsFailure
                        End If
                    End If
                End If

            Case TestSetOutputMode.Speaker
                Dim verifiedSpeakerVolmV As UInt16
                ' The speaker is converted here at one-millivolt resolution, while
                ' SetConfiguration converts at ten.
                If Not Convert.VoltsToUnsignedMilliVolts(newOutputLevel, verifiedSpeakerVolmV, Convert.MilliVoltsResolution.One) OrElse
                   Not ValidateSpeakerVolmV(verifiedSpeakerVolmV) Then
                    invalidList.Add(New InvalidSettingInfo(SettingsId.SpeakerVolume, SettingsStatusCode.OutOfRange, Convert.MilliVoltsToString(SpeakerVolmVLowerLim), Convert.MilliVoltsToString(SpeakerVolmVUpperLim)))
                    returnCode = StatusCode.InvalidSetting
                Else
                    ' Set config
                    SpeakerVolmV = verifiedSpeakerVolmV

                    If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
                        ' Only send setting that we have.
                        usbStatus = SetSpeakerOutputVolume(mUsbConnection.TestSetId, SpeakerVolmV)
                        If usbStatus <> UsbCmdStatusCode.Success Then
                            returnCode = StatusCode.TestSetCommsFailure
                        End If
                    End If
                End If

            ' Reached when the output mode is Off. It returns InvalidSetting without adding an
            ' entry to invalidList.
            Case Else
                ' This case shouldn't happen.
                returnCode = StatusCode.InvalidSetting

        End Select

        Return returnCode
    End Function

    ''' <summary>
    ''' Fills every field of cfg from the stored state. The millivolt and scaled levels are
    ''' converted back to the volts and dBFS units that SetConfiguration accepts.
    ''' </summary>
    Public Sub GetConfiguration(ByRef cfg As TestSetConfiguration)

        Dim setSpkrVol As Single
        Dim setGenLineOutLevel As Single
        Dim setDigitalFSLineInLevel As Single
        Dim setBluetoothDigitalOutputPeakLevel As Single
        ' Results go into locals first, because Convert writes its output through its second
        ' argument.
        Convert.MilliVoltsToVolts(SpeakerVolmV, setSpkrVol)
        Convert.MilliVoltsToVolts(LineOutLevelmV, setGenLineOutLevel)
        Convert.MilliVoltsToVolts(DigitalFSLineInLevelmV, setDigitalFSLineInLevel)

        ' Reverses dBFSToScaleddBFS, so a value written by SetConfiguration reads back in the same
        ' unit.
        Convert.ScaleddBFSTodBFS(BluetoothDigitalOutputPeakLeveldBFS, setBluetoothDigitalOutputPeakLevel)

        ' The enum properties throw UnhandledSettingsConversionException if a field holds an
        ' unmappable value, which leaves cfg only partly filled.
        cfg.inputSource = AnalogueAudioInputType
        cfg.analogueAudioType = AnalogueAudioType
        ' Gives the requested phantom state, not the forced-off value that is sent while the input
        ' is line-in.
        cfg.phantomPowerOn = PhantomPowerSupplyState
        cfg.microphoneInputRangeType = MicrophoneInputRangingType
        cfg.microphoneManualInputRange = MicrophoneManualInputRange
        cfg.lineInInputRangeType = LineInInputRangingType
        cfg.lineInManualInputRange = LineInManualInputRange

        cfg.digitalFullScaleLineInputLevel = setDigitalFSLineInLevel

        cfg.outputMode = AnalogueAudioOutputType
        cfg.speakerVolume = setSpkrVol
        cfg.lineOutputLevel = setGenLineOutLevel


        cfg.bluetoothDigitalOutputPeakLevel = setBluetoothDigitalOutputPeakLevel

        ' Reports the source alongside all four monitor levels, not just the level for this
        ' source.
        cfg.monitorSource = MonitorSrc

        cfg.monitorAnalogueInputLevel = MonitorSpkrVolAudioIn
        cfg.monitorAnalogueOutputLevel = MonitorSpkrVolAudioOut
        cfg.monitorRxBluetoothLevel = MonitorSpkrVolRxBluetooth
        cfg.monitorTxBluetoothLevel = MonitorSpkrVolTxBluetooth
        cfg.lcdContrast = LcdContrast
        ' Calibration
        cfg.microphoneCorrectionEnabled = mMicrophoneCorrectionEnabled
        ' The calibration values are read from the fields directly, since their properties add no
        ' conversion.
        cfg.speakerCorrectionEnabled = mSpeakerCorrectionEnabled
        cfg.microphoneCalibrationFilePath = mMicrophoneCalibrationFilePath
        cfg.speakerCalibrationFilePath = mSpeakerCalibrationFilePath
    End Sub

    Public Sub GetLcdContrast(ByRef currentLcdContrast As Byte)
        ' Returns the stored value, which may differ from the instrument until a send or
        ' GetLcdContrastFromTestSet has run.
        currentLcdContrast = LcdContrast
    End Sub
    ''' <summary>
    ''' With monitoring off, this reports 0, since CurrentMonitorSpeakerVol returns 0 in that case.
    ''' </summary>
    Public Sub GetMonitorLevel(ByRef currentMonitorLevel As Byte)
        '' The MonitorLevel is that for the MonitorSource
        currentMonitorLevel = CurrentMonitorSpeakerVol
    End Sub

    Public Sub GetOutputLevel(ByRef currentOutputLevel As Single)

        ' For the Off output mode, neither branch runs, so currentOutputLevel keeps whatever value
        ' the caller passed in.
        Select Case AnalogueAudioOutputType
            Case TestSetOutputMode.Lineout
                Convert.MilliVoltsToVolts(LineOutLevelmV, currentOutputLevel)
            Case TestSetOutputMode.Speaker
                Convert.MilliVoltsToVolts(SpeakerVolmV, currentOutputLevel)
        End Select

    End Sub

    ''' <summary>
    ''' Checks a millivolt value against the limits of the given input without storing it. Off is
    ''' always rejected, and anything other than Microphone uses the line-in limits.
    ''' </summary>
    Public Function ValidateFullScaleVoltage(ByVal inputSource As TestSetInputSource, ByVal voltagemV As UInt16) As Boolean
        Select Case inputSource
            Case TestSetInputSource.Off
                Return False
            Case TestSetInputSource.Microphone
                Return ValidateDigitalFSMicLevelmV(voltagemV)
            Case Else ' LineIn
                Return ValidateDigitalFSLineInputLevelmV(voltagemV)
        End Select
    End Function

    ''' <summary>
    ''' Output counterpart: Off is rejected, Speaker uses 0..2830 mV, and any other mode uses the
    ''' line-out limits of 1..2000 mV.
    ''' </summary>
    Public Function ValidateFullScaleVoltage(ByVal outputSource As TestSetOutputMode, ByVal voltagemV As UInt16) As Boolean
        Select Case outputSource
            Case TestSetOutputMode.Off
                Return False
            Case TestSetOutputMode.Speaker
                Return ValidateSpeakerVolmV(voltagemV)
            Case Else ' LineOut
                Return ValidateLineOutLevelmV(voltagemV)
        End Select
    End Function

#End Region

End Class

#End Region
