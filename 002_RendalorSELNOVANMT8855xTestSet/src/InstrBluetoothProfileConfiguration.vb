' Holds the Bluetooth profile settings of an audio test set, checks new settings, writes the
' advanced SCO group to CSV and XML, reads it back from XML, and pushes the settings to a
' connected test set through the driver API. Each setting lives in a private field as a driver
' enum value. Friend properties convert between those fields and the application's own enums, and
' the private ...Inst properties hand the raw driver values to SendCurrentProfileToTestSet. The
' constructor calls Preset, which creates the two NumericSetting level objects, so the level
' properties only work after it has run. After the driver commands succeed, the send waits on an
' AutoResetEvent that UpdateCompleteEventRx signals.
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports MT8855xDriverAPI = Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

''' <summary>
''' One instance owns one set of profile settings for one USB connection. The system mode given at
''' construction decides the default profile and whether A2DP may be chosen.
''' </summary>
Friend Class InstrBluetoothProfileConfiguration

#Region "Enums"
	''' <summary>
	''' Measurement is 0 and PassThrough is 1. The mode picks the default profile in Preset and in
	''' the ProfileType setter, and in PassThrough SetConfiguration rejects A2DP.
	''' </summary>
	Friend Enum ConfigSystemMode As Integer
		Measurement = 0
		PassThrough
	End Enum
#End Region '"Enums"


#Region "Delegates"
	''' <summary>
	''' The handler receives a BluetoothProfileConfigurationUpdatedEventArgs built from a snapshot
	''' taken by GetConfiguration.
	''' </summary>
	Public Delegate Sub BluetoothProfileConfigurationUpdatedHandler(ByVal sender As Object, ByVal e As BluetoothProfileConfigurationUpdatedEventArgs)
#End Region '"Delegates"


