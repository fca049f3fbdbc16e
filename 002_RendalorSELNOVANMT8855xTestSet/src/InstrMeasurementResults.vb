' Turns raw readings from the audio test set into scaled, limit-checked result structures and
' announces them through events. A caller first assigns MeasurementConfiguration, the source and
' stereo settings and the frequency response limits, and sizes the swept result arrays through
' ConfigureGraphResults. It then repeatedly calls UpdateMeasurementResults, which pulls every
' measurement's validity flag, raw data and averaging flag from the driver into the r-prefixed
' fields and, while a measurement runs, hands each valid one to its Update method. Each Update
' method divides raw integers by a unit scale factor, checks them against configured limits and
' writes its m-prefixed structure under that structure's own lock, which the matching read-only
' property also takes. RaiseMeasurementEvents then raises one event per valid measurement, while
' PESQ results arrive through UpdatePesqMeasurementResult and are announced separately by
' RaisePesqMeasurementEvent.
Option Explicit On 
Option Strict On
Imports Rendalor.SELNOVAN.MT8855x.Driver

''' <summary>
''' Keeps one set of raw driver buffers and one set of converted results per measurement type, and
''' both persist from one UpdateMeasurementResults call to the next, so an instance carries state
''' across the whole life of a measurement run.
''' </summary>
Friend Class InstrMeasurementResults


#Region "Constant and Private Enum Declarations"
    '
    'constants
    Private Const mMaxDigitalFftValue As Double = 4.757415831074369E+18 'value to normalise digital AP measurement FFT data
    ''' <summary>
    ''' The digital divisor here and the analogue divisor on this line normalise raw FFT bins inside
    ''' FftCalc; UpdateFFTMeasurementResult picks the digital one only when MeasurementSource is
    ''' Bluetooth and the analogue one for every other source. A bin equal to the chosen divisor,
    ''' with a correction of 1 and a top-of-range of 1, converts to exactly 0 dB.
    ''' </summary>
    Private Const mMaxAnalogueFftValue As Double = 4.5370252905601203E+18 'value to normalise analogue AP measurement FFT data
    ''' <summary>
    ''' Index of each channel in the two-element raw result arrays read from the driver; mono shares
    ''' slot 0 with the left channel, so a mono reading always travels through the left-channel
    ''' conversion and limit-check path.
    ''' </summary>
    Private Const mLeftChannelResult As Integer = 0
    Private Const mRightChannelResult As Integer = 1
    Private Const mMonoChannelResult As Integer = 0

    ''' <summary>
    ''' Raw analogue reference-level threshold: for the Line input only,
    ''' ConvertLevelMeasurementReferenceResult treats readings above it by rounding them to tens and
    ''' dividing by a tenth of the usual level factor, leaving readings at or below it on the normal
    ''' path.
    ''' </summary>
    Private Const mLineInLevelResolutionChangeValue As Integer = 2000

    ''' <summary>
    ''' Raw instrument values arrive as scaled integers and each Convert method divides by one of
    ''' these factors; dividing an Integer by a Single yields a Single, so a raw SINAD value of 6543
    ''' becomes 65.43 and a raw THD value of 1234 in non-dB units becomes 1.234.
    ''' </summary>
    Private Const mLevelResultScaleFactor As Single = 10000.0! 'convert result to mV
    Private Const mdBfsResultScaleFactor As Single = 100.0! 'convert result to dBFS
    Private Const mdBrResultScaleFactor As Single = 100.0! 'convert result to dBr
    Private Const mdBResultScaleFactor As Single = 100.0! 'convert result to dB
    Private Const mPctResultScaleFactor As Single = 1000.0! 'convert result to %
    Private Const mDegreesResultScaleFactor As Single = 100.0! 'convert result to degrees

    ''' <summary>
    ''' Selects scaling, units, reference limits, FFT divisor and FFT top-of-range voltage
    ''' throughout the class; tests that compare against Bluetooth send every other value down the
    ''' analogue branch, and tests that compare against Analogue send every other value down the
    ''' digital branch.
    ''' </summary>
    Enum MeasurementSignalSource
        Analogue
        Bluetooth
    End Enum

#End Region

    Private mCsvDelimiter As String = ","

#Region "XML Element Name Constant Declaration"
    'general measurement results
    Public Const mMeasurementResultEnabledElementName As String = "MeasurementResultEnabled"
    ''' <summary>
    ''' Element and column names for the stored result data sets, exposed as public constants;
    ''' nothing inside this class reads them, so they only shape how results are named where they
    ''' are serialised or displayed.
    ''' </summary>
    Public Const mStereoResultElementName As String = "StereoResult"
    Public Const mMeasurementResultUnitsElementName As String = "ResultUnits"
    Public Const mMeasurementResultElementName As String = "Result"
    Public Const mMeasurementResultLimitCheckStatusElementName As String = "ResultLimitCheckStatus"
    Public Const mMeasurementResultLowerLimitElementName As String = "ResultLowerLimit"
    Public Const mMeasurementResultUpperLimitElementName As String = "ResultUpperLimit"
    Public Const mMeasurementLeftChannelResultLimitCheckStatusElementName As String = "LeftChannelResultLimitCheckStatus"
    Public Const mMeasurementLeftChannelResultElementName As String = "LeftChannelResult"
    Public Const mMeasurementRightChannelResultLimitCheckStatusElementName As String = "RightChannelResultLimitCheckStatus"
    Public Const mMeasurementRightChannelResultElementName As String = "RightChannelResult"


    'Level measurement result
    Public Const mLevelMeasurementResultMaxElements As Integer = 21 * 2 + 1
    ''' <summary>
    ''' The level element count above evaluates to 43 (21 * 2 + 1); the names that follow cover one
    ''' reference frequency and four relative frequencies, each with enable flags and limits, plus a
    ''' result and limit status for each channel.
    ''' </summary>
    Public Const mLevelMeasurementResultElementName As String = "LevelMeasurementResult"
    Public Const mLevelMeasurementResultReferenceFrequencyElementName As String = "ReferenceFrequency"
    Public Const mLevelMeasurementResultReferenceFrequencyUpperLimitElementName As String = "ReferenceFrequencyResultUpperLimit"
    Public Const mLevelMeasurementResultReferenceFrequencyLowerLimitElementName As String = "ReferenceFrequencyResultLowerLimit"
    Public Const mLevelMeasurementResultRelativeFrequency1EnabledElementName As String = "RelativeFrequency1Enabled"
    Public Const mLevelMeasurementResultRelativeFrequency1ElementName As String = "RelativeFrequency1"
    Public Const mLevelMeasurementResultRelativeFrequency1UpperLimitElementName As String = "RelativeFrequency1ResultUpperLimit"
    Public Const mLevelMeasurementResultRelativeFrequency1LowerLimitElementName As String = "RelativeFrequency1ResultLowerLimit"
    Public Const mLevelMeasurementResultRelativeFrequency2EnabledElementName As String = "RelativeFrequency2Enabled"
    Public Const mLevelMeasurementResultRelativeFrequency2ElementName As String = "RelativeFrequency2"
    Public Const mLevelMeasurementResultRelativeFrequency2UpperLimitElementName As String = "RelativeFrequency2ResultUpperLimit"
    Public Const mLevelMeasurementResultRelativeFrequency2LowerLimitElementName As String = "RelativeFrequency2ResultLowerLimit"
    Public Const mLevelMeasurementResultRelativeFrequency3EnabledElementName As String = "RelativeFrequency3Enabled"
    Public Const mLevelMeasurementResultRelativeFrequency3ElementName As String = "RelativeFrequency3"
    Public Const mLevelMeasurementResultRelativeFrequency3UpperLimitElementName As String = "RelativeFrequency3ResultUpperLimit"
    Public Const mLevelMeasurementResultRelativeFrequency3LowerLimitElementName As String = "RelativeFrequency3ResultLowerLimit"
    Public Const mLevelMeasurementResultRelativeFrequency4EnabledElementName As String = "RelativeFrequency4Enabled"
    Public Const mLevelMeasurementResultRelativeFrequency4ElementName As String = "RelativeFrequency4"
    Public Const mLevelMeasurementResultRelativeFrequency4UpperLimitElementName As String = "RelativeFrequency4ResultUpperLimit"
    Public Const mLevelMeasurementResultRelativeFrequency4LowerLimitElementName As String = "RelativeFrequency4ResultLowerLimit"
    Public Const mLevelMeasurementLeftChannelReferenceFrequencyResultElementName As String = "LeftChannelReferenceFrequencyResult"
    Public Const mLevelMeasurementLeftChannelReferenceFrequencyResultLimitCheckStatusElementName As String = "LeftChannelReferenceFrequencyResultLimitCheckStatus"
    Public Const mLevelMeasurementLeftChannelRelativeFrequency1ResultElementName As String = "LeftChannelRelativeFrequency1Result"
    Public Const mLevelMeasurementLeftChannelRelativeFrequency1ResultLimitCheckStatusElementName As String = "LeftChannelRelativeFrequency1ResultLimitCheckStatus"
    Public Const mLevelMeasurementLeftChannelRelativeFrequency2ResultElementName As String = "LeftChannelRelativeFrequency2Result"
    Public Const mLevelMeasurementLeftChannelRelativeFrequency2ResultLimitCheckStatusElementName As String = "LeftChannelRelativeFrequency2ResultLimitCheckStatus"
    Public Const mLevelMeasurementLeftChannelRelativeFrequency3ResultElementName As String = "LeftChannelRelativeFrequency3Result"
    Public Const mLevelMeasurementLeftChannelRelativeFrequency3ResultLimitCheckStatusElementName As String = "LeftChannelRelativeFrequency3ResultLimitCheckStatus"
    Public Const mLevelMeasurementLeftChannelRelativeFrequency4ResultElementName As String = "LeftChannelRelativeFrequency4Result"
    Public Const mLevelMeasurementLeftChannelRelativeFrequency4ResultLimitCheckStatusElementName As String = "LeftChannelRelativeFrequency4ResultLimitCheckStatus"
    Public Const mLevelMeasurementRightChannelReferenceFrequencyResultElementName As String = "RightChannelReferenceFrequencyResult"
    Public Const mLevelMeasurementRightChannelReferenceFrequencyResultLimitCheckStatusElementName As String = "RightChannelReferenceFrequencyResultLimitCheckStatus"
    Public Const mLevelMeasurementRightChannelRelativeFrequency1ResultElementName As String = "RightChannelRelativeFrequency1Result"
    Public Const mLevelMeasurementRightChannelRelativeFrequency1ResultLimitCheckStatusElementName As String = "RightChannelRelativeFrequency1ResultLimitCheckStatus"
    Public Const mLevelMeasurementRightChannelRelativeFrequency2ResultElementName As String = "RightChannelRelativeFrequency2Result"
    Public Const mLevelMeasurementRightChannelRelativeFrequency2ResultLimitCheckStatusElementName As String = "RightChannelRelativeFrequency2ResultLimitCheckStatus"
    Public Const mLevelMeasurementRightChannelRelativeFrequency3ResultElementName As String = "RightChannelRelativeFrequency3Result"
    Public Const mLevelMeasurementRightChannelRelativeFrequency3ResultLimitCheckStatusElementName As String = "RightChannelRelativeFrequency3ResultLimitCheckStatus"
    Public Const mLevelMeasurementRightChannelRelativeFrequency4ResultElementName As String = "RightChannelRelativeFrequency4Result"
    Public Const mLevelMeasurementRightChannelRelativeFrequency4ResultLimitCheckStatusElementName As String = "RightChannelRelativeFrequency4ResultLimitCheckStatus"

    'SINAD measurement result
    Public Const mSinadMeasurementResultMaxElements As Integer = 4 * 2
    ''' <summary>
    ''' The element counts in this region evaluate to 8 for SINAD, 4 each for stereo phase and
    ''' stereo separation, and 9 each for THD and THD+N.
    ''' </summary>
    Public Const mSinadMeasurementResultElementName As String = "SinadMeasurementResult"

    'stereo phase measurement result
    Public Const mStereoPhaseMeasurementResultMaxElements As Integer = 2 * 2
    Public Const mStereoPhaseMeasurementResultElementName As String = "StereoPhaseMeasurementResult"

    'stereo separation measurement result
    Public Const mStereoSeparationMeasurementResultMaxElements As Integer = 2 * 2
    Public Const mStereoSeparationMeasurementResultElementName As String = "StereoSeparationMeasurementResult"

    'THD measurement result
    Public Const mThdMeasurementResultMaxElements As Integer = 4 * 2 + 1
    Public Const mThdMeasurementResultElementName As String = "ThdMeasurementResult"

    'THD+N measurement result
    Public Const mThdPlusNMeasurementResultMaxElements As Integer = 4 * 2 + 1
    Public Const mThdPlusNMeasurementResultElementName As String = "ThdPlusNMeasurementResult"
    ' Constant values for the data point element of the measurement results data sets
    Public Const mGraphicalMeasurementResultDataPointElementName As String = "Point"
    ''' <summary>
    ''' FFT and swept results share these point, point-list and point-count names; each swept result
    ''' then names its own X column, Frequency for the frequency-based sets and Level for the level
    ''' sweep.
    ''' </summary>
    Public Const mGraphicalMeasurementResultDataPointsElementName As String = "DataPoints"
    Public Const mGraphicalMeasurementResultNumberOfDataPointsElementName As String = "NumberOfDataPoints"

    'FFT result
    Public Const mFftMeasurementResultElementName As String = "FFTMeasurementResult"
    Public Const mFftMeasurementResultSamplingFrequencyElementName As String = "SamplingFrequency"
    Public Const mFftMeasurementResultDataPointsFrequencyColumnName As String = "Frequency"

    'Frequency response result 
    Public Const mFrequencyResponseMeasurementResultElementName As String = "FrequencyResponseMeasurementResult"
    Public Const mFrequencyResponseMeasurementResultDataPointsFrequencyColumnName As String = "Frequency"

    'THD+N vs frequency result
    Public Const mThdPlusNvsFrequencyMeasurementResultElementName As String = "ThdPlusNvsFrequencyMeasurementResult"
    Public Const mThdPlusNvsFrequencyMeasurementResultDataPointsFrequencyColumnName As String = "Frequency"

    'THD+N vs level result
    Public Const mThdPlusNvsLevelMeasurementResultElementName As String = "ThdPlusNvsLevelMeasurementResult"
    Public Const mThdPlusNvsLevelMeasurementResultDataPointsLevelColumnName As String = "Level"

