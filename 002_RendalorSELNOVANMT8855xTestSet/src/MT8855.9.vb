' Declares the value types that describe an MT8855 test set: status codes, state and mode
' enumerations, setting identifiers, setting error codes, a configuration record, and measurement
' configuration, limit and result records. It also declares the event delegates for status
' reports, measurement result updates and communication failures. These types are nested inside
' MT8855, so code outside the class refers to them as MT8855.StatusCode and so on. The file holds
' only declarations and no executable logic, so there is no call order or shared state.
Option Strict On
Option Explicit On
Imports System.IO.Ports
Imports System.Threading
Imports Rendalor.SELNOVAN.MT8855x.Com
Imports FirmwareUpdate

Partial Public Class MT8855
  Implements IDisposable


#Region " Enumerated Types "
  'Enumerations
  Public Enum StatusCode
    ''' <summary>
    ''' Success is pinned at zero and TestSetNotFound at one, and every later member counts up by
    ''' one from the member above it. Inserting or reordering a member therefore changes the numeric
    ''' value of every member after it.
    ''' </summary>
    [Success] = 0
    [TestSetNotFound] = 1
    [NoTestSetConnected]
    [UnableToConnectToTestSet]
    [UnableToDisconnectFromTestSet]
    [AlreadyConnectedToTestSet]
    [TestSetInBootMode]
    [IncompatibleTestSetVersion]
    [TestSetCommsFailure]
    [InvalidSetting]
    [FileDoesNotExist]
    [FileNameInvalid]
    [FilePathInvalid]
    [FileIsReadOnly]
    [FileAccessDenied]
    [FileDataCorrupt]
    [FileDataInvalid]
    [InvalidPassword]
    [TimeOut]
    [FileCRCCheckFailed]
    [FileDifferentVersion]
    [NoBluetoothConnection]
    [NoBluetoothAudioPath]
    [DifferentConfiguration]
    [NoDutConnectionRequestReceived]
    [InvalidFunction]
    [FileNewerVersion]
    [FileOlderVersion]
    [NotAllowed]
    [AudioStreamTxFailed]
    [InvalidOptionNumber]
    [InvalidOptionEnableCode]
    [OptionAlreadyEnabled]
    [OptionAlreadyDisabled]
    [OptionStorageFull]
    [NoOptionsEnabled]
    [OptionNotEnabled]
    ''' <summary>
    ''' Counting from Success at zero down the list, Failed ends up with the value 37.
    ''' </summary>
    [Failed]
  End Enum


  ''' <summary>
  ''' No values are given, so Idle is zero and PassThroughRunning is seven. A variable of this type
  ''' that was never assigned therefore reads as Idle.
  ''' </summary>
  Public Enum TestSetState
    [Idle]
    [Inquiring]
    [NameDiscovery]
    [Connecting]
    [Connected]
    [Disconnecting]
    [Measuring]
    [PassThroughRunning]
  End Enum


  ''' <summary>
  ''' Off is zero, so a fresh TestSetConfiguration reports its input source as Off.
  ''' </summary>
  Public Enum TestSetInputSource
    [Off]
    [Line]
    [Microphone]
  End Enum


  ''' <summary>
  ''' Manual is the case where the matching TestSetManualInputRange field of TestSetConfiguration
  ''' comes into play, and there is one such pair for the microphone and one for line in.
  ''' </summary>
  Public Enum TestSetInputRange
    [Auto]
    [Manual]
  End Enum


  ''' <summary>
  ''' Numbering starts at zero, so each member's value is one less than the digit in its name:
  ''' Range1 is 0 and Range9 is 8.
  ''' </summary>
  Public Enum TestSetManualInputRange
    [Range1]
    [Range2]
    [Range3]
    [Range4]
    [Range5]
    [Range6]
    [Range7]
    [Range8]
    [Range9]
  End Enum


  ''' <summary>
  ''' Off is zero, so an unassigned output mode reads as Off.
  ''' </summary>
  Public Enum TestSetOutputMode
    [Off]
    [Speaker]
    [Lineout]
  End Enum


  ''' <summary>
  ''' Compatible is zero, so an unassigned status reads as Compatible and not as Undetermined.
  ''' </summary>
  Public Enum TestSetCompatibilityStatus
    [Compatible]
    [ClassLibraryTooOld]
    [TestSetFirmwareTooOld]
    [Undetermined]
  End Enum


  ''' <summary>
  ''' Bootstrap is zero and is the value of an unassigned variable of this type.
  ''' </summary>
  Public Enum TestSetCodeStatus
    [Bootstrap]
    [Running]
  End Enum

  ''' <summary>
  ''' Off is explicitly zero, so both the default value and a value cast from zero mean no
  ''' monitoring.
  ''' </summary>
  Public Enum TestSetMonitorSource
    [Off] = 0
    [AnalogueAudioInput]
    [AnalogueAudioOutput]
    [ReceivedBluetoothAudio]
    [TransmittedBluetoothAudio]
  End Enum

  ''' <summary>
  ''' TestSequenceRunOnce is zero, so an unassigned variable of this type reads as RunOnce and not
  ''' as Stopped or Disabled.
  ''' </summary>
  Public Enum TestSequenceExecutionState
    [TestSequenceRunOnce]
    [TestSequenceRunContinuous]
    [TestSequenceStop]
    [TestSequenceDisabled]
  End Enum

  ''' <summary>
  ''' Generator is zero and Analyser is one.
  ''' </summary>
  Public Enum TestSetFunction
    [Generator] = 0
    [Analyser]
  End Enum

#End Region

#Region " Settings Setter Base Classes "

  ''' <summary>
  ''' The values run in declaration order from zero, so the last member,
  ''' ThdPlusNvsLevelAveragingNumber, is 132. Adding a member anywhere except the end shifts the
  ''' value of every identifier that follows it.
  ''' </summary>
  Public Enum SettingsId
    [AnalogueInputType] = 0
    [MicrophoneManualInputRange]
    [LineInputRangeType]
    [LineInputLevel]
    [AnalogueOutputType]
    [LineOutputLevel]
    [BluetoothDigitalOutputPeakLevel]
    [SpeakerVolume]
    [MonitorSource]
    [MonitorAnalogueInputLevel]
    [MonitorAnalogueOutputLevel]
    [MonitorRxBluetoothLevel]
    [MonitorTxBluetoothLevel]
    [LcdContrast]
    [MicrophoneCalibrationFilePath]
    [SpeakerCalibrationFilePath]
    [DutAddress]
    [MaxInquiryResponses]
    [MaxInquiryTimeout]
    [PasscodeLength]
    [Passcode]
    [ConnectionTimeout]
    [PagingTimeout]
    [ProfileType]
    [AdvancedScoDutMicrophoneLevel]
    [AdvancedScoDutSpeakerLevel]
    [AdvancedScoPacketType]
    [ReferenceFrequency]
    [ThdPlusNMeasurement]
    [ThdMeasurement]
    [SinadMeasurement]
    [StereoSeparationMeasurement]
    [StereoPhaseMeasurement]
    [PesqMeasurement]
    [ThdPlusNvsFrequencyMeasurement]
    [ThdPlusNvsLevelMeasurement]
    [MultipleFrequencyLevelMeasMode]
    [MultipleFrequencyLevelMultitoneSeparation]
    [MultipleFrequencyLevelTestFrequency1]
    [MultipleFrequencyLevelTestFrequency2]
    [MultipleFrequencyLevelTestFrequency3]
    [MultipleFrequencyLevelTestFrequency4]
    [MultipleFrequencyLevelTestAveragingNumber]
    [MultipleFrequencyLevelTestReferenceFrequencyUpperLimitAnalogue]
    [MultipleFrequencyLevelTestReferenceFrequencyLowerLimitAnalogue]
    [MultipleFrequencyLevelTestReferenceFrequencyUpperLimitBluetooth]
    [MultipleFrequencyLevelTestReferenceFrequencyLowerLimitBluetooth]
    [MultipleFrequencyLevelTestFrequency1UpperLimit]
    [MultipleFrequencyLevelTestFrequency1LowerLimit]
    [MultipleFrequencyLevelTestFrequency2UpperLimit]
    [MultipleFrequencyLevelTestFrequency2LowerLimit]
    [MultipleFrequencyLevelTestFrequency3UpperLimit]
    [MultipleFrequencyLevelTestFrequency3LowerLimit]
    [MultipleFrequencyLevelTestFrequency4UpperLimit]
    [MultipleFrequencyLevelTestFrequency4LowerLimit]
    [ThdPlusNAveragingNumber]
    [ThdPlusNUpperLimit]
    [ThdAveragingNumber]
    [ThdNumberOfHarmonics]
    [ThdUpperLimit]
    [SinadAveragingNumber]
    [SinadLowerLimit]
    [PesqReferenceFile]
    [PesqCalibrationFile]
    [PesqCalibrationInputRange]
    [PesqCalibrationOutputDacAttenuation]
    [PesqCalibrationOutputRange]
    [PesqDelayTime]
    [PesqAveragingNumber]
    [PesqLowerLimit]
    [MosLowerLimit]
    [StereoSeparationAveragingNumber]
    [StereoSeparationLowerLimit]
    [StereoPhaseAveragingNumber]
    [StereoPhaseLimit]
    [FrequencyResponseReferenceFrequency]
    [FrequencyResponseStartFrequency]
    [FrequencyResponseStopFrequency]
    [FrequencyResponseStartStopFrequency]
    [FrequencyResponseNumberOfFrequencySteps]
    [FrequencyResponseFrequencyList]
    [FrequencyResponseAveragingNumber]
    [FrequencyResponseUpperSegment1FrequencyStart]
    [FrequencyResponseUpperSegment1FrequencyStop]
    [FrequencyResponseUpperSegment1LimitStart]
    [FrequencyResponseUpperSegment1LimitStop]
    [FrequencyResponseLowerSegment1FrequencyStart]
    [FrequencyResponseLowerSegment1FrequencyStop]
    [FrequencyResponseLowerSegment1LimitStart]
    [FrequencyResponseLowerSegment1LimitAboveUpperSegment1]
    [FrequencyResponseLowerSegment1LimitStop]
    [FrequencyResponseUpperSegment2FrequencyStart]
    [FrequencyResponseUpperSegment2FrequencyStartsBeforeSegment1StopFrequency]
    [FrequencyResponseUpperSegment2FrequencyStop]
    [FrequencyResponseUpperSegment2LimitStart]
    [FrequencyResponseUpperSegment2LimitStop]
    [FrequencyResponseLowerSegment2FrequencyStart]
    [FrequencyResponseLowerSegment2FrequencyStartsBeforeSegment1StopFrequency]
    [FrequencyResponseLowerSegment2FrequencyStop]
    [FrequencyResponseLowerSegment2LimitStart]
    [FrequencyResponseLowerSegment2LimitAboveUpperSegment2]
    [FrequencyResponseLowerSegment2LimitStop]
    [FrequencyResponseUpperSegment3FrequencyStart]
    [FrequencyResponseUpperSegment3FrequencyStartsBeforeSegment2StopFrequency]
    [FrequencyResponseUpperSegment3FrequencyStop]
    [FrequencyResponseUpperSegment3LimitStart]
    [FrequencyResponseUpperSegment3LimitStop]
    [FrequencyResponseLowerSegment3FrequencyStart]
    [FrequencyResponseLowerSegment3FrequencyStartsBeforeSegment2StopFrequency]
    [FrequencyResponseLowerSegment3FrequencyStop]
    [FrequencyResponseLowerSegment3LimitStart]
    [FrequencyResponseLowerSegment3LimitAboveUpperSegment3]
    [FrequencyResponseLowerSegment3LimitStop]
    [FrequencyResponseUpperSegment1StartAndStopFrequency]
    [FrequencyResponseUpperSegment2StartAndStopFrequency]
    [FrequencyResponseUpperSegment3StartAndStopFrequency]
    [FrequencyResponseLowerSegment1StartAndStopFrequency]
    [FrequencyResponseLowerSegment2StartAndStopFrequency]
    [FrequencyResponseLowerSegment3StartAndStopFrequency]
    [ThdPlusNvsFrequencyLevel]
    [ThdPlusNvsFrequencyStartFrequency]
    [ThdPlusNvsFrequencyStopFrequency]
    [ThdPlusNvsFrequencyStartStopFrequency]
    [ThdPlusNvsFrequencyStepSize]
    [ThdPlusNvsFrequencyNumberOfFrequencySteps]
    [ThdPlusNvsFrequencyAveragingNumber]
    [ThdPlusNvsLevelFrequency]
    [ThdPlusNvsLevelStartLevel]
    [ThdPlusNvsLevelStopLevel]
    [ThdPlusNvsLevelStartStopLevel]
    [ThdPlusNvsLevelStepSize]
    [ThdPlusNvsLevelNumberOfLevelSteps]
    [ThdPlusNvsLevelAveragingNumber]
  End Enum

  ''' <summary>
  ''' Nothing in this enumeration means success, and OutOfRange is zero. An unassigned variable of
  ''' this type therefore already reads as OutOfRange.
  ''' </summary>
  Public Enum SettingsStatusCode
    [OutOfRange] = 0
    [LengthMismatch]
    [InvalidType]
    [OrderIncorrect]
    [NotAPowerOf2]
    [InvalidMeasFreq]
    [InvalidFileName]
    [InvalidFilePath]
    ''' <summary>
    ''' This member has the value 8, while StatusCode.FileDoesNotExist has the value 10, so members
    ''' with the same name in the two enumerations must not be compared by number.
    ''' </summary>
    [FileDoesNotExist]
    [FileTooBig]
    [InvalidPesqReferenceFile]
    [AstsFilesOptionNotEnabled]
    [IncorrectPesqCalibration]
    [InvalidFile]
    [FileCouldNotBeRead]
    [NotAllowed]
    [RuleError]
  End Enum