#Region "Constants"

	'Default values
	Private Const PROFILE_TYPE_DEFAULT_MEASUREMENT_MODE As MT8855xDriverAPI.BluetoothProfile = MT8855xDriverAPI.BluetoothProfile.A2dp
	''' <summary>
	''' The default profile depends on the mode: A2DP in Measurement mode and hands-free in
	''' PassThrough mode. PassThrough needs a default other than A2DP because SetConfiguration
	''' refuses A2DP in that mode.
	''' </summary>
	Private Const PROFILE_TYPE_DEFAULT_PASS_THROUGH_MODE As MT8855xDriverAPI.BluetoothProfile = MT8855xDriverAPI.BluetoothProfile.HandsFree

	Private Const TEST_SET_A2DP_ROLE_DEFAULT As MT8855xDriverAPI.A2dpProfileRole = MT8855xDriverAPI.A2dpProfileRole.Source

	Private Const TEST_SET_HSHF_ROLE_DEFAULT As MT8855xDriverAPI.HeadsetHandsFreeProfileRole = MT8855xDriverAPI.HeadsetHandsFreeProfileRole.AudioGateway

	Private Const RING_REQUIRED_DEFAULT As Boolean = False

	''' <summary>
	''' Also used by the SbcCodecSamplingFrequency setter when it receives a value it does not map.
	''' </summary>
	Private Const SBC_CODEC_SAMPLING_FREQUENCY_DEFAULT As MT8855xDriverAPI.SamplingFreq = MT8855xDriverAPI.SamplingFreq.kHz44_1

	Private Const SCO_CONNECTION_TYPE_DEFAULT As ScoConnectionType = MT8855.ScoConnectionType.Sco
	''' <summary>
	''' The next four constants are the fixed packet type and voice setting sent when advanced SCO
	''' configuration is off. A Sco connection sends Hv3 with Cvsd; any other connection type sends
	''' Ev3 with Cvsd.
	''' </summary>
	Private Const SCO_CONNECTION_SCO_PKT_DEFAULT As MT8855xDriverAPI.ScoPacketType = MT8855xDriverAPI.ScoPacketType.Hv3
	Private Const SCO_CONNECTION_SCO_VOICE_DEFAULT As MT8855xDriverAPI.ScoVoiceSetting = MT8855xDriverAPI.ScoVoiceSetting.Cvsd
	Private Const SCO_CONNECTION_ESCO_PKT_DEFAULT As MT8855xDriverAPI.ScoPacketType = MT8855xDriverAPI.ScoPacketType.Ev3
	Private Const SCO_CONNECTION_ESCO_VOICE_DEFAULT As MT8855xDriverAPI.ScoVoiceSetting = MT8855xDriverAPI.ScoVoiceSetting.Cvsd

	Private Const USE_ADVANCED_SCO_CONFIGURATION_DEFAULT As Boolean = False

	Private Const ADV_SCO_CFG_PKT_TYPE_DEFAULT As MT8855xDriverAPI.ScoPacketType = MT8855xDriverAPI.ScoPacketType.Hv3
	Private Const ADV_SCO_CFG_VOICE_DEFAULT As MT8855xDriverAPI.ScoVoiceSetting = MT8855xDriverAPI.ScoVoiceSetting.Cvsd

	''' <summary>
	''' The microphone and speaker levels each default to 7 within an inclusive range of 1 to 15.
	''' The setters also fall back to the default when NumericSetting refuses a value.
	''' </summary>
	Private Const ADV_SCO_CFG_DUT_MIC_LEVEL_DEFAULT As Byte = 7
	Private Const ADV_SCO_CFG_DUT_MIC_LEVEL_LOWER_LIM_DEFAULT As Byte = 1
	Private Const ADV_SCO_CFG_DUT_MIC_LEVEL_UPPER_LIM_DEFAULT As Byte = 15
	Private Const ADV_SCO_CFG_DUT_SPKR_LEVEL_DEFAULT As Byte = 7
	Private Const ADV_SCO_CFG_DUT_SPKR_LEVEL_LOWER_LIM_DEFAULT As Byte = 1
	Private Const ADV_SCO_CFG_DUT_SPKR_LEVEL_UPPER_LIM_DEFAULT As Byte = 15

	''' <summary>
	''' The Else branches of the enum setters fall back to these defaults. The A2DP and
	''' headset/hands-free role setters have no Else branch.
	''' </summary>
	Private Const DUT_MEASUREMENT_TARGET_DEFAULT As MT8855xDriverAPI.DutPart = MT8855xDriverAPI.DutPart.DutOneSpeaker

	Private Const TEST_SET_FUNCTION_DEFAULT As MT8855xDriverAPI.AudioTestSetDevFn = MT8855xDriverAPI.AudioTestSetDevFn.Generator

	'CSV/XML file signature values
	Private Const PROFILE_TYPE_NAME As String = "Profile Type"
	''' <summary>
	''' These names are passed to UnhandledSettingsConversionException when a getter finds a stored
	''' driver value it cannot map.
	''' </summary>
	Private Const A2DP_TEST_SET_ROLE_NAME As String = "A2DP Test Set Role"
	Private Const HSHF_TEST_SET_ROLE_NAME As String = "Headset/Hands-Free Test Set Role"
	Private Const SBC_CODEC_SAMPLING_FREQUENCY_NAME As String = "SBC Codec Sampling Frequency"
	Private Const SCO_CONNECTION_TYPE_NAME As String = "SCO Connection Type"
	Private Const USE_ADVANCED_SCO_CONFIGURATION_NAME As String = "Use Advanced SCO Configuration"
	Private Const ADV_SCO_PACKET_TYPE_NAME As String = "Advanced SCO Packet Type"
	Private Const ADV_SCO_VOICE_SETTING_NAME As String = "Advanced SCO Voice Setting"
	Private Const ADV_SCO_DUT_MIC_LEVEL_NAME As String = "Advanced SCO DUT Microphone Level"
	Private Const ADV_SCO_DUT_SPKR_LEVEL_NAME As String = "Advanced SCO DUT Speaker Level"
	Private Const DUT_MEASUREMENT_TARGET_NAME As String = "DUT Measurement Target"
	Private Const TEST_SET_FUNCTION_NAME As String = "Test Set Function"

	'CSV Data Delimeter
	Private mCsvDelimiter As String = ","

	'XML File Read/Write Values
	Private Const mBluetoothProfileConfigMaxElements As Integer = 10
	''' <summary>
	''' These element names are written to the XML file and matched when it is read back. Renaming
	''' one makes files written under the old name unreadable.
	''' </summary>
	Private Const mBluetoothProfileConfigElementName As String = "BluetoothProfileConfiguration"
	Private Const mBluetoothProfileConfigA2dpRoleElementName As String = "A2dpRole"
	Private Const mBluetoothProfileConfigAutoAcceptDutConnectionElementName As String = "AutoAcceptDutConnection"
	Private Const mBluetoothProfileConfigDutMeasurementTargetElementName As String = "DutMeasurementTarget"
	Private Const mBluetoothProfileConfigHfpHspRoleElementName As String = "HfpHspRole"
	Private Const mBluetoothProfileConfigProfileTypeElementName As String = "ProfileType"
	Private Const mBluetoothProfileConfigSbcCodecSamplingFrequencyElementName As String = "SbcCodecSamplingFrequency"
	Private Const mBluetoothProfileConfigScoConnectionTypeElementName As String = "ScoConnectionType"
	Private Const mBluetoothProfileConfigTestSetFunctionElementName As String = "TestSetFunction"
	Private Const mBluetoothProfileConfigUseAdvancedScoConfigElementName As String = "UseAdvancedScoConfiguration"

	''' <summary>
	''' ReadXmlAdvancedScoConfiguration bounds its loop with this count. It stops after one more
	''' element than this has been counted.
	''' </summary>
	Private Const mAdvancedScoConfigMaxElements As Integer = 4
	Private Const mAdvancedScoConfigElementName As String = "AdvancedScoConfiguration"
	Private Const mAdvancedScoConfigDutMicLevelElementName As String = "DutMicrophoneLevel"
	Private Const mAdvancedScoConfigDutSpeakerLevelElementName As String = "DutSpeakerLevel"
	Private Const mAdvancedScoConfigPacketTypeElementName As String = "PacketType"
	Private Const mAdvancedScoConfigVoiceSettingElementName As String = "VoiceSetting"

#End Region '"Constants"


#Region "Class Variables"
	''' <summary>
	''' The constructor stores this reference and does not copy it, so Connected and TestSetId are
	''' read fresh on every send.
	''' </summary>
	Private mUsbConnection As UsbConnection

	'Bluetooth profile configuration
	Private mConfigSystemMode As ConfigSystemMode

	''' <summary>
	''' The enum fields below hold driver API values, not the application enums that the Friend
	''' properties expose.
	''' </summary>
	Private mProfileType As MT8855xDriverAPI.BluetoothProfile
	Private mTestSetA2dpRole As MT8855xDriverAPI.A2dpProfileRole

	Private mTestSetHsHfRole As MT8855xDriverAPI.HeadsetHandsFreeProfileRole
	Private mRingRequired As Boolean
	
	Private mSbcCodecSamplingFrequency As MT8855xDriverAPI.SamplingFreq
	Private mScoConnectionType As ScoConnectionType
	
	Private mUseAdvancedScoConfiguration As Boolean
	Private mAdvScoPacketType As MT8855xDriverAPI.ScoPacketType
	Private mAdvScoVoiceSetting As MT8855xDriverAPI.ScoVoiceSetting
	''' <summary>
	''' Each level is a NumericSetting with a value and inclusive limits. Preset replaces both
	''' objects, which also resets their limits.
	''' </summary>
	Private mAdvScoDutMicLevel As NumericSetting(Of Byte, NumericSettingHelpers)
	Private mAdvScoDutSpkrLevel As NumericSetting(Of Byte, NumericSettingHelpers)
	
	Private mDutMeasurementTarget As MT8855xDriverAPI.DutPart
	Private mTestSetFunction As MT8855xDriverAPI.AudioTestSetDevFn

	''' <summary>
	''' Starts unsignaled. UpdateCompleteEventRx sets it and the WaitOne in
	''' SendCurrentProfileToTestSet consumes it. Because it is an AutoResetEvent, one Set releases
	''' one wait. A Set that arrives while nothing waits stays pending and satisfies the next wait
	''' at once.
	''' </summary>
	Private mUpdateCompleteEventRx As New AutoResetEvent(False)
#End Region '"Class Variables"


#Region "Events"
	''' <summary>
	''' Raised after every successful store in SetConfiguration, SetDutMicrophoneLevel and
	''' SetDutSpeakerLevel, even when sending to the test set failed.
	''' </summary>
	Public Event BluetoothProfileConfigurationUpdated As BluetoothProfileConfigurationUpdatedHandler
#End Region '"Events"


#Region "Class Properties"

#Region "Profile Type"
	''' <summary>
	''' The getter maps the four supported driver profiles and throws for any other stored value.
	''' This setter is Friend, unlike the other settings, so code outside the class can change the
	''' profile without the A2DP check that SetConfiguration applies.
	''' </summary>
	Friend Property ProfileType() As BluetoothProfileType
		Get
			Select Case mProfileType
				Case MT8855xDriverAPI.BluetoothProfile.A2dp
					Return BluetoothProfileType.A2dp
				Case MT8855xDriverAPI.BluetoothProfile.HandsFree
					Return BluetoothProfileType.Hfp
				Case MT8855xDriverAPI.BluetoothProfile.Headset
					Return BluetoothProfileType.Hsp
				Case MT8855xDriverAPI.BluetoothProfile.ScoEscoOnly
					Return BluetoothProfileType.ScoEscoOnly
				Case Else
					Throw New Exceptions.UnhandledSettingsConversionException(PROFILE_TYPE_NAME)
			End Select
		End Get
		Set(ByVal newVal As BluetoothProfileType)
			Select Case newVal
				Case BluetoothProfileType.A2dp
					mProfileType = MT8855xDriverAPI.BluetoothProfile.A2dp
				Case BluetoothProfileType.Hfp
					mProfileType = MT8855xDriverAPI.BluetoothProfile.HandsFree
				Case BluetoothProfileType.Hsp
					mProfileType = MT8855xDriverAPI.BluetoothProfile.Headset
				Case BluetoothProfileType.ScoEscoOnly
					mProfileType = MT8855xDriverAPI.BluetoothProfile.ScoEscoOnly
				' An unmapped profile is not rejected. It becomes the mode's default, for example
				' hands-free in PassThrough mode.
				Case Else
					'Unrecognized value -> set to the default
					If (mConfigSystemMode = ConfigSystemMode.Measurement) Then
						mProfileType = PROFILE_TYPE_DEFAULT_MEASUREMENT_MODE
					Else
						mProfileType = PROFILE_TYPE_DEFAULT_PASS_THROUGH_MODE
					End If
			End Select
		End Set
	End Property
	''' <summary>
	''' Returns the raw driver value. SendCurrentProfileToTestSet passes it to SetBluetoothProfile
	''' as step 0.
	''' </summary>
	Private ReadOnly Property ProfileTypeInst() As MT8855xDriverAPI.BluetoothProfile
		Get
			Return mProfileType
		End Get
	End Property
#End Region '"Profile Type"