#End Region

#Region "Class Level Variable Declarations"
    ''' <summary>
    ''' Connection whose Connected flag and TestSetId gate and address every driver read made by
    ''' UpdateMeasurementResults; the constructors only store it.
    ''' </summary>
    Private mUsbConnection As UsbConnection
    ''' <summary>
    ''' Converted FFT result; unlike the swept results, its arrays are allocated inside
    ''' UpdateFFTMeasurementResult from the first data received rather than by a Configure method.
    ''' </summary>
    Private mFftMeasurementResult As FftMeasurementResult
    ''' <summary>
    ''' Assigned only through ConfigureFreqResponseLimits;
    ''' FrequencyResponseMeasurementResultLimitCheck calls checkLimits on it for every swept point
    ''' while frequency response limit checking is enabled.
    ''' </summary>
    Private mFreqResponseLimits As FreqResponseMeasurementLimits
    ''' <summary>
    ''' Its arrays are sized by ConfigureFrequencyResponseMeasurementResults and filled one point
    ''' per update, with the reference values held separately from the point arrays.
    ''' </summary>
    Private mFrequencyResponseMeasurementResult As FrequencyResponseMeasurementResult
    Private mLevelMeasurementResult As LevelMeasurementResult
    ''' <summary>
    ''' Written only by UpdatePesqMeasurementResult, which receives already-built scores instead of
    ''' raw driver data.
    ''' </summary>
    Private mPesqMeasurementResult As PesqMeasurementResult
    Private mSinadMeasurementResult As SinadMeasurementResult
    Private mStereoPhaseMeasurementResult As StereoPhaseMeasurementResult
    Private mStereoSeparationMeasurementResult As StereoSeparationMeasurementResult
    Private mThdMeasurementResult As ThdMeasurementResult
    Private mThdPlusNMeasurementResult As ThdPlusNMeasurementResult
    Private mThdPlusNvsFrequencyMeasurementResult As ThdPlusNvsFrequencyMeasurementResult
    Private mThdPlusNvsLevelMeasurementResult As ThdPlusNvsLevelMeasurementResult
    ''' <summary>
    ''' Read by every Update, Convert, Configure and ResetAvgCounters method for enable flags,
    ''' units, limits, averaging and sweep settings, so it must be assigned before any of them run;
    ''' the first constructor leaves it unset.
    ''' </summary>
    Private mMeasurementConfiguration As MeasurementConfiguration
    ''' <summary>
    ''' When False, right-channel conversions and checks are skipped and the right-channel fields
    ''' keep whatever they last held; when True the Update methods read index 1 of the raw arrays as
    ''' well as index 0.
    ''' </summary>
    Private mIsStereoResult As Boolean
    ''' <summary>
    ''' Shared by level units, the reference-limit choice, the FFT divisor and the FFT top-of-range
    ''' voltage, so changing it between updates changes how the next readings are interpreted.
    ''' </summary>
    Private mMeasurementSource As MeasurementSignalSource
    ''' <summary>
    ''' Only ConvertLevelMeasurementReferenceResult consults this, and only for analogue readings.
    ''' </summary>
    Private mAnalogueInput As TestSetInputSource

    ''' <summary>
    ''' One lock per result structure: the matching Update method holds it for the whole write and
    ''' the read-only property holds it while reading, so a reader never sees a half-written result
    ''' of that type, and different measurement types never wait on each other.
    ''' </summary>
    Private mFFTLock As New Object
    Private mFreqRespLock As New Object
    Private mLevelLock As New Object
    Private mSinadLock As New Object
    Private mStereoPhaseLock As New Object
    Private mStereoSepLock As New Object
    Private mPesqLock As New Object
    Private mThdLock As New Object
    Private mThdPlusNLock As New Object
    Private mThdPlusNvsFreqLock As New Object
    Private mThdPlusNvsLevelLock As New Object

    ''' <summary>
    ''' Buffers handed to the driver read in UpdateMeasurementResults, holding for each measurement
    ''' a validity flag, the raw result and an averaging-complete flag; they persist between calls,
    ''' and RaiseMeasurementEvents decides which events to raise from the validity flags left by the
    ''' latest read.
    ''' </summary>
    Private rLevelMeasurementValid As Boolean = False
    Private rLevelMeasurementResult() As Driver.MT8855xDriverAPI.LevelMeasResult
    Private rLevelMeasurementAvgComplete As Boolean = False

    Private rThdPlusNMeasurementValid As Boolean = False
    Private rThdPlusNMeasurementResult() As Driver.MT8855xDriverAPI.ThdPlusNMeasResult
    Private rThdPlusNMeasurementAvgComplete As Boolean = False

    Private rThdMeasurementValid As Boolean = False
    Private rThdMeasurementResult() As Driver.MT8855xDriverAPI.ThdMeasResult
    Private rThdMeasurementAvgComplete As Boolean = False

    Private rSinadMeasurementValid As Boolean = False
    Private rSinadMeasurementResult() As Driver.MT8855xDriverAPI.SinadMeasResult
    Private rSinadMeasurementAvgComplete As Boolean = False

    Private rStereoPhaseMeasurementValid As Boolean = False
    ''' <summary>
    ''' Stereo phase and stereo separation come back as one raw structure each rather than a left
    ''' and right array, matching the single result value their Update methods produce.
    ''' </summary>
    Private rStereoPhaseMeasurementResult As Driver.MT8855xDriverAPI.StereoPhaseMeasResult
    Private rStereoPhaseMeasurementAvgComplete As Boolean = False

    Private rStereoSeparationMeasurementValid As Boolean = False
    Private rStereoSeparationMeasurementResult As New Driver.MT8855xDriverAPI.StereoSeparationMeasResult
    Private rStereoSeparationMeasurementAvgComplete As Boolean = False

    Private rFrequencyResponseMeasurementValid As Boolean = False
    Private rFrequencyResponseMeasurementResult As New Driver.MT8855xDriverAPI.FreqRespMeasResult
    Private rFrequencyResponseMeasurementAvgComplete As Boolean = False

    Private rFftMeasurementValid As Boolean = False
    ''' <summary>
    ''' Header for the FFT data: UpdateMeasurementResults takes size, sampleRate and fullScalemV
    ''' from it, while the bins themselves arrive block by block in rFftMeasurementResult, one block
    ''' per ReadFftMeasurementData call.
    ''' </summary>
    Private rFftMeasurementData As Driver.MT8855xDriverAPI.FftMeasInfo
    ''' <summary>
    ''' Block array passed to UpdateFFTMeasurementResult once all blocks are read; it is reallocated
    ''' with 32 slots at the start of every UpdateMeasurementResults call.
    ''' </summary>
    Private rFftMeasurementResult() As Driver.MT8855xDriverAPI.FftMeasResult

    Private rThdPlusNvsFrequencyMeasurementValid As Boolean = False
    Private rThdPlusNvsFrequencyMeasurementResult As New Driver.MT8855xDriverAPI.ThdPlusNVsFreqMeasResult
    Private rThdPlusNvsFrequencyMeasurementAvgComplete As Boolean = False

    Private rThdPlusNvsLevelMeasurementValid As Boolean = False
    Private rThdPlusNvsLevelMeasurementResult As New Driver.MT8855xDriverAPI.ThdPlusNVsLevelMeasResult
    Private rThdPlusNvsLevelMeasurementAvgComplete As Boolean = False
#End Region

