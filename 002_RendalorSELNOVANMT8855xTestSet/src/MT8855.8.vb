' Declares the nested types of the MT8855 partial class: enumerations and structures for Bluetooth
' connection, inquiry, profile and SCO settings, and the configuration, limit and result
' structures for each audio measurement, gathered into MeasurementConfiguration. Several
' configuration structures keep private backing fields behind property setters that call a private
' calcStepSize, so derived step values are recomputed whenever a start, stop or step-count input
' changes, in whatever order they are assigned. The derived values are marked XmlIgnore and come
' back only from those setters. The delegates fix the event signatures: each passes the MT8855
' instance as sender, and some also carry event arguments.
Option Explicit On

Imports System.IO
Imports System.IO.Ports
Imports System.Xml.Serialization

Imports Rendalor.Interop.RS232

Partial Public Class MT8855
    Implements IDisposable

#Region "Private Structures"

    ' Used to hold the filename and index of boot loader files
    Private Structure BootLoadFileInfo
        ''' <summary>
        ''' Pairs a boot loader file's position with its name, so that both travel as one value.
        ''' </summary>
        Public mIndex As Integer
        Public mFilename As String

        ''' <summary>
        ''' Sets both fields in one call, so no half-filled entry is built.
        ''' </summary>
        Public Sub New(ByVal Index As Integer, ByVal Filename As String)
            mIndex = Index
            mFilename = Filename
        End Sub
    End Structure

#End Region

#Region "Public Structures"

    ''' <summary>
    ''' Groups a setting identifier with its status code and two free-text strings. The constructor
    ''' copies all four, and a default-constructed instance leaves both strings as Nothing.
    ''' </summary>
    Public Structure InvalidSettingInfo
        Public settingId As SettingsId
        Public status As SettingsStatusCode
        Public information1 As String
        Public information2 As String

        Public Sub New(ByVal settingId As SettingsId, ByVal status As SettingsStatusCode, ByVal information1 As String, ByVal information2 As String)
            Me.settingId = settingId
            Me.status = status
            Me.information1 = information1
            Me.information2 = information2
        End Sub
    End Structure

    ''' <summary>
    ''' Read-only model/serial pair: the fields are set only by the constructor and exposed through
    ''' getters. A default instance (New ModelSerial with no arguments) returns Nothing for both.
    ''' </summary>
    Public Structure ModelSerial
        Private mModel As String
        Private mSerial As String

        Public Sub New(ByVal Model As String, ByVal Serial As String)
            mModel = Model
            mSerial = Serial
        End Sub

        Public ReadOnly Property Model() As String
            Get
                Return mModel
            End Get
        End Property

        Public ReadOnly Property Serial() As String
            Get
                Return mSerial
            End Get
        End Property
    End Structure

#End Region