#Region "Test Set A2DP Role"
	''' <summary>
	''' The getter accepts only Sink and Source and throws for any other stored value.
	''' </summary>
	Friend Property TestSetA2dpRole() As A2dpTestSetRole
		Get
			If (mTestSetA2dpRole = MT8855xDriverAPI.A2dpProfileRole.Sink) Then
				Return A2dpTestSetRole.Sink
			ElseIf (mTestSetA2dpRole = MT8855xDriverAPI.A2dpProfileRole.Source) Then
				Return A2dpTestSetRole.Source
			Else	 'Unhandled value
				Throw New Exceptions.UnhandledSettingsConversionException(A2DP_TEST_SET_ROLE_NAME)
			End If
		End Get
		Private Set(ByVal newVal As A2dpTestSetRole)
			' There is no Case Else, so an unmapped role leaves the previous role in place instead
			' of restoring the default.
			Select Case newVal
				Case A2dpTestSetRole.Sink
					mTestSetA2dpRole = MT8855xDriverAPI.A2dpProfileRole.Sink
				Case A2dpTestSetRole.Source
					mTestSetA2dpRole = MT8855xDriverAPI.A2dpProfileRole.Source
			End Select
		End Set
	End Property
	Private ReadOnly Property TestSetA2dpRoleInst() As MT8855xDriverAPI.A2dpProfileRole
		Get
			Return mTestSetA2dpRole
		End Get
	End Property

#End Region '"Test Set A2DP Role"

#Region "Test Set HSHF Role"
	Friend Property TestSetHsHfRole() As HsHfTestSetRole
		Get
			If (mTestSetHsHfRole = MT8855xDriverAPI.HeadsetHandsFreeProfileRole.AudioGateway) Then
				Return HsHfTestSetRole.AudioGateway
			ElseIf (mTestSetHsHfRole = MT8855xDriverAPI.HeadsetHandsFreeProfileRole.Device) Then
				Return HsHfTestSetRole.Device
			Else	 'Unhandled value
				Throw New Exceptions.UnhandledSettingsConversionException(HSHF_TEST_SET_ROLE_NAME)
			End If
		End Get
		Private Set(ByVal newVal As HsHfTestSetRole)
			' As with the A2DP role, an unmapped value leaves the stored role unchanged.
			Select Case newVal
				Case HsHfTestSetRole.AudioGateway
					mTestSetHsHfRole = MT8855xDriverAPI.HeadsetHandsFreeProfileRole.AudioGateway
				Case HsHfTestSetRole.Device
					mTestSetHsHfRole = MT8855xDriverAPI.HeadsetHandsFreeProfileRole.Device
			End Select
		End Set
	End Property
	Private ReadOnly Property TestSetHsHfRoleInst() As MT8855xDriverAPI.HeadsetHandsFreeProfileRole
		Get
			Return mTestSetHsHfRole
		End Get
	End Property

#End Region '"Test Set HSHF Role"

#Region "SBC Codec Sampling Frequency"
	''' <summary>
	''' Only 44.1 kHz and 48 kHz are mapped. The getter throws for anything else, and the setter
	''' stores the 44.1 kHz default instead.
	''' </summary>
	Friend Property SbcCodecSamplingFrequency() As SbcCodecSamplingFrequency
		Get
			Select Case mSbcCodecSamplingFrequency
				Case MT8855xDriverAPI.SamplingFreq.kHz44_1
					Return SbcCodecSamplingFrequency.kHz44_1
				Case MT8855xDriverAPI.SamplingFreq.kHz48
					Return SbcCodecSamplingFrequency.kHz48
				Case Else	 'Unhandle value
					Throw New Exceptions.UnhandledSettingsConversionException(SBC_CODEC_SAMPLING_FREQUENCY_NAME)
			End Select
		End Get
		Private Set(ByVal newVal As SbcCodecSamplingFrequency)
			Select Case newVal
				Case SbcCodecSamplingFrequency.kHz44_1
					mSbcCodecSamplingFrequency = MT8855xDriverAPI.SamplingFreq.kHz44_1
				Case SbcCodecSamplingFrequency.kHz48
					mSbcCodecSamplingFrequency = MT8855xDriverAPI.SamplingFreq.kHz48
				Case Else	'Unhandled value
					mSbcCodecSamplingFrequency = SBC_CODEC_SAMPLING_FREQUENCY_DEFAULT
			End Select
		End Set
	End Property
	Private ReadOnly Property SbcCodecSamplingFrequencyInst() As MT8855xDriverAPI.SamplingFreq
		Get
			Return mSbcCodecSamplingFrequency
		End Get
	End Property

#End Region '"SBC Codec Sampling Frequency"

#Region "SCO Connection Type"
	''' <summary>
	''' Stored as given, with no conversion or validation. SendCurrentProfileToTestSet only checks
	''' whether it equals Sco, so every other value is sent with the eSCO defaults.
	''' </summary>
	Friend Property ScoConnectionType() As ScoConnectionType
		Get
			Return mScoConnectionType
		End Get
		Private Set(ByVal newVal As ScoConnectionType)
			mScoConnectionType = newVal
		End Set
	End Property
#End Region '"SCO Connection Type"

#Region "Use Advanced Sco Connection"
	''' <summary>
	''' When true, the send uses the advanced packet type and voice setting. When false, it uses the
	''' fixed defaults chosen by ScoConnectionType.
	''' </summary>
	Friend Property UseAdvancedScoConnection() As Boolean
		Get
			Return mUseAdvancedScoConfiguration
		End Get
		Private Set(ByVal newVal As Boolean)
			mUseAdvancedScoConfiguration = newVal
		End Set
	End Property
#End Region '"Use Advanced Sco Connection"

#Region "Advanced Sco Packet Type"
	''' <summary>
	''' Maps ten packet types in both directions. The getter throws for an unmapped driver value,
	''' and the setter stores Hv3 instead. The application enum spells the EDR names in lower case
	''' (Edr2ev3) while the driver uses Edr2Ev3.
	''' </summary>
	Friend Property AdvancedScoPacketType() As ScoPacketType
		Get
			Select Case mAdvScoPacketType
				Case MT8855xDriverAPI.ScoPacketType.Hv1
					Return ScoPacketType.Hv1
				Case MT8855xDriverAPI.ScoPacketType.Hv2
					Return ScoPacketType.Hv2
				Case MT8855xDriverAPI.ScoPacketType.Hv3
					Return ScoPacketType.Hv3
				Case MT8855xDriverAPI.ScoPacketType.Ev3
					Return ScoPacketType.Ev3
				Case MT8855xDriverAPI.ScoPacketType.Ev4
					Return ScoPacketType.Ev4
				Case MT8855xDriverAPI.ScoPacketType.Ev5
					Return ScoPacketType.Ev5
				Case MT8855xDriverAPI.ScoPacketType.Edr2Ev3
					Return ScoPacketType.Edr2ev3
				Case MT8855xDriverAPI.ScoPacketType.Edr2Ev5
					Return ScoPacketType.Edr2ev5
				Case MT8855xDriverAPI.ScoPacketType.Edr3Ev3
					Return ScoPacketType.Edr3ev3
				Case MT8855xDriverAPI.ScoPacketType.Edr3Ev5
					Return ScoPacketType.Edr3ev5
				Case Else	'Unhandable value
					Throw New Exceptions.UnhandledSettingsConversionException(ADV_SCO_PACKET_TYPE_NAME)
			End Select
		End Get
		Private Set(ByVal newVal As ScoPacketType)
			Select Case newVal
				Case ScoPacketType.Hv1
					mAdvScoPacketType = MT8855xDriverAPI.ScoPacketType.Hv1
				Case ScoPacketType.Hv2
					mAdvScoPacketType = MT8855xDriverAPI.ScoPacketType.Hv2
				Case ScoPacketType.Hv3
					mAdvScoPacketType = MT8855xDriverAPI.ScoPacketType.Hv3
				Case ScoPacketType.Ev3
					mAdvScoPacketType = MT8855xDriverAPI.ScoPacketType.Ev3
				Case ScoPacketType.Ev4
					mAdvScoPacketType = MT8855xDriverAPI.ScoPacketType.Ev4
				Case ScoPacketType.Ev5
					mAdvScoPacketType = MT8855xDriverAPI.ScoPacketType.Ev5
				Case ScoPacketType.Edr2ev3
					mAdvScoPacketType = MT8855xDriverAPI.ScoPacketType.Edr2Ev3
				Case ScoPacketType.Edr2ev5
					mAdvScoPacketType = MT8855xDriverAPI.ScoPacketType.Edr2Ev5
				Case ScoPacketType.Edr3ev3
					mAdvScoPacketType = MT8855xDriverAPI.ScoPacketType.Edr3Ev3
				Case ScoPacketType.Edr3ev5
					mAdvScoPacketType = MT8855xDriverAPI.ScoPacketType.Edr3Ev5
				Case Else	'Unhandled value
					mAdvScoPacketType = ADV_SCO_CFG_PKT_TYPE_DEFAULT
			End Select
		End Set
	End Property
	''' <summary>
	''' Read only by step 5 of SendCurrentProfileToTestSet, and only when advanced SCO is enabled.
	''' </summary>
	Private ReadOnly Property AdvancedScoPacketTypeInst() As MT8855xDriverAPI.ScoPacketType
		Get
			Return mAdvScoPacketType
		End Get
	End Property

#End Region '"Advanced Sco Packet Type"

#Region "Advanced Sco Voice Setting"
	''' <summary>
	''' Three voice settings are mapped. The getter throws for any other value and the setter stores
	''' Cvsd.
	''' </summary>
	Friend Property AdvancedScoVoiceSetting() As ScoVoiceSetting
		Get
			Select Case mAdvScoVoiceSetting
				Case MT8855xDriverAPI.ScoVoiceSetting.ALaw
					Return ScoVoiceSetting.ALaw
				Case MT8855xDriverAPI.ScoVoiceSetting.Cvsd
					Return ScoVoiceSetting.Cvsd
				Case MT8855xDriverAPI.ScoVoiceSetting.uLaw
					Return ScoVoiceSetting.uLaw
				Case Else	'Unhandled value
					Throw New Exceptions.UnhandledSettingsConversionException(ADV_SCO_VOICE_SETTING_NAME)
			End Select
		End Get
		Private Set(ByVal newVal As ScoVoiceSetting)
			Select Case newVal
				Case ScoVoiceSetting.ALaw
					mAdvScoVoiceSetting = MT8855xDriverAPI.ScoVoiceSetting.ALaw
				Case ScoVoiceSetting.Cvsd
					mAdvScoVoiceSetting = MT8855xDriverAPI.ScoVoiceSetting.Cvsd
				Case ScoVoiceSetting.uLaw
					mAdvScoVoiceSetting = MT8855xDriverAPI.ScoVoiceSetting.uLaw
				Case Else
					mAdvScoVoiceSetting = ADV_SCO_CFG_VOICE_DEFAULT
			End Select
		End Set
	End Property
	Private ReadOnly Property AdvancedScoVoiceSettingInst() As MT8855xDriverAPI.ScoVoiceSetting
		Get
			Return mAdvScoVoiceSetting
		End Get
	End Property

#End Region '"Advanced Sco Voice Setting"

#Region "Advanced Sco DUT Microphone Level"
	''' <summary>
	''' The getter returns the NumericSetting value, so it fails if Preset has not created the
	''' object yet.
	''' </summary>
	Friend Property AdvancedScoDutMicLevel() As Byte
		Get
			Return mAdvScoDutMicLevel.Value
		End Get
		Private Set(ByVal newVal As Byte)
			' SetValueTo reports failure for a refused value. The fallback stores the default 7,
			' so a rejected 20 leaves the level at 7 instead of the previous value.
			If (Not (mAdvScoDutMicLevel.SetValueTo(newVal))) Then
				'Value outside the range -> set to the default value
				mAdvScoDutMicLevel.SetValueTo(ADV_SCO_CFG_DUT_MIC_LEVEL_DEFAULT)
			End If
		End Set
	End Property
	Private ReadOnly Property AdvancedScoDutMicLevelInst() As Byte
		Get
			Return mAdvScoDutMicLevel.Value
		End Get
	End Property

	''' <summary>
	''' SetConfiguration and SetDutMicrophoneLevel report these limits as strings, 1 and 15 by
	''' default, when a level is out of range.
	''' </summary>
	Friend ReadOnly Property AdvancedScoDutMicLevelLowerLim() As Byte
		Get
			Return mAdvScoDutMicLevel.LowerLimit
		End Get
	End Property

	Friend ReadOnly Property AdvancedScoDutMicLevelUpperLim() As Byte
		Get
			Return mAdvScoDutMicLevel.UpperLimit
		End Get
	End Property

#End Region '"Advanced Sco DUT Microphone Level"

#Region "Advanced Sco DUT Speaker Level"
	Friend Property AdvancedScoDutSpkrLevel() As Byte
		Get
			Return mAdvScoDutSpkrLevel.Value
		End Get
		Private Set(ByVal newVal As Byte)
			' Same fallback as the microphone level: a refused value stores the speaker default of
			' 7.
			If (Not (mAdvScoDutSpkrLevel.SetValueTo(newVal))) Then
				'Value outside the range -> set to the default value
				mAdvScoDutSpkrLevel.SetValueTo(ADV_SCO_CFG_DUT_SPKR_LEVEL_DEFAULT)
			End If
		End Set
	End Property
	Private ReadOnly Property AdvancedScoDutSpkrLevelInst() As Byte
		Get
			Return mAdvScoDutSpkrLevel.Value
		End Get
	End Property

	Friend ReadOnly Property AdvancedScoDutSpkrLevelLowerLim() As Byte
		Get
			Return mAdvScoDutSpkrLevel.LowerLimit
		End Get
	End Property

	Friend ReadOnly Property AdvancedScoDutSpkrLevelUpperLim() As Byte
		Get
			Return mAdvScoDutSpkrLevel.UpperLimit
		End Get
	End Property

#End Region '"Advanced Sco DUT Speaker Level"

#Region "DUT Measurement Target"
	''' <summary>
	''' Maps the microphone, one speaker and two speakers. An unmapped value stored through the
	''' setter becomes one speaker.
	''' </summary>
	Friend Property DutMeasurementTarget() As DutMeasurementTarget
		Get
			Select Case mDutMeasurementTarget
				Case MT8855xDriverAPI.DutPart.DutMicrophone
					Return DutMeasurementTarget.Microphone
				Case MT8855xDriverAPI.DutPart.DutOneSpeaker
					Return DutMeasurementTarget.OneSpeaker
				Case MT8855xDriverAPI.DutPart.DutTwoSpeaker
					Return DutMeasurementTarget.TwoSpeakers
				Case Else 'Unhandled value
					Throw New Exceptions.UnhandledSettingsConversionException(DUT_MEASUREMENT_TARGET_NAME)
			End Select
		End Get
		Private Set(ByVal newVal As DutMeasurementTarget)
			Select Case newVal
				Case DutMeasurementTarget.Microphone
					mDutMeasurementTarget = MT8855xDriverAPI.DutPart.DutMicrophone
				Case DutMeasurementTarget.OneSpeaker
					mDutMeasurementTarget = MT8855xDriverAPI.DutPart.DutOneSpeaker
				Case DutMeasurementTarget.TwoSpeakers
					mDutMeasurementTarget = MT8855xDriverAPI.DutPart.DutTwoSpeaker
				Case Else	'Unhandled value
					mDutMeasurementTarget = DUT_MEASUREMENT_TARGET_DEFAULT
			End Select
		End Set
	End Property
	Private ReadOnly Property DutMeasurementTargetInst() As MT8855xDriverAPI.DutPart
		Get
			Return mDutMeasurementTarget
		End Get
	End Property

#End Region '"DUT Measurement Target"

#Region "Test Set Function"
	''' <summary>
	''' Only Analyser and Generator are mapped. The setter falls back to Generator.
	''' </summary>
	Friend Property TestSetFunction() As TestSetFunction
		Get
			Select Case mTestSetFunction
				Case MT8855xDriverAPI.AudioTestSetDevFn.Analyser
					Return TestSetFunction.Analyser
				Case MT8855xDriverAPI.AudioTestSetDevFn.Generator
					Return TestSetFunction.Generator
				Case Else	'Unhandle value
					Throw New Exceptions.UnhandledSettingsConversionException(TEST_SET_FUNCTION_NAME)
			End Select
		End Get
		Private Set(ByVal newVal As TestSetFunction)
			Select Case newVal
				Case TestSetFunction.Analyser
					mTestSetFunction = MT8855xDriverAPI.AudioTestSetDevFn.Analyser
				Case TestSetFunction.Generator
					mTestSetFunction = MT8855xDriverAPI.AudioTestSetDevFn.Generator
				Case Else	'Unhandled value
					mTestSetFunction = TEST_SET_FUNCTION_DEFAULT
			End Select
		End Set
	End Property
	Private ReadOnly Property TestSetFunctionInst() As MT8855xDriverAPI.AudioTestSetDevFn
		Get
			Return mTestSetFunction
		End Get
	End Property