#Region "Class Properties"
    ''' <summary>
    ''' Each read-only result property below takes the same lock its Update method writes under, so
    ''' a caller always gets the state as it stood after a complete update or before one started.
    ''' </summary>
    Public ReadOnly Property LevelMeasurementResult() As LevelMeasurementResult
        Get
            Dim reading As LevelMeasurementResult
            SyncLock mLevelLock
                reading = mLevelMeasurementResult
            End SyncLock
            Return reading
        End Get
    End Property

    Public ReadOnly Property ThdPlusNMeasurementResult() As ThdPlusNMeasurementResult
        Get
            Dim result As ThdPlusNMeasurementResult
            SyncLock mThdPlusNLock
                result = mThdPlusNMeasurementResult
            End SyncLock
            Return result
        End Get
    End Property

    Public ReadOnly Property ThdMeasurementResult() As ThdMeasurementResult
        Get
            Dim result As ThdMeasurementResult
            SyncLock mThdLock
                result = mThdMeasurementResult
            End SyncLock
            Return result
        End Get
    End Property

    Public ReadOnly Property SinadMeasurementResult() As SinadMeasurementResult
        Get
            Dim result As SinadMeasurementResult
            SyncLock mSinadLock
                result = mSinadMeasurementResult
            End SyncLock
            Return result
        End Get
    End Property

    Public ReadOnly Property StereoSeparationMeasurementResult() As StereoSeparationMeasurementResult
        Get
            Dim result As StereoSeparationMeasurementResult
            SyncLock mStereoSepLock
                result = mStereoSeparationMeasurementResult
            End SyncLock
            Return result
        End Get
    End Property

    Public ReadOnly Property StereoPhaseMeasurementResult() As StereoPhaseMeasurementResult
        Get
            Dim result As StereoPhaseMeasurementResult
            SyncLock mStereoPhaseLock
                result = mStereoPhaseMeasurementResult
            End SyncLock
            Return result
        End Get
    End Property

    Public ReadOnly Property FrequencyResponseMeasurementResult() As FrequencyResponseMeasurementResult
        Get
            Dim result As FrequencyResponseMeasurementResult
            SyncLock mFreqRespLock
                result = mFrequencyResponseMeasurementResult
            End SyncLock
            Return result
        End Get
    End Property

    Public ReadOnly Property PesqMeasurementResult() As PesqMeasurementResult
        Get
            Dim reading As PesqMeasurementResult
            SyncLock mPesqLock
                reading = mPesqMeasurementResult
            End SyncLock
            Return reading
        End Get
    End Property

    Public ReadOnly Property FftMeasurementResult() As FftMeasurementResult
        Get
            Dim reading As FftMeasurementResult
            SyncLock mFFTLock
                reading = mFftMeasurementResult
            End SyncLock
            Return reading
        End Get
    End Property

    Public ReadOnly Property ThdPlusNvsFrequencyMeasurementResult() As ThdPlusNvsFrequencyMeasurementResult
        Get
            Dim reading As ThdPlusNvsFrequencyMeasurementResult
            SyncLock mThdPlusNvsFreqLock
                reading = mThdPlusNvsFrequencyMeasurementResult
            End SyncLock
            Return reading
        End Get
    End Property

    Public ReadOnly Property ThdPlusNvsLevelMeasurementResult() As ThdPlusNvsLevelMeasurementResult
        Get
            Dim reading As ThdPlusNvsLevelMeasurementResult
            SyncLock mThdPlusNvsLevelLock
                reading = mThdPlusNvsLevelMeasurementResult
            End SyncLock
            Return reading
        End Get
    End Property

    ''' <summary>
    ''' Plain field access without a lock; the Update methods read many settings from it one after
    ''' another, so a change made during an update affects only the settings read after the change.
    ''' </summary>
    Public Property MeasurementConfiguration() As MeasurementConfiguration
        Get
            Return mMeasurementConfiguration
        End Get
        Set(ByVal value As MeasurementConfiguration)
            mMeasurementConfiguration = value
        End Set
    End Property

    ''' <summary>
    ''' Copied into each result's stereo or twoSpeakers flag on every update, and the roll-up limit
    ''' checks count right-channel statuses only when that flag is set.
    ''' </summary>
    Public Property IsStereoResult() As Boolean
        Get
            Return mIsStereoResult
        End Get
        Set(ByVal value As Boolean)
            mIsStereoResult = value
        End Set
    End Property

    ''' <summary>
    ''' Selects level units (Volts for Analogue, dBFS otherwise), the reference-frequency limit
    ''' pair, the FFT divisor and the FFT top-of-range voltage.
    ''' </summary>
    Public Property MeasurementSource() As MeasurementSignalSource
        Get
            Return mMeasurementSource
        End Get
        Set(ByVal value As MeasurementSignalSource)
            mMeasurementSource = value
        End Set
    End Property

    ''' <summary>
    ''' Consulted only by ConvertLevelMeasurementReferenceResult, and only when MeasurementSource is
    ''' Analogue, to apply the Line-input rescaling.
    ''' </summary>
    Public Property AnalogueInputSource() As TestSetInputSource
        Get
            Return mAnalogueInput
        End Get
        Set(ByVal value As TestSetInputSource)
            mAnalogueInput = value
        End Set
    End Property
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' Stores only the connection; configuration and frequency response limits must be supplied
    ''' through MeasurementConfiguration and ConfigureFreqResponseLimits before
    ''' UpdateMeasurementResults converts anything.
    ''' </summary>
    Public Sub New(ByRef usb As UsbConnection)
        mUsbConnection = usb
    End Sub
    ''' <summary>
    ''' Seeds the configuration and six result structures from the caller; the FFT, PESQ, frequency
    ''' response and both THD+N sweep results start from their defaults until an update or Configure
    ''' method fills them.
    ''' </summary>
    Public Sub New(ByVal measurementConfiguration As MeasurementConfiguration, _
        ByVal levelMeasurementResult As LevelMeasurementResult, _
        ByVal thdMeasurementResult As ThdMeasurementResult, _
        ByVal thdPlusNMeasurementResult As ThdPlusNMeasurementResult, _
        ByVal sinadMeasurementResult As SinadMeasurementResult, _
        ByVal stereoSeparationMeasurementResult As StereoSeparationMeasurementResult, _
        ByVal stereoPhaseMeasurementResult As StereoPhaseMeasurementResult, _
        ByRef usb As UsbConnection)

        mUsbConnection = usb
        mMeasurementConfiguration = measurementConfiguration
        mLevelMeasurementResult = levelMeasurementResult
        mThdMeasurementResult = thdMeasurementResult
        mThdPlusNMeasurementResult = thdPlusNMeasurementResult
        mSinadMeasurementResult = sinadMeasurementResult
        mStereoSeparationMeasurementResult = stereoSeparationMeasurementResult
        mStereoPhaseMeasurementResult = stereoPhaseMeasurementResult
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' None of these events is raised by the Update methods themselves: RaiseMeasurementEvents
    ''' raises all but the PESQ one after UpdateMeasurementResults has run, and
    ''' RaisePesqMeasurementEvent raises the PESQ one. Each is raised after the relevant result lock
    ''' has been released.
    ''' </summary>
    Public Event FFTMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event LevelMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ThdPlusNMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ThdMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event SinadMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event StereoPhaseMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ThdPlusNvsFrequencyMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ThdPlusNvsLevelMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event FrequencyResponseMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event StereoSeparationMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event PesqMeasurementResultsUpdated(ByVal sender As Object, ByVal e As EventArgs)
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Converts the result from a reference result frequency measurement to a numerical value, 
    ''' performing any required scaling and checking the result limits.
    ''' </summary>
    ''' <param name="result">The result from the instrument (Looping result)</param>
    ''' <returns>The result scaled to the desired units.</returns>
    ''' <remarks></remarks>
    Private Function ConvertLevelMeasurementReferenceResult(ByVal result As Integer) As Single
        ' The result depends on MeasurementSource and, for analogue, on AnalogueInputSource; both
        ' UpdateLevelMeasurementResult and UpdateFrequencyResponseMeasurementResult call this, so
        ' level references and sweep references always share the same scaling and units.
        Dim scaleFactor As Single

        If mMeasurementSource = InstrMeasurementResults.MeasurementSignalSource.Analogue Then
            scaleFactor = mLevelResultScaleFactor
            'scale result value for analogue.  Additional scaling required for line in levels higher than 2V to avoid overflow
            If AnalogueInputSource = TestSetInputSource.Line AndAlso result > mLineInLevelResolutionChangeValue Then
                result = (result + 5) \ 10
                scaleFactor = scaleFactor / 10.0!
            End If
            Return result / scaleFactor
        End If

        ' Non-analogue readings divide by 100, so a raw -1234 becomes -12.34; the Line-input rule
        ' never applies on this path.
        Return result / mdBfsResultScaleFactor
    End Function


    ''' <summary>
    ''' Converts the result from a level measurement relative frequency to a numerical value, 
    ''' performing any required scaling and limit checking.
    ''' </summary>
    ''' <param name="result">The result from the instrument (un-scaled & un-converted)</param>
    ''' <returns>The result of the specified measurement scaled to the desired units.</returns>
    ''' <remarks></remarks>
    Private Function ConvertLevelMeasurementRelativeResult(ByVal result As Integer) As Single
        ' Shared by the four level relative results and every frequency response point, so both
        ' use the same units: a raw -350 becomes -3.5.
        Return result / mdBrResultScaleFactor
    End Function

    ''' <summary>
    ''' Converts the result from a SINAD measurement to a numerical value, 
    ''' performing any required scaling and limit checking.
    ''' </summary>
    ''' <param name="result">The result from the instrument (un-scaled & un-converted)</param>
    ''' <returns>The result of the specified measurement scaled to the desired units.</returns>
    ''' <remarks></remarks>
    Private Function ConvertSinadMeasurementResult(ByVal result As Integer) As Single
        ' A raw 6543 becomes 65.43; negative raw values keep their sign through the division.
        Return result / mdBResultScaleFactor
    End Function

    ''' <summary>
    ''' Converts the result from a stereo phase measurement to a numerical value, 
    ''' performing any required scaling and limit checking.
    ''' </summary>
    ''' <param name="result">The result from the instrument (un-scaled & un-converted)</param>
    ''' <returns>The result of the specified measurement scaled to the desired units.</returns>
    ''' <remarks></remarks>
    Private Function ConvertStereoPhaseMeasurementResult(ByVal result As Integer) As Single
        ' A raw 4550 becomes 45.5; UpdateStereoPhaseMeasurementResult then rounds this to a whole
        ' number before checking limits.
        Return result / mDegreesResultScaleFactor
    End Function

    ''' <summary>
    ''' Converts the result from a stereo separation measurement to a numerical value, 
    ''' performing any required scaling and limit checking.
    ''' </summary>
    ''' <param name="result">The result from the instrument (un-scaled & un-converted)</param>
    ''' <returns>The result of the specified measurement scaled to the desired units.</returns>
    ''' <remarks></remarks>
    Private Function ConvertStereoSeparationMeasurementResult(ByVal result As Integer) As Single
        ' Uses the same factor as SINAD, so a raw 2150 becomes 21.5.
        Return result / mdBResultScaleFactor
    End Function

    ''' <summary>
    ''' Converts the result from a THD measurement to a numerical value, 
    ''' performing any required scaling and limit checking.
    ''' </summary>
    ''' <param name="result">The result from the instrument (un-scaled & un-converted)</param>
    ''' <returns>The result of the specified measurement scaled to the desired units.</returns>
    ''' <remarks></remarks>
    Private Function ConvertThdMeasurementResult(ByVal result As Integer) As Single
        ' The divisor follows the THD result units configured at the moment of the call: dB
        ' divides by 100, so 1234 becomes 12.34, and any other unit divides by 1000, so 1234
        ' becomes 1.234; UpdateThdMeasurementResult stores those same units beside the value.
        If mMeasurementConfiguration.thdMeasurementConfiguration.resultUnits = ThdMeasurementResultUnits.dB Then
            Return result / mdBResultScaleFactor
        End If
        Return result / mPctResultScaleFactor
    End Function

    ''' <summary>
    ''' Converts the result from a THD+N measurement to a numerical value, 
    ''' performing any required scaling and limit checking.
    ''' </summary>
    ''' <param name="result">The result from the instrument (un-scaled & un-converted)</param>
    ''' <returns>The result of the specified measurement scaled to the desired units.</returns>
    ''' <remarks></remarks>
    Private Function ConvertThdPlusNMeasurementResult(ByVal result As Integer) As Single
        ' Reads the THD+N configuration's units, not the THD one, so the two measurements can use
        ' different units: in dB a raw 500 becomes 5.0, in any other unit 0.5.
        If mMeasurementConfiguration.thdPlusNMeasurementConfiguration.resultUnits = ThdMeasurementResultUnits.dB Then
            Return result / mdBResultScaleFactor
        End If
        Return result / mPctResultScaleFactor
    End Function

    ''' <summary>
    ''' Converts the result from a THD+N vs Level measurement to a numerical value, 
    ''' performing any required scaling and limit checking.
    ''' </summary>
    ''' <param name="result">The result from the instrument (un-scaled & un-converted)</param>
    ''' <returns>The result of the specified measurement scaled to the desired units.</returns>
    ''' <remarks></remarks>
    Private Function ConvertThdPlusNvsLevelMeasurementResult(ByVal result As Integer) As Single
        ' Uses the THD+N vs level configuration's units and is applied to each sweep point's left
        ' and right value as it arrives.
        If mMeasurementConfiguration.thdPlusNvsLevelMeasurementConfiguration.resultUnits = ThdMeasurementResultUnits.dB Then
            Return result / mdBResultScaleFactor
        End If
        Return result / mPctResultScaleFactor
    End Function

    ''' <summary>
    ''' Converts the result from a THD+N vs Frequency measurement to a numerical value, 
    ''' performing any required scaling and limit checking.
    ''' </summary>
    ''' <param name="result">The result from the instrument (un-scaled & un-converted)</param>
    ''' <returns>The result of the specified measurement scaled to the desired units.</returns>
    ''' <remarks></remarks>
    Private Function ConvertThdPlusNvsFrequencyMeasurementResult(ByVal result As Integer) As Single
        ' Uses the THD+N vs frequency configuration's units and is applied to each sweep point's
        ' left and right value as it arrives.
        If mMeasurementConfiguration.thdPlusNvsFrequencyMeasurementConfiguration.resultUnits = ThdMeasurementResultUnits.dB Then
            Return result / mdBResultScaleFactor
        End If
        Return result / mPctResultScaleFactor
    End Function

    ''' <summary>
    ''' Raises the FFTMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnFFTMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent FFTMeasurementResultsUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the LevelMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnLevelMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent LevelMeasurementResultsUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the ThdPlusNMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnThdPlusNMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent ThdPlusNMeasurementResultsUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the ThdMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnThdMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent ThdMeasurementResultsUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the SinadMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnSinadMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent SinadMeasurementResultsUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the StereoPhaseMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnStereoPhaseMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent StereoPhaseMeasurementResultsUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the ThdPlusNvsFrequencyMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnTHDPlusNvsFrequencyMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent ThdPlusNvsFrequencyMeasurementResultsUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the ThdPlusNvsLevelMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnTHDPlusNvsLevelMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent ThdPlusNvsLevelMeasurementResultsUpdated(Me, e)
    End Sub


    ''' <summary>
    ''' Raises the FrequencyResponseMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnFrequencyResponseMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent FrequencyResponseMeasurementResultsUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the StereoSeparationMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnStereoSeparationMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent StereoSeparationMeasurementResultsUpdated(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the PesqMeasurementResultsUpdated event
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnPesqMeasurementResultsUpdated(ByVal e As EventArgs)
        ' Raise the event
        RaiseEvent PesqMeasurementResultsUpdated(Me, e)
    End Sub


    ''' <summary>
    ''' Updates the FFT result data
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateFFTMeasurementResult(ByVal fftMeasurementResult() As Driver.MT8855xDriverAPI.FftMeasResult, ByVal fftTopOfRangeVoltage As Double, ByVal fftSampleRate As Integer, ByVal fftSize As Integer)
        ' Turns the raw FFT blocks into one frequency axis and per-channel levels in dB,
        ' converting in place. The order of the steps matters: copy raw bins out of the blocks,
        ' find each channel's peak, sum the bins around it into a correction factor, and only then
        ' overwrite every bin, because the peak search and the sums both need the raw values.
        Dim leftSum As Double = 0
        Dim rightSum As Double = 0
        Dim leftVFftCorrection As Double
        Dim rightVFftCorrection As Double
        Dim maxFftValue As Double

        ' The whole conversion runs under mFFTLock, so FftMeasurementResult never hands out a
        ' structure with some bins still raw and others already in dB.
        SyncLock mFFTLock
            'the data points are spread over the result blocks
            Dim resultBlockSize As Integer = fftMeasurementResult(0).leftData.Length '128
            Dim numberOfFftBlocks As Integer = CInt(fftSize / resultBlockSize) '16 or 8
            mFftMeasurementResult.enabled = True
            mFftMeasurementResult.numberOfPoints = numberOfFftBlocks * resultBlockSize
            mFftMeasurementResult.samplingFrequency = fftSampleRate
            ' Arrays are reallocated only when absent or when the point count changes; otherwise
            ' the previous arrays are overwritten in place, so after a mono update the
            ' right-channel array still holds older values.
            If mFftMeasurementResult.frequencyPoints Is Nothing OrElse _
                mFftMeasurementResult.numberOfPoints <> mFftMeasurementResult.frequencyPoints.Length Then
                'declare storage for results
                ReDim mFftMeasurementResult.frequencyPoints(mFftMeasurementResult.numberOfPoints - 1)
                ReDim mFftMeasurementResult.leftChannelResults(mFftMeasurementResult.numberOfPoints - 1)
                ReDim mFftMeasurementResult.rightChannelResults(mFftMeasurementResult.numberOfPoints - 1)
            End If
            ' The loop below flattens block b, point p into index b * blockSize + p and gives that
            ' index the frequency index * sampleRate / 2 / fftSize: at 48000 samples per second
            ' and an fftSize of 2048 each step is 11.71875, so index 100 maps to 1171.875.
            mFftMeasurementResult.stereo = IsStereoResult
            'write data to structure to return to user
            'for each block of 128 data points
            For currentBlockNumber As Integer = 0 To numberOfFftBlocks - 1
                'for each data point within the block
                For dataPointNumberWithinBlock As Integer = 0 To resultBlockSize - 1
                    'write frequency point
                    mFftMeasurementResult.frequencyPoints( _
                        currentBlockNumber * resultBlockSize + dataPointNumberWithinBlock) = _
                        CSng(fftSampleRate / 2 / fftSize) * (currentBlockNumber * resultBlockSize + dataPointNumberWithinBlock)
                    'write left channel result value
                    mFftMeasurementResult.leftChannelResults(currentBlockNumber * resultBlockSize + dataPointNumberWithinBlock) = _
                        CSng(fftMeasurementResult(currentBlockNumber).leftData(dataPointNumberWithinBlock))

                    'if data relates to a stereo measurement then write right channel value
                    If mIsStereoResult = True Then
                        ' Right-channel bins are copied only for stereo; for mono the right array
                        ' is left as it was.
                        mFftMeasurementResult.rightChannelResults(currentBlockNumber * resultBlockSize + dataPointNumberWithinBlock) = _
                            CSng(fftMeasurementResult(currentBlockNumber).rightData(dataPointNumberWithinBlock))
                    End If
                Next
            Next




            ' The peak search starts at bin 0 and keeps the first index on ties, since only a
            ' strictly greater value moves it; for mono the right-side test below is cut short by
            ' AndAlso, so the right array is never read.
            Dim maxLeftResult As Single = mFftMeasurementResult.leftChannelResults(0)
            Dim maxLeftIndexResult As Integer = 0
            Dim maxRightResult As Single = Single.MinValue
            Dim maxRightIndexResult As Integer = 0
            If mIsStereoResult = True Then
                maxRightResult = mFftMeasurementResult.rightChannelResults(0)
            End If

            For index As Integer = 1 To mFftMeasurementResult.leftChannelResults.Length - 1
                If mFftMeasurementResult.leftChannelResults(index) > maxLeftResult Then
                    maxLeftResult = mFftMeasurementResult.leftChannelResults(index)
                    maxLeftIndexResult = index
                End If
                If mIsStereoResult = True AndAlso mFftMeasurementResult.rightChannelResults(index) > maxRightResult Then
                    maxRightResult = mFftMeasurementResult.rightChannelResults(index)
                    maxRightIndexResult = index
                End If
            Next

            'sum up to 13 bins about the maximum value for a mono/left chan
            Dim leftRangeStartIndex As Integer = maxLeftIndexResult - 13
            ' The window is the peak bin plus up to 13 bins each side, clipped to 0 and fftSize -
            ' 1: a peak at bin 5 sums bins 0 to 18 (19 bins), a peak at bin 100 sums bins 87 to
            ' 113 (27 bins).
            If leftRangeStartIndex < 0 Then
                leftRangeStartIndex = 0
            End If
            Dim leftRangeEndIndex As Integer = maxLeftIndexResult + 13
            If leftRangeEndIndex >= fftSize Then
                leftRangeEndIndex = fftSize - 1
            End If
            For index As Integer = leftRangeStartIndex To leftRangeEndIndex
                leftSum += mFftMeasurementResult.leftChannelResults(index)
            Next

            'sum up to 13 bins about the maximum value for a right chan
            Dim rightRangeStartIndex As Integer
            Dim rightRangeEndIndex As Integer
            ' The same clipped window is built around the right-channel peak, which may sit at a
            ' different bin from the left one.
            If mIsStereoResult = True Then
                rightRangeStartIndex = maxRightIndexResult - 13
                If rightRangeStartIndex < 0 Then
                    rightRangeStartIndex = 0
                End If
                rightRangeEndIndex = maxRightIndexResult + 13
                If rightRangeEndIndex >= fftSize Then
                    rightRangeEndIndex = fftSize - 1
                End If
                For index As Integer = rightRangeStartIndex To rightRangeEndIndex
                    rightSum += mFftMeasurementResult.rightChannelResults(index)
                Next
            End If

            'divide result of sum by Max result
            leftVFftCorrection = leftSum / mFftMeasurementResult.leftChannelResults(maxLeftIndexResult)
            ' Each correction is its window sum divided by its own peak bin, so with non-negative
            ' bins it is at least 1: a peak of 100 whose neighbours in the window sum to 50 gives
            ' 1.5. That one factor is then applied to every bin of the channel, not only those
            ' inside the window.
            If mIsStereoResult = True Then
                rightVFftCorrection = rightSum / (mFftMeasurementResult.rightChannelResults(maxRightIndexResult))
            End If

            ' Bluetooth readings use the digital divisor and every other source the analogue one;
            ' the same divisor serves both channels.
            If mMeasurementSource = InstrMeasurementResults.MeasurementSignalSource.Bluetooth Then
                maxFftValue = mMaxDigitalFftValue
            Else
                maxFftValue = mMaxAnalogueFftValue
            End If

            ' Every point, the peak included, is replaced by its FftCalc value; the -140 floor
            ' covers negative raw bins as well as zeros, so FftCalc only ever receives positive
            ' bins.
            For index As Integer = 0 To mFftMeasurementResult.numberOfPoints - 1
                'check if the value is zero before doing the log calculation
                'if it is zero then something was different than expected and will log a negative
                'number if non compariator tone
                'will create a floating point exception, so set it to a value that is not too small
                If mFftMeasurementResult.leftChannelResults(index) > 0 Then
                    mFftMeasurementResult.leftChannelResults(index) = FftCalc(mFftMeasurementResult.leftChannelResults(index), fftTopOfRangeVoltage, _
                                                                              maxFftValue, leftVFftCorrection)
                Else
                    mFftMeasurementResult.leftChannelResults(index) = -140
                End If

                If mIsStereoResult = True Then

                    If mFftMeasurementResult.rightChannelResults(index) > 0 Then
                        mFftMeasurementResult.rightChannelResults(index) = FftCalc((mFftMeasurementResult.rightChannelResults(index)), _
                                                                                    fftTopOfRangeVoltage, maxFftValue, rightVFftCorrection)
                    Else
                        mFftMeasurementResult.rightChannelResults(index) = -140
                    End If

                End If
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Computes 20 * log10(topOfRangeVoltage * sqrt(fftResult / maxFftValue * fftCorrection)),
    ''' which equals 10 * log10 of the normalised, corrected power plus 20 * log10 of the voltage. A
    ''' bin at one hundredth of maxFftValue with correction 1 and voltage 1 gives sqrt(0.01) = 0.1
    ''' and so -20; a voltage of 2 adds about 6.02.
    ''' </summary>
    Private Function FftCalc(ByVal fftResult As Double, ByVal topOfRangeVoltage As Double, ByVal maxFftValue As Double, ByVal fftCorrection As Double) As Single
        Dim val As Double
        val = fftResult / maxFftValue
        val = val * fftCorrection
        val = Math.Sqrt(val)
        val = topOfRangeVoltage * val
        Return CSng(20 * Math.Log10(val))
    End Function

    ''' <summary>
    ''' Updates the level measurement result for measurements made using the frequency list
    ''' </summary>
    ''' <param name="result">The current result</param>
    ''' <remarks></remarks>
    Private Sub UpdateLevelMeasurementResult(ByVal result() As Driver.MT8855xDriverAPI.LevelMeasResult, ByVal avgComplete As Boolean)
        'get local variables to avoid repeatedly accessing testset object - which will
        'force test set object property to get value from test set
        Dim measurementConfigurationLimitsEnabled As Boolean = mMeasurementConfiguration.levelMeasurementConfiguration.limitCheckingEnabled
        ' Fills the level structure from the two-element raw array, left at index 0 and right at
        ' index 1 when stereo; the single limitCheckingEnabled value read before the lock switches
        ' both the upper and the lower checks for the reference and all four relative results at
        ' once.
        SyncLock mLevelLock
            'update level measurement result structure
            mLevelMeasurementResult.enabled = mMeasurementConfiguration.levelMeasurementEnabled
            mLevelMeasurementResult.stereo = mIsStereoResult
            mLevelMeasurementResult.avgComplete = avgComplete
            ' avgCount climbs by one per update until it reaches the avgSize set by
            ' ResetAvgCounters: with avgSize 4 it reads 1, 2, 3, 4, 4, and with averaging off
            ' avgSize is 0 so it stays at 0. avgComplete is taken as the driver reported it, not
            ' derived from this count.
            If mLevelMeasurementResult.avgCount < mLevelMeasurementResult.avgSize Then
                mLevelMeasurementResult.avgCount += 1
            End If
            ' The units only label the value; the scaling that matches them happens in
            ' ConvertLevelMeasurementReferenceResult, which tests the same source.
            If MeasurementSource = InstrMeasurementResults.MeasurementSignalSource.Analogue Then
                mLevelMeasurementResult.resultUnits = MeasurementLevelUnits.Volts
            Else
                mLevelMeasurementResult.resultUnits = MeasurementLevelUnits.dBFS
            End If
            'get test set configuration enable/disable state
            mLevelMeasurementResult.referenceResultFrequency = mMeasurementConfiguration.numericMeasurementConfiguration.referenceFrequency
            ' The relative enable flags copied here are what LevelMeasurementResultLimitCheck
            ' reads at the end of this method, so they must be written before that roll-up runs.
            mLevelMeasurementResult.relative1ResultEnabled = mMeasurementConfiguration.levelMeasurementConfiguration.frequency1Enabled
            mLevelMeasurementResult.relative1ResultFrequency = mMeasurementConfiguration.levelMeasurementConfiguration.frequency1
            mLevelMeasurementResult.relative2ResultEnabled = mMeasurementConfiguration.levelMeasurementConfiguration.frequency2Enabled
            mLevelMeasurementResult.relative2ResultFrequency = mMeasurementConfiguration.levelMeasurementConfiguration.frequency2
            mLevelMeasurementResult.relative3ResultEnabled = mMeasurementConfiguration.levelMeasurementConfiguration.frequency3Enabled
            mLevelMeasurementResult.relative3ResultFrequency = mMeasurementConfiguration.levelMeasurementConfiguration.frequency3
            mLevelMeasurementResult.relative4ResultEnabled = mMeasurementConfiguration.levelMeasurementConfiguration.frequency4Enabled
            mLevelMeasurementResult.relative4ResultFrequency = mMeasurementConfiguration.levelMeasurementConfiguration.frequency4

            'convert left channel result data
            mLevelMeasurementResult.leftChannelReferenceResult = ConvertLevelMeasurementReferenceResult(result(mLeftChannelResult).refValue)
            ' The reference result is checked against the analogue or Bluetooth limit pair chosen
            ' by MeasurementSource, and the pair actually used is stored just after, so the result
            ' carries the limits it was judged by.
            mLevelMeasurementResult.leftChannelReferenceLimitCheckStatus = LimitCheckLevelMeasurementReferenceResult(mLevelMeasurementResult.leftChannelReferenceResult, _
                                                                                                                     measurementConfigurationLimitsEnabled, measurementConfigurationLimitsEnabled)
            If MeasurementSource = InstrMeasurementResults.MeasurementSignalSource.Analogue Then
                mLevelMeasurementResult.ReferenceUpperLimitUsed = mMeasurementConfiguration.levelMeasurementLimits.referenceFrequencyUpperLimitAnalogue
                mLevelMeasurementResult.ReferenceLowerLimitUsed = mMeasurementConfiguration.levelMeasurementLimits.referenceFrequencyLowerLimitAnalogue
            Else
                mLevelMeasurementResult.ReferenceUpperLimitUsed = mMeasurementConfiguration.levelMeasurementLimits.referenceFrequencyUpperLimitBluetooth
                mLevelMeasurementResult.ReferenceLowerLimitUsed = mMeasurementConfiguration.levelMeasurementLimits.referenceFrequencyLowerLimitBluetooth
            End If

            ' Each relative result is converted and checked even when its frequency is disabled;
            ' disabled ones drop out only in the overall roll-up.
            mLevelMeasurementResult.leftChannelRelative1Result = ConvertLevelMeasurementRelativeResult(result(mLeftChannelResult).rel1Value)
            mLevelMeasurementResult.leftChannelRelative1LimitCheckStatus = LimitCheckMeasurementResult(mLevelMeasurementResult.leftChannelRelative1Result, _
                                                                                                       measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency1UpperLimit, _
                                                                                                       measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency1LowerLimit)

            mLevelMeasurementResult.leftChannelRelative2Result = ConvertLevelMeasurementRelativeResult(result(mLeftChannelResult).rel2Value)
            mLevelMeasurementResult.leftChannelRelative2LimitCheckStatus = LimitCheckMeasurementResult(mLevelMeasurementResult.leftChannelRelative2Result, _
                                                                                                       measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency2UpperLimit, _
                                                                                                       measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency2LowerLimit)

            mLevelMeasurementResult.leftChannelRelative3Result = ConvertLevelMeasurementRelativeResult(result(mLeftChannelResult).rel3Value)
            mLevelMeasurementResult.leftChannelRelative3LimitCheckStatus = LimitCheckMeasurementResult(mLevelMeasurementResult.leftChannelRelative3Result, _
                                                                                                       measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency3UpperLimit, _
                                                                                                       measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency3LowerLimit)

            mLevelMeasurementResult.leftChannelRelative4Result = ConvertLevelMeasurementRelativeResult(result(mLeftChannelResult).rel4Value)
            mLevelMeasurementResult.leftChannelRelative4LimitCheckStatus = LimitCheckMeasurementResult(mLevelMeasurementResult.leftChannelRelative4Result, _
                                                                                                       measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency4UpperLimit, _
                                                                                                       measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency4LowerLimit)

            'convert right channel result data
            If (mIsStereoResult) Then
                ' Right-channel fields are written only for stereo; for mono they keep values from
                ' the last stereo update, and the roll-up ignores them because stereo is False.
                mLevelMeasurementResult.rightChannelReferenceResult = ConvertLevelMeasurementReferenceResult(result(mRightChannelResult).refValue)
                mLevelMeasurementResult.rightChannelReferenceLimitCheckStatus = LimitCheckLevelMeasurementReferenceResult(mLevelMeasurementResult.rightChannelReferenceResult, _
                                                                                                                         measurementConfigurationLimitsEnabled, measurementConfigurationLimitsEnabled)

                mLevelMeasurementResult.rightChannelRelative1Result = ConvertLevelMeasurementRelativeResult(result(mRightChannelResult).rel1Value)
                mLevelMeasurementResult.rightChannelRelative1LimitCheckStatus = LimitCheckMeasurementResult(mLevelMeasurementResult.rightChannelRelative1Result, _
                                                                                                           measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency1UpperLimit, _
                                                                                                           measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency1LowerLimit)

                mLevelMeasurementResult.rightChannelRelative2Result = ConvertLevelMeasurementRelativeResult(result(mRightChannelResult).rel2Value)
                mLevelMeasurementResult.rightChannelRelative2LimitCheckStatus = LimitCheckMeasurementResult(mLevelMeasurementResult.rightChannelRelative2Result, _
                                                                                                           measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency2UpperLimit, _
                                                                                                           measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency2LowerLimit)

                mLevelMeasurementResult.rightChannelRelative3Result = ConvertLevelMeasurementRelativeResult(result(mRightChannelResult).rel3Value)
                mLevelMeasurementResult.rightChannelRelative3LimitCheckStatus = LimitCheckMeasurementResult(mLevelMeasurementResult.rightChannelRelative3Result, _
                                                                                                           measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency3UpperLimit, _
                                                                                                           measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency3LowerLimit)

                mLevelMeasurementResult.rightChannelRelative4Result = ConvertLevelMeasurementRelativeResult(result(mRightChannelResult).rel4Value)
                mLevelMeasurementResult.rightChannelRelative4LimitCheckStatus = LimitCheckMeasurementResult(mLevelMeasurementResult.rightChannelRelative4Result, _
                                                                                                           measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency4UpperLimit, _
                                                                                                           measurementConfigurationLimitsEnabled, mMeasurementConfiguration.levelMeasurementLimits.frequency4LowerLimit)
            End If

            ' The overall status is computed last, from the per-channel statuses and enable flags
            ' written above.
            mLevelMeasurementResult.limitCheckStatus = LevelMeasurementResultLimitCheck(mLevelMeasurementResult)

        End SyncLock
    End Sub

    ''' <summary>
    ''' Performs limit checking on a level result structure
    ''' </summary>
    ''' <param name="levelMeasurementResult">The result structure to be checked</param>
    ''' <returns>The limit check status</returns>
    ''' <remarks></remarks>
    Private Function LevelMeasurementResultLimitCheck(ByVal levelMeasurementResult As LevelMeasurementResult) As MeasurementResultLimitCheckStatus
        ' Returns Disabled whenever limit checking is off, whatever the channel statuses say.
        ' Otherwise any counted status other than Pass, whether FailHigh, FailLow or Disabled,
        ' makes the overall result a plain Fail; a relative status counts only when that relative
        ' frequency is enabled, while the reference statuses always count.
        If Not mMeasurementConfiguration.levelMeasurementConfiguration.limitCheckingEnabled Then
            Return MeasurementResultLimitCheckStatus.Disabled
        End If

        Dim limitCheckStatus As MeasurementResultLimitCheckStatus = MeasurementResultLimitCheckStatus.Pass
        If levelMeasurementResult.leftChannelReferenceLimitCheckStatus <> MeasurementResultLimitCheckStatus.Pass Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If
        If levelMeasurementResult.relative1ResultEnabled And Not (levelMeasurementResult.leftChannelRelative1LimitCheckStatus = MeasurementResultLimitCheckStatus.Pass) Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If
        If levelMeasurementResult.relative2ResultEnabled And Not (levelMeasurementResult.leftChannelRelative2LimitCheckStatus = MeasurementResultLimitCheckStatus.Pass) Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If
        If levelMeasurementResult.relative3ResultEnabled And Not (levelMeasurementResult.leftChannelRelative3LimitCheckStatus = MeasurementResultLimitCheckStatus.Pass) Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If
        If levelMeasurementResult.relative4ResultEnabled And Not (levelMeasurementResult.leftChannelRelative4LimitCheckStatus = MeasurementResultLimitCheckStatus.Pass) Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If
        'if stereo
        If levelMeasurementResult.stereo Then
            ' Right-channel statuses count only for a stereo result, with the same per-frequency
            ' enable rule as the left channel.
            If levelMeasurementResult.rightChannelReferenceLimitCheckStatus <> MeasurementResultLimitCheckStatus.Pass Then
                limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
            End If
            If levelMeasurementResult.relative1ResultEnabled And Not (levelMeasurementResult.rightChannelRelative1LimitCheckStatus = MeasurementResultLimitCheckStatus.Pass) Then
                limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
            End If
            If levelMeasurementResult.relative2ResultEnabled And Not (levelMeasurementResult.rightChannelRelative2LimitCheckStatus = MeasurementResultLimitCheckStatus.Pass) Then
                limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
            End If
            If levelMeasurementResult.relative3ResultEnabled And Not (levelMeasurementResult.rightChannelRelative3LimitCheckStatus = MeasurementResultLimitCheckStatus.Pass) Then
                limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
            End If
            If levelMeasurementResult.relative4ResultEnabled And Not (levelMeasurementResult.rightChannelRelative4LimitCheckStatus = MeasurementResultLimitCheckStatus.Pass) Then
                limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
            End If
        End If

        Return limitCheckStatus
    End Function

    ''' <summary>
    ''' Determines if a measurement result is within a specified upper and lower test limit.
    ''' </summary>
    ''' <param name="result">The value to be tested</param>
    ''' <param name="upperLimitEnabled">Specifies whether the upper limit check is required</param>
    ''' <param name="lowerLimitEnabled">Specifies whether the lower limit check is required</param>
    ''' <returns>The limit check status</returns>
    ''' <remarks></remarks>
    Private Function LimitCheckLevelMeasurementReferenceResult(ByVal result As Single, ByVal upperLimitEnabled As Boolean, ByVal lowerLimitEnabled As Boolean) As MeasurementResultLimitCheckStatus
        ' Chooses the analogue limit pair when MeasurementSource is Analogue and the Bluetooth
        ' pair for any other source, then defers to LimitCheckMeasurementResult; the two enable
        ' flags decide whether either limit is applied at all.
        Dim lowerLimit As Single
        Dim upperLimit As Single
        If MeasurementSource = InstrMeasurementResults.MeasurementSignalSource.Analogue Then
            upperLimit = mMeasurementConfiguration.levelMeasurementLimits.referenceFrequencyUpperLimitAnalogue
            lowerLimit = mMeasurementConfiguration.levelMeasurementLimits.referenceFrequencyLowerLimitAnalogue
        Else
            upperLimit = mMeasurementConfiguration.levelMeasurementLimits.referenceFrequencyUpperLimitBluetooth
            lowerLimit = mMeasurementConfiguration.levelMeasurementLimits.referenceFrequencyLowerLimitBluetooth
        End If

        Return LimitCheckMeasurementResult(result, upperLimitEnabled, upperLimit, lowerLimitEnabled, lowerLimit)
    End Function

    ''' <summary>
    ''' Determines if a measurement result is within a specified upper and lower test limit.
    ''' </summary>
    ''' <param name="result">The value to be tested</param>
    ''' <param name="upperLimitEnabled">Specifies whether the upper limit check is required</param>
    ''' <param name="upperLimit">Specifies the upper test limit</param>
    ''' <param name="lowerLimitEnabled">Specifies whether the lower limit check is required</param>
    ''' <param name="lowerLimit">Specifies the lower test limit</param>
    ''' <returns>The limit check status</returns>
    ''' <remarks></remarks>
    Private Function LimitCheckMeasurementResult(ByVal result As Single, ByVal upperLimitEnabled As Boolean, ByVal upperLimit As Single, ByVal lowerLimitEnabled As Boolean, ByVal lowerLimit As Single) As MeasurementResultLimitCheckStatus
        ' With both checks off the result is Disabled. Otherwise the upper test runs first, both
        ' comparisons are strict so a value equal to a limit passes, and a failure is FailHigh or
        ' FailLow only when both limits are enabled, plain Fail when only one is. With upper 10
        ' and lower 5 both on, 12 gives FailHigh, 3 FailLow and 10 Pass; with only the upper on,
        ' 12 gives Fail.
        If Not upperLimitEnabled And Not lowerLimitEnabled Then
            Return MeasurementResultLimitCheckStatus.Disabled
        ElseIf upperLimitEnabled And result > upperLimit Then
            If upperLimitEnabled And lowerLimitEnabled Then
                Return MeasurementResultLimitCheckStatus.FailHigh
            Else
                Return MeasurementResultLimitCheckStatus.Fail
            End If
        ElseIf lowerLimitEnabled And result < lowerLimit Then
            If upperLimitEnabled And lowerLimitEnabled Then
                Return MeasurementResultLimitCheckStatus.FailLow
            End If
            Return MeasurementResultLimitCheckStatus.Fail
        End If
        Return MeasurementResultLimitCheckStatus.Pass
    End Function

    ''' <summary>
    ''' Updates the THD+N ratio result.
    ''' </summary>
    ''' <param name="result">The result from the instrument</param>
    ''' <remarks></remarks>
    Private Sub UpdateThdPlusNMeasurementResult(ByVal result() As Driver.MT8855xDriverAPI.ThdPlusNMeasResult, ByVal avgComplete As Boolean)
        'get local variables to avoid repeatedly accessing testset object - which will
        'force test set object property to get value from test set
        Dim measurementConfigurationLimitsEnabled As Boolean = mMeasurementConfiguration.thdPlusNMeasurementConfiguration.limitCheckingEnabled

        ' Only an upper limit is applied to THD+N, the lower check being passed as off, so each
        ' channel status is Pass or Fail while checking is on and Disabled while it is off; the
        ' lower limit value of 0 is never compared.
        SyncLock mThdPlusNLock
            mThdPlusNMeasurementResult.enabled = mMeasurementConfiguration.thdPlusNMeasurementEnabled
            mThdPlusNMeasurementResult.avgComplete = avgComplete
            If mThdPlusNMeasurementResult.avgCount < mThdPlusNMeasurementResult.avgSize Then
                mThdPlusNMeasurementResult.avgCount += 1
            End If
            mThdPlusNMeasurementResult.stereo = mIsStereoResult
            ' The stored units come from the same configuration field that
            ' ConvertThdPlusNMeasurementResult reads, so the value and its label match within one
            ' update.
            mThdPlusNMeasurementResult.resultUnits = mMeasurementConfiguration.thdPlusNMeasurementConfiguration.resultUnits

            mThdPlusNMeasurementResult.leftChannelResult = ConvertThdPlusNMeasurementResult(result(mLeftChannelResult).value)
            mThdPlusNMeasurementResult.leftChannelLimitCheckStatus = LimitCheckMeasurementResult(mThdPlusNMeasurementResult.leftChannelResult, _
                                                                           measurementConfigurationLimitsEnabled, mMeasurementConfiguration.thdPlusNMeasurementLimits.upperLimit, False, CSng(0))
            ' The right channel is read from index 1 of the raw array only for stereo; for mono
            ' the right-channel fields keep their previous values.
            If (mIsStereoResult) Then
                mThdPlusNMeasurementResult.rightChannelResult = ConvertThdPlusNMeasurementResult(result(mRightChannelResult).value)
                mThdPlusNMeasurementResult.rightChannelLimitCheckStatus = LimitCheckMeasurementResult(mThdPlusNMeasurementResult.rightChannelResult, _
                                                                           measurementConfigurationLimitsEnabled, mMeasurementConfiguration.thdPlusNMeasurementLimits.upperLimit, False, CSng(0))
            End If

            mThdPlusNMeasurementResult.limitCheckStatus = ThdPlusNMeasurementResultLimitCheck(mThdPlusNMeasurementResult)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Performs limit checking on a THD+N result structure
    ''' </summary>
    ''' <param name="thdPlusNMeasurementResult">The result structure to be checked</param>
    ''' <returns>The limit check status</returns>
    ''' <remarks></remarks>
    Private Function ThdPlusNMeasurementResultLimitCheck(ByVal thdPlusNMeasurementResult As ThdPlusNMeasurementResult) As MeasurementResultLimitCheckStatus
        ' Disabled when checking is off; otherwise Fail if the left status, or for stereo the
        ' right status, is anything other than Pass, and Pass when every counted channel passes.
        If Not mMeasurementConfiguration.thdPlusNMeasurementConfiguration.limitCheckingEnabled Then
            Return MeasurementResultLimitCheckStatus.Disabled
        End If

        Dim limitCheckStatus As MeasurementResultLimitCheckStatus = MeasurementResultLimitCheckStatus.Pass
        If thdPlusNMeasurementResult.leftChannelLimitCheckStatus <> MeasurementResultLimitCheckStatus.Pass Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If
        If thdPlusNMeasurementResult.stereo _
            AndAlso thdPlusNMeasurementResult.rightChannelLimitCheckStatus <> MeasurementResultLimitCheckStatus.Pass Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If

        Return limitCheckStatus
    End Function

    ''' <summary>
    ''' Updates the THD result data
    ''' </summary>
    ''' <param name="result">The result from the instrument</param>
    ''' <remarks></remarks>
    Private Sub UpdateThdMeasurementResult(ByVal result() As Driver.MT8855xDriverAPI.ThdMeasResult, ByVal avgComplete As Boolean)
        'get local variables to avoid repeatedly accessing testset object - which will
        'force test set object property to get value from test set
        Dim measurementConfigurationLimitsEnabled As Boolean = mMeasurementConfiguration.thdMeasurementConfiguration.limitCheckingEnabled
        ' Follows the THD+N update step for step but with THD's own configuration, units and upper
        ' limit; again only an upper limit is checked.
        SyncLock mThdLock
            mThdMeasurementResult.enabled = mMeasurementConfiguration.thdMeasurementEnabled
            mThdMeasurementResult.avgComplete = avgComplete
            If mThdMeasurementResult.avgCount < mThdMeasurementResult.avgSize Then
                mThdMeasurementResult.avgCount += 1
            End If
            mThdMeasurementResult.stereo = mIsStereoResult
            mThdMeasurementResult.resultUnits = mMeasurementConfiguration.thdMeasurementConfiguration.resultUnits

            mThdMeasurementResult.leftChannelResult = ConvertThdMeasurementResult(result(mLeftChannelResult).value)
            mThdMeasurementResult.leftChannelLimitCheckStatus = LimitCheckMeasurementResult(mThdMeasurementResult.leftChannelResult, measurementConfigurationLimitsEnabled, mMeasurementConfiguration.thdMeasurementLimits.upperLimit, False, CSng(0))
            If (mIsStereoResult) Then
                mThdMeasurementResult.rightChannelResult = ConvertThdMeasurementResult(result(mRightChannelResult).value)
                mThdMeasurementResult.rightChannelLimitCheckStatus = LimitCheckMeasurementResult(mThdMeasurementResult.rightChannelResult, measurementConfigurationLimitsEnabled, mMeasurementConfiguration.thdMeasurementLimits.upperLimit, False, CSng(0))
            End If

            mThdMeasurementResult.limitCheckStatus = ThdMeasurementResultLimitCheck(mThdMeasurementResult)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Performs limit checking on a THD result structure
    ''' </summary>
    ''' <param name="thdMeasurementResult">The result structure to be checked</param>
    ''' <returns>The limit check status</returns>
    ''' <remarks></remarks>
    Private Function ThdMeasurementResultLimitCheck(ByVal thdMeasurementResult As ThdMeasurementResult) As MeasurementResultLimitCheckStatus
        ' Same roll-up rule as THD+N: Disabled first, then any counted channel that is not Pass
        ' makes the result Fail.
        If Not mMeasurementConfiguration.thdMeasurementConfiguration.limitCheckingEnabled Then
            Return MeasurementResultLimitCheckStatus.Disabled
        End If
        Dim limitCheckStatus As MeasurementResultLimitCheckStatus = MeasurementResultLimitCheckStatus.Pass
        If thdMeasurementResult.leftChannelLimitCheckStatus <> MeasurementResultLimitCheckStatus.Pass Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If
        If thdMeasurementResult.stereo _
            AndAlso thdMeasurementResult.rightChannelLimitCheckStatus <> MeasurementResultLimitCheckStatus.Pass Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If

        Return limitCheckStatus
    End Function

    ''' <summary>
    ''' Updates the SINAD ratio result.
    ''' </summary>
    ''' <param name="result">The result from the instrument</param>
    ''' <remarks></remarks>
    Private Sub UpdateSinadMeasurementResult(ByVal result() As Driver.MT8855xDriverAPI.SinadMeasResult, ByVal avgComplete As Boolean)
        'get local variables to avoid repeatedly accessing testset object - which will
        'force test set object property to get value from test set
        Dim measurementConfigurationLimitsEnabled As Boolean = mMeasurementConfiguration.sinadMeasurementConfiguration.limitCheckingEnabled
        ' SINAD is checked from the opposite side to THD: only a lower limit is applied, the upper
        ' check being passed as off, so a value below the limit fails and any higher value passes.
        SyncLock mSinadLock
            mSinadMeasurementResult.enabled = mMeasurementConfiguration.sinadMeasurementEnabled
            mSinadMeasurementResult.avgComplete = avgComplete
            If mSinadMeasurementResult.avgCount < mSinadMeasurementResult.avgSize Then
                mSinadMeasurementResult.avgCount += 1
            End If
            mSinadMeasurementResult.stereo = mIsStereoResult
            mSinadMeasurementResult.leftChannelResult = ConvertSinadMeasurementResult(result(mLeftChannelResult).value)
            mSinadMeasurementResult.leftChannelLimitCheckStatus = _
                LimitCheckMeasurementResult(mSinadMeasurementResult.leftChannelResult, False, CSng(0), measurementConfigurationLimitsEnabled, mMeasurementConfiguration.sinadMeasurementLimits.lowerLimit)
            If (mIsStereoResult) Then
                mSinadMeasurementResult.rightChannelResult = ConvertSinadMeasurementResult(result(mRightChannelResult).value)
                mSinadMeasurementResult.rightChannelLimitCheckStatus = _
                    LimitCheckMeasurementResult(mSinadMeasurementResult.rightChannelResult, False, CSng(0), measurementConfigurationLimitsEnabled, mMeasurementConfiguration.sinadMeasurementLimits.lowerLimit)
            End If
            mSinadMeasurementResult.limitCheckStatus = SinadMeasurementResultLimitCheck(mSinadMeasurementResult)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Performs limit checking on a SINAD result structure
    ''' </summary>
    ''' <param name="sinadMeasurementResult">The result structure to be checked</param>
    ''' <returns>The limit check status</returns>
    ''' <remarks></remarks>
    Private Function SinadMeasurementResultLimitCheck(ByVal sinadMeasurementResult As SinadMeasurementResult) As MeasurementResultLimitCheckStatus
        ' Same roll-up rule as THD and THD+N, applied to the lower-limit statuses set by
        ' UpdateSinadMeasurementResult.
        If Not mMeasurementConfiguration.sinadMeasurementConfiguration.limitCheckingEnabled Then
            Return MeasurementResultLimitCheckStatus.Disabled
        End If
        Dim limitCheckStatus As MeasurementResultLimitCheckStatus = MeasurementResultLimitCheckStatus.Pass
        If sinadMeasurementResult.leftChannelLimitCheckStatus <> MeasurementResultLimitCheckStatus.Pass Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If
        If sinadMeasurementResult.stereo _
            AndAlso sinadMeasurementResult.rightChannelLimitCheckStatus <> MeasurementResultLimitCheckStatus.Pass Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If

        Return limitCheckStatus
    End Function

    ''' <summary>
    ''' Performs limit checking on a PESQ result structure
    ''' </summary>
    ''' <param name="pesqMeasurementResult">The result structure to be checked</param>
    ''' <returns>The limit check status</returns>
    ''' <remarks></remarks>
    Private Function PesqMeasurementResultLimitCheck(ByVal pesqMeasurementResult As PesqMeasurementResult) As MeasurementResultLimitCheckStatus
        ' Three-way precedence: Disabled when checking is off, then Invalid if either channel
        ' status is Invalid, and only then the usual Pass or Fail roll-up in which the right
        ' channel counts when twoSpeakers is set.
        If Not mMeasurementConfiguration.pesqMeasurementConfiguration.limitCheckingEnabled Then
            Return MeasurementResultLimitCheckStatus.Disabled
        ElseIf pesqMeasurementResult.leftChannelLimitCheckStatus = MeasurementResultLimitCheckStatus.Invalid _
            OrElse pesqMeasurementResult.rightChannelLimitCheckStatus = MeasurementResultLimitCheckStatus.Invalid Then
            Return MeasurementResultLimitCheckStatus.Invalid
        End If

        Dim limitCheckStatus As MeasurementResultLimitCheckStatus = MeasurementResultLimitCheckStatus.Pass
        If pesqMeasurementResult.leftChannelLimitCheckStatus <> MeasurementResultLimitCheckStatus.Pass Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If
        If pesqMeasurementResult.twoSpeakers _
            AndAlso pesqMeasurementResult.rightChannelLimitCheckStatus <> MeasurementResultLimitCheckStatus.Pass Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If

        Return limitCheckStatus
    End Function

    ''' <summary>
    ''' Updates the stereo separation ratio result.
    ''' </summary>
    ''' <param name="result">The result from the instrument</param>
    ''' <remarks></remarks>
    Private Sub UpdateStereoSeparationMeasurementResult(ByVal result As Driver.MT8855xDriverAPI.StereoSeparationMeasResult, ByVal avgComplete As Boolean)
        'get local variables to avoid repeatedly accessing testset object - which will
        'force test set object property to get value from test set
        Dim measurementConfigurationLimitsEnabled As Boolean = mMeasurementConfiguration.stereoSeparationMeasurementConfiguration.limitCheckingEnabled
        ' Stereo separation yields one value rather than a left and right pair, and its status
        ' comes straight from a lower-limit-only check with no separate roll-up, so it reads
        ' Disabled while checking is off.
        SyncLock mStereoSepLock
            mStereoSeparationMeasurementResult.enabled = mMeasurementConfiguration.stereoSeparationMeasurementEnabled
            mStereoSeparationMeasurementResult.avgComplete = avgComplete
            If mStereoSeparationMeasurementResult.avgCount < mStereoSeparationMeasurementResult.avgSize Then
                mStereoSeparationMeasurementResult.avgCount += 1
            End If

            mStereoSeparationMeasurementResult.result = ConvertStereoSeparationMeasurementResult(result.value)
            mStereoSeparationMeasurementResult.limitCheckStatus = _
                LimitCheckMeasurementResult(mStereoSeparationMeasurementResult.result, False, CSng(0), measurementConfigurationLimitsEnabled, mMeasurementConfiguration.stereoSeparationMeasurementLimits.lowerLimit)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates the stereo phase result.
    ''' </summary>
    ''' <param name="result">The result from the instrument</param>
    ''' <remarks></remarks>
    Private Sub UpdateStereoPhaseMeasurementResult(ByVal result As Driver.MT8855xDriverAPI.StereoPhaseMeasResult, ByVal avgComplete As Boolean)
        'get local variables to avoid repeatedly accessing testset object - which will
        'force test set object property to get value from test set
        Dim measurementConfigurationLimitsEnabled As Boolean = mMeasurementConfiguration.stereoPhaseMeasurementConfiguration.limitCheckingEnabled
        ' Phase is rounded to a whole number before checking, with Math.Round's default rounding
        ' of halves to even: a raw 4550 gives 45.5 and then 46, a raw 4450 gives 44.5 and then 44.
        ' The check is symmetric about zero, so with a limit of 10 a phase of -12 gives FailLow,
        ' 12 gives FailHigh and 10 passes.
        SyncLock mStereoPhaseLock
            mStereoPhaseMeasurementResult.enabled = mMeasurementConfiguration.stereoPhaseMeasurementEnabled
            mStereoPhaseMeasurementResult.avgComplete = avgComplete
            If mStereoPhaseMeasurementResult.avgCount < mStereoPhaseMeasurementResult.avgSize Then
                mStereoPhaseMeasurementResult.avgCount += 1
            End If
            mStereoPhaseMeasurementResult.result = CInt(Math.Round(ConvertStereoPhaseMeasurementResult(result.value), 0))
            mStereoPhaseMeasurementResult.limitCheckStatus = LimitCheckMeasurementResult(mStereoPhaseMeasurementResult.result, measurementConfigurationLimitsEnabled, mMeasurementConfiguration.stereoPhaseMeasurementLimits.limit, measurementConfigurationLimitsEnabled, -mMeasurementConfiguration.stereoPhaseMeasurementLimits.limit)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Stores one sweep point per call at the index given by pointNum, so the arrays sized by
    ''' ConfigureTHDplusNvsFrequencyMeasurmentResults must already exist and pointNum must not
    ''' exceed NumberOfFrequencySteps. avgCount rises only on pointNum 0, once per sweep, and
    ''' NumberOfPoints becomes pointNum + 1, which counts the points received only when they arrive
    ''' in order.
    ''' </summary>
    Private Sub UpdateTHDplusNvsFreqMeasurementResult(ByVal result As Driver.MT8855xDriverAPI.ThdPlusNVsFreqMeasResult, ByVal avgComplete As Boolean)
        SyncLock mThdPlusNvsFreqLock
            'the number of measurements contained in this returned result set is not known as it can be varied between 1 and 20, 
            'rather than keeping record of how many measurements will actually end up in the result, arrays to hold the maximum number of steps have been created
            'when the results are populated a note is kept of the number of results has been received
            mThdPlusNvsFrequencyMeasurementResult.enabled = mMeasurementConfiguration.thdPlusNvsFrequencyMeasurementEnabled
            mThdPlusNvsFrequencyMeasurementResult.avgComplete = avgComplete
            If mThdPlusNvsFrequencyMeasurementResult.avgCount < mThdPlusNvsFrequencyMeasurementResult.avgSize AndAlso result.pointNum = 0 Then
                mThdPlusNvsFrequencyMeasurementResult.avgCount += 1
            End If
            mThdPlusNvsFrequencyMeasurementResult.stereo = IsStereoResult
            ' The frequency is computed rather than read from the instrument: with StartFrequency
            ' 100 and FrequencyStepSize 500, pointNum 3 is stored as 1600.
            mThdPlusNvsFrequencyMeasurementResult.frequencyPoints(result.pointNum) = mMeasurementConfiguration.thdPlusNvsFrequencyMeasurementConfiguration.StartFrequency + (mMeasurementConfiguration.thdPlusNvsFrequencyMeasurementConfiguration.FrequencyStepSize * result.pointNum)
            mThdPlusNvsFrequencyMeasurementResult.leftChannelResults(result.pointNum) = ConvertThdPlusNvsFrequencyMeasurementResult(result.leftValue)
            ' Right-channel values are written whether or not the result is stereo.
            mThdPlusNvsFrequencyMeasurementResult.rightChannelResults(result.pointNum) = ConvertThdPlusNvsFrequencyMeasurementResult(result.rightValue)
            mThdPlusNvsFrequencyMeasurementResult.NumberOfPoints = result.pointNum + 1
        End SyncLock
    End Sub

    ''' <summary>
    ''' Mirrors the frequency sweep with level steps in place of frequency steps, under the same
    ''' preconditions, with its arrays coming from ConfigureTHDplusNvsLevelMeasurementResults.
    ''' </summary>
    Private Sub UpdateTHDplusNvsLevelMeasurementResult(ByVal result As Driver.MT8855xDriverAPI.ThdPlusNVsLevelMeasResult, ByVal avgComplete As Boolean)
        SyncLock mThdPlusNvsLevelLock
            'the number of measurements contained in this returned result set is not known as it can be varied between 1 and 20, 
            'rather than keeping record of how many measurements will actually end up in the result, arrays to hold the maximum number of steps have been created
            'when the results are populated a note is kept of the number of results has been received
            mThdPlusNvsLevelMeasurementResult.enabled = mMeasurementConfiguration.thdPlusNvsLevelMeasurementEnabled
            mThdPlusNvsLevelMeasurementResult.avgComplete = avgComplete
            If mThdPlusNvsLevelMeasurementResult.avgCount < mThdPlusNvsLevelMeasurementResult.avgSize AndAlso result.pointNum = 0 Then
                mThdPlusNvsLevelMeasurementResult.avgCount += 1
            End If
            mThdPlusNvsLevelMeasurementResult.stereo = IsStereoResult
            ' With StartLevel -20 and LevelStepSize 5, pointNum 4 is stored as -20 + 5 * 4 = 0.
            mThdPlusNvsLevelMeasurementResult.levelValues(result.pointNum) = mMeasurementConfiguration.thdPlusNvsLevelMeasurementConfiguration.StartLevel + (mMeasurementConfiguration.thdPlusNvsLevelMeasurementConfiguration.LevelStepSize * result.pointNum)
            mThdPlusNvsLevelMeasurementResult.leftChannelResults(result.pointNum) = ConvertThdPlusNvsLevelMeasurementResult(result.leftValue)
            mThdPlusNvsLevelMeasurementResult.rightChannelResults(result.pointNum) = ConvertThdPlusNvsLevelMeasurementResult(result.rightValue)
            mThdPlusNvsLevelMeasurementResult.NumberOfPoints = result.pointNum + 1
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates the results for a frequency response measurement
    ''' </summary>
    ''' <param name="result">The result from the instrument</param>
    ''' <remarks></remarks>
    Private Sub UpdateFrequencyResponseMeasurementResult(ByVal result As Driver.MT8855xDriverAPI.FreqRespMeasResult, ByVal avgComplete As Boolean)
        ' pointNum 0 carries the reference reading and starts a sweep, resetting the overall
        ' status; pointNum n from 1 upward is stored at index n - 1, so numberOfPoints equals the
        ' last pointNum received. Within a sweep the overall status can only move from Pass to
        ' Fail, and it returns to Pass or Disabled at the next pointNum 0.
        Dim pointNumberMinusOne As Integer
        Dim measurementParametersLimitsEnabled As Boolean = mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.limitCheckingEnabled
        Dim frequencyResponseMeasurementResultPointResult As MeasurementResultLimitCheckStatus

        Dim resultUnits As MeasurementLevelUnits = MeasurementLevelUnits.Volts
        SyncLock mFreqRespLock
            mFrequencyResponseMeasurementResult.enabled = mMeasurementConfiguration.frequencyResponseMeasurementEnabled
            mFrequencyResponseMeasurementResult.avgComplete = avgComplete
            ' The averaging counter advances once per sweep, on the reference reading, rather than
            ' once per point.
            If mFrequencyResponseMeasurementResult.avgCount < mFrequencyResponseMeasurementResult.avgSize AndAlso result.pointNum = 0 Then
                mFrequencyResponseMeasurementResult.avgCount += 1
            End If
            mFrequencyResponseMeasurementResult.stereo = IsStereoResult

            'populate left and right reference results
            If result.pointNum = 0 Then
                'reference result, which starts a sweep: no point has been checked yet
                If measurementParametersLimitsEnabled Then
                    mFrequencyResponseMeasurementResult.limitCheckStatus = MeasurementResultLimitCheckStatus.Pass
                Else
                    mFrequencyResponseMeasurementResult.limitCheckStatus = MeasurementResultLimitCheckStatus.Disabled
                End If
                ' References go through the level reference conversion, so they follow the same
                ' source and Line-input scaling as the level measurement, while the points below
                ' go through the relative conversion.
                mFrequencyResponseMeasurementResult.leftChannelReference = ConvertLevelMeasurementReferenceResult(result.leftValue)
                mFrequencyResponseMeasurementResult.rightChannelReference = ConvertLevelMeasurementReferenceResult(result.rightValue)
            Else

                pointNumberMinusOne = result.pointNum - 1

                If mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.sweepType = FrequencyResponseMeasurementSweepType.Swept Then
                    If mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.FrequencyScale = FrequencyResponseMeasurementFrequencyScale.Linear Then
                        ' Linear sweeps compute each point directly: StartFrequency 20 and
                        ' LinearStepSize 100 put pointNum 3, stored at index 2, at 220.
                        mFrequencyResponseMeasurementResult.frequencyPoints(pointNumberMinusOne) = _
                            mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.StartFrequency + _
                            (mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.LinearStepSize * pointNumberMinusOne)
                    Else   'FrequencyResponseFrequencyScale.Log
                        ' Log sweeps multiply the previous stored frequency by
                        ' LogarithmicStepSize, so points must arrive in order within a sweep:
                        ' StartFrequency 20 with a step of 2 gives 20, 40, 80. Index 0 restarts
                        ' the chain from StartFrequency.
                        If pointNumberMinusOne = 0 Then
                            mFrequencyResponseMeasurementResult.frequencyPoints(pointNumberMinusOne) = _
                                mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.StartFrequency
                        Else
                            mFrequencyResponseMeasurementResult.frequencyPoints(pointNumberMinusOne) = _
                                mFrequencyResponseMeasurementResult.frequencyPoints(pointNumberMinusOne - 1) * _
                                mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.LogarithmicStepSize
                        End If
                    End If
                Else
                    ' For list sweeps, a point beyond the end of frequencyList keeps whatever
                    ' frequency was already in that slot, while its level results are still
                    ' stored.
                    If pointNumberMinusOne <= UBound(mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.frequencyList) Then
                        mFrequencyResponseMeasurementResult.frequencyPoints(pointNumberMinusOne) = _
                            mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.frequencyList(pointNumberMinusOne)
                    End If
                End If
                mFrequencyResponseMeasurementResult.leftChannelResults(pointNumberMinusOne) = _
                    ConvertLevelMeasurementRelativeResult(result.leftValue)
                mFrequencyResponseMeasurementResult.rightChannelResults(pointNumberMinusOne) = _
                    ConvertLevelMeasurementRelativeResult(result.rightValue)

                'ensure that the number of points measured is correct
                mFrequencyResponseMeasurementResult.numberOfPoints = result.pointNum

                'limit check response result
                frequencyResponseMeasurementResultPointResult = FrequencyResponseMeasurementResultLimitCheck(pointNumberMinusOne, _
                                                 mFrequencyResponseMeasurementResult.leftChannelResults(pointNumberMinusOne), _
                                                 mFrequencyResponseMeasurementResult.rightChannelResults(pointNumberMinusOne))
                ' Only a Fail from the point check changes the overall status; a Pass or Disabled
                ' point leaves it alone, so one failing point keeps the sweep at Fail until the
                ' next reference.
                If frequencyResponseMeasurementResultPointResult = MeasurementResultLimitCheckStatus.Fail Then
                    mFrequencyResponseMeasurementResult.limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
                End If
            End If


        End SyncLock
    End Sub

    ''' <summary>
    ''' Looks up limits by the stored frequency of the point, converted to UInt16 with CType, which
    ''' rounds to the nearest whole number, so 1171.875 becomes 1172. mFreqResponseLimits must have
    ''' been set through ConfigureFreqResponseLimits first. The left value is always checked and the
    ''' right one only for stereo; either failing gives Fail.
    ''' </summary>
    Private Function FrequencyResponseMeasurementResultLimitCheck( _
        ByVal pointnum As Integer, _
        ByVal leftValue As Single, _
        ByVal rightValue As Single) As MeasurementResultLimitCheckStatus
        Dim limkey As UInt16
        Dim limitCheck As Boolean

        If Not mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.limitCheckingEnabled Then
            Return MeasurementResultLimitCheckStatus.Disabled
        End If

        Dim limitCheckStatus As MeasurementResultLimitCheckStatus = MeasurementResultLimitCheckStatus.Pass

        limkey = CType(mFrequencyResponseMeasurementResult.frequencyPoints(pointnum), UInt16)

        limitCheck = mFreqResponseLimits.checkLimits(limkey, leftValue)
        If Not limitCheck Then
            limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
        End If

        If mFrequencyResponseMeasurementResult.stereo Then
            limitCheck = mFreqResponseLimits.checkLimits(limkey, rightValue)
            If Not limitCheck Then
                limitCheckStatus = MeasurementResultLimitCheckStatus.Fail
            End If
        End If

        Return limitCheckStatus

    End Function
#End Region

#Region "Internal Methods"
    ''' <summary>
    ''' Resets all average counters to 0
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ResetAvgCounters()
        ' For each measurement type, clears the averaging state and sets avgSize to the configured
        ' averagingNumber, or 0 when averaging is off; with avgSize 0 the Update methods never
        ' increment avgCount, because their test is avgCount < avgSize. The FFT result is not
        ' touched here.
        mLevelMeasurementResult.avgComplete = False
        mLevelMeasurementResult.avgCount = 0
        If mMeasurementConfiguration.levelMeasurementConfiguration.averagingEnabled Then
            mLevelMeasurementResult.avgSize = mMeasurementConfiguration.levelMeasurementConfiguration.averagingNumber
        Else
            mLevelMeasurementResult.avgSize = 0
        End If

        mSinadMeasurementResult.avgComplete = False
        mSinadMeasurementResult.avgCount = 0
        If mMeasurementConfiguration.sinadMeasurementConfiguration.averagingEnabled Then
            mSinadMeasurementResult.avgSize = mMeasurementConfiguration.sinadMeasurementConfiguration.averagingNumber
        Else
            mSinadMeasurementResult.avgSize = 0
        End If

        mThdMeasurementResult.avgComplete = False
        mThdMeasurementResult.avgComplete = False
        mThdMeasurementResult.avgCount = 0
        If mMeasurementConfiguration.thdMeasurementConfiguration.averagingEnabled Then
            mThdMeasurementResult.avgSize = mMeasurementConfiguration.thdMeasurementConfiguration.averagingNumber
        Else
            mThdMeasurementResult.avgSize = 0
        End If

        mThdPlusNMeasurementResult.avgComplete = False
        mThdPlusNMeasurementResult.avgCount = 0
        If mMeasurementConfiguration.thdPlusNMeasurementConfiguration.averagingEnabled Then
            mThdPlusNMeasurementResult.avgSize = mMeasurementConfiguration.thdPlusNMeasurementConfiguration.averagingNumber
        Else
            mThdPlusNMeasurementResult.avgSize = 0
        End If

        mStereoSeparationMeasurementResult.avgComplete = False
        mStereoSeparationMeasurementResult.avgCount = 0
        If mMeasurementConfiguration.stereoSeparationMeasurementConfiguration.averagingEnabled Then
            mStereoSeparationMeasurementResult.avgSize = mMeasurementConfiguration.stereoSeparationMeasurementConfiguration.averagingNumber
        Else
            mStereoSeparationMeasurementResult.avgSize = 0
        End If

        mStereoPhaseMeasurementResult.avgComplete = False
        mStereoPhaseMeasurementResult.avgCount = 0
        If mMeasurementConfiguration.stereoPhaseMeasurementConfiguration.averagingEnabled Then
            mStereoPhaseMeasurementResult.avgSize = mMeasurementConfiguration.stereoPhaseMeasurementConfiguration.averagingNumber
        Else
            mStereoPhaseMeasurementResult.avgSize = 0
        End If

        mPesqMeasurementResult.avgComplete = False
        mPesqMeasurementResult.avgCount = 0
        If mMeasurementConfiguration.pesqMeasurementConfiguration.averagingEnabled Then
            mPesqMeasurementResult.avgSize = mMeasurementConfiguration.pesqMeasurementConfiguration.averagingNumber
        Else
            mPesqMeasurementResult.avgSize = 0
        End If

        mThdPlusNvsLevelMeasurementResult.avgComplete = False
        mThdPlusNvsLevelMeasurementResult.avgCount = 0
        If mMeasurementConfiguration.thdPlusNvsLevelMeasurementConfiguration.averagingEnabled Then
            mThdPlusNvsLevelMeasurementResult.avgSize = mMeasurementConfiguration.thdPlusNvsLevelMeasurementConfiguration.averagingNumber
        Else
            mThdPlusNvsLevelMeasurementResult.avgSize = 0
        End If

        mThdPlusNvsFrequencyMeasurementResult.avgComplete = False
        mThdPlusNvsFrequencyMeasurementResult.avgCount = 0
        If mMeasurementConfiguration.thdPlusNvsFrequencyMeasurementConfiguration.averagingEnabled Then
            mThdPlusNvsFrequencyMeasurementResult.avgSize = mMeasurementConfiguration.thdPlusNvsFrequencyMeasurementConfiguration.averagingNumber
        Else
            mThdPlusNvsFrequencyMeasurementResult.avgSize = 0
        End If

        mFrequencyResponseMeasurementResult.avgComplete = False
        mFrequencyResponseMeasurementResult.avgCount = 0
        If mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.averagingEnabled Then
            mFrequencyResponseMeasurementResult.avgSize = mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.averagingNumber
        Else
            mFrequencyResponseMeasurementResult.avgSize = 0
        End If

    End Sub

    ''' <summary>
    ''' Sizes all three swept result sets from the current configuration; it must run after
    ''' MeasurementConfiguration holds the sweep settings and before sweep points arrive, because
    ''' the sweep Update methods index these arrays directly.
    ''' </summary>
    Public Sub ConfigureGraphResults()
        ConfigureTHDplusNvsFrequencyMeasurmentResults()
        ConfigureTHDplusNvsLevelMeasurementResults()
        ConfigureFrequencyResponseMeasurementResults()
    End Sub


    ''' <summary>
    ''' Stores the limits object that every frequency response point is checked against while limit
    ''' checking is enabled.
    ''' </summary>
    Friend Sub ConfigureFreqResponseLimits(ByVal limits As FreqResponseMeasurementLimits)
        mFreqResponseLimits = limits
    End Sub

    ''' <summary>
    ''' ReDim takes an upper bound, so each array gets NumberOfFrequencySteps + 1 elements: 10 steps
    ''' give indices 0 to 10. Reallocating discards earlier sweep data, and NumberOfPoints returns
    ''' to 0 so the result reads as empty until the next point arrives.
    ''' </summary>
    Public Sub ConfigureTHDplusNvsFrequencyMeasurmentResults()
        ReDim mThdPlusNvsFrequencyMeasurementResult.leftChannelResults(mMeasurementConfiguration.thdPlusNvsFrequencyMeasurementConfiguration.NumberOfFrequencySteps)
        ReDim mThdPlusNvsFrequencyMeasurementResult.rightChannelResults(mMeasurementConfiguration.thdPlusNvsFrequencyMeasurementConfiguration.NumberOfFrequencySteps)
        ReDim mThdPlusNvsFrequencyMeasurementResult.frequencyPoints(mMeasurementConfiguration.thdPlusNvsFrequencyMeasurementConfiguration.NumberOfFrequencySteps)
        mThdPlusNvsFrequencyMeasurementResult.TotalNumberOfSteps = mMeasurementConfiguration.thdPlusNvsFrequencyMeasurementConfiguration.NumberOfFrequencySteps
        mThdPlusNvsFrequencyMeasurementResult.NumberOfPoints = 0
    End Sub

    ''' <summary>
    ''' Same sizing rule for the level sweep: NumberOfLevelSteps + 1 elements per array, with
    ''' levelValues as the X axis in place of frequencies.
    ''' </summary>
    Public Sub ConfigureTHDplusNvsLevelMeasurementResults()
        ReDim mThdPlusNvsLevelMeasurementResult.leftChannelResults(mMeasurementConfiguration.thdPlusNvsLevelMeasurementConfiguration.NumberOfLevelSteps)
        ReDim mThdPlusNvsLevelMeasurementResult.rightChannelResults(mMeasurementConfiguration.thdPlusNvsLevelMeasurementConfiguration.NumberOfLevelSteps)
        ReDim mThdPlusNvsLevelMeasurementResult.levelValues(mMeasurementConfiguration.thdPlusNvsLevelMeasurementConfiguration.NumberOfLevelSteps)
        mThdPlusNvsLevelMeasurementResult.TotalNumberOfSteps = mMeasurementConfiguration.thdPlusNvsLevelMeasurementConfiguration.NumberOfLevelSteps
        mThdPlusNvsLevelMeasurementResult.NumberOfPoints = 0
    End Sub

    ''' <summary>
    ''' Points are stored at pointNum - 1, so these NumberOfFrequencySteps + 1 slots take pointNum
    ''' values from 1 up to NumberOfFrequencySteps + 1; resetting numberOfPoints to 0 also holds
    ''' back the frequency response event until a point after the reference is stored.
    ''' </summary>
    Public Sub ConfigureFrequencyResponseMeasurementResults()
        ReDim mFrequencyResponseMeasurementResult.leftChannelResults(mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.NumberOfFrequencySteps)
        ReDim mFrequencyResponseMeasurementResult.rightChannelResults(mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.NumberOfFrequencySteps)
        ReDim mFrequencyResponseMeasurementResult.frequencyPoints(mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.NumberOfFrequencySteps)
        mFrequencyResponseMeasurementResult.TotalNumberOfSteps = mMeasurementConfiguration.frequencyResponseMeasurementConfiguration.NumberOfFrequencySteps
        mFrequencyResponseMeasurementResult.numberOfPoints = 0
    End Sub

    ''' <summary>
    ''' Unlike the other Update methods this one is public and takes an already-built result,
    ''' copying its scores without scaling; UpdateMeasurementResults does not call it, and its event
    ''' comes from RaisePesqMeasurementEvent. An Invalid status neither advances avgCount nor gets a
    ''' limit check: the channel statuses become Invalid, which the roll-up reports as Invalid while
    ''' checking is on.
    ''' </summary>
    Public Sub UpdatePesqMeasurementResult(ByVal result As PesqMeasurementResult, ByVal avgComplete As Boolean)
        'get local variables to avoid repeatedly accessing testset object - which will
        'force test set object property to get value from test set
        Dim measurementConfigurationLimitsEnabled As Boolean = mMeasurementConfiguration.pesqMeasurementConfiguration.limitCheckingEnabled
        ' The target decides which score, PESQ or MOS, is compared with the single lower limit; no
        ' upper limit is ever applied to either score.
        Dim limitCheckTarget As PesqLimitCheckTarget = mMeasurementConfiguration.pesqMeasurementLimits.target
        Dim limitCheckResult As Single
        SyncLock mPesqLock
            mPesqMeasurementResult.enabled = mMeasurementConfiguration.pesqMeasurementEnabled

            mPesqMeasurementResult.status = result.status

            mPesqMeasurementResult.avgComplete = avgComplete
            If result.status <> PesqMeasurementStatus.Invalid AndAlso mPesqMeasurementResult.avgCount < mPesqMeasurementResult.avgSize Then
                mPesqMeasurementResult.avgCount += 1
            End If
            mPesqMeasurementResult.twoSpeakers = mIsStereoResult

            mPesqMeasurementResult.leftChannelPesqScore = result.leftChannelPesqScore
            mPesqMeasurementResult.leftChannelMosScore = result.leftChannelMosScore

            If result.status <> PesqMeasurementStatus.Invalid Then
                If limitCheckTarget = PesqLimitCheckTarget.PesqScore Then
                    limitCheckResult = mPesqMeasurementResult.leftChannelPesqScore
                Else
                    limitCheckResult = mPesqMeasurementResult.leftChannelMosScore
                End If
                mPesqMeasurementResult.leftChannelLimitCheckStatus = _
                    LimitCheckMeasurementResult(limitCheckResult, False, CSng(0), measurementConfigurationLimitsEnabled, mMeasurementConfiguration.pesqMeasurementLimits.lowerLimit)
            Else
                mPesqMeasurementResult.leftChannelLimitCheckStatus = MeasurementResultLimitCheckStatus.Invalid
            End If

            ' Right-channel scores are copied and checked only for a two-speaker result; otherwise
            ' the right-channel fields keep their previous values.
            If mIsStereoResult Then
                mPesqMeasurementResult.rightChannelPesqScore = result.rightChannelPesqScore
                mPesqMeasurementResult.rightChannelMosScore = result.rightChannelMosScore

                If result.status <> PesqMeasurementStatus.Invalid Then
                    If limitCheckTarget = PesqLimitCheckTarget.PesqScore Then
                        limitCheckResult = mPesqMeasurementResult.rightChannelPesqScore
                    Else
                        limitCheckResult = mPesqMeasurementResult.rightChannelMosScore
                    End If
                    mPesqMeasurementResult.rightChannelLimitCheckStatus = _
                        LimitCheckMeasurementResult(limitCheckResult, False, CSng(0), measurementConfigurationLimitsEnabled, mMeasurementConfiguration.pesqMeasurementLimits.lowerLimit)
                Else
                    mPesqMeasurementResult.rightChannelLimitCheckStatus = MeasurementResultLimitCheckStatus.Invalid
                End If
            End If

            mPesqMeasurementResult.limitCheckStatus = PesqMeasurementResultLimitCheck(mPesqMeasurementResult)
            ' The target is stored beside the status so the stored status can be read together
            ' with the score it was based on.
            mPesqMeasurementResult.limitCheckTarget = mMeasurementConfiguration.pesqMeasurementLimits.target
        End SyncLock

    End Sub

    ''' <summary>
    ''' Reads every measurement in one driver call, then the FFT blocks, and converts results only
    ''' while measRunning is True; when it is False the data is still read but the stored results
    ''' stay unchanged. It returns Success even when the connection test below fails and nothing is
    ''' read, and TestSetCommsFailure as soon as any driver call does not succeed.
    ''' </summary>
    Public Function UpdateMeasurementResults(ByVal measRunning As Boolean) As StatusCode
        Dim status As StatusCode = StatusCode.Success

        'initialise result arrays to required sizes
        ReDim rLevelMeasurementResult(1)
        ' Fresh buffers on every call: two slots each for the left and right channel results, and
        ' 32 slots for FFT blocks.
        ReDim rThdPlusNMeasurementResult(1)
        ReDim rThdMeasurementResult(1)
        ReDim rSinadMeasurementResult(1)
        ReDim rFftMeasurementResult(31)

        ' Results are read only while connected and when CodeType for this test set returns 77;
        ' otherwise the method goes straight to returning Success and the validity flags keep
        ' their values from the last read.
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            'make call to read results from test set
            Dim ret As Driver.MT8855xDriverAPI.UsbCmdStatusCode
            ' The driver call is given, for each measurement, its validity flag, raw result and
            ' averaging-complete flag as class fields, and the rest of this method and
            ' RaiseMeasurementEvents work from what those fields hold afterwards. FFT supplies
            ' only its header in this call.
            ret = Driver.MT8855xDriverAPI.ReadMeasurementData(mUsbConnection.TestSetId, _
                    rLevelMeasurementValid, _
                    rLevelMeasurementResult, _
                    rLevelMeasurementAvgComplete, _
                    rThdPlusNMeasurementValid, _
                    rThdPlusNMeasurementResult, _
                    rThdPlusNMeasurementAvgComplete, _
                    rThdMeasurementValid, _
                    rThdMeasurementResult, _
                    rThdMeasurementAvgComplete, _
                    rSinadMeasurementValid, _
                    rSinadMeasurementResult, _
                    rSinadMeasurementAvgComplete, _
                    rStereoSeparationMeasurementValid, _
                    rStereoSeparationMeasurementResult, _
                    rStereoSeparationMeasurementAvgComplete, _
                    rStereoPhaseMeasurementValid, _
                    rStereoPhaseMeasurementResult, _
                    rStereoPhaseMeasurementAvgComplete, _
                    rFrequencyResponseMeasurementValid, _
                    rFrequencyResponseMeasurementResult, _
                    rFrequencyResponseMeasurementAvgComplete, _
                    rThdPlusNvsLevelMeasurementValid, _
                    rThdPlusNvsLevelMeasurementResult, _
                    rThdPlusNvsLevelMeasurementAvgComplete, _
                    rThdPlusNvsFrequencyMeasurementValid, _
                    rThdPlusNvsFrequencyMeasurementResult, _
                    rThdPlusNvsFrequencyMeasurementAvgComplete, _
                    rFftMeasurementValid, _
                    rFftMeasurementData)

            'check communications error
            If ret <> Driver.MT8855xDriverAPI.UsbCmdStatusCode.Success Then
                ' Returning here leaves every converted result as it stood after the previous
                ' successful call.
                Return StatusCode.TestSetCommsFailure
            End If

            'if fft data is valid then read fft result data
            If rFftMeasurementValid = True Then
                'keep reading FFT result data until last data set flag is true
                Dim FftBlockCount As Integer = 0
                ' Blocks are read one at a time into successive slots until one carries
                ' lastDataSet; FftBlockCount then holds the last block's index, so FftBlockCount +
                ' 1 blocks were read.
                Dim FftNotComplete As Boolean = True

                While (FftNotComplete)
                    ret = Driver.MT8855xDriverAPI.ReadFftMeasurementData(mUsbConnection.TestSetId, rFftMeasurementResult(FftBlockCount))
                    'check communications error
                    If ret <> Driver.MT8855xDriverAPI.UsbCmdStatusCode.Success Then
                        Return StatusCode.TestSetCommsFailure
                    End If
                    'is this the last data set flag?
                    If rFftMeasurementResult(FftBlockCount).lastDataSet = True Then
                        FftNotComplete = False
                    Else
                        FftBlockCount = FftBlockCount + 1
                    End If
                End While

                'if the measurement is still running then update fft measurement result
                If measRunning = True Then
                    ' The voltage is worked out only when the FFT will be converted; for Bluetooth
                    ' a value of 1 adds nothing in FftCalc, and for other sources fullScalemV is
                    ' divided by 1,000,000, so a reported 2,000,000 gives 2.0.
                    Dim topOfFftRangeVoltage As Double
                    If mMeasurementSource = InstrMeasurementResults.MeasurementSignalSource.Bluetooth Then
                        topOfFftRangeVoltage = 1.0
                    Else
                        topOfFftRangeVoltage = CDbl(rFftMeasurementData.fullScalemV / 1000000)
                    End If
                    'Check that FFT data size = number of result structures read back
                    If ((FftBlockCount + 1) * 128 <> CType(rFftMeasurementData.size, Int32)) Then
                        ' The size check assumes 128 bins per block, so 16 blocks must report a
                        ' size of 2048. On a mismatch the FFT is marked invalid, so no FFT event
                        ' follows, and the exception leaves this method before any other
                        ' measurement is converted in this call.
                        rFftMeasurementValid = False
                        Throw New IndexOutOfRangeException(String.Format("The SIZE field of the FFT Measurement Data structure is invalid for the number of FFT Blocks returned." & vbCrLf & vbCrLf & _
                                                                     "Number of FFT Blocks read back: {0}" & vbCrLf & _
                                                                     "Blocks*128 = {1}" & vbCrLf & _
                                                                     "FFT Structure SIZE Field: {2}", _
                                                                     FftBlockCount + 1, _
                                                                     (FftBlockCount + 1) * 128, _
                                                                     rFftMeasurementData.size))
                    Else
                        ' The header's size is passed as fftSize, which UpdateFFTMeasurementResult
                        ' uses both for the block count and for the width of each frequency bin.
                        UpdateFFTMeasurementResult(rFftMeasurementResult, topOfFftRangeVoltage, _
                                                                            rFftMeasurementData.sampleRate, rFftMeasurementData.size)
                    End If
                End If
            End If

            'convert results and update measurement result structures
            If measRunning = True Then
                'call update Level measurement result 
                If rLevelMeasurementValid Then
                    ' Each measurement is converted only when the driver flagged it valid; the
                    ' conversions do not depend on one another, since each writes its own
                    ' structure under its own lock.
                    UpdateLevelMeasurementResult(rLevelMeasurementResult, rLevelMeasurementAvgComplete)
                End If

                'call update thd+N measurement result
                If rThdPlusNMeasurementValid Then
                    UpdateThdPlusNMeasurementResult(rThdPlusNMeasurementResult, rThdPlusNMeasurementAvgComplete)
                End If


                'call update thd only measurement result
                If rThdMeasurementValid Then
                    UpdateThdMeasurementResult(rThdMeasurementResult, rThdMeasurementAvgComplete)
                End If

                'call update SINAD measurement result 
                If rSinadMeasurementValid Then
                    UpdateSinadMeasurementResult(rSinadMeasurementResult, rSinadMeasurementAvgComplete)
                End If

                'call stereo separation measurement result 
                If rStereoSeparationMeasurementValid Then
                    UpdateStereoSeparationMeasurementResult(rStereoSeparationMeasurementResult, rStereoSeparationMeasurementAvgComplete)
                End If

                'call stereo phase measurement result 
                If rStereoPhaseMeasurementValid Then
                    UpdateStereoPhaseMeasurementResult(rStereoPhaseMeasurementResult, rStereoPhaseMeasurementAvgComplete)
                End If

                'call frequency response measurement result 
                If rFrequencyResponseMeasurementValid Then
                    ' Each frequency response reading carries one sweep point, so a full sweep is
                    ' assembled across many calls.
                    UpdateFrequencyResponseMeasurementResult(rFrequencyResponseMeasurementResult, rFrequencyResponseMeasurementAvgComplete)
                End If

                'call THD+N Vs freq measurement result 
                If rThdPlusNvsFrequencyMeasurementValid Then
                    UpdateTHDplusNvsFreqMeasurementResult(rThdPlusNvsFrequencyMeasurementResult, rThdPlusNvsFrequencyMeasurementAvgComplete)
                End If
                'call THD+N Vs level measurement result 
                If rThdPlusNvsLevelMeasurementValid Then
                    UpdateTHDplusNvsLevelMeasurementResult(rThdPlusNvsLevelMeasurementResult, rThdPlusNvsLevelMeasurementAvgComplete)
                End If
            End If
        End If
        ' Reached with Success both after a full read and when the connection test failed.
        Return status
    End Function

    ''' <summary>
    ''' Raises arrived instrument results updated events if required for each measurement component
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RaiseMeasurementEvents()
        'measurement results processed 
        If rFftMeasurementValid Then
            ' Events follow the validity flags from the latest UpdateMeasurementResults read, not
            ' whether results were converted, so an event can fire for data read while measRunning
            ' was False; this should follow each UpdateMeasurementResults call so the flags match
            ' the read.
            OnFFTMeasurementResultsUpdated(EventArgs.Empty)
        End If
        If rLevelMeasurementValid Then
            OnLevelMeasurementResultsUpdated(EventArgs.Empty)
        End If
        If rThdPlusNMeasurementValid Then
            OnThdPlusNMeasurementResultsUpdated(EventArgs.Empty)
        End If
        If rThdMeasurementValid Then
            OnThdMeasurementResultsUpdated(EventArgs.Empty)
        End If
        If rSinadMeasurementValid Then
            OnSinadMeasurementResultsUpdated(EventArgs.Empty)
        End If
        If rStereoSeparationMeasurementValid Then
            OnStereoSeparationMeasurementResultsUpdated(EventArgs.Empty)
        End If
        If rStereoPhaseMeasurementValid Then
            OnStereoPhaseMeasurementResultsUpdated(EventArgs.Empty)
        End If
        If rFrequencyResponseMeasurementValid Then
            ' The frequency response event waits until at least one point after the reference has
            ' been stored; the property read takes mFreqRespLock only for the moment of the read.
            If FrequencyResponseMeasurementResult.numberOfPoints > 0 Then
                OnFrequencyResponseMeasurementResultsUpdated(EventArgs.Empty)
            End If
        End If
        If rThdPlusNvsFrequencyMeasurementValid Then
            OnTHDPlusNvsFrequencyMeasurementResultsUpdated(EventArgs.Empty)
        End If
        If rThdPlusNvsLevelMeasurementValid Then
            OnTHDPlusNvsLevelMeasurementResultsUpdated(EventArgs.Empty)
        End If
    End Sub

    Public Sub RaisePesqMeasurementEvent()
        ' Raised unconditionally, unlike the events in RaiseMeasurementEvents, each of which
        ' depends on a validity flag from the driver read.
        OnPesqMeasurementResultsUpdated(EventArgs.Empty)
    End Sub

#End Region

End Class
