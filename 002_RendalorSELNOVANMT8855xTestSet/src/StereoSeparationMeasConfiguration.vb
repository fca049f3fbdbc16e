' Holds the stereo separation measurement settings for one test set connection and converts
' between the public MT8855 API structures and the driver's internal enums and numeric settings.
' Callers check an incoming configuration or limit structure with the Validate methods, which
' append problems to a list the caller owns. They then apply it with the Set methods, whose
' setters fall back to defaults instead of raising. The Get methods copy stored values back out,
' and SendConfigToTestSet pushes the channel, averaging state and averaging number to the
' instrument over the shared USB connection. The profile passed at construction fixes the
' frequency bounds that FrequencyIsInRange uses.
Imports Rendalor.SELNOVAN.MT8855x.Driver
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI
Imports Rendalor.SELNOVAN.MT8855x.TestSet.Exceptions

Friend Class StereoSeparationMeasConfiguration

#Region "Constants"

    Private Const LIMIT_CHECK_SCALE As Integer = 10 'scaleFactor

    ''' <summary>
    ''' Lower frequency bounds depend on profile and FFT resolution, and any resolution other than
    ''' Normal uses the lower value, so it accepts frequencies down to 150 where Normal stops at
    ''' 250.
    ''' </summary>
    Private Const MEAS_LOWER_LIM_A2DP_NORMAL_DEFAULT As UInt16 = 250

    Private Const MEAS_LOWER_LIM_A2DP_HIGH_DEFAULT As UInt16 = 150

    Private Const MEAS_UPPER_LIM_A2DP_DEFAULT As UInt16 = 20000

    Private Const MEAS_LOWER_LIM_ANALOGUE_NORMAL_DEFAULT As UInt16 = 250

    Private Const MEAS_LOWER_LIM_ANALOGUE_HIGH_DEFAULT As UInt16 = 150

    Private Const MEAS_UPPER_LIM_ANALOGUE_DEFAULT As UInt16 = 20000

    Private Const MEASURED_CHANNEL_DEFAULT As AudioChan = AudioChan.Left

    Private Const AVG_STATE_DEFAULT As BinaryState = BinaryState.OffState

    ''' <summary>
    ''' The default averaging count, 16, lies inside the 2 to 128 range and is a power of two, so it
    ''' passes both checks in ValidateConfiguration. AvgNum falls back to it when a set fails.
    ''' </summary>
    Private Const AVG_NUM_DEFAULT As Byte = &H10

    Private Const AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2

    Private Const AVG_NUM_UPPER_LIM_DEFAULT As Byte = 128

    ''' <summary>
    ''' These three seed mLowerLimit in Preset, giving a scaled lower limit of 400 within 0 to 900.
    ''' SetMeasurementLimits and the LowerLimit setter also fall back to the 400 value.
    ''' </summary>
    Private Const UPPER_LIMIT_DEFAULT As Integer = 400

    Private Const UPPER_LIMIT_MIN_DEFAULT As Integer = 0

    Private Const UPPER_LIMIT_MAX_DEFAULT As Integer = 900

    ''' <summary>
    ''' These names are passed to UnhandledSettingsConversionException when a stored value cannot be
    ''' mapped to its API form.
    ''' </summary>
    Private Const MEAS_CHANNEL_NAME As String = "Measured Channel"

    Private Const AVG_STATE_NAME As String = "Averaging State"

    Private Const AVG_NUM_NAME As String = "Averaging Number"

    Private Const LOWER_LIMIT_NAME As String = "Measurement Lower Limit"

#End Region

#Region "Variables"

    Private mUsbConnection As UsbConnection

    Private mMeasuredChannel As AudioChan

    ''' <summary>
    ''' This is set once in the constructor and Preset leaves it alone. It selects which frequency
    ''' bounds LowerMeasLimit and UpperMeasLimit return.
    ''' </summary>
    Private mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType

    Private mAvgState As BinaryState

    Private mAvgNum As NumericSetting(Of Byte, NumericSettingHelpers)

    ''' <summary>
    ''' This flag is only copied in and out through the configuration structures. Preset does not
    ''' reset it and SendConfigToTestSet does not send it.
    ''' </summary>
    Private mLimitCheckingEnabled As Boolean

    ''' <summary>
    ''' Holds the lower limit in the scaled form produced by Convert.dBToScaleddB, not in dB.
    ''' </summary>
    Private mLowerLimit As NumericSetting(Of Integer, NumericSettingHelpers)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Translates between the driver's AudioChan and the API channel enum. The getter throws if the
    ''' stored value is neither Left nor Right, while the setter maps any unknown API value to Left
    ''' instead of failing.
    ''' </summary>
    Friend Property MeasuredChannel() As MT8855.StereoSeparationMeasurementChannel
            Get
                Select Case mMeasuredChannel
                    Case AudioChan.Left
                        MeasuredChannel = MT8855.StereoSeparationMeasurementChannel.Left
                    Case AudioChan.Right
                        MeasuredChannel = MT8855.StereoSeparationMeasurementChannel.Right
                    Case Else
                        Throw New UnhandledSettingsConversionException(MEAS_CHANNEL_NAME)
                End Select
            End Get
            Private Set(value As MT8855.StereoSeparationMeasurementChannel)
                Select Case value
                    Case MT8855.StereoSeparationMeasurementChannel.Left
                        mMeasuredChannel = AudioChan.Left
                    Case MT8855.StereoSeparationMeasurementChannel.Right
                        mMeasuredChannel = AudioChan.Right
                    Case Else
                        mMeasuredChannel = AudioChan.Left
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Exposes the raw driver enum so SendConfigToTestSet can fill the command structure
        ''' without going through the API mapping.
        ''' </summary>
        Private ReadOnly Property MeasuredChannelInst() As AudioChan
            Get
                Return mMeasuredChannel
            End Get
        End Property

    ''' <summary>
    ''' The getter throws for any stored state other than On or Off, and the setter can only store
    ''' those two.
    ''' </summary>
    Friend Property AvgState() As Boolean
            Get
                Select Case mAvgState
                    Case BinaryState.OffState
                        Return False
                    Case BinaryState.OnState
                        Return True
                    Case Else
                        Throw New UnhandledSettingsConversionException(AVG_STATE_NAME)
                End Select
            End Get
            Private Set(value As Boolean)
                If value Then
                    mAvgState = BinaryState.OnState
                Else
                    mAvgState = BinaryState.OffState
                End If
            End Set
        End Property

        Private ReadOnly Property AvgStateInst() As BinaryState
            Get
                Return mAvgState
            End Get
        End Property

    ''' <summary>
    ''' Whenever SetValueTo returns False the stored count becomes 16 instead, so assigning an
    ''' unvalidated value never raises here.
    ''' </summary>
    Friend Property AvgNum() As Byte
            Get
                Return mAvgNum.Value
            End Get
            Private Set(value As Byte)
                If Not (mAvgNum.SetValueTo(value)) Then
                    'set directly if above call failed
                    mAvgNum.SetValueTo(AVG_NUM_DEFAULT)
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

        Friend Property LimitCheckingEnabled() As Boolean
            Get
                Return mLimitCheckingEnabled
            End Get
            Private Set(value As Boolean)
                mLimitCheckingEnabled = value
            End Set
        End Property

    ''' <summary>
    ''' Default indexer. Example: with the A2dp profile, Normal resolution gives 250 and any other
    ''' resolution gives 150. For a profile that is neither A2dp nor Analogue the result stays 0.
    ''' </summary>
    Default Friend ReadOnly Property LowerMeasLimit(fftResolution As MT8855.FftResolution) As UInt16
            Get
                Dim measLimit = New UInt16()

                If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
                    If fftResolution = MT8855.FftResolution.Normal Then
                        measLimit = MEAS_LOWER_LIM_A2DP_NORMAL_DEFAULT
                    Else
                        measLimit = MEAS_LOWER_LIM_A2DP_HIGH_DEFAULT
                    End If
                ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.Analogue Then
                    If fftResolution = MT8855.FftResolution.Normal Then
                        measLimit = MEAS_LOWER_LIM_ANALOGUE_NORMAL_DEFAULT
                    Else
                        measLimit = MEAS_LOWER_LIM_ANALOGUE_HIGH_DEFAULT
                    End If
                End If

                Return measLimit
            End Get
        End Property

        ''' <summary>
        ''' Returns 20000 for both known profiles and 0 for any other profile.
        ''' </summary>
        Friend ReadOnly Property UpperMeasLimit() As UInt16
            Get
                Dim measLimit = New UInt16()

                If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
                    measLimit = MEAS_UPPER_LIM_A2DP_DEFAULT
                ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.Analogue Then
                    measLimit = MEAS_UPPER_LIM_ANALOGUE_DEFAULT
                End If

                Return measLimit
            End Get
        End Property

    Private Function ValidateAvgNumInRange(newVal As Byte) As Boolean
            Return mAvgNum.IsInRange(newVal)
        End Function

        Private Function ValidateAvgNumIsPowerOf2(newVal As Byte) As Boolean
            Return Validate.IsPowerOf2(newVal)
        End Function

        Private Function ValidateLowerLimitInRange(newVal As Integer) As Boolean
            Return mLowerLimit.IsInRange(newVal)
        End Function

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Runs Preset so the NumericSetting fields exist before any property touches them. The USB
    ''' connection is kept as a reference, and its Connected state is read only when sending.
    ''' </summary>
    Public Sub New(configProfile As InstrMeasurementConfiguration.ConfigProfileType, ByRef usb As UsbConnection)
            Me.mConfigProfile = configProfile
            Me.mUsbConnection = usb
            Preset()
        End Sub