#End Region '"Test Set Function"

#Region "Ring Required"
	''' <summary>
	''' Kept private, but SetConfiguration stores it from the new configuration and GetConfiguration
	''' reports it.
	''' </summary>
	Private Property RingRequired() As Boolean
		Get
			Return mRingRequired
		End Get
		Set(ByVal newVal As Boolean)
			mRingRequired = newVal
		End Set
	End Property
	''' <summary>
	''' Converts the Boolean into the driver's OnState or OffState for step 4 of
	''' SendCurrentProfileToTestSet.
	''' </summary>
	Private ReadOnly Property RingRequiredInst() As MT8855xDriverAPI.BinaryState
		''' <summary>
		''' Represents whether ringing is required or not required for 
		''' handsfree audio gateway testing.
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Get
			If (mRingRequired) Then
				Return MT8855xDriverAPI.BinaryState.OnState
			Else
				Return MT8855xDriverAPI.BinaryState.OffState
			End If
		End Get
	End Property
#End Region '"Ring Required"

#End Region '"Class Properties"


#Region "Constructors"
	''' <summary>
	''' The connection is taken ByRef, but only the reference is stored. The mode must be set before
	''' Preset runs, because Preset reads it to choose the default profile.
	''' </summary>
	Public Sub New(ByVal systemMode As ConfigSystemMode, ByRef usb As UsbConnection)
		mUsbConnection = usb
		mConfigSystemMode = systemMode
		' Fills every field with its default and creates the level objects that the level
		' properties and validators need.
		Preset()
	End Sub
#End Region '"Constructors"


#Region "Private Methods"

#Region "Value Range Validation Methods"
	''' <summary>
	''' Checks against the NumericSetting's current limits. It needs Preset to have created the
	''' object first.
	''' </summary>
	Private Function ValidateAdvScoDutMicLevel(ByVal newVal As Byte) As Boolean
		Return (mAdvScoDutMicLevel.IsInRange(newVal))
	End Function

	Private Function ValidateAdvScoDutSpkrLevel(ByVal newVal As Byte) As Boolean
		Return (mAdvScoDutSpkrLevel.IsInRange(newVal))
	End Function

	''' <summary>
	''' Only the headset profile restricts packet types: Hv1, Hv2 and Hv3 pass and everything else
	''' fails. For example, Ev3 with Hsp returns False, while Ev3 with hands-free returns True. The
	''' caller must pass the new profile type, not the stored one, because the profile may change in
	''' the same call.
	''' </summary>
	Private Function ValidateAdvScoPacketType(ByVal pktType As ScoPacketType, ByVal btProfileType As BluetoothProfileType) As Boolean
		''' <summary>
		'''	As per bug #10651, the Rendalor MT8855 is responsible for detecting
		''' if a packet type is invalid.  The VB6 driver only allows packet
		''' types to be set which are valid.  As such, the Voice Gateway will be
		''' responsible for detecting whether or not the selected packet type
		''' is itself valid. This routine tests for an invalid packet type setting.
		'''
		'''	The following code was used in the MT8852 VB6 IDriverFilter::ValidateAdvScoPacketType()
		'''
		'''	If m_Config.GetProfile <> BTPROFILE_HSP Then
		'''		m_BtSetScoPacketError = MT8852_oK
		'''	Else
		'''		If (ADVSCO_SCOPACKETTYPE_EV3 = scoPacket) Then
		'''			m_BtSetScoPacketError = INVALID_SCOPACKETTYPE
		'''		Else
		'''			m_BtSetScoPacketError = MT8852_oK
		'''		End If
		'''	End If
		''' </summary>
		''' <param name="pktType"></param>
		''' <param name="btProfileType"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		If (btProfileType = BluetoothProfileType.Hsp) Then
			Select Case pktType
				Case ScoPacketType.Hv1, ScoPacketType.Hv2, ScoPacketType.Hv3
					Return True
				Case Else
					Return False
			End Select

		Else
			Return True
		End If
	End Function

