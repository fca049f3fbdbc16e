' Holds the THD measurement settings for one configuration profile, checks proposed settings
' against profile-specific ranges and sends the current settings to the connected test set.
' Callers validate with ValidateConfiguration and ValidateMeasurementLimits, then apply with
' SetConfiguration and SetMeasurementLimits, whose private setters replace rejected values with
' defaults instead of failing. The upper limit is always stored in dB and converted on the way in
' and out. SetMeasurementLimits reads the stored units, so SetConfiguration must run first when
' the units change. UpdateNumHarmonicsLimits narrows the allowed harmonic count from a reference
' frequency, and Preset restores every default and range.
Imports Rendalor.SELNOVAN.MT8855x.TestSet.Exceptions
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

Friend Class ThdMeasConfiguration

    ' Define the default configuration and lower and upper limits for the THD measurement
    Private Const MEAS_LOWER_LIM_A2DP_NORMAL_DEFAULT As UShort = 250
    Private Const MEAS_LOWER_LIM_A2DP_HIGH_DEFAULT As UShort = 150
    Private Const MEAS_UPPER_LIM_A2DP_DEFAULT As UShort = 5000
    Private Const MEAS_LOWER_LIM_HFHS_DEFAULT As UShort = 300
    Private Const MEAS_UPPER_LIM_HFHS_DEFAULT As UShort = 1000
    Private Const MEAS_LOWER_LIM_ANALOGUE_NORMAL_DEFAULT As UShort = 250
    Private Const MEAS_LOWER_LIM_ANALOGUE_HIGH_DEFAULT As UShort = 150
    Private Const MEAS_UPPER_LIM_ANALOGUE_DEFAULT As UShort = 5000
    Private Const HARMONIC_SELECTION_DEFAULT As ParamSelection = ParamSelection.Automatic

    ''' <summary>
    ''' Harmonic count default and range for each profile. Preset installs one set.
    ''' UpdateNumHarmonicsLimits may later replace the range but leaves these constants untouched.
    ''' </summary>
    Private Const NUM_HARMONICS_A2DP_DEFAULT As Byte = 19
    Private Const NUM_HARMONICS_LOWER_LIM_A2DP_DEFAULT As Byte = 1
    Private Const NUM_HARMONICS_UPPER_LIM_A2DP_DEFAULT As Byte = 19

    Private Const NUM_HARMONICS_HFHS_DEFAULT As Byte = 3
    Private Const NUM_HARMONICS_LOWER_LIM_HFHS_DEFAULT As Byte = 1
    Private Const NUM_HARMONICS_UPPER_LIM_HFHS_DEFAULT As Byte = 7

    Private Const NUM_HARMONICS_ANALOGUE_DEFAULT As Byte = 19
    Private Const NUM_HARMONICS_LOWER_LIM_ANALOGUE_DEFAULT As Byte = 1
    Private Const NUM_HARMONICS_UPPER_LIM_ANALOGUE_DEFAULT As Byte = 19

    Private Const MEAS_UNITS_DEFAULT As MeasUnits = Driver.MT8855xDriverAPI.MeasUnits.dB

    ''' <summary>
    ''' Averaging starts off, with 16 averages. ValidateConfiguration also demands a power of two,
    ''' so within 2 to 128 only 2, 4, 8, 16, 32, 64 and 128 pass.
    ''' </summary>
    Private Const AVG_STATE_DEFAULT As BinaryState = BinaryState.OffState
    Private Const AVG_NUM_DEFAULT As Byte = 16
    Private Const AVG_NUM_LOWER_LIM_DEFAULT As Byte = 2
    Private Const AVG_NUM_UPPER_LIM_DEFAULT As Byte = 128

    ''' <summary>
    ''' These upper limit bounds are in dB. 0 dB is both the default and the maximum, and -100 dB is
    ''' the minimum.
    ''' </summary>
    Private Const UPPER_LIMIT_DEFAULT As Double = 0.0
    Private Const UPPER_LIMIT_MIN_DEFAULT As Double = -100.0
    Private Const UPPER_LIMIT_MAX_DEFAULT As Double = 0.0

    ' Constants for display/error strings
    Private Const MEAS_UNITS_NAME As String = "Measurement Units"
    Private Const HARMONIC_SELECTION_NAME As String = "Harmonic Selection"
    Private Const NUM_HARMONICS_NAME As String = "Number of Harmonics"
    Private Const AVG_STATE_NAME As String = "Averaging State"
    Private Const AVG_NUM_NAME As String = "Averaging Number"
    Private Const UPPER_LIMIT_NAME As String = "Measurement Upper Limit"

    ' Reference to USB connection
    Private mUsbConnection As UsbConnection

    ' Store which whether A2DP/HSHF config is being used
    Private mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType

    ' Private variables to hold the measurement configuration
    Private mHarmonicSelection As ParamSelection
    ''' <summary>
    ''' UpdateNumHarmonicsLimits can replace the range of this setting, and Preset rebuilds it with
    ''' the profile's original range.
    ''' </summary>
    Private mUserSetNumHarmonics As NumericSetting(Of Byte, NumericSettingHelpers)
    Private mMeasUnits As MeasUnits
    Private mAvgState As BinaryState
    Private mAvgNum As NumericSetting(Of Byte, NumericSettingHelpers)
    Private mLimitCheckingEnabled As Boolean
    ''' <summary>
    ''' Always held in dB whatever the selected units. SetMeasurementLimits converts percent input
    ''' to dB, and GetMeasurementLimits converts back.
    ''' </summary>
    Private mUpperLimit As NumericSetting(Of Double, NumericSettingHelpers)

    ' Accessors for the measurement configuration
    Friend Property HarmonicSelection() As MT8855.ThdMeasurementHarmonicSelection
        Get
            ' Maps the internal enum to the public one. The field is only written with Automatic
            ' or Manual, so the throw covers values outside those two.
            Select Case mHarmonicSelection
                Case ParamSelection.Automatic
                    Return MT8855.ThdMeasurementHarmonicSelection.Automatic
                Case ParamSelection.Manual
                    Return MT8855.ThdMeasurementHarmonicSelection.Userset
                Case Else
                    Throw New UnhandledSettingsConversionException(HARMONIC_SELECTION_NAME)
            End Select
        End Get
        Private Set(ByVal value As MT8855.ThdMeasurementHarmonicSelection)
            ' Unknown public values fall back to Automatic instead of throwing, unlike the getter.
            Select Case value
                Case MT8855.ThdMeasurementHarmonicSelection.Automatic
                    mHarmonicSelection = ParamSelection.Automatic
                Case MT8855.ThdMeasurementHarmonicSelection.Userset
                    mHarmonicSelection = ParamSelection.Manual
                Case Else
                    mHarmonicSelection = ParamSelection.Automatic
            End Select
        End Set
    End Property

    ''' <summary>
    ''' These *Inst properties hand the raw internal enums to SendConfigToTestSet, which writes them
    ''' into the ThdMeasCfg record.
    ''' </summary>
    Private ReadOnly Property HarmonicSelectionInst() As ParamSelection
        Get
            Return Me.mHarmonicSelection
        End Get
    End Property

    Friend Property UserSetNumHarmonics() As Byte
        Get
            Return Me.mUserSetNumHarmonics.Value
        End Get
        Private Set(ByVal newVal As Byte)
            ' When SetValueTo reports a rejection, for instance a count outside a range narrowed
            ' by UpdateNumHarmonicsLimits, the profile default is tried instead. The Analogue
            ' profile takes the A2DP default, which equals its own default of 19.
            If Not (mUserSetNumHarmonics.SetValueTo(newVal)) Then
                If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
                    mUserSetNumHarmonics.SetValueTo(NUM_HARMONICS_A2DP_DEFAULT)
                ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs Then
                    mUserSetNumHarmonics.SetValueTo(NUM_HARMONICS_HFHS_DEFAULT)
                Else
                    mUserSetNumHarmonics.SetValueTo(NUM_HARMONICS_A2DP_DEFAULT)
                End If
            End If
        End Set
    End Property

    Friend ReadOnly Property NumHarmonicsLowerLim() As Byte
        Get
            Return Me.mUserSetNumHarmonics.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property NumHarmonicsUpperLim() As Byte
        Get
            Return Me.mUserSetNumHarmonics.UpperLimit
        End Get
    End Property


    Friend Property MeasUnits() As MT8855.ThdMeasurementResultUnits
        Get
            Select Case mMeasUnits
                Case Driver.MT8855xDriverAPI.MeasUnits.dB
                    Return MT8855.ThdMeasurementResultUnits.dB
                Case Driver.MT8855xDriverAPI.MeasUnits.Percent
                    Return MT8855.ThdMeasurementResultUnits.Percent
                Case Else
                    Throw New UnhandledSettingsConversionException(MEAS_UNITS_NAME)
            End Select
        End Get
        Private Set(ByVal value As MT8855.ThdMeasurementResultUnits)
            ' Unknown public units fall back to dB.
            Select Case value
                Case MT8855.ThdMeasurementResultUnits.dB
                    mMeasUnits = Driver.MT8855xDriverAPI.MeasUnits.dB
                Case MT8855.ThdMeasurementResultUnits.Percent
                    mMeasUnits = Driver.MT8855xDriverAPI.MeasUnits.Percent
                Case Else
                    mMeasUnits = Driver.MT8855xDriverAPI.MeasUnits.dB
            End Select
        End Set
    End Property

    Private ReadOnly Property MeasUnitsInst() As MeasUnits
        Get
            Return Me.mMeasUnits
        End Get
    End Property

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
        Private Set(ByVal value As Boolean)
            If value Then
                mAvgState = BinaryState.OnState
            Else
                mAvgState = BinaryState.OffState
            End If
        End Set
    End Property

    Private ReadOnly Property AvgStateInst() As BinaryState
        Get
            Return Me.mAvgState
        End Get
    End Property

    Friend Property AvgNum() As Byte
        Get
            Return Me.mAvgNum.Value
        End Get
        Private Set(ByVal newVal As Byte)
            ' A rejected averaging number becomes 16. The power-of-two rule is not applied here,
            ' only in ValidateConfiguration.
            If Not (mAvgNum.SetValueTo(newVal)) Then
                mAvgNum.SetValueTo(AVG_NUM_DEFAULT)
            End If
        End Set
    End Property

    Friend ReadOnly Property AvgNumLowerLim() As Byte
        Get
            Return Me.mAvgNum.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property AvgNumUpperLim() As Byte
        Get
            Return Me.mAvgNum.UpperLimit
        End Get
    End Property

    Friend Property LimitCheckingEnabled() As Boolean
        Get
            Return Me.mLimitCheckingEnabled
        End Get
        Private Set(ByVal value As Boolean)
            Me.mLimitCheckingEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Default makes this the indexer, so config(resolution) reads the lower frequency bound. Any
    ''' resolution other than Normal takes the high-resolution value. Profiles other than A2dp and
    ''' Analogue take the HfHs bound of 300, which ignores the resolution.
    ''' </summary>
    Default Friend ReadOnly Property LowerMeasLimit(ByVal fftResolution As MT8855.FftResolution) As UShort
        Get
            ' Depends on config profile/fft resolution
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
    ''' Profiles other than A2dp and Analogue fall to the HfHs bound of 1000.
    ''' </summary>
    Friend ReadOnly Property UpperMeasLimit() As UShort
        Get
            ' Depends on config profile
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
    ''' Bounds of the dB upper limit. They are quoted in the OutOfRange entries built by
    ''' ValidateMeasurementLimits.
    ''' </summary>
    Friend ReadOnly Property UpperLimitLowerLim() As Double
        Get
            Return Me.mUpperLimit.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property UpperLimitUpperLim() As Double
        Get
            Return Me.mUpperLimit.UpperLimit
        End Get
    End Property


    ' Range checking
    Private Function ValidateNumHarmonicsInRange(ByVal newVal As Byte) As Boolean
        Return Me.mUserSetNumHarmonics.IsInRange(newVal)
    End Function

    Private Function ValidateUpperLimitInRange(ByVal newVal As Double) As Boolean
        Return Me.mUpperLimit.IsInRange(newVal)
    End Function

    Private Function ValidateAvgNumInRange(ByVal newVal As Byte) As Boolean
        Return Me.mAvgNum.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' ValidateConfiguration reaches this only after the range check has passed, so the value is
    ''' already at least 2.
    ''' </summary>
    Private Function ValidateAvgNumIsPowerOf2(ByVal newVal As Byte) As Boolean
        Return Validate.IsPowerOf2(newVal)
    End Function

    ' Constructor
    Public Sub New(ByVal configProfile As InstrMeasurementConfiguration.ConfigProfileType, ByRef usb As UsbConnection)
        ' The profile must be stored before Preset, which branches on it to choose harmonic
        ' defaults and ranges.
        Me.mConfigProfile = configProfile
        Me.mUsbConnection = usb        ' Set a default configuration, limits and upper/lower limits
        Me.Preset()
    End Sub

    ''' <summary>
    ''' Builds every NumericSetting anew, so a range set by UpdateNumHarmonicsLimits is discarded
    ''' along with the values. Limit checking goes back off and the upper limit returns to 0 dB.
    ''' </summary>
    Friend Sub Preset()
        Me.mHarmonicSelection = HARMONIC_SELECTION_DEFAULT

        ' Profiles other than A2dp and HfHs get the Analogue values: 19 harmonics within 1 to 19.
        If mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp Then
            Me.mUserSetNumHarmonics = New NumericSetting(Of Byte, NumericSettingHelpers)(NUM_HARMONICS_A2DP_DEFAULT, NUM_HARMONICS_LOWER_LIM_A2DP_DEFAULT, NUM_HARMONICS_UPPER_LIM_A2DP_DEFAULT)
        ElseIf mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs Then
            Me.mUserSetNumHarmonics = New NumericSetting(Of Byte, NumericSettingHelpers)(NUM_HARMONICS_HFHS_DEFAULT, NUM_HARMONICS_LOWER_LIM_HFHS_DEFAULT, NUM_HARMONICS_UPPER_LIM_HFHS_DEFAULT)
        Else
            Me.mUserSetNumHarmonics = New NumericSetting(Of Byte, NumericSettingHelpers)(NUM_HARMONICS_ANALOGUE_DEFAULT, NUM_HARMONICS_LOWER_LIM_ANALOGUE_DEFAULT, NUM_HARMONICS_UPPER_LIM_ANALOGUE_DEFAULT)
        End If
        Me.mMeasUnits = MEAS_UNITS_DEFAULT

        Me.mAvgState = AVG_STATE_DEFAULT
        Me.mAvgNum = New NumericSetting(Of Byte, NumericSettingHelpers)(AVG_NUM_DEFAULT, AVG_NUM_LOWER_LIM_DEFAULT, AVG_NUM_UPPER_LIM_DEFAULT)

        Me.mLimitCheckingEnabled = False
        Me.mUpperLimit = New NumericSetting(Of Double, NumericSettingHelpers)(UPPER_LIMIT_DEFAULT, UPPER_LIMIT_MIN_DEFAULT, UPPER_LIMIT_MAX_DEFAULT)
    End Sub

    ' Check if reference frequency is in the allowed range for THD measurement
    Friend Function FrequencyIsInRange(ByVal frequency As UShort, ByVal fftResolution As MT8855.FftResolution) As Boolean
        ' Both bounds are inclusive. Example: A2dp at Normal resolution accepts 250 to 5000, so
        ' 250 passes and 249 fails. HfHs accepts 300 to 1000 at either resolution.
        Return ((Me.LowerMeasLimit(fftResolution) <= frequency) And (frequency <= Me.UpperMeasLimit))
    End Function

    ' Validate the THD configuration and measurement limits
    Friend Function ValidateConfiguration(ByVal newCfg As MT8855.ThdMeasurementConfiguration, ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean
        ' Problems are appended to the caller's list without clearing it. Checking continues after
        ' a failure, so every bad setting is reported in one pass.
        Dim cfgValid As Boolean = True

        ' The harmonic count is checked only under Userset. Under Automatic any count passes,
        ' matching SetConfiguration, which then ignores it.
        If newCfg.harmonicSelection = MT8855.ThdMeasurementHarmonicSelection.Userset Then
            If Not Me.ValidateNumHarmonicsInRange(newCfg.numberOfHarmonics) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdNumberOfHarmonics, MT8855.SettingsStatusCode.OutOfRange, Me.NumHarmonicsLowerLim().ToString(), Me.NumHarmonicsUpperLim().ToString()))
                cfgValid = False
            End If
        End If

        ' Range is tested first, and the power-of-two test runs only on an in-range value, so each
        ' averaging number yields at most one entry. Example: 48 is inside 2 to 128 but not a
        ' power of two, giving NotAPowerOf2 with no limit strings. 200 gives OutOfRange quoting 2
        ' and 128. The number is checked even with averaging disabled.
        If Not Me.ValidateAvgNumInRange(newCfg.averagingNumber) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdAveragingNumber, MT8855.SettingsStatusCode.OutOfRange, Me.AvgNumLowerLim().ToString(), Me.AvgNumUpperLim().ToString()))
            cfgValid = False
        ElseIf (Not Me.ValidateAvgNumIsPowerOf2(newCfg.averagingNumber)) Then
            invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdAveragingNumber, MT8855.SettingsStatusCode.NotAPowerOf2, Nothing, Nothing))
            cfgValid = False
        End If

        Return cfgValid
    End Function

    ''' <summary>
    ''' Uses the proposed units passed in, not the stored ones, so limits can be checked alongside a
    ''' configuration that has not been applied yet.
    ''' </summary>
    Friend Function ValidateMeasurementLimits(ByVal newLimits As MT8855.ThdMeasurementLimits, ByVal newMeasUnits As MT8855.ThdMeasurementResultUnits, ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As Boolean
        Dim measLimitsValid As Boolean = True
        Dim upperLimitInDb As Double

        If newMeasUnits = MT8855.ThdMeasurementResultUnits.dB Then
            If Not Me.ValidateUpperLimitInRange(newLimits.upperLimit) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdUpperLimit, MT8855.SettingsStatusCode.OutOfRange, Convert.dBToString(Me.UpperLimitLowerLim()), Convert.dBToString(Me.UpperLimitUpperLim())))
                measLimitsValid = False
            End If
        ElseIf newMeasUnits = MT8855.ThdMeasurementResultUnits.Percent Then
            ' A percent value is converted to dB and range-checked there. A failed conversion
            ' counts as out of range, and OrElse skips the range test in that case. The quoted
            ' bounds are the dB limits rendered as percent.
            If Not Convert.PctTodB(newLimits.upperLimit, upperLimitInDb) OrElse Not Me.ValidateUpperLimitInRange(upperLimitInDb) Then
                invalidList.Add(New MT8855.InvalidSettingInfo(MT8855.SettingsId.ThdUpperLimit, MT8855.SettingsStatusCode.OutOfRange, Convert.dBToPctString(Me.UpperLimitLowerLim()), Convert.dBToPctString(Me.UpperLimitUpperLim())))
                measLimitsValid = False
            End If
        End If


        ' With units other than dB or Percent nothing is checked and True is returned.
        Return measLimitsValid
    End Function

    ' Functions to set the measurement config and limits
    Friend Sub SetConfiguration(ByVal newCfg As MT8855.ThdMeasurementConfiguration)

        ' The count is applied only under Userset, so an Automatic request keeps the previous user
        ' count.
        Me.HarmonicSelection = newCfg.harmonicSelection
        If newCfg.harmonicSelection = MT8855.ThdMeasurementHarmonicSelection.Userset Then
            Me.UserSetNumHarmonics = newCfg.numberOfHarmonics
        End If
        ' SetMeasurementLimits and GetMeasurementLimits interpret the limit with the units stored
        ' here.
        Me.MeasUnits = newCfg.resultUnits
        Me.AvgState = newCfg.averagingEnabled
        Me.AvgNum = newCfg.averagingNumber
        Me.LimitCheckingEnabled = newCfg.limitCheckingEnabled

    End Sub

    Friend Sub SetMeasurementLimits(ByVal newLimits As MT8855.ThdMeasurementLimits)
        Dim upperLimitInDb As Double

        ' Reads the stored units, so SetConfiguration must already hold any change of units. A
        ' percent value is converted to dB.
        If Me.MeasUnits = MT8855.ThdMeasurementResultUnits.dB Then
            upperLimitInDb = newLimits.upperLimit
        ElseIf Me.MeasUnits = MT8855.ThdMeasurementResultUnits.Percent Then
            If Not Convert.PctTodB(newLimits.upperLimit, upperLimitInDb) Then
                ' A failed conversion stores 0 dB, the default.
                upperLimitInDb = 0.0
            End If
        End If

        ' The setter replaces an out-of-range dB value with the default instead of reporting it.
        Me.UpperLimit = upperLimitInDb

    End Sub

    ' Functions to retrieve the measurement config and limits
    Friend Sub GetConfiguration(ByRef cfg As MT8855.ThdMeasurementConfiguration)

        cfg.harmonicSelection = Me.HarmonicSelection
        ' The user count is reported even when the selection is Automatic.
        cfg.numberOfHarmonics = Me.UserSetNumHarmonics
        cfg.resultUnits = Me.MeasUnits
        cfg.averagingEnabled = Me.AvgState
        cfg.averagingNumber = Me.AvgNum
        cfg.limitCheckingEnabled = Me.LimitCheckingEnabled

    End Sub

    Friend Sub GetMeasurementLimits(ByRef measLimits As MT8855.ThdMeasurementLimits)

        If Me.MeasUnits = MT8855.ThdMeasurementResultUnits.dB Then
            ' The dB value is rounded to one decimal before narrowing to Single; for example
            ' -40.04 becomes -40.0.
            measLimits.upperLimit = CSng(Math.Round(Me.UpperLimit, 1))
        ElseIf Me.MeasUnits = MT8855.ThdMeasurementResultUnits.Percent Then
            ' Percent is obtained by converting the stored dB value with Convert.dBToPct.
            Convert.dBToPct(Me.UpperLimit, measLimits.upperLimit)
        Else
            ' Invalid measurement units
        End If

    End Sub

    ' Send measurement config and limits to the test set
    Friend Function SendConfigToTestSet() As MT8855.StatusCode
        ' Only the harmonic, units and averaging settings are sent. Limit checking and the upper
        ' limit stay in this object.
        Dim cmdError As UsbCmdStatusCode
        Dim config As ThdMeasCfg
        Dim statusCode As MT8855.StatusCode

        ' A test set whose CodeType is 66 is reported the same way as no connection.
        If Not mUsbConnection.Connected Or (MT8855.CodeType(mUsbConnection.TestSetId) = 66) Then
            statusCode = MT8855.StatusCode.NoTestSetConnected
        Else

            ' The raw internal enums from the *Inst properties are sent, not the public enums.
            config.harmonicSelection = Me.HarmonicSelectionInst
            ' The user count is sent regardless of the harmonic selection.
            config.numHarmonics = Me.UserSetNumHarmonics
            config.units = Me.MeasUnitsInst
            config.avgState = Me.AvgStateInst
            config.avgNum = Me.AvgNum

            ' Any driver status other than Success becomes TestSetCommsFailure, and the specific
            ' code is not passed on.
            cmdError = ConfigureThdMeas(mUsbConnection.TestSetId, config)

            If cmdError <> UsbCmdStatusCode.Success Then
                statusCode = MT8855.StatusCode.TestSetCommsFailure
            Else
                statusCode = MT8855.StatusCode.Success
            End If
        End If

        Return statusCode
    End Function

    ' Updates limits on number of harmonics based on reference frequency
    Friend Sub UpdateNumHarmonicsLimits(ByVal referenceFrequency As UShort)
        Dim newLowerLimitNumHarmonics As Byte
        Dim newUpperLimitNumHarmonics As Byte

        ' Above 1000 (A2dp and Analogue) the upper limit is 20000 \ f - 1, and above 500 (HfHs) it
        ' is 4000 \ f - 1. At or below those points the fixed maxima 19 and 7 apply. Integer
        ' division binds before the subtraction. Example: A2dp at 2000 gives 20000 \ 2000 - 1 = 9,
        ' and HfHs at 1000 gives 4000 \ 1000 - 1 = 3. A frequency of 0 takes the fixed branch, so
        ' it is never a divisor.
        If (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.A2dp) Then
            newLowerLimitNumHarmonics = 1

            If (referenceFrequency <= 1000) Then
                newUpperLimitNumHarmonics = 19
            Else
                ' A reference above 20000 gives 0 - 1 = -1, which CByte rejects with an
                ' OverflowException.
                newUpperLimitNumHarmonics = CByte(20000 \ referenceFrequency - 1)
            End If
        ElseIf (mConfigProfile = InstrMeasurementConfiguration.ConfigProfileType.HfHs) Then
            newLowerLimitNumHarmonics = 1
            If (referenceFrequency <= 500) Then
                newUpperLimitNumHarmonics = 7
            Else
                newUpperLimitNumHarmonics = CByte(4000 \ referenceFrequency - 1)
            End If
        Else
            newLowerLimitNumHarmonics = 1

            If (referenceFrequency <= 1000) Then
                newUpperLimitNumHarmonics = 19
            Else
                newUpperLimitNumHarmonics = CByte(20000 \ referenceFrequency - 1)
            End If
        End If

        ' SetLimits runs only when a bound differs, so repeated calls with the same bounds leave
        ' the setting untouched.
        If (newLowerLimitNumHarmonics <> mUserSetNumHarmonics.LowerLimit) Or (newUpperLimitNumHarmonics <> mUserSetNumHarmonics.UpperLimit) Then
            mUserSetNumHarmonics.SetLimits(newLowerLimitNumHarmonics, newUpperLimitNumHarmonics)
        End If
    End Sub

    ''' <summary>
    ''' Holds the limit in dB within -100 to 0.
    ''' </summary>
    Friend Property UpperLimit() As Double
        Get
            Return Me.mUpperLimit.Value
        End Get
        Private Set(ByVal newVal As Double)
            ' Out-of-range input such as +3 dB or -120 dB is replaced by 0 dB, the default.
            If Not Me.mUpperLimit.SetValueTo(newVal) Then
                ' Safety
                Me.mUpperLimit.SetValueTo(UPPER_LIMIT_DEFAULT)
            End If
        End Set
    End Property

End Class