#Region "Public Enumerations"

    Public Enum A2dpTestSetRole
        Sink
        Source
    End Enum

    Public Enum AnalogueAudioType
        MonoOneSpeaker
        MonoTwoSpeakers
        Stereo
    End Enum

    ''' <summary>
    ''' Blank lines split the states into groups: connected, disconnection outcomes, connection
    ''' failures, pairing outcomes, call events and unsupported-setting rejections. No member has an
    ''' explicit value, so they number from 0 in declaration order, and inserting one mid-list
    ''' renumbers every later member.
    ''' </summary>
    Public Enum BluetoothConnectionState
        ConnectedNoAudio
        ConnectedWithAudio

        Disconnected
        DisconnectionTimeout
        DisconnectionFailed

        ConnectionFailed
        ConnectionRejected
        AuthenticationFailed
        ConnectionTimeout
        PageTimeout
        HostTimeout

        PairingComplete
        PairingTimeout
        PairingFailed
        UnPairingComplete
        UnPairingFailed

        CallRinging
        CallAnswered

        UnsupportedProfile
        UnsupportedPacketType
        UnsupportedVoiceSetting
        VoiceSettingRejected
    End Enum

    Public Enum BluetoothDutAddressSource
        Manual
        Inquiry
        InquiryPlusName
    End Enum

    Public Enum BluetoothInquiryFilter
        AllDevices
        AudioVideo
        Telephony
    End Enum

    ''' <summary>
    ''' The first five members report inquiry progress and its end (complete, timed out, cancelled).
    ''' The last three report the name discovery phase.
    ''' </summary>
    Public Enum BluetoothInquiryStatus
        ResultsUpdated
        InquiryUpdated
        InquiryComplete
        TimedOut
        Cancelled

        NameDiscoveryStarted
        NameDiscoveryUpdated
        NameDiscoveryComplete
    End Enum

    Public Enum BluetoothPairingState
        Paired
        Unpaired
    End Enum

    Public Enum BluetoothPowerLevel
        AirConnection
        CableConnection
    End Enum

    Public Enum BluetoothProfileType
        A2dp
        Hfp
        Hsp
        ScoEscoOnly
    End Enum

    Public Enum CalibrationMode
        Microphone
        Speaker
    End Enum

    Public Enum DutMeasurementTarget
        Microphone
        OneSpeaker
        TwoSpeakers
    End Enum

    Public Enum ExportOptions
        All
        FftResultOnly
        FrequencyResponseResultOnly
        NumericResultsOnly
        ThdPlusNvsFrequencyResultOnly
        ThdPlusNvsLevelResultOnly
    End Enum

    Public Enum LcdContrastCalPoint
        Top
        Middle
        Bottom
    End Enum

    Public Enum LcdDisplayState
        AllPixelsOn
        AllPixelsOff
        RestoreMsg
    End Enum

    ''' <summary>
    ''' Covers both a plain Fail and directional FailLow/FailHigh outcomes. Invalid and Disabled sit
    ''' beside Pass and Fail as separate statuses.
    ''' </summary>
    Public Enum MeasurementResultLimitCheckStatus
        Pass
        Fail
        FailLow
        FailHigh
        Invalid
        Disabled
    End Enum

    Public Enum PhantomPowerStatus
        PhantomPowerOn
        PhantomPowerOff
    End Enum

    Public Enum ScoConnectionType
        Sco
        Esco
    End Enum

    Public Enum ScoVoiceSetting
        Cvsd
        uLaw
        ALaw
    End Enum

    Public Enum ScoPacketType
        Hv1
        Hv2
        Hv3
        Ev3
        Ev4
        Ev5
        Edr2ev3
        Edr3ev3
        Edr2ev5
        Edr3ev5
    End Enum

    Public Enum SbcCodecSamplingFrequency
        kHz48
        kHz44_1
    End Enum

    Public Enum HsHfTestSetRole
        AudioGateway
        Device
    End Enum

#End Region