#End Region

#Region "Testset Configuration"

  ''' <summary>
  ''' As a Structure, this record is copied whole on assignment. When new, every enumeration field
  ''' is at its zero member, every Boolean is False, every number is zero and both paths are
  ''' Nothing.
  ''' </summary>
  <Serializable()> _
  Public Structure TestSetConfiguration
    Public inputSource As TestSetInputSource
    Public phantomPowerOn As Boolean
    Public microphoneInputRangeType As TestSetInputRange
    Public microphoneManualInputRange As TestSetManualInputRange
    Public lineInInputRangeType As TestSetInputRange
    Public lineInManualInputRange As TestSetManualInputRange
    ''' <summary>
    ''' This level is stored as a Single, while the monitor levels and LCD contrast below are stored
    ''' as Byte.
    ''' </summary>
    Public digitalFullScaleLineInputLevel As Single
    Public outputMode As TestSetOutputMode
    Public lineOutputLevel As Single
    Public speakerVolume As Single
    Public analogueAudioType As MT8855.AnalogueAudioType
    Public bluetoothDigitalOutputPeakLevel As Single
    Public monitorSource As TestSetMonitorSource
    ''' <summary>
    ''' The Byte fields from here through lcdContrast can only hold values from 0 to 255.
    ''' </summary>
    Public monitorAnalogueInputLevel As Byte
    Public monitorAnalogueOutputLevel As Byte
    Public monitorRxBluetoothLevel As Byte
    Public monitorTxBluetoothLevel As Byte
    Public lcdContrast As Byte
    ''' <summary>
    ''' Each correction flag sits next to the calibration file path it goes with, and a new
    ''' structure starts with the flag False and the path Nothing.
    ''' </summary>
    Public speakerCorrectionEnabled As Boolean
    Public speakerCalibrationFilePath As String
    Public microphoneCorrectionEnabled As Boolean
    Public microphoneCalibrationFilePath As String
  End Structure