#End Region '"Value Range Validation Methods"


#Region "Configuration File Methods"

	''' <summary>
	''' Writes the group name on its own line, then one "name,value" line per setting, then a blank
	''' line that separates groups. For example, the microphone line reads "DutMicrophoneLevel,7".
	''' </summary>
	Private Sub WriteCsvAdvancedScoConfiguration(ByVal csvWriter As StreamWriter, ByVal advScoConfig As AdvancedScoConfiguration)

		''' <summary>
		''' The AdvancedSCOConfiguration object will be used to group
		''' together the advanced SCO configuration settings for saving and
		''' recalling to/from the configuration file.  One AdvancedSCOConfiguration
		''' grouping includes the following:
		'''
		''' 1.	AdvancedScoConfig.MT8852DUTMicrophoneLevel.Config="<char value>",<parameter value>
		''' 2.	AdvancedScoConfig.MT8852DUTSpeakerLevel.Config="<char value>",<parameter value>
		''' 3.	AdvancedScoConfig.MT8852PacketType.Config="<char value>",<parameter value>
		''' 4.	AdvancedScoConfig.MT8852VoiceSetting.Config="<char value>",<parameter value>
		''' </summary>
		''' <param name="csvWriter"></param>
		''' <param name="advScoConfig"></param>
		''' <remarks></remarks>
		''' 
		csvWriter.WriteLine(mAdvancedScoConfigElementName)
		csvWriter.WriteLine(mAdvancedScoConfigDutMicLevelElementName + mCsvDelimiter + advScoConfig.DutMicrophoneLevel.ToString)
		csvWriter.WriteLine(mAdvancedScoConfigDutSpeakerLevelElementName + mCsvDelimiter + advScoConfig.DutSpeakerLevel.ToString)
		' Enum values are written by name, such as Hv3, not by number.
		csvWriter.WriteLine(mAdvancedScoConfigPacketTypeElementName + mCsvDelimiter + advScoConfig.PacketType.ToString)
		csvWriter.WriteLine(mAdvancedScoConfigVoiceSettingElementName + mCsvDelimiter + advScoConfig.VoiceSetting.ToString)
		csvWriter.WriteLine()
	End Sub

	''' <summary>
	''' Must be called with the reader already past the opening AdvancedScoConfiguration element.
	''' Otherwise the first node with that name ends the loop at once and nothing is read.
	''' advScoConfig is ByRef, so fields filled before a failure stay filled.
	''' </summary>
	Private Function ReadXmlAdvancedScoConfiguration(ByVal xmlReader As XmlTextReader, ByRef advScoConfig As AdvancedScoConfiguration) As StatusCode
		Try
			'Look for the end of the MT8852 Driver Settings configuration During the read, watch
			'for the data elements and read them into the data structure.
			Dim settingCount As Integer = 1
			' settingCount counts only element nodes, so whitespace and end elements do not
			' use up the count. The loop stops at a node named AdvancedScoConfiguration or
			' once more elements than the four settings have been read.
			Do While (xmlReader.Read And settingCount <= mAdvancedScoConfigMaxElements + 1)
				' Whitespace and end elements do not raise the count. An end element's Name still
				' goes through the Select, which is how the closing group element ends the loop.
				If (xmlReader.NodeType = XmlNodeType.Element) Then settingCount += 1
				Select Case xmlReader.Name
					Case mAdvancedScoConfigDutMicLevelElementName
						' ReadString leaves the reader on the element's end tag, and the next Read
						' moves past it. CByte throws for text that is not a number or lies
						' outside 0 to 255, and the Catch turns that into FileDataCorrupt. Values
						' are not range-checked here.
						advScoConfig.DutMicrophoneLevel = CByte(xmlReader.ReadString)
					Case mAdvancedScoConfigDutSpeakerLevelElementName
						advScoConfig.DutSpeakerLevel = CByte(xmlReader.ReadString)
					Case mAdvancedScoConfigPacketTypeElementName
						' Enum.Parse accepts the names the writer produces, such as Hv3, and
						' throws for an unknown name.
						advScoConfig.PacketType = CType([Enum].Parse(GetType(ScoPacketType), xmlReader.ReadString), ScoPacketType)
					Case mAdvancedScoConfigVoiceSettingElementName
						advScoConfig.VoiceSetting = CType([Enum].Parse(GetType(ScoVoiceSetting), xmlReader.ReadString), ScoVoiceSetting)
					Case mAdvancedScoConfigElementName	' Stop reading when the end of the grouping is reached
						Exit Do
				End Select
			Loop
		Catch ex As Exception
			' Any exception, from XML parsing or from a conversion, is reported as corrupt data.
			' The exception itself is discarded.
			Return StatusCode.FileDataCorrupt
		End Try

		'If the function has not already returned a "StatusCode.FileDataCorrupt",
		'It's safe to assume "StatusCode.Success"
		Return StatusCode.Success
	End Function

	''' <summary>
	''' Nests the four settings inside one AdvancedScoConfiguration element. The element names and
	''' enum names written here must match what ReadXmlAdvancedScoConfiguration looks for.
	''' </summary>
	Private Sub WriteXmlAdvancedScoConfiguration(ByVal xmlWriter As XmlTextWriter, ByVal advScoConfig As AdvancedScoConfiguration)

		''' <summary>
		''' The AdvancedSCOConfiguration object will be used to group
		''' together the advanced SCO configuration settings for saving and
		''' recalling to/from the configuration file.  One AdvancedSCOConfiguration
		''' grouping includes the following:
		'''
		''' 1.	AdvancedScoConfig.MT8852DUTMicrophoneLevel.Config="<char value>",<parameter value>
		''' 2.	AdvancedScoConfig.MT8852DUTSpeakerLevel.Config="<char value>",<parameter value>
		''' 3.	AdvancedScoConfig.MT8852PacketType.Config="<char value>",<parameter value>
		''' 4.	AdvancedScoConfig.MT8852VoiceSetting.Config="<char value>",<parameter value>
		''' </summary>
		''' <param name="xmlWriter"></param>
		''' <param name="advScoConfig"></param>
		''' <remarks></remarks>
		''' 

		xmlWriter.WriteStartElement(mAdvancedScoConfigElementName)

		xmlWriter.WriteStartElement(mAdvancedScoConfigDutMicLevelElementName)
		xmlWriter.WriteString(advScoConfig.DutMicrophoneLevel.ToString)
		xmlWriter.WriteEndElement()

		xmlWriter.WriteStartElement(mAdvancedScoConfigDutSpeakerLevelElementName)
		xmlWriter.WriteString(advScoConfig.DutSpeakerLevel.ToString)
		xmlWriter.WriteEndElement()

		xmlWriter.WriteStartElement(mAdvancedScoConfigPacketTypeElementName)
		xmlWriter.WriteString(advScoConfig.PacketType.ToString)
		xmlWriter.WriteEndElement()

		xmlWriter.WriteStartElement(mAdvancedScoConfigVoiceSettingElementName)
		xmlWriter.WriteString(advScoConfig.VoiceSetting.ToString)
		xmlWriter.WriteEndElement()

		' Closes the AdvancedScoConfiguration element opened at the start, leaving the writer at
		' the parent's level.
		xmlWriter.WriteEndElement()
	End Sub

#End Region '"Configuration File Methods"

#End Region '"Private Methods"


#Region "Internal Methods"

#Region "Set/Recall Methods"
	''' <summary>
	''' Restores every setting to its default and neither contacts the test set nor raises the
	''' update event. The profile default depends on the mode, so in PassThrough mode this gives
	''' hands-free.
	''' </summary>
	Friend Sub Preset()
		If (mConfigSystemMode = ConfigSystemMode.Measurement) Then
			mProfileType = PROFILE_TYPE_DEFAULT_MEASUREMENT_MODE
		Else
			mProfileType = PROFILE_TYPE_DEFAULT_PASS_THROUGH_MODE
		End If
		mTestSetA2dpRole = TEST_SET_A2DP_ROLE_DEFAULT
		mTestSetHsHfRole = TEST_SET_HSHF_ROLE_DEFAULT
		mRingRequired = RING_REQUIRED_DEFAULT
		mSbcCodecSamplingFrequency = SBC_CODEC_SAMPLING_FREQUENCY_DEFAULT
		mScoConnectionType = SCO_CONNECTION_TYPE_DEFAULT
		mUseAdvancedScoConfiguration = USE_ADVANCED_SCO_CONFIGURATION_DEFAULT
		' New NumericSetting objects are created each time, so any changed limits return to 1 to
		' 15 and the value returns to 7.
		mAdvScoDutMicLevel = New NumericSetting(Of Byte, NumericSettingHelpers)(ADV_SCO_CFG_DUT_MIC_LEVEL_DEFAULT, ADV_SCO_CFG_DUT_MIC_LEVEL_LOWER_LIM_DEFAULT, ADV_SCO_CFG_DUT_MIC_LEVEL_UPPER_LIM_DEFAULT)
		mAdvScoDutSpkrLevel = New NumericSetting(Of Byte, NumericSettingHelpers)(ADV_SCO_CFG_DUT_SPKR_LEVEL_DEFAULT, ADV_SCO_CFG_DUT_SPKR_LEVEL_LOWER_LIM_DEFAULT, ADV_SCO_CFG_DUT_SPKR_LEVEL_UPPER_LIM_DEFAULT)
		mAdvScoPacketType = ADV_SCO_CFG_PKT_TYPE_DEFAULT
		mAdvScoVoiceSetting = ADV_SCO_CFG_VOICE_DEFAULT
		mDutMeasurementTarget = DUT_MEASUREMENT_TARGET_DEFAULT
		mTestSetFunction = TEST_SET_FUNCTION_DEFAULT
	End Sub
	''' <summary>
	''' Runs every check before storing anything, so invalidList collects each failure in one call
	''' instead of only the first. The stored state changes only when all checks pass. Sending to
	''' the test set is optional and needs a live connection. The update event fires after any
	''' store, even if the send failed.
	''' </summary>
	Public Function SetConfiguration(ByVal newCfg As BluetoothProfileConfiguration, ByRef invalidList As List(Of InvalidSettingInfo), ByVal updateTestSet As Boolean) As StatusCode
		Dim retVal As StatusCode = StatusCode.Success

		' In PassThrough mode an A2DP request is refused with NotAllowed. In Measurement mode
		' every profile is allowed here.
		If (newCfg.profileType = BluetoothProfileType.A2dp) Then
			If (mConfigSystemMode = ConfigSystemMode.PassThrough) Then
				invalidList.Add(New InvalidSettingInfo(SettingsId.ProfileType, SettingsStatusCode.NotAllowed, "cannot be set to A2DP when in Pass Through mode.", Nothing))
				retVal = StatusCode.InvalidSetting
			End If
		End If

		'Advanced Sco DUT Microphone Level
		If Not (ValidateAdvScoDutMicLevel(newCfg.advancedScoConfiguration.dutMicrophoneLevel)) Then
			' An out-of-range level adds an OutOfRange entry that carries the current lower and
			' upper limits as strings.
			invalidList.Add(New InvalidSettingInfo(SettingsId.AdvancedScoDutMicrophoneLevel, SettingsStatusCode.OutOfRange, AdvancedScoDutMicLevelLowerLim.ToString, AdvancedScoDutMicLevelUpperLim.ToString))
			retVal = StatusCode.InvalidSetting
		End If

		'Advanced Sco DUT Speaker Level
		If Not (ValidateAdvScoDutSpkrLevel(newCfg.advancedScoConfiguration.dutSpeakerLevel)) Then
			invalidList.Add(New InvalidSettingInfo(SettingsId.AdvancedScoDutSpeakerLevel, SettingsStatusCode.OutOfRange, AdvancedScoDutSpkrLevelLowerLim.ToString, AdvancedScoDutSpkrLevelUpperLim.ToString))
			retVal = StatusCode.InvalidSetting
		End If

		'Advanced Sco Packet Type
		If Not (ValidateAdvScoPacketType(newCfg.advancedScoConfiguration.packetType, newCfg.profileType)) Then
			' The packet type is checked against the profile in newCfg, so switching to the
			' headset profile and Ev3 in one call is rejected.
			invalidList.Add(New InvalidSettingInfo(SettingsId.AdvancedScoPacketType, SettingsStatusCode.InvalidType, "", ""))
			retVal = StatusCode.InvalidSetting
		End If


		' Values are stored through the property setters, which convert to driver enums and apply
		' defaults for unmapped values. The order of assignments does not matter because no setter
		' reads another field.
		If (retVal = StatusCode.Success) Then
			'All given values are valid -> store them locally
			ProfileType = newCfg.profileType
			TestSetA2dpRole = newCfg.a2dpRole
			SbcCodecSamplingFrequency = newCfg.sbcCodecSamplingFrequency
			TestSetHsHfRole = newCfg.hsHfRole
			ScoConnectionType = newCfg.scoConnectionType
			UseAdvancedScoConnection = newCfg.useAdvancedScoConfiguration
			AdvancedScoPacketType = newCfg.advancedScoConfiguration.packetType
			AdvancedScoVoiceSetting = newCfg.advancedScoConfiguration.voiceSetting
			AdvancedScoDutMicLevel = newCfg.advancedScoConfiguration.dutMicrophoneLevel
			AdvancedScoDutSpkrLevel = newCfg.advancedScoConfiguration.dutSpeakerLevel
			DutMeasurementTarget = newCfg.dutMeasurementTarget
			TestSetFunction = newCfg.testSetFunction
			RingRequired = newCfg.ringRequired

			' AndAlso skips the connection checks when updateTestSet is False.
			' SendCurrentProfileToTestSet repeats the same connection and code-type check itself.
			If (updateTestSet _
					AndAlso mUsbConnection.Connected _
					AndAlso (MT8855.CodeType(mUsbConnection.TestSetId) = 77)) Then
				retVal = SendCurrentProfileToTestSet()
			End If
			' Raised even when the send failed, so listeners see the stored values and not what
			' the test set holds.
			OnBluetoothProfileConfigurationUpdated()
		End If
		Return retVal
	End Function

	''' <summary>
	''' Sends eight driver commands in a fixed order, steps 0 to 7, and stops at the first one that
	''' does not return Success. That returns TestSetCommsFailure and leaves the later commands
	''' unsent. After all eight succeed, it waits up to 15000 ms for UpdateCompleteEventRx, and
	''' returns TimeOut if no signal arrives.
	''' </summary>
	Public Function SendCurrentProfileToTestSet() As StatusCode
		Dim retVal As StatusCode = StatusCode.Success
		Dim mt8855xDriverStatus As Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.UsbCmdStatusCode

		' Uses And rather than AndAlso, so CodeType is evaluated even when the connection is not
		' open.
		If ((mUsbConnection.Connected) And (MT8855.CodeType(mUsbConnection.TestSetId) = 77)) Then
			'update the test set to match changes on the GUI
			Dim loopExit As Boolean = True
			Dim loopCtr As Integer = 0
			Dim scoPktType As MT8855xDriverAPI.ScoPacketType
			Dim scoVoice As MT8855xDriverAPI.ScoVoiceSetting

			' loopExit is True while the loop should continue. After step 7 succeeds, loopCtr
			' becomes 8. The Case Else clears the flag, and the status check below still sees step
			' 7's Success, so the loop ends without an error.
			While (loopExit)
				Select Case (loopCtr)
					Case 0
						mt8855xDriverStatus = MT8855xDriverAPI.SetBluetoothProfile(mUsbConnection.TestSetId, ProfileTypeInst)

					Case 1
						mt8855xDriverStatus = MT8855xDriverAPI.SetA2dpRole(mUsbConnection.TestSetId, TestSetA2dpRoleInst)

					Case 2
						mt8855xDriverStatus = MT8855xDriverAPI.SetA2dpSamplingFreq(mUsbConnection.TestSetId, SbcCodecSamplingFrequencyInst)

					Case 3
						mt8855xDriverStatus = MT8855xDriverAPI.SetHspHfpRole(mUsbConnection.TestSetId, TestSetHsHfRoleInst)

					Case 4
						mt8855xDriverStatus = MT8855xDriverAPI.SetRingRequiredState(mUsbConnection.TestSetId, RingRequiredInst)

					Case 5
						' With advanced SCO on, the user's packet type and voice setting are sent.
						' Otherwise the fixed defaults for the connection type are sent.
						If (UseAdvancedScoConnection) Then
							scoPktType = AdvancedScoPacketTypeInst
							scoVoice = AdvancedScoVoiceSettingInst
						Else
							If (ScoConnectionType = ScoConnectionType.Sco) Then
								scoPktType = SCO_CONNECTION_SCO_PKT_DEFAULT
								scoVoice = SCO_CONNECTION_SCO_VOICE_DEFAULT
							Else
								scoPktType = SCO_CONNECTION_ESCO_PKT_DEFAULT
								scoVoice = SCO_CONNECTION_ESCO_VOICE_DEFAULT
							End If
						End If
						mt8855xDriverStatus = MT8855xDriverAPI.SetScoType(mUsbConnection.TestSetId, scoPktType, scoVoice)

					Case 6
						mt8855xDriverStatus = Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI.SetDutInput(mUsbConnection.TestSetId, DutMeasurementTargetInst)

					Case 7
						mt8855xDriverStatus = MT8855xDriverAPI.SetAudioTestSetFn(mUsbConnection.TestSetId, TestSetFunctionInst)

					Case Else
						loopExit = False
				End Select

				' Only Success moves to the next step. Any other status ends the loop and marks
				' the whole send as a comms failure.
				If (mt8855xDriverStatus = MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
					loopCtr += 1
				Else
					loopExit = False
					retVal = StatusCode.TestSetCommsFailure
				End If
			End While

			' Waiting happens only after every command succeeded. On failure the event is left as
			' it is.
			If (mt8855xDriverStatus = MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
				'Wait for a completion request from the test set prior to continuing
				Dim mt8855xDriverCommStatus As Boolean = mUpdateCompleteEventRx.WaitOne(15000)
				' WaitOne returns False when 15000 ms pass with no Set. A Set that arrived earlier
				' with nothing waiting lets the wait return True at once.
				If (Not (mt8855xDriverCommStatus)) Then
					retVal = StatusCode.TimeOut
				End If
			End If
		Else
			retVal = StatusCode.NoTestSetConnected
		End If
		Return retVal
	End Function

	''' <summary>
	''' Fills cfg field by field through the Friend getters, so any stored value that a getter
	''' cannot map throws UnhandledSettingsConversionException here.
	''' </summary>
	Public Sub GetConfiguration(ByRef cfg As BluetoothProfileConfiguration)
		cfg.profileType = Me.ProfileType
		cfg.a2dpRole = Me.TestSetA2dpRole
		cfg.sbcCodecSamplingFrequency = Me.SbcCodecSamplingFrequency
		cfg.hsHfRole = Me.TestSetHsHfRole
		cfg.scoConnectionType = Me.ScoConnectionType
		cfg.useAdvancedScoConfiguration = Me.UseAdvancedScoConnection
		cfg.advancedScoConfiguration.packetType = Me.AdvancedScoPacketType
		cfg.advancedScoConfiguration.voiceSetting = Me.AdvancedScoVoiceSetting
		cfg.advancedScoConfiguration.dutMicrophoneLevel = Me.AdvancedScoDutMicLevel
		cfg.advancedScoConfiguration.dutSpeakerLevel = Me.AdvancedScoDutSpkrLevel
		cfg.dutMeasurementTarget = Me.DutMeasurementTarget
		cfg.testSetFunction = Me.TestSetFunction
		cfg.ringRequired = Me.RingRequired
	End Sub

	'Our GUI/DSR interface requires that individual commands are defined for each of the following.  This requirement
	'adds redundancy but supports legacy and alternate interfaces to our product. As such, some very simple interface
	'functions are duplicated below.
	'
	'DUT Microphone Level Config Setting and DUT Microphone Level Laser Transmit Setting are
	'the same value.
	Public Function SetDutMicrophoneLevel(ByVal newDutMicrophoneLevel As Byte, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
		' Validates only the microphone level against its current limits. A valid value is stored
		' and the update event is raised. An invalid one adds an OutOfRange entry with the limits
		' and changes nothing.
		Dim retVal As StatusCode = StatusCode.Success

		'Advanced Sco DUT Microphone Level
		If Not (ValidateAdvScoDutMicLevel(newDutMicrophoneLevel)) Then
			invalidList.Add(New InvalidSettingInfo(SettingsId.AdvancedScoDutMicrophoneLevel, SettingsStatusCode.OutOfRange, AdvancedScoDutMicLevelLowerLim.ToString, AdvancedScoDutMicLevelUpperLim.ToString))
			retVal = StatusCode.InvalidSetting
		End If

		If (retVal = StatusCode.Success) Then
			'All given values are valid -> store them locally
			AdvancedScoDutMicLevel = newDutMicrophoneLevel

			'If needed, update the test set
			If ((mUsbConnection.Connected) And (MT8855.CodeType(mUsbConnection.TestSetId) = 77)) Then
			End If
			OnBluetoothProfileConfigurationUpdated()
		End If
		Return retVal
	End Function
	''' <summary>
	''' Returns the current level through the ByRef argument, for example 7 after Preset.
	''' </summary>
	Public Sub GetDutMicrophoneLevel(ByRef dutMicrophoneLevel As Byte)
		dutMicrophoneLevel = AdvancedScoDutMicLevel
	End Sub

	'Our GUI/DSR interface requires that individual commands are defined for each of the following.  This requirement
	'adds redundancy but supports legacy and alternate interfaces to our product. As such, some very simple interface
	'functions are duplicated below.
	'
	'DUT Speaker Level Config Setting and DUT Speaker Level Laser Transmit Setting are
	'the same value.
	Public Function SetDutSpeakerLevel(ByVal newDutSpeakerLevel As Byte, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
		' Same pattern as SetDutMicrophoneLevel, applied to the speaker level and its own limits.
		Dim retVal As StatusCode = StatusCode.Success

		'Advanced Sco DUT Speaker Level
		If Not (ValidateAdvScoDutSpkrLevel(newDutSpeakerLevel)) Then
			invalidList.Add(New InvalidSettingInfo(SettingsId.AdvancedScoDutSpeakerLevel, SettingsStatusCode.OutOfRange, AdvancedScoDutSpkrLevelLowerLim.ToString, AdvancedScoDutSpkrLevelUpperLim.ToString))
			retVal = StatusCode.InvalidSetting
		End If

		If (retVal = StatusCode.Success) Then
			'All given values are valid -> store them locally
			AdvancedScoDutSpkrLevel = newDutSpeakerLevel

			'If needed, update the test set
			If ((mUsbConnection.Connected) And (MT8855.CodeType(mUsbConnection.TestSetId) = 77)) Then
			End If
			OnBluetoothProfileConfigurationUpdated()
		End If
		Return retVal
	End Function
	''' <summary>
	''' Returns the current speaker level through the ByRef argument.
	''' </summary>
	Public Sub GetDutSpeakerLevel(ByRef dutSpeakerLevel As Byte)
		dutSpeakerLevel = AdvancedScoDutSpkrLevel
	End Sub

#End Region '"Set/Recall Methods"

#Region "Event Triggers"
	''' <summary>
	''' Builds a fresh snapshot for each raise, so listeners get values copied at that moment rather
	''' than a live reference to the fields.
	''' </summary>
	Protected Sub OnBluetoothProfileConfigurationUpdated()
		' Starts from Nothing and is filled by GetConfiguration through its ByRef parameter before
		' the event args are built.
		Dim cfg As BluetoothProfileConfiguration = Nothing
		GetConfiguration(cfg)
		RaiseEvent BluetoothProfileConfigurationUpdated(Me, New BluetoothProfileConfigurationUpdatedEventArgs(cfg))
	End Sub
#End Region '"Event Triggers"

#Region "Communications Events"
	''' <summary>
	''' Releases one pending or future WaitOne in SendCurrentProfileToTestSet. Calling it twice
	''' before a wait still leaves only one signal, because an AutoResetEvent does not count.
	''' </summary>
	Public Sub UpdateCompleteEventRx()
		mUpdateCompleteEventRx.Set()
	End Sub
#End Region '"Communications Events"

#End Region '"Internal Methods"

End Class