#Region "Audio Measurements"

    Public Enum MeasurementLevelUnits
        Volts
        dBFS
        dBr
    End Enum

    Public Enum FftResolution
        Normal
        High
    End Enum

    Public Enum FftUpdateMode
        NumericalMeasurements
        GraphMeasPoints
        NumericalAndGraphical
    End Enum

    ''' <summary>The type of the currently active measurements.</summary>
    Public Enum MeasurementValidationSettingsId
        ''' <summary>All of the audio measurements are active.</summary>
        AllMeasurements

        ''' <summary>The Level measurement is active.</summary>
        Level

        ''' <summary>The THD+N measurement is active.</summary>
        ThdPlusN

        ''' <summary>The THD measurement is active.</summary>
        Thd

        ''' <summary>The SINAD measurement is active.</summary>
        Sinad

        ''' <summary>The Stereo Separation measurement is active.</summary>
        StereoSeparation

        ''' <summary>The Stereo Phase measurement is active.</summary>
        StereoPhase

        ''' <summary>The PESQ measurement is active.</summary>
        Pesq

        ''' <summary>The Frequency Response measurement is active.</summary>
        FrequencyResponse

        ''' <summary>The FFT measurement is active.</summary>
        Fft

        ''' <summary>The THD+N vs Level measurement is active.</summary>
        ThdPlusNssLevel

        ''' <summary>The THD+N vs Frequency measurement is active.</summary>
        ThdPlusNvsFrequency
    End Enum

    ''' <summary>Setting specifying whether the Frequency Response is swept or uses a pre-existing list of frequencies.</summary>
    Public Enum FrequencyResponseMeasurementSweepType
        ''' <summary>The Frequency Response is swept between two frequencies.</summary>
        Swept

        ''' <summary>The Frequency Response only measures a pre-existing list of fixed frequencies.</summary>
        List
    End Enum

    ''' <summary>Setting specifying whether the frequency response measurement sweeps the stimulus linearly or logarithmically.</summary>
    Public Enum FrequencyResponseMeasurementFrequencyScale
        ''' <summary>The frequency sweep is done linearly.</summary>
        Linear

        ''' <summary>The frequency sweep is done logarithmically.</summary>
        Logarithmic
    End Enum

    ''' <summary>The type of the Frequency Response measurement.</summary>
    Public Enum FrequencyResponseMeasurementType
        ''' <summary>No Frequency Response measurements are taken relative to the reference.</summary>
        Absolute

        ''' <summary>All Frequency Response measurements are taken relative to the reference.</summary>
        Relative
    End Enum

    ''' <summary>
    ''' Selects how LevelMeasurementConfiguration measures its extra frequencies: one after another,
    ''' or together as a multitone.
    ''' </summary>
    Public Enum MultipleFrequencyLevelMeasMode
        Sequential
        Multitone
    End Enum

    'Define the PESQ measurement status codes.
    Public Enum PesqMeasurementStatus
        OK
        TooManyReferenceAudioSamples
        TooManyDegradedAudioSamples
        ReferenceAudioTooLong
        DifferenceInSpeechActivityTooGreat
        DifferenceInAudioLengthTooGreat
        ReferenceSpeechActivityTooLow
        ReferenceSpeechActivityTooHigh
        DegradedSpeechActivityTooLow
        DegradedSpeechActivityTooHigh
        Invalid
    End Enum

    Public Enum PesqCalibrationStatus
        Valid                   'Calibration file was valid.
        LevelDifferenceTooGreat 'Too big of a level difference between sending and receiving.
        Invalid                 'To difference in timing between sending and receiving.
        Failed                  'Could not run calibration.
    End Enum

    Public Enum PesqLimitCheckTarget
        PesqScore
        MosScore
    End Enum

    ''' <summary>
    ''' Serializable lets the structure pass through .NET serialization along with the rest of
    ''' MeasurementConfiguration.
    ''' </summary>
    <Serializable()> _
    Public Structure NumericMeasurementConfiguration
        ''' <summary>
        ''' As a UShort, the reference frequency can hold only whole values from 0 to 65535.
        ''' </summary>
        Public referenceFrequency As UShort
        Public resolution As FftResolution
    End Structure

    <Serializable()> _
    Public Structure LevelMeasurementConfiguration
        ''' <summary>
        ''' Up to four extra frequencies, each switched on by its own flag. averagingNumber is a
        ''' Byte, so the averaging count can be at most 255.
        ''' </summary>
        Public measurementMode As MultipleFrequencyLevelMeasMode
        Public frequency1Enabled As Boolean
        Public frequency2Enabled As Boolean
        Public frequency3Enabled As Boolean
        Public frequency4Enabled As Boolean
        Public frequency1 As UShort
        Public frequency2 As UShort
        Public frequency3 As UShort
        Public frequency4 As UShort
        Public averagingEnabled As Boolean
        Public averagingNumber As Byte
        Public limitCheckingEnabled As Boolean
    End Structure

    <Serializable()> _
    Public Structure LevelMeasurementLimits
        ''' <summary>
        ''' Reference limits are kept separately for the analogue and Bluetooth paths. The four
        ''' extra frequencies each have one upper/lower pair that does not depend on the path.
        ''' </summary>
        Public referenceFrequencyLowerLimitAnalogue As Single
        Public referenceFrequencyUpperLimitAnalogue As Single
        Public referenceFrequencyLowerLimitBluetooth As Single
        Public referenceFrequencyUpperLimitBluetooth As Single
        Public frequency1UpperLimit As Single
        Public frequency1LowerLimit As Single
        Public frequency2UpperLimit As Single
        Public frequency2LowerLimit As Single
        Public frequency3UpperLimit As Single
        Public frequency3LowerLimit As Single
        Public frequency4UpperLimit As Single
        Public frequency4LowerLimit As Single
    End Structure

    <Serializable()> _
    Public Structure LevelMeasurementResult
        Public enabled As Boolean
        Public stereo As Boolean
        Public avgComplete As Boolean
        Public avgCount As Integer
        Public avgSize As Integer
        Public limitCheckStatus As MeasurementResultLimitCheckStatus
        Public ReferenceUpperLimitUsed As Single
        Public ReferenceLowerLimitUsed As Single
        Public resultUnits As MeasurementLevelUnits
        Public referenceResultFrequency As UShort
        Public leftChannelReferenceResult As Single
        Public leftChannelReferenceLimitCheckStatus As MeasurementResultLimitCheckStatus
        Public relative1ResultEnabled As Boolean
        Public relative1ResultFrequency As UShort
        Public leftChannelRelative1Result As Single
        Public leftChannelRelative1LimitCheckStatus As MeasurementResultLimitCheckStatus
        Public relative2ResultEnabled As Boolean
        Public relative2ResultFrequency As UShort
        Public leftChannelRelative2Result As Single
        Public leftChannelRelative2LimitCheckStatus As MeasurementResultLimitCheckStatus
        Public relative3ResultEnabled As Boolean
        Public relative3ResultFrequency As UShort
        Public leftChannelRelative3Result As Single
        Public leftChannelRelative3LimitCheckStatus As MeasurementResultLimitCheckStatus
        Public relative4ResultEnabled As Boolean
        Public relative4ResultFrequency As UShort
        Public leftChannelRelative4Result As Single
        Public leftChannelRelative4LimitCheckStatus As MeasurementResultLimitCheckStatus
        Public rightChannelReferenceResult As Single
        Public rightChannelReferenceLimitCheckStatus As MeasurementResultLimitCheckStatus
        Public rightChannelRelative1Result As Single
        Public rightChannelRelative1LimitCheckStatus As MeasurementResultLimitCheckStatus
        Public rightChannelRelative2Result As Single
        Public rightChannelRelative2LimitCheckStatus As MeasurementResultLimitCheckStatus
        Public rightChannelRelative3Result As Single
        Public rightChannelRelative3LimitCheckStatus As MeasurementResultLimitCheckStatus
        Public rightChannelRelative4Result As Single
        Public rightChannelRelative4LimitCheckStatus As MeasurementResultLimitCheckStatus
    End Structure

    <Serializable()> _
    Public Structure PesqMeasurementConfiguration
        Public referenceFilename As String
        Public calibrationFilename As String
        Public delayTime As Single
        Public averagingEnabled As Boolean
        Public averagingNumber As Byte
        Public limitCheckingEnabled As Boolean
    End Structure

    <Serializable()> _
    Public Structure PesqMeasurementLimits
        Public target As PesqLimitCheckTarget
        Public lowerLimit As Single
    End Structure

    <Serializable()> _
    Public Structure PesqMeasurementResult
        Public enabled As Boolean
        Public twoSpeakers As Boolean
        Public status As PesqMeasurementStatus
        Public avgComplete As Boolean
        Public avgCount As Integer
        Public avgSize As Integer
        Public limitCheckStatus As MeasurementResultLimitCheckStatus
        Public limitCheckTarget As PesqLimitCheckTarget
        Public leftChannelPesqScore As Single
        Public leftChannelMosScore As Single
        Public leftChannelLimitCheckStatus As MeasurementResultLimitCheckStatus
        Public rightChannelPesqScore As Single
        Public rightChannelMosScore As Single
        Public rightChannelLimitCheckStatus As MeasurementResultLimitCheckStatus
    End Structure

    <Serializable()> _
    Public Structure FrequencyResponseMeasurementConfiguration
        Public sweepType As FrequencyResponseMeasurementSweepType
        Public referenceFrequency As UShort
        Public frequencyList() As UShort
        Public averagingEnabled As Boolean
        Public averagingNumber As Byte
        Public limitCheckingEnabled As Boolean
        Private mFreqScale As FrequencyResponseMeasurementFrequencyScale
        Private mStartFrequency As UShort
        Private mStopFrequency As UShort
        Private mNumberOfFrequencySteps As UShort
        Private mlinearStepSize As Single
        Private mlogarithmicStepMultiplier As Single

        ''' <summary>
        ''' The setter recalculates both step values at once, so LinearStepSize and
        ''' LogarithmicStepSize always match the current bounds.
        ''' </summary>
        Public Property StartFrequency() As UShort
            Get
                Return mStartFrequency
            End Get
            Set(ByVal value As UShort)
                mStartFrequency = value
                calcStepSize()
            End Set
        End Property

        Public Property StopFrequency() As UShort
            Get
                Return mStopFrequency
            End Get
            Set(ByVal value As UShort)
                mStopFrequency = value
                calcStepSize()
            End Set
        End Property

        ''' <summary>
        ''' Both values are computed every time, whatever the scale. Example: start 100, stop 10000,
        ''' 2 steps gives a linear step of (10000 - 100) / 2 = 4950 and a multiplier of 10 ^ ((4 -
        ''' 2) / 2) = 10, so the points are 100, 1000, 10000. With zero steps the old values are
        ''' kept unchanged.
        ''' </summary>
        Private Sub calcStepSize()
            If mNumberOfFrequencySteps <> 0 Then
                ' CInt widens the stop value to Integer before subtracting, so a descending sweep
                ' yields a negative step and not a UShort overflow. For example, stop 100, start
                ' 1000, 9 steps gives -100. "/" divides in floating point, so 900 / 7 keeps its
                ' fraction before CSng.
                mlinearStepSize = CSng((CInt(mStopFrequency) - mStartFrequency) / mNumberOfFrequencySteps)
                mlogarithmicStepMultiplier = CSng(Math.Pow(10, (Math.Log10(mStopFrequency) - Math.Log10(mStartFrequency)) / mNumberOfFrequencySteps))
            End If
        End Sub

        ''' <summary>
        ''' Each of the three setters calls calcStepSize. Once the step count is non-zero, the
        ''' derived values therefore match the final inputs regardless of assignment order.
        ''' </summary>
        Public Property NumberOfFrequencySteps() As UShort
            Get
                Return mNumberOfFrequencySteps
            End Get
            Set(ByVal value As UShort)
                mNumberOfFrequencySteps = value
                calcStepSize()
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the derived step out of XML. Its value is rebuilt by calcStepSize
        ''' whenever the start, stop or step-count setters run.
        ''' </summary>
        <XmlIgnore()> _
        Public ReadOnly Property LinearStepSize() As Single
            Get
                Return mlinearStepSize
            End Get
        End Property

        ''' <summary>
        ''' Returns a ratio between consecutive frequencies, not an additive step: each point is the
        ''' previous one times this value.
        ''' </summary>
        <XmlIgnore()> _
        Public ReadOnly Property LogarithmicStepSize() As Single
            Get
                Return mlogarithmicStepMultiplier
            End Get
        End Property

        ''' <summary>
        ''' Changing the scale needs no recalculation, because calcStepSize already keeps both the
        ''' linear and the logarithmic values current.
        ''' </summary>
        Public Property FrequencyScale() As FrequencyResponseMeasurementFrequencyScale
            Get
                Return mFreqScale
            End Get
            Set(ByVal value As FrequencyResponseMeasurementFrequencyScale)
                mFreqScale = value
            End Set
        End Property
    End Structure

    <Serializable()> _
    Public Structure FrequencyResponseMeasurementLimits
        Public UpperSegment1StartFrequency As UShort
        Public UpperSegment1StopFrequency As UShort
        Public UpperSegment1StartLimit As Single
        Public UpperSegment1StopLimit As Single
        Public UpperSegment2StartFrequency As UShort
        Public UpperSegment2StopFrequency As UShort
        Public UpperSegment2StartLimit As Single
        Public UpperSegment2StopLimit As Single
        Public UpperSegment3StartFrequency As UShort
        Public UpperSegment3StopFrequency As UShort
        Public UpperSegment3StartLimit As Single
        Public UpperSegment3StopLimit As Single
        Public LowerSegment1StartFrequency As UShort
        Public LowerSegment1StopFrequency As UShort
        Public LowerSegment1StartLimit As Single
        Public LowerSegment1StopLimit As Single
        Public LowerSegment2StartFrequency As UShort
        Public LowerSegment2StopFrequency As UShort
        Public LowerSegment2StartLimit As Single
        Public LowerSegment2StopLimit As Single
        Public LowerSegment3StartFrequency As UShort
        Public LowerSegment3StopFrequency As UShort
        Public LowerSegment3StartLimit As Single
        Public LowerSegment3StopLimit As Single
    End Structure

    <Serializable()> _
    Public Structure FrequencyResponseMeasurementResult
        Public enabled As Boolean
        Public stereo As Boolean
        Public avgComplete As Boolean
        Public avgCount As Integer
        Public avgSize As Integer
        Public limitCheckStatus As MeasurementResultLimitCheckStatus
        Public numberOfPoints As Integer
        Public TotalNumberOfSteps As Integer
        Public frequencyPoints() As Single
        Public leftChannelResults() As Single
        Public rightChannelResults() As Single
        Public leftChannelReference As Single
        Public rightChannelReference As Single
        Public channelReferenceUnits As MeasurementLevelUnits
    End Structure

    <Serializable()> _
    Public Structure FftMeasurementConfiguration
        Public updateMode As FftUpdateMode
    End Structure

    <Serializable()> _
    Public Structure FftMeasurementResult
        Public enabled As Boolean
        Public stereo As Boolean
        Public samplingFrequency As Integer
        Public numberOfPoints As Integer
        Public frequencyPoints() As Single
        Public leftChannelResults() As Single
        Public rightChannelResults() As Single
    End Structure

    <Serializable()> _
    Public Structure ThdPlusNvsLevelMeasurementConfiguration
        Public frequency As UShort
        Public averagingEnabled As Boolean
        Public averagingNumber As Byte
        Public resultUnits As ThdMeasurementResultUnits
        Private mStartLevel As Single
        Private mStopLevel As Single
        Private mNumberOfLevelSteps As UShort
        Private mLevelStepSize As Single
        Public stimulusIsBluetooth As Boolean

        ''' <summary>
        ''' Reads through the properties, not the fields, and keeps the previous step when the step
        ''' count is zero.
        ''' </summary>
        Private Sub calcStepSize()
            If NumberOfLevelSteps <> 0 Then
                mLevelStepSize = CSng((StopLevel - StartLevel) / NumberOfLevelSteps)
            End If
        End Sub

        Public Property StartLevel() As Single
            Get
                Return mStartLevel
            End Get
            Set(ByVal value As Single)
                mStartLevel = value
                calcStepSize()
            End Set
        End Property

        Public Property StopLevel() As Single
            Get
                Return mStopLevel
            End Get
            Set(ByVal value As Single)
                mStopLevel = value
                calcStepSize()
            End Set
        End Property

        Public Property NumberOfLevelSteps() As UShort
            Get
                Return mNumberOfLevelSteps
            End Get
            Set(ByVal value As UShort)
                mNumberOfLevelSteps = value
                calcStepSize()
            End Set
        End Property

        <XmlIgnore()> _
        Public ReadOnly Property LevelStepSize() As Single
            Get
                Return mLevelStepSize
            End Get
        End Property
    End Structure

    <Serializable()> _
    Public Structure ThdPlusNvsFrequencyMeasurementConfiguration
        Public level As Single
        Public averagingEnabled As Boolean
        Public averagingNumber As Byte
        Private mStartFrequency As UShort
        Private mStopFrequency As UShort
        Private mNumberOfFrequencySteps As UShort
        Private mFrequencyStepSize As Single
        Public resultUnits As ThdMeasurementResultUnits
        Public stimulusIsBluetooth As Boolean

        Public Property StartFrequency() As UShort
            Get
                Return mStartFrequency
            End Get
            Set(ByVal value As UShort)
                mStartFrequency = value
                calcStepSize()
            End Set
        End Property

        Public Property StopFrequency() As UShort
            Get
                Return mStopFrequency
            End Get
            Set(ByVal value As UShort)
                mStopFrequency = value
                calcStepSize()
            End Set
        End Property

        Public Property NumberOfFrequencySteps() As UShort
            Get
                Return mNumberOfFrequencySteps
            End Get
            Set(ByVal value As UShort)
                mNumberOfFrequencySteps = value
                calcStepSize()
            End Set
        End Property

        ''' <summary>
        ''' Kept out of XML because calcStepSize derives it from the serialized start, stop and
        ''' step-count properties.
        ''' </summary>
        <XmlIgnore()> _
        Public ReadOnly Property FrequencyStepSize() As Single
            Get
                Return mFrequencyStepSize
            End Get
        End Property

        Private Sub calcStepSize()
            If NumberOfFrequencySteps <> 0 Then
                ' CInt widens the stop value before subtracting so a falling sweep stays valid.
                ' Example: start 1000, stop 20, 5 steps gives (20 - 1000) / 5 = -196.
                mFrequencyStepSize = CSng((CInt(StopFrequency) - StartFrequency) / NumberOfFrequencySteps)
            End If
        End Sub
    End Structure

    <Serializable()> _
    Public Structure MeasurementConfiguration
        Public numericMeasurementConfiguration As NumericMeasurementConfiguration
        Public levelMeasurementEnabled As Boolean
        Public levelMeasurementConfiguration As LevelMeasurementConfiguration
        Public levelMeasurementLimits As LevelMeasurementLimits
        Public thdPlusNMeasurementEnabled As Boolean
        Public thdPlusNMeasurementConfiguration As ThdPlusNMeasurementConfiguration
        Public thdPlusNMeasurementLimits As ThdPlusNMeasurementLimits
        Public thdMeasurementEnabled As Boolean
        Public thdMeasurementConfiguration As ThdMeasurementConfiguration
        Public thdMeasurementLimits As ThdMeasurementLimits
        Public sinadMeasurementEnabled As Boolean
        Public sinadMeasurementConfiguration As SinadMeasurementConfiguration
        Public sinadMeasurementLimits As SinadMeasurementLimits
        Public stereoSeparationMeasurementEnabled As Boolean
        Public stereoSeparationMeasurementConfiguration As StereoSeparationMeasurementConfiguration
        Public stereoSeparationMeasurementLimits As StereoSeparationMeasurementLimits
        Public stereoPhaseMeasurementEnabled As Boolean
        Public stereoPhaseMeasurementConfiguration As StereoPhaseMeasurementConfiguration
        Public stereoPhaseMeasurementLimits As StereoPhaseMeasurementLimits
        Public pesqMeasurementEnabled As Boolean
        Public pesqMeasurementConfiguration As PesqMeasurementConfiguration
        Public pesqMeasurementLimits As PesqMeasurementLimits
        Public frequencyResponseMeasurementEnabled As Boolean
        Public frequencyResponseMeasurementConfiguration As FrequencyResponseMeasurementConfiguration
        Public frequencyResponseMeasurementLimits As FrequencyResponseMeasurementLimits
        Public fftMeasurementEnabled As Boolean
        Public fftMeasurementConfiguration As FftMeasurementConfiguration
        Public thdPlusNvsLevelMeasurementEnabled As Boolean
        Public thdPlusNvsLevelMeasurementConfiguration As ThdPlusNvsLevelMeasurementConfiguration
        Public thdPlusNvsFrequencyMeasurementEnabled As Boolean
        Public thdPlusNvsFrequencyMeasurementConfiguration As ThdPlusNvsFrequencyMeasurementConfiguration
    End Structure

    <Serializable()> _
    Public Structure ApplicableMeasurements
        Public stereoPhaseMeasurementApplicable As Boolean
        Public stereoSeparationMeasurementApplicable As Boolean
        Public pesqMeasurementApplicable As Boolean
    End Structure

#End Region

#Region "Bluetooth Connectivity"

    Partial Public Structure DutBluetoothInfo

        ''' <summary>
        ''' Marks the stored DUT as having no valid address. The address parts are set to fixed
        ''' marker values and the friendly name is cleared to Nothing.
        ''' </summary>
        Public Sub Invalidate()
            address.lap = INVALID_BT_ADDR_LAP
            address.uap = 255
            address.nap = 65535
            friendlyName = Nothing
        End Sub
    End Structure

    <Serializable()> _
    Public Structure BluetoothConfiguration
        Public bluetoothConnectionEnabled As Boolean
        Public passThroughEnabled As Boolean
        Public dutAddressSource As BluetoothDutAddressSource
        Public dutAddress As BluetoothAddress
        Public maxInquiryResponses As Byte
        Public maxInquiryTimeout As Byte
        Public inquiryFilter As BluetoothInquiryFilter
        Public pairingEnabled As Boolean
        Public passcodeLength As Byte
        Public passcode As String
        Public connectionTimeout As Byte
        Public pagingTimeout As Byte
        Public bluetoothPowerLevel As BluetoothPowerLevel
        Public allowDutInitiatedConnection As Boolean
    End Structure

    <Serializable()> _
    Public Structure AdvancedScoConfiguration
        Public packetType As ScoPacketType
        Public voiceSetting As ScoVoiceSetting
        Public dutMicrophoneLevel As Byte
        Public dutSpeakerLevel As Byte
    End Structure

    <Serializable()> _
    Public Structure BluetoothProfileConfiguration
        Public profileType As BluetoothProfileType
        Public a2dpRole As A2dpTestSetRole
        Public hsHfRole As HsHfTestSetRole
        Public ringRequired As Boolean
        Public sbcCodecSamplingFrequency As SbcCodecSamplingFrequency
        Public scoConnectionType As ScoConnectionType
        Public useAdvancedScoConfiguration As Boolean
        Public advancedScoConfiguration As AdvancedScoConfiguration
        Public dutMeasurementTarget As DutMeasurementTarget
        Public testSetFunction As TestSetFunction
    End Structure

#End Region

#Region "Event Delegates"

    ''' <summary>
    ''' Each handler receives the MT8855 instance as sender. Update events carry EventArgs
    ''' subclasses; the start, stop and round-complete events pass only the sender, and PESQ
    ''' calibration completion adds a flag for automatic calibration.
    ''' </summary>
    Public Delegate Sub ApplicableMeasurementsChangedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
    Public Delegate Sub BluetoothConnectionUpdateEventHandler(ByVal sender As MT8855, ByVal e As BluetoothConnectionUpdateEventArgs)
    Public Delegate Sub BluetoothInquiryUpdateEventHandler(ByVal sender As MT8855, ByVal e As BluetoothInquiryUpdateEventArgs)
    Public Delegate Sub DutBluetoothInfoUpdateEventHandler(ByVal sender As MT8855, ByVal e As DutBluetoothInfoUpdateEventArgs)
    Public Delegate Sub DutInitiatedConnectionRequestEventHandler(ByVal sender As MT8855, ByVal e As DutInitiatedConnectionRequestEventArgs)
    Public Delegate Sub FFTMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
    Public Delegate Sub FrequencyResponseMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
    Public Delegate Sub LevelMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
    Public Delegate Sub MeasurementRoundCompleteEventHandler(ByVal sender As MT8855)
    Public Delegate Sub MeasurementsStartedEventHandler(ByVal sender As MT8855)
    Public Delegate Sub MeasurementsStoppedEventHandler(ByVal sender As MT8855)
    Public Delegate Sub PesqCalibrationCompleteEventHandler(ByVal sender As MT8855, ByVal automaticCalibration As Boolean)
    Public Delegate Sub PesqCalibrationStoppedEventHandler(ByVal sender As MT8855)
    Public Delegate Sub PesqMeasurementResultUpdatedEventHandler(ByVal sender As MT8855, ByVal e As EventArgs)
    Public Delegate Sub ProgFlashProgressEventHandler(ByVal sender As MT8855, ByVal e As FlashUpdateEventArgs)

#End Region

#Region "Public Structures"

    ''' <summary>
    ''' Pairs a frequency (Long) with a response value. Dim fields in a Structure are Public by
    ''' default.
    ''' </summary>
    Public Structure CalibrationData
        Dim frequency As Long
        Dim response As Single
    End Structure

    ''' <summary>
    ''' Holds an on/off switch and a 16-bit filter value for logging. As Dim fields in a Structure,
    ''' both are Public.
    ''' </summary>
    Public Structure LogControl
        Dim enabled As Boolean
        Dim filter As UInt16
    End Structure

#End Region

End Class