#End Region

#Region " Measurement Storage Variables "

  ''' <summary>
  ''' Automatic is zero and is the default harmonic selection.
  ''' </summary>
  Public Enum ThdMeasurementHarmonicSelection
    [Automatic]
    [Userset]
  End Enum

  ''' <summary>
  ''' dB is zero, so results and configurations are in dB unless Percent is assigned.
  ''' </summary>
  Public Enum ThdMeasurementResultUnits
    [dB]
    [Percent]
  End Enum

  'Structures which are common to all testset versions
  <Serializable()> _
  Public Structure ThdMeasurementLimits
    Public upperLimit As Single
  End Structure

  ''' <summary>
  ''' avgCount and avgSize are separate integers, so a result can report how far averaging has got
  ''' alongside the avgComplete flag. The overall limit status is held apart from the two
  ''' per-channel statuses.
  ''' </summary>
  <Serializable()> _
  Public Structure ThdMeasurementResult
    Public enabled As Boolean
    Public stereo As Boolean
    Public avgComplete As Boolean
    Public avgCount As Integer
    Public avgSize As Integer
    Public limitCheckStatus As MeasurementResultLimitCheckStatus
    Public resultUnits As ThdMeasurementResultUnits
    Public leftChannelResult As Single
    Public leftChannelLimitCheckStatus As MeasurementResultLimitCheckStatus
    Public rightChannelResult As Single
    Public rightChannelLimitCheckStatus As MeasurementResultLimitCheckStatus
  End Structure

  <Serializable()> _
  Public Structure ThdMeasurementConfiguration
    ''' <summary>
    ''' The harmonic count is a Byte held next to the selection mode, so it ranges from 0 to 255.
    ''' </summary>
    Public harmonicSelection As ThdMeasurementHarmonicSelection
    Public numberOfHarmonics As Byte
    Public resultUnits As ThdMeasurementResultUnits
    Public averagingEnabled As Boolean
    Public averagingNumber As Byte
    Public limitCheckingEnabled As Boolean
  End Structure

  'ThdN result structure definitions
  <Serializable()> _
  Public Structure ThdPlusNMeasurementLimits
    Public upperLimit As Single
  End Structure

  ''' <summary>
  ''' The fields are identical to ThdMeasurementResult, but this is a distinct type. Values cannot
  ''' be assigned from one to the other without copying field by field.
  ''' </summary>
  <Serializable()> _
  Public Structure ThdPlusNMeasurementResult
    Public enabled As Boolean
    Public stereo As Boolean
    Public avgComplete As Boolean
    Public avgCount As Integer
    Public avgSize As Integer
    Public limitCheckStatus As MeasurementResultLimitCheckStatus
    Public resultUnits As ThdMeasurementResultUnits
    Public leftChannelResult As Single
    Public leftChannelLimitCheckStatus As MeasurementResultLimitCheckStatus
    Public rightChannelResult As Single
    Public rightChannelLimitCheckStatus As MeasurementResultLimitCheckStatus
  End Structure

  <Serializable()> _
  Public Structure ThdPlusNMeasurementConfiguration ' used for both ThdN
    Public resultUnits As ThdMeasurementResultUnits
    Public averagingEnabled As Boolean
    Public averagingNumber As Byte
    Public limitCheckingEnabled As Boolean
  End Structure

  'Sinad Measurement
  <Serializable()> _
  Public Structure SinadMeasurementConfiguration
    ''' <summary>
    ''' This configuration has no resultUnits field, unlike the two THD configurations above.
    ''' </summary>
    Public averagingEnabled As Boolean
    Public averagingNumber As Byte
    Public limitCheckingEnabled As Boolean
  End Structure

  <Serializable()> _
  Public Structure SinadMeasurementLimits
    Public lowerLimit As Single
  End Structure

  <Serializable()> _
  Public Structure SinadMeasurementResult
    Public enabled As Boolean
    Public stereo As Boolean
    Public avgComplete As Boolean
    Public avgCount As Integer
    Public avgSize As Integer
    Public limitCheckStatus As MeasurementResultLimitCheckStatus
    Public leftChannelResult As Single
    Public leftChannelLimitCheckStatus As MeasurementResultLimitCheckStatus
    Public rightChannelResult As Single
    Public rightChannelLimitCheckStatus As MeasurementResultLimitCheckStatus
  End Structure

  'Stereo Separation Measurement
  Public Enum StereoSeparationMeasurementChannel
    [Left] = 0
    [Right]
  End Enum

  <Serializable()> _
  Public Structure StereoSeparationMeasurementConfiguration
    ''' <summary>
    ''' Left is zero, so a new configuration selects the left channel.
    ''' </summary>
    Public measuredChannel As StereoSeparationMeasurementChannel
    Public averagingEnabled As Boolean
    Public averagingNumber As Byte
    Public limitCheckingEnabled As Boolean
  End Structure

  <Serializable()> _
  Public Structure StereoSeparationMeasurementLimits
    Public lowerLimit As Single
  End Structure

  <Serializable()> _
  Public Structure StereoSeparationMeasurementResult
    Public enabled As Boolean
    Public avgComplete As Boolean
    Public avgCount As Integer
    Public avgSize As Integer
    Public result As Single
    Public limitCheckStatus As MeasurementResultLimitCheckStatus
  End Structure

  'Stereo Phase Measurement
  <Serializable()> _
  Public Structure StereoPhaseMeasurementConfiguration
    Public averagingEnabled As Boolean
    Public averagingNumber As Byte
    Public limitCheckingEnabled As Boolean
  End Structure

  <Serializable()> _
  Public Structure StereoPhaseMeasurementLimits
    ''' <summary>
    ''' Both this limit and StereoPhaseMeasurementResult.result are Integer, unlike the Single
    ''' limits and results of the other measurements.
    ''' </summary>
    Public limit As Integer
  End Structure

  <Serializable()> _
  Public Structure StereoPhaseMeasurementResult
    Public enabled As Boolean
    Public avgComplete As Boolean
    Public avgCount As Integer
    Public avgSize As Integer
    Public result As Integer
    Public limitCheckStatus As MeasurementResultLimitCheckStatus
  End Structure

  'Thd N vs Freqeuncy Results
  <Serializable()> _
  Public Structure ThdPlusNvsFrequencyMeasurementResult
    Public enabled As Boolean
    Public stereo As Boolean
    Public avgComplete As Boolean
    Public avgCount As Integer
    Public avgSize As Integer
    Public resultUnits As ThdMeasurementResultUnits
    ''' <summary>
    ''' NumberOfPoints and TotalNumberOfSteps are plain integers kept next to the arrays, and
    ''' nothing in this structure ties them to the arrays' lengths.
    ''' </summary>
    Public NumberOfPoints As Integer
    Public TotalNumberOfSteps As Integer
    Public frequencyPoints() As Single
    Public leftChannelResults() As Single
    Public rightChannelResults() As Single
  End Structure

  'Thd N vs Level Results
  <Serializable()> _
  Public Structure ThdPlusNvsLevelMeasurementResult
    Public enabled As Boolean
    Public stereo As Boolean
    Public avgComplete As Boolean
    Public avgCount As Integer
    Public avgSize As Integer
    Public resultUnits As ThdMeasurementResultUnits
    Public NumberOfPoints As Integer
    Public TotalNumberOfSteps As Integer
    ''' <summary>
    ''' These arrays are declared without bounds, so their size is set only when an array is
    ''' assigned.
    ''' </summary>
    Public levelValues() As Single
    Public leftChannelResults() As Single
    Public rightChannelResults() As Single
  End Structure

#End Region

  'Event delegates
  Public Delegate Sub TestSetStatusReportEventHandler(ByVal sender As MT8855, ByVal e As TestSetStatusReportEventArgs)
  ''' <summary>
  ''' These handlers take a sender typed as MT8855 rather than Object. The result-update delegates
  ''' carry plain EventArgs, so no result data arrives through the event argument itself.
  ''' </summary>
  Public Delegate Sub ThdMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
  Public Delegate Sub ThdPlusNMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
  Public Delegate Sub SinadMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
  Public Delegate Sub StereoSeparationMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
  Public Delegate Sub StereoPhaseMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
  Public Delegate Sub THDPlusNvsFrequencyMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
  Public Delegate Sub THDPlusNvsLevelMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
  ''' <summary>
  ''' Communication failures use the same shape as the result-update delegates: an MT8855 sender and
  ''' plain EventArgs with no failure detail.
  ''' </summary>
  Public Delegate Sub TestSetCommunicationFailureEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)

End Class
