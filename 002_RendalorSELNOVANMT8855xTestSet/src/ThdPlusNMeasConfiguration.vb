' Holds the THD+N measurement settings for one configuration profile, checks candidate settings,
' stores them and sends them to the test set over USB. The public MT8855 types are mapped to
' driver enums on the way in and back on the way out, and the upper limit is always held in dB
' whatever units are shown. The setters never reject a value: anything unrecognised or refused by
' its NumericSetting falls back to a default, so range errors are only reported through
' ValidateConfiguration and ValidateMeasurementLimits. SetMeasurementLimits reads the units
' already stored, so SetConfiguration has to run first for a units change to affect how a new
' limit is read. SendConfigToTestSet sends only the units and the averaging state and number.
Imports Rendalor.SELNOVAN.MT8855x.Driver

Friend Class ThdPlusNMeasConfiguration
    ''' <summary>
    ''' Lower and upper bounds of the measurement window for each profile; the lower bound also
    ''' depends on FFT resolution. They are read only through LowerMeasLimit and UpperMeasLimit.
    ''' </summary>
    Private Const MEAS_LOWER_LIM_A2DP_NORMAL_DEFAULT As UInt16 = 250
    Private Const MEAS_LOWER_LIM_A2DP_HIGH_DEFAULT As UInt16 = 150
    Private Const MEAS_UPPER_LIM_A2DP_DEFAULT As UInt16 = 5000
    Private Const MEAS_LOWER_LIM_HFHS_DEFAULT As UInt16 = 300
    Private Const MEAS_UPPER_LIM_HFHS_DEFAULT As UInt16 = 1000
    Private Const MEAS_LOWER_LIM_ANALOGUE_NORMAL_DEFAULT As UInt16 = 250
    Private Const MEAS_LOWER_LIM_ANALOGUE_HIGH_DEFAULT As UInt16 = 150
    Private Const MEAS_UPPER_LIM_ANALOGUE_DEFAULT As UInt16 = 5000

    ''' <summary>
    ''' Defaults that Preset restores; the upper limit is in dB and may range from -100 to 0.
    ''' </summary>
    Private Const MEAS_UNITS_DEFAULT As MT8855xDriverAPI.MeasUnits = MT8855xDriverAPI.MeasUnits.dB
    Private Const AVG_STATE_DEFAULT As MT8855xDriverAPI.BinaryState = MT8855xDriverAPI.BinaryState.OffState
    Private Const AVG_NUM_DEFAULT As Byte = 16
    Private Const AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2
    Private Const AVG_NUM_UPPER_LIM_DEFAULT As Byte = 128
    Private Const UPPER_LIMIT_DEFAULT As Double = 0.0F
    Private Const UPPER_LIMIT_MIN_DEFAULT As Double = -100.0F
    Private Const UPPER_LIMIT_MAX_DEFAULT As Double = 0.0F

    ''' <summary>
    ''' Setting names carried by UnhandledSettingsConversionException when a stored enum has no
    ''' public equivalent.
    ''' </summary>
    Private Const MEAS_UNITS_NAME As String = "Measurement Units"
    Private Const AVG_STATE_NAME As String = "Averaging State"
    Private Const AVG_NUM_NAME As String = "Averaging Number"
    Private Const UPPER_LIMIT_NAME As String = "Measurement Upper Limit"

    Private mUsbConnection As UsbConnection
    ''' <summary>
    ''' Set once in the constructor and left unchanged by Preset; it selects which measurement
    ''' window applies.
    ''' </summary>
    Private mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType

    Private mMeasUnits As MT8855xDriverAPI.MeasUnits
    Private mAvgState As MT8855xDriverAPI.BinaryState
    ''' <summary>
    ''' Each NumericSetting keeps its value together with its bounds, so rebuilding it in Preset
    ''' also restores the limits.
    ''' </summary>
    Private mAvgNum As NumericSetting(Of Byte, NumericSettingHelpers)
    Private mLimitCheckingEnabled As Boolean
    ''' <summary>
    ''' Always stored in dB; GetMeasurementLimits and SetMeasurementLimits convert to and from
    ''' percent.
    ''' </summary>
    Private mUpperLimit As NumericSetting(Of Double, NumericSettingHelpers)

    ''' <summary>
    ''' The getter throws if the stored driver value is neither dB nor Percent. The setter maps any
    ''' other input to the dB default, so values stored through it never reach that throw.
    ''' </summary>
    Friend Property MeasUnits() As MT8855.ThdMeasurementResultUnits
        Get
            If mMeasUnits = MT8855xDriverAPI.MeasUnits.dB Then
                Return MT8855.ThdMeasurementResultUnits.dB
            ElseIf mMeasUnits = MT8855xDriverAPI.MeasUnits.Percent Then
                Return MT8855.ThdMeasurementResultUnits.Percent
            Else
                Throw New Exceptions.UnhandledSettingsConversionException(MEAS_UNITS_NAME)
            End If
        End Get
        Private Set(ByVal value As MT8855.ThdMeasurementResultUnits)
            If value = MT8855.ThdMeasurementResultUnits.dB Then
                mMeasUnits = MT8855xDriverAPI.MeasUnits.dB
            ElseIf value = MT8855.ThdMeasurementResultUnits.Percent Then
                mMeasUnits = MT8855xDriverAPI.MeasUnits.Percent
            Else
                mMeasUnits = MEAS_UNITS_DEFAULT
            End If
        End Set
    End Property
    ''' <summary>
    ''' Raw driver value used when building the USB command.
    ''' </summary>
    Private ReadOnly Property MeasUnitsInst() As MT8855xDriverAPI.MeasUnits
        Get
            Return mMeasUnits
        End Get
    End Property

    ''' <summary>
    ''' The setter maps True to OnState and False to OffState, so the getter's throw only fires if
    ''' some other value is stored.
    ''' </summary>
    Friend Property AvgState() As Boolean
        Get
            If mAvgState = MT8855xDriverAPI.BinaryState.OffState Then
                Return False
            ElseIf mAvgState = MT8855xDriverAPI.BinaryState.OnState Then
                Return True
            Else
                Throw New Exceptions.UnhandledSettingsConversionException(AVG_STATE_NAME)
            End If
        End Get
        Private Set(ByVal value As Boolean)
            If value Then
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

    ''' <summary>
    ''' If SetValueTo reports failure, the count reverts to 16. The power-of-two rule is not applied
    ''' here; only ValidateConfiguration checks it.
    ''' </summary>
    Friend Property AvgNum() As Byte
        Get
            Return mAvgNum.Value
        End Get
        Private Set(ByVal value As Byte)
            If Not mAvgNum.SetValueTo(value) Then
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
        Private Set(ByVal value As Boolean)
            mLimitCheckingEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' Default indexer. A2dp with Normal resolution gives 250 and with any other resolution gives
    ''' 150; Analogue does the same; every other profile gives 300 at any resolution.
    ''' </summary>
    Default Friend ReadOnly Property LowerMeasLimit(ByVal fftResolution As MT8855.FftResolution) As UInt16
        Get
            If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
                If fftResolution = MT8855.FftResolution.Normal Then
                    Return MEAS_LOWER_LIM_A2DP_NORMAL_DEFAULT
                Else
                    Return MEAS_LOWER_LIM_A2DP_HIGH_DEFAULT
                End If
            ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.Analogue Then
                If fftResolution = MT8855.FftResolution.Normal Then
                    Return MEAS_LOWER_LIM_ANALOGUE_NORMAL_DEFAULT
                Else
                    Return MEAS_LOWER_LIM_ANALOGUE_HIGH_DEFAULT
                End If
            Else
                Return MEAS_LOWER_LIM_HFHS_DEFAULT
            End If
        End Get
    End Property
    ''' <summary>
    ''' 5000 for A2dp and Analogue, 1000 for every other profile.
    ''' </summary>
    Friend ReadOnly Property UpperMeasLimit() As UInt16
        Get
            If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
                Return MEAS_UPPER_LIM_A2DP_DEFAULT
            ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.Analogue Then
                Return MEAS_UPPER_LIM_ANALOGUE_DEFAULT
            Else
                Return MEAS_UPPER_LIM_HFHS_DEFAULT
            End If
        End Get
    End Property

    ''' <summary>
    ''' Value in dB; a value that SetValueTo refuses, such as -120, is replaced by 0 dB.
    ''' </summary>
    Friend Property UpperLimit() As Double
        Get
            Return mUpperLimit.Value
        End Get
        Private Set(ByVal value As Double)
            If Not mUpperLimit.SetValueTo(value) Then
                mUpperLimit.SetValueTo(UPPER_LIMIT_DEFAULT)
            End If
        End Set
    End Property
    Friend ReadOnly Property UpperLimitLowerLim() As Double
        Get
            Return mUpperLimit.LowerLimit
        End Get
    End Property
    Friend ReadOnly Property UpperLimitUpperLim() As Double
        Get
            Return mUpperLimit.UpperLimit
        End Get
    End Property

    Private Function ValidateAvgNumInRange(ByVal newVal As Byte) As Boolean
        Return mAvgNum.IsInRange(newVal)
    End Function
    Private Function ValidateAvgNumIsPowerOf2(ByVal newVal As Byte) As Boolean
        Return Validate.IsPowerOf2(newVal)
    End Function

    Private Function ValidateUpperLimitInRange(ByVal newVal As Double) As Boolean
        Return mUpperLimit.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Stores the connection reference for later sends and then applies all defaults.
    ''' </summary>
    Public Sub New(ByVal configProfile As InstrMeasurementConfiguration.ConfigProfileType, ByRef usb As UsbConnection)
        mConfigProfile = configProfile
        mUsbConnection = usb

        Preset()
    End Sub

    ''' <summary>
    ''' Rebuilds both NumericSettings instead of just resetting their values, and turns limit
    ''' checking off; the profile and connection are kept.
    ''' </summary>
    Friend Sub Preset()
        mMeasUnits = MEAS_UNITS_DEFAULT
        mAvgState = AVG_STATE_DEFAULT
        mAvgNum = New NumericSetting(Of Byte, NumericSettingHelpers)(AVG_NUM_DEFAULT, AVG_NUM_LOWER_LIM_DEFAULT, AVG_NUM_UPPER_LIM_DEFAULT)
        mLimitCheckingEnabled = False
        mUpperLimit = New NumericSetting(Of Double, NumericSettingHelpers)(UPPER_LIMIT_DEFAULT, UPPER_LIMIT_MIN_DEFAULT, UPPER_LIMIT_MAX_DEFAULT)
    End Sub

    ''' <summary>
    ''' Both ends are inclusive. For example, A2dp at Normal resolution accepts 250 through 5000, so
    ''' 200 gives False and 250 gives True.
    ''' </summary>
    Friend Function FrequencyIsInRange(ByVal frequency As UInt16, ByVal fftResolution As MT8855.FftResolution) As Boolean
        Return (LowerMeasLimit(fftResolution) <= frequency And frequency <= UpperMeasLimit)
    End Function

    ''' <summary>
    ''' Only the averaging number is checked. The range test runs first and the power-of-two test
    ''' only if it passes, so at most one entry is appended: 1 gives OutOfRange with "2" and "128",
    ''' and 100 gives NotAPowerOf2. Existing entries in invalidList are kept.
    ''' </summary>
    Friend Function ValidateConfiguration(ByVal newCfg As MT8855.ThdPlusNMeasurementConfiguration, _
                                          ByRef invalidList As System.Collections.Generic.List(Of MT8855.InvalidSettingInfo)) As Boolean
        Dim validated As Boolean = True

        If Not ValidateAvgNumInRange(newCfg.averagingNumber) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNAveragingNumber, _
                            MT8855.SettingsStatusCode.OutOfRange, AvgNumLowerLim.ToString, AvgNumUpperLim.ToString))
            validated = False
        ElseIf Not ValidateAvgNumIsPowerOf2(newCfg.averagingNumber) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNAveragingNumber, _
                            MT8855.SettingsStatusCode.NotAPowerOf2, Nothing, Nothing))
            validated = False
        End If

        Return validated
    End Function
    ''' <summary>
    ''' Checks against the units passed in, not the stored units. A percent value is first converted
    ''' to dB; a failed conversion is reported as OutOfRange, like a value outside the range, with
    ''' the bounds shown as percent. Units other than dB or Percent pass unchecked.
    ''' </summary>
    Friend Function ValidateMeasurementLimits(ByVal newLimits As MT8855.ThdPlusNMeasurementLimits, _
                                              ByVal newMeasUnits As MT8855.ThdMeasurementResultUnits, _
                                              ByRef invalidList As System.Collections.Generic.List(Of MT8855.InvalidSettingInfo)) As Boolean
        Dim validated As Boolean = True
        Dim upperLim_dB As Double

        If newMeasUnits = MT8855.ThdMeasurementResultUnits.dB Then
            If Not ValidateUpperLimitInRange(newLimits.upperLimit) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNUpperLimit, MT8855.SettingsStatusCode.OutOfRange, _
                                                              Convert.dBToString(UpperLimitLowerLim), Convert.dBToString(UpperLimitUpperLim)))
                validated = False
            End If
        ElseIf newMeasUnits = MT8855.ThdMeasurementResultUnits.Percent Then
            If Not Convert.PctTodB(newLimits.upperLimit, upperLim_dB) OrElse _
                    Not ValidateUpperLimitInRange(upperLim_dB) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdPlusNUpperLimit, MT8855.SettingsStatusCode.OutOfRange, _
                                                              Convert.dBToPctString(UpperLimitLowerLim), Convert.dBToPctString(UpperLimitUpperLim)))
                validated = False
            End If
        End If

        Return validated
    End Function

    ''' <summary>
    ''' Applies values without validating them, so an averaging number of 100 is stored if its
    ''' NumericSetting accepts it, and a refused one becomes 16.
    ''' </summary>
    Friend Sub SetConfiguration(ByVal newCfg As MT8855.ThdPlusNMeasurementConfiguration)
        Me.MeasUnits = newCfg.resultUnits
        Me.AvgState = newCfg.averagingEnabled
        Me.AvgNum = newCfg.averagingNumber
        Me.LimitCheckingEnabled = newCfg.limitCheckingEnabled
    End Sub
    ''' <summary>
    ''' upperLim_dB starts at 0, so if neither units branch runs, 0 dB is stored.
    ''' </summary>
    Friend Sub SetMeasurementLimits(ByVal newLimits As MT8855.ThdPlusNMeasurementLimits)
        Dim upperLim_dB As Double

        If Me.MeasUnits = MT8855.ThdMeasurementResultUnits.dB Then
            upperLim_dB = newLimits.upperLimit
        ElseIf Me.MeasUnits = MT8855.ThdMeasurementResultUnits.Percent Then
            ' A percent value that cannot be converted stores the 0 dB default.
            If Convert.PctTodB(newLimits.upperLimit, upperLim_dB) = False Then
                upperLim_dB = UPPER_LIMIT_DEFAULT
            End If
        End If
        ' A dB value outside -100 to 0 is refused by the NumericSetting and replaced by 0.
        Me.UpperLimit = upperLim_dB
    End Sub

    ''' <summary>
    ''' Fills the caller's structure in place from the current public-facing values.
    ''' </summary>
    Friend Sub GetConfiguration(ByRef cfg As MT8855.ThdPlusNMeasurementConfiguration)
        cfg.resultUnits = Me.MeasUnits
        cfg.averagingEnabled = Me.AvgState
        cfg.averagingNumber = Me.AvgNum
        cfg.limitCheckingEnabled = Me.LimitCheckingEnabled
    End Sub
    ''' <summary>
    ''' In dB the stored value is rounded to one decimal and narrowed to Single, so -42.37 becomes
    ''' -42.4. In percent it is converted back from dB.
    ''' </summary>
    Friend Sub GetMeasurementLimits(ByRef measLimits As MT8855.ThdPlusNMeasurementLimits)
        If Me.MeasUnits = MT8855.ThdMeasurementResultUnits.dB Then
            measLimits.upperLimit = CSng(System.Math.Round(Me.UpperLimit, 1))
        ElseIf Me.MeasUnits = MT8855.ThdMeasurementResultUnits.Percent Then
            Convert.dBToPct(Me.UpperLimit, measLimits.upperLimit)
        End If
    End Sub

    ''' <summary>
    ''' Returns NoTestSetConnected without sending when the link is down or the test set ID is
    ''' unknown. Limit checking and the upper limit are kept locally and are not part of this
    ''' command.
    ''' </summary>
    Friend Function SendConfigToTestSet() As MT8855.StatusCode
        Dim instStatusCode As MT8855xDriverAPI.UsbCmdStatusCode
        Dim configVals As MT8855xDriverAPI.ThdPlusNMeasCfg

        If Not mUsbConnection.Connected Or mUsbConnection.TestSetId = TestSet.Identification.IdentificationHelper.IdentificationCodeType.CODE_UNKNOWN Then
            Return MT8855.StatusCode.NoTestSetConnected
        End If

        ' Uses the driver-native enums directly, so no conversion can throw at this point.
        configVals.units = Me.MeasUnitsInst
        configVals.avgState = Me.AvgStateInst
        configVals.avgNum = Me.AvgNum

        instStatusCode = MT8855xDriverAPI.ConfigureThdPlusNMeas(mUsbConnection.TestSetId, configVals)
        ' Any driver status other than Success is reported as TestSetCommsFailure.
        If instStatusCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success Then
            Return MT8855.StatusCode.TestSetCommsFailure
        Else
            Return MT8855.StatusCode.Success
        End If
    End Function
End Class