#End Region

#Region "API Subroutines"

    ''' <summary>
    ''' Restores the channel, averaging and lower limit defaults by building fresh NumericSetting
    ''' objects, which discards earlier values. The limit-checking flag and the profile are not
    ''' touched.
    ''' </summary>
    Friend Sub Preset()
            mMeasuredChannel = MEASURED_CHANNEL_DEFAULT
            mAvgState = AVG_STATE_DEFAULT
            mAvgNum = New NumericSetting(Of Byte, NumericSettingHelpers)(AVG_NUM_DEFAULT,
                                                                         AVG_NUM_LOWER_LIM_DEFAULT,
                                                                         AVG_NUM_UPPER_LIM_DEFAULT
                                                                        )
            mLowerLimit = New NumericSetting(Of Integer, NumericSettingHelpers)(UPPER_LIMIT_DEFAULT,
                                                                                UPPER_LIMIT_MIN_DEFAULT,
                                                                                UPPER_LIMIT_MAX_DEFAULT
                                                                               )
        End Sub

        ''' <summary>
        ''' Both ends are inclusive. Example, A2dp profile with frequency 200: Normal fails because
        ''' 250 &lt;= 200 is false, while High passes because 150 &lt;= 200 &lt;= 20000.
        ''' </summary>
        Friend Function FrequencyIsInRange(frequency As UInt16, fftResolution As MT8855.FftResolution) As Boolean
            Return (Me.LowerMeasLimit(fftResolution) <= frequency) And
                (frequency <= Me.UpperMeasLimit)
        End Function

        Friend ReadOnly Property LowerLimitLowerLim() As Integer
            Get
                Return mLowerLimit.LowerLimit
            End Get
        End Property

        Friend ReadOnly Property LowerLimitUpperLim() As Integer
            Get
                Return mLowerLimit.UpperLimit
            End Get
        End Property

    ''' <summary>
    ''' Checks only the averaging number and leaves the list untouched when it is valid. The range
    ''' test comes first, and the power-of-two test runs only for an in-range value, so at most one
    ''' entry is added. Example: 24 is in range but adds NotAPowerOf2 with no bounds, while 16
    ''' passes both.
    ''' </summary>
    Friend Function ValidateConfiguration(newCfg As MT8855.StereoSeparationMeasurementConfiguration,
                                              ByRef invalidList As List(Of MT8855.InvalidSettingInfo)
                                             ) As Boolean

            Dim isValid As Boolean = True

            If Not ValidateAvgNumInRange(newCfg.averagingNumber) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.StereoSeparationAveragingNumber,
                                                                      MT8855.SettingsStatusCode.OutOfRange,
                                                                      AvgNumLowerLim.ToString(),
                                                                      AvgNumUpperLim.ToString()
                                                                     )
                                        )

                isValid = False
            ElseIf Not ValidateAvgNumIsPowerOf2(newCfg.averagingNumber) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.StereoSeparationAveragingNumber,
                                                                      MT8855.SettingsStatusCode.NotAPowerOf2,
                                                                      Nothing,
                                                                      Nothing
                                                                     )
                                        )

                isValid = False
            End If

            Return isValid
        End Function

    ''' <summary>
    ''' A lower limit fails when the dB value cannot be converted or its scaled form lies outside
    ''' the seeded 0 to 900 range. OrElse skips the range check after a failed conversion. The
    ''' reported bounds are the scaled range turned back into text by Convert.dBToString.
    ''' </summary>
    Friend Function ValidateMeasurementLimits(newLimits As MT8855.StereoSeparationMeasurementLimits,
                                                  ByRef invalidList As List(Of MT8855.InvalidSettingInfo)
                                                 ) As Boolean
            Dim lowerLimitScaled As Integer
            Dim isValid As Boolean = True

            If Not Convert.dBToScaleddB(newLimits.lowerLimit, lowerLimitScaled) OrElse
                        Not (ValidateLowerLimitInRange(lowerLimitScaled)) Then

                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.StereoSeparationLowerLimit,
                                                                      MT8855.SettingsStatusCode.OutOfRange,
                                                                      Convert.dBToString(LowerLimitLowerLim),
                                                                      Convert.dBToString(LowerLimitUpperLim)
                                                                     )
                                )

                isValid = False
            End If

            Return isValid
        End Function

    ''' <summary>
    ''' Applies the structure without validating it, so run ValidateConfiguration first. Here an
    ''' unknown channel silently becomes Left, and an averaging number that SetValueTo rejects
    ''' becomes 16.
    ''' </summary>
    Friend Sub SetConfiguration(newCfg As MT8855.StereoSeparationMeasurementConfiguration)
            Me.MeasuredChannel = newCfg.measuredChannel
            Me.AvgState = newCfg.averagingEnabled
            Me.AvgNum = newCfg.averagingNumber
            Me.LimitCheckingEnabled = newCfg.limitCheckingEnabled
        End Sub

    ''' <summary>
    ''' A value that fails conversion is replaced by the scaled default 400 before storing. If
    ''' SetValueTo then rejects the scaled value, the LowerLimit setter substitutes 400 again.
    ''' </summary>
    Friend Sub SetMeasurementLimits(newLimits As MT8855.StereoSeparationMeasurementLimits)
            Dim scaledLimit As Integer

            If Not (Convert.dBToScaleddB(newLimits.lowerLimit, scaledLimit)) Then
                scaledLimit = UPPER_LIMIT_DEFAULT
            End If

            Me.LowerLimit = scaledLimit
        End Sub

    ''' <summary>
    ''' Fills the caller's structure in place. The MeasuredChannel and AvgState getters can throw if
    ''' the stored enums hold values they do not map.
    ''' </summary>
    Friend Sub GetConfiguration(ByRef cfg As MT8855.StereoSeparationMeasurementConfiguration)
            cfg.measuredChannel = MeasuredChannel
            cfg.averagingEnabled = AvgState
            cfg.averagingNumber = AvgNum
            cfg.limitCheckingEnabled = LimitCheckingEnabled
        End Sub

    ''' <summary>
    ''' Converts the stored scaled limit back to dB, writing it directly into the caller's
    ''' structure.
    ''' </summary>
    Friend Sub GetMeasurementLimits(ByRef measLimits As MT8855.StereoSeparationMeasurementLimits)
            Convert.ScaleddBTodB(LowerLimit, measLimits.lowerLimit)
        End Sub

    ''' <summary>
    ''' Only the channel, averaging state and averaging number reach the instrument; the lower limit
    ''' and the limit-checking flag stay local. Any driver status other than Success becomes
    ''' TestSetCommsFailure.
    ''' </summary>
    Friend Function SendConfigToTestSet() As MT8855.StatusCode
            Dim cmdStatus As UsbCmdStatusCode
            Dim cfg As StereoSeparationMeasCfg
            Dim statusCode As MT8855.StatusCode

            ' A test set whose CodeType is 66 is reported as NoTestSetConnected, and nothing is
            ' sent to it.
            If Not (mUsbConnection.Connected) Or (MT8855.CodeType(mUsbConnection.TestSetId) = 66) Then
                statusCode = MT8855.StatusCode.NoTestSetConnected
            Else
                cfg.channel = Me.MeasuredChannelInst
                cfg.avgState = Me.AvgStateInst
                cfg.avgNum = Me.AvgNum
                cmdStatus = ConfigureStereoSeparationMeas(mUsbConnection.TestSetId, cfg)

                If cmdStatus <> UsbCmdStatusCode.Success Then
                    statusCode = MT8855.StatusCode.TestSetCommsFailure
                Else
                    statusCode = MT8855.StatusCode.Success
                End If
            End If

            Return statusCode
        End Function

#End Region

#Region "AFE_SNDCMD_SEPARATION_MEASUREMENT_CONFIGURE"

#Region "digitalLowerLimit"

        ''' <summary>
        ''' Stores the scaled lower limit. When SetValueTo returns False the value becomes 400
        ''' instead of raising.
        ''' </summary>
        Friend Property LowerLimit() As Integer
            Get
                Return mLowerLimit.Value
            End Get
            Private Set(value As Integer)
                If Not (mLowerLimit.SetValueTo(value)) Then
                    'set directly if above call failed
                    mLowerLimit.SetValueTo(UPPER_LIMIT_DEFAULT)
                End If
            End Set
        End Property

#End Region

#End Region


    End Class
