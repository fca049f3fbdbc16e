Imports System
Imports System.IO
Imports System.ComponentModel
Imports Rendalor.SELNOVAN.FirmwareUpdate
Imports Rendalor.SELNOVAN.MT8855x.Driver

Partial Public Class MT8855
    Implements IDisposable

    ''' <summary>
    '''  Required test set firmware version
    ''' </summary>
    Private Const REQ_TEST_SET_VER_MAJOR As UShort = 1
    ''' <summary>
    ''' Combined with the major and release values into the string returned by
    ''' RequiredTestSetFirmwareVersion.
    ''' </summary>
    Private Const REQ_TEST_SET_VER_MINOR As UShort = 29
    Private Const REQ_TEST_SET_VER_RELEASE As UShort = 19

    Private Const OPTION_CONTROL_TEST_SET_VER_MAJOR As UShort = 1
    Private Const OPTION_CONTROL_TEST_SET_VER_MINOR As UShort = 29
    Private Const OPTION_CONTROL_TEST_SET_VER_RELEASE As UShort = 19
    ''' <summary>
    ''' Major, minor, build and revision of the required settings version, in that order, as
    ''' taken by the Version constructor in RequiredSettingsVersion.
    ''' </summary>
    Private Const REQ_SETTINGS_VERSION_MAJOR As Integer = 1
    Private Const REQ_SETTINGS_VERSION_MINOR As Integer = 29
    Private Const REQ_SETTINGS_VERSION_BUILD As Integer = 0
    Private Const REQ_SETTINGS_VERSION_REVISION As Integer = 18

    ''' <summary>
    '''  Required firmware files
    ''' </summary>
    Private Const ARM_MAIN_FILE As String = "MOZART.HEX"
    Private Const CSR_BC05_MAIN_FILE As String = "MOZART.DFU"

    ''' <summary>
    ''' Used when unpairing returns an LAP or UAP not equal to 0xFFFFFF or 0xFF respectively
    ''' </summary>
    Friend Const INVALID_BT_ADDR_LAP As UInt32 = &HFFFFFFUI
    ''' <summary>
    ''' A Bluetooth device address is NAP (16 bits), UAP (8 bits) and LAP (24 bits). Each of
    ''' these constants is that field with every bit set.
    ''' </summary>
    Friend Const INVALID_BT_ADDR_UAP As Byte = &HFF

    ''' <summary>
    ''' Used when unpairing returns an NAP not equal to 0xFFFF
    ''' </summary>
    Friend Const INVALID_BT_ADDR_NAP As UShort = &HFFFFUS


    ''' <summary>
    ''' Enumeration of Line Input Gain Ranges
    ''' </summary>
    Private Const LINE_IN_RANGE1 As Single = 4096.0F
    ''' <summary>
    ''' The nine line input ranges run in descending order from RANGE1 to RANGE9.
    ''' </summary>
    Private Const LINE_IN_RANGE2 As Single = 1880.0F
    Private Const LINE_IN_RANGE3 As Single = 1024.0F
    Private Const LINE_IN_RANGE4 As Single = 512.0F
    Private Const LINE_IN_RANGE5 As Single = 256.0F
    Private Const LINE_IN_RANGE6 As Single = 128.0F
    Private Const LINE_IN_RANGE7 As Single = 64.0F
    Private Const LINE_IN_RANGE8 As Single = 32.0F
    Private Const LINE_IN_RANGE9 As Single = 16.0F

    ''' <summary>
    ''' Enumeration of Microphone Gain Ranges
    ''' </summary>
    Private Const MIC_RANGE1 As Single = 200.0F
    ''' <summary>
    ''' The eight microphone ranges run in descending order from RANGE1 to RANGE8.
    ''' </summary>
    Private Const MIC_RANGE2 As Single = 93.0F
    Private Const MIC_RANGE3 As Single = 50.0F
    Private Const MIC_RANGE4 As Single = 25.0F
    Private Const MIC_RANGE5 As Single = 12.5F
    Private Const MIC_RANGE6 As Single = 6.25F
    Private Const MIC_RANGE7 As Single = 3.13F
    Private Const MIC_RANGE8 As Single = 1.56F

    ''' <summary>
    ''' Enumeration option Line Output Gain Ranges
    ''' </summary>
    Private Const LINE_OUT_RANGE1 As Single = 2048.0F
    ''' <summary>
    ''' The six line output ranges run in descending order, each a quarter of the one before.
    ''' </summary>
    Private Const LINE_OUT_RANGE2 As Single = 512.0F
    Private Const LINE_OUT_RANGE3 As Single = 128.0F
    Private Const LINE_OUT_RANGE4 As Single = 32.0F
    Private Const LINE_OUT_RANGE5 As Single = 8.0F
    Private Const LINE_OUT_RANGE6 As Single = 2.0F

    ''' <summary>
    ''' Used in Multiple Test Set errors 
    ''' </summary>
    Private Const WINERR_ERROR_OPERATION_ABORTED As UInteger = 995UI
#Region "Members"

    Private mModel As String
    Private mSerial As String
    Private mSysVer As String
    Private mArmVer As String
    Private mBTVer As String
    Private mBTAddr As String

    ''' <summary>
    ''' Shared, so it is one count for the whole process, not per instance.
    ''' </summary>
    Private Shared mNumOfTestSetsFound As System.UInt32

    Private mCurrentTestSetState As TestSetState
    Private mUsbConnection As UsbConnection
    Private mDebugLogControl As LogControl

    ''' <summary>
    ''' Stays Undetermined until a compatibility check sets it. RequiredClassLibraryVersion
    ''' reports "Undetermined" while it has this value, whatever the three fields below hold.
    ''' </summary>
    Private mCompatibleTestSet As TestSetCompatibilityStatus = TestSetCompatibilityStatus.Undetermined
    ''' <summary>
    ''' These stay 0 until set. A release of 0 is dropped from the reported version string.
    ''' </summary>
    Private mRequiredClassLibVerMajor As UShort = 0
    Private mRequiredClassLibVerMinor As UShort = 0
    Private mRequiredClassLibVerRelease As UShort = 0

    Private mTestSetConfig As InstrTestSetConfiguration
    Private mTestSetConfigBluetooth As InstrTestSetConfiguration
    Private mTestSetConfigPassThrough As InstrTestSetConfiguration
    Private mTestSetConfigAnalogue As InstrTestSetConfiguration

    Private mBluetoothConfig As InstrBluetoothConfiguration
    Private mBluetoothProfile As InstrBluetoothProfileConfiguration
    Private mBluetoothProfileMeasurements As InstrBluetoothProfileConfiguration
    Private mBluetoothProfilePassThrough As InstrBluetoothProfileConfiguration

    Private mMeasurementConfig As InstrMeasurementConfiguration
    Private mMeasurementConfigA2dp As InstrMeasurementConfiguration
    Private mMeasurementConfigHfHs As InstrMeasurementConfiguration
    Private mMeasurementConfigAnalogue As InstrMeasurementConfiguration

    Private mMeasurementResults As InstrMeasurementResults
    Private mMeasurementControl As InstrMeasurementControl

    Private mConnectionControl As ConnectionControl
    Private mManufacturingSupport As ManufacturingSupport
    Private mOptionControl As OptionControl

    ''' <summary>
    ''' Handles messages from the test set
    ''' </summary>
    Private WithEvents mTestSetEventBackgroundWorker As BackgroundWorker
    ''' <summary>
    ''' Flags shared between the worker and the calling thread. They are plain Booleans with no
    ''' lock of their own.
    ''' </summary>
    Private mTestSetEventBackgroundWorkerExited As Boolean = False
    Private mBackgroundWorkerShouldDisconnect As Boolean = False

    ''' <summary>
    ''' Events received and returned from the method waitfortestsetevent - BackgroundWorker will not start processing events until the inital list of events is handled
    ''' </summary>
    Private mRxTestSetEvents(19) As MT8855xDriverAPI.AudioTestSetEvent
    ''' <summary>
    ''' Number of valid entries in mRxTestSetEvents, starting from index 0.
    ''' </summary>
    Private mNumberOfRxTestSetEvents As Byte

    ''' <summary>
    ''' A list of Test Set Events
    '''  - This is initially populated with the most current Test Set Events when the BackgroundWorker first runs
    '''  - As Test Set Events occur from the BackgroundWorker, they are added to this array
    '''  - If multiple events occur (which should not happen), the most recent will be added to the end of this array
    '''  - This array can only contains a fixed amount of events (39)
    ''' </summary>
    Private mTestSetEvents(38) As MT8855xDriverAPI.AudioTestSetEvent
    Private mNumberOfTestSetEvents As Integer
    Private mTestSetEventsLock As New Object

    ''' <summary>
    ''' If more than one event occurs at a time this will be updated. Otherwise these events will be lost
    ''' </summary>
    Private mEventsRaised As Boolean
    ''' <summary>
    ''' Guards mEventsRaised, which can be touched from both the worker and the caller.
    ''' </summary>
    Private mEventsRaisedLock As New Object

    ''' <summary>
    ''' A flag that is raised when de-queued PESQ measurement results need to be published
    ''' </summary>
    Private mRaisePesqResultsAvailableEvent As Boolean

    ''' <summary>
    ''' Object used to control writing to a log
    ''' </summary>
    Private mFileAccess As FileAccess

    ''' <summary>
    ''' Indicates Stereo support
    ''' </summary>
    Private mStereo As Boolean

    ''' <summary>
    ''' The array order is the load order: the ARM file comes first, then the CSR BC05 file.
    ''' Reordering the entries changes which processor is loaded first.
    ''' </summary>
    Private mBootLoadFileOrder() As BootLoadFileInfo =
                                     {New BootLoadFileInfo(ProcessorType.ARM, ARM_MAIN_FILE),
                                     New BootLoadFileInfo(ProcessorType.CSR_BC05, CSR_BC05_MAIN_FILE)}

    ''' <summary>
    ''' Object used in PESQ Measurement locking
    ''' </summary>
    Private Shared mPesqLock As New Object

#End Region

    ''' <summary>
    ''' Passes False and index 0 to NewBase, unlike the other constructors, which pass True with
    ''' a discovered index.
    ''' </summary>
    Public Sub New()
        NewBase(False, 0)
    End Sub

    Public Sub New(ByVal discoveredNum As Byte)
        NewBase(True, discoveredNum)
    End Sub

    ''' <summary>
    ''' Looks up the discovered index for the serial number. When it is not found, this throws a
    ''' plain Exception, not a more specific type, so callers must catch Exception to handle a
    ''' missing unit.
    ''' </summary>
    Public Sub New(ByVal serialNum As String)
        Dim rc As Boolean
        Dim discoveredNum As Byte

        rc = GetDiscoveredNumber(serialNum, discoveredNum)
        If Not rc Then
            Throw New Exception(String.Format("Test Set {0} not found.", serialNum))
        Else
            NewBase(True, discoveredNum)
        End If
    End Sub

    ''' <summary>
    ''' Marked obsolete with the error flag set, so any call to this constructor fails to
    ''' compile. The testSetId argument is ignored, and the connected flag passes straight to
    ''' NewBase.
    ''' </summary>
    <Obsolete("This constructor is now obsolete.", True)>
    Public Sub New(ByVal connected As Boolean, ByVal testSetId As Byte, ByVal discoveredNum As Byte)
        NewBase(connected, discoveredNum)
    End Sub

    ''' <summary>
    ''' Creates the parts of the instrument on one USB connection, hands each its handlers,
    ''' presets the settings and, when asked, connects to the discovered test set.
    ''' </summary>
    Private Sub NewBase(ByVal connected As Boolean, ByVal discoveredNum As Byte)
        mUsbConnection = New UsbConnection()
        mFileAccess = New FileAccess(mUsbConnection)
        mTestSetConfigBluetooth = New InstrTestSetConfiguration(InstrTestSetConfiguration.ConfigSystemMode.BluetoothMeasurement, mFileAccess, mUsbConnection)
        mTestSetConfigPassThrough = New InstrTestSetConfiguration(InstrTestSetConfiguration.ConfigSystemMode.PassThrough, mFileAccess, mUsbConnection)
        mTestSetConfigAnalogue = New InstrTestSetConfiguration(InstrTestSetConfiguration.ConfigSystemMode.AnalogueMeasurement, mFileAccess, mUsbConnection)
        mBluetoothConfig = New InstrBluetoothConfiguration(mUsbConnection)
        mBluetoothProfileMeasurements = New InstrBluetoothProfileConfiguration(InstrBluetoothProfileConfiguration.ConfigSystemMode.Measurement, mUsbConnection)
        mBluetoothProfilePassThrough = New InstrBluetoothProfileConfiguration(InstrBluetoothProfileConfiguration.ConfigSystemMode.PassThrough, mUsbConnection)
        mBluetoothProfile = mBluetoothProfileMeasurements
        mOptionControl = New OptionControl(mUsbConnection)
        mMeasurementConfigA2dp = New InstrMeasurementConfiguration(InstrMeasurementConfiguration.ConfigProfileType.A2dp, mUsbConnection, mOptionControl)
        mMeasurementConfigHfHs = New InstrMeasurementConfiguration(InstrMeasurementConfiguration.ConfigProfileType.HfHs, mUsbConnection, mOptionControl)
        mMeasurementConfigAnalogue = New InstrMeasurementConfiguration(InstrMeasurementConfiguration.ConfigProfileType.Analogue, mUsbConnection, mOptionControl)
        mMeasurementResults = New InstrMeasurementResults(mUsbConnection)
        mMeasurementControl = New InstrMeasurementControl(mUsbConnection)
        mManufacturingSupport = New ManufacturingSupport(mUsbConnection)
        mConnectionControl = New ConnectionControl(mUsbConnection)

        AddHandler mUsbConnection.UsbConnectionUpdated, AddressOf mOptionControl.UsbConnectionUpdatedHandler
        AddHandler mUsbConnection.TestSetCommunicationFailure, AddressOf TestSetCommsFailureEventHandlingMethod
        For Each measurementConfig As InstrMeasurementConfiguration In {mMeasurementConfigA2dp, mMeasurementConfigHfHs, mMeasurementConfigAnalogue}
            AddHandler measurementConfig.ApplicableMeasurementsChanged, AddressOf ApplicableMeasurementsChangedEventHandlingMethod
            AddHandler measurementConfig.MeasurementConfigurationUpdated, AddressOf mMeasurementControl.Notify
        Next
        AddHandler mBluetoothProfileMeasurements.BluetoothProfileConfigurationUpdated, AddressOf mMeasurementControl.Notify
        AddHandler mBluetoothProfilePassThrough.BluetoothProfileConfigurationUpdated, AddressOf mMeasurementControl.Notify
        AddHandler mConnectionControl.DutInitiatedConnectionRequest, AddressOf DutInitiatedConnectionRequestEventHandlingMethod
        AddHandler mConnectionControl.BluetoothConnectionUpdate, AddressOf BluetoothConnectionUpdateEventHandlingMethod
        AddHandler mConnectionControl.BluetoothInquiryUpdate, AddressOf BluetoothInquiryUpdateEventHandlingMethod
        AddHandler mConnectionControl.DutBluetoothInfoUpdate, AddressOf DutBluetoothInfoUpdateEventHandlingMethod
        AddHandler mMeasurementResults.FFTMeasurementResultsUpdated, AddressOf FFTMeasusurementResultsUpdatedEventHandlingMethod
        AddHandler mMeasurementResults.LevelMeasurementResultsUpdated, AddressOf LevelMeasurementResultsUpdatedEventHandlingMethod
        AddHandler mMeasurementResults.ThdPlusNMeasurementResultsUpdated, AddressOf ThdPlusNMeasurementResultsUpdatedEventHandlingMethod
        AddHandler mMeasurementResults.ThdMeasurementResultsUpdated, AddressOf ThdMeasurementResultsUpdatedEventHandlingMethod
        AddHandler mMeasurementResults.SinadMeasurementResultsUpdated, AddressOf SinadMeasurementResultsUpdatedEventHandlingMethod
        AddHandler mMeasurementResults.StereoPhaseMeasurementResultsUpdated, AddressOf StereoPhaseMeasurementResultsUpdatedEventHandlingMethod
        AddHandler mMeasurementResults.StereoSeparationMeasurementResultsUpdated, AddressOf StereoSeparationMeasurementResultsUpdatedEventHandlingMethod
        AddHandler mMeasurementResults.PesqMeasurementResultsUpdated, AddressOf PesqMeasurementResultsUpdatedEventHandlingMethod
        AddHandler mMeasurementResults.ThdPlusNvsLevelMeasurementResultsUpdated, AddressOf THDPlusNvsLevelMeasurementUpdatedEventHandlingMethod
        AddHandler mMeasurementResults.ThdPlusNvsFrequencyMeasurementResultsUpdated, AddressOf THDPlusNvsFrequencyMeasurementUpdatedEventHandlingMethod
        AddHandler mMeasurementResults.FrequencyResponseMeasurementResultsUpdated, AddressOf FrequencyResponseMeasurementUpdatedEventHandlingMethod
        AddHandler mMeasurementControl.MeasurementsStarted, AddressOf MeasurementsStartedEventHandlingMethod
        AddHandler mMeasurementControl.MeasurementsStopped, AddressOf MeasurementsStoppedEventHandlingMethod
        AddHandler mMeasurementControl.MeasurementRoundComplete, AddressOf MeasurementRoundCompleteEventHandlingMethod
        AddHandler mMeasurementControl.PesqCalibrationComplete, AddressOf PesqCalibrationCompleteEventHandlingMethod
        AddHandler mMeasurementControl.PesqCalibrationStopped, AddressOf PesqCalibrationStoppedEventHandlingMethod

        PresetSettings()
        mBluetoothConfig.GetConfiguration(mConnectionControl.BluetoothConfiguration)

        If connected Then
            ConnectToTestSet(discoveredNum)
        End If
    End Sub

#Region "Events"

    ''' <summary>
    ''' Notifies change in the methods available for different bluetooth sink interfaces
    ''' </summary>
    Public Event ApplicableMeasurementsChanged As ApplicableMeasurementsChangedEventHandler

    ''' <summary>
    ''' Notifies change in the bluetooth connection state
    ''' </summary>
    Public Event BluetoothConnectionUpdate As BluetoothConnectionUpdateEventHandler

    ''' <summary>
    ''' Indicates that the inquiry results have been updated
    ''' </summary>
    Public Event BluetoothInquiryUpdate As BluetoothInquiryUpdateEventHandler

    ''' <summary>
    ''' Notifies connected DUT bluetooth information
    ''' </summary>
    Public Event DutBluetoothInfoUpdate As DutBluetoothInfoUpdateEventHandler

    ''' <summary>
    ''' Indicates that a connection request has been received from the DUT
    ''' </summary>
    Public Event DutInitiatedConnectionRequest As DutInitiatedConnectionRequestEventHandler

    ''' <summary>
    ''' Returns FFT Measurement Results
    ''' </summary>
    Public Event FFTMeasurementResultUpdated As FFTMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Returns Level Measurement Results
    ''' </summary>
    Public Event LevelMeasurementResultUpdated As LevelMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Measurement operation has started
    ''' </summary>
    Public Event MeasurementsStarted As MeasurementsStartedEventHandler

    ''' <summary>
    ''' Measurement operation has stopped
    ''' </summary>
    Public Event MeasurementsStopped As MeasurementsStoppedEventHandler

    ''' <summary>
    ''' Measurement operation has completed
    ''' </summary>
    Public Event MeasurementRoundComplete As MeasurementRoundCompleteEventHandler

    ''' <summary>
    ''' Indicates that the PESQ Calibration has completed
    ''' </summary>
    Public Event PesqCalibrationComplete As PesqCalibrationCompleteEventHandler

    ''' <summary>
    ''' Indicates that the PESQ Calibration wasn't complete - typically because the user chose to stop it.
    ''' </summary>
    Public Event PesqCalibrationStopped As PesqCalibrationStoppedEventHandler

    ''' <summary>
    ''' Returns THD+N Measurement Results
    ''' </summary>
    Public Event ThdPlusNMeasurementResultUpdated As ThdPlusNMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Returns THD Measurement Results
    ''' </summary>
    Public Event ThdMeasurementResultUpdated As ThdMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Returns Sinad Measurement Results
    ''' </summary>
    Public Event SinadMeasurementResultUpdated As SinadMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Returns Stereo Phase Measurement Results
    ''' </summary>
    Public Event StereoPhaseMeasurementResultUpdated As StereoPhaseMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Returns Stereo Separation Measurement Results
    ''' </summary>
    Public Event StereoSeparationMeasurementResultUpdated As StereoSeparationMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Returns PESQ Measurement Results
    ''' </summary>
    Public Event PesqMeasurementResultUpdated As PesqMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Returns THD+N vs Frequency Measurement Results
    ''' </summary>
    Public Event THDPlusNvsFrequencyMeasurementResultUpdated As THDPlusNvsFrequencyMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Returns THD+N vs Level Measurement Results
    ''' </summary>
    Public Event THDPlusNvsLevelMeasurementResultUpdated As THDPlusNvsLevelMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Returns Frequency Response Measurement Results
    ''' </summary>
    Public Event FrequencyResponseMeasurementResultUpdated As FrequencyResponseMeasurementResultUpdatedEventHandler

    ''' <summary>
    ''' Indicates that the test set appears to be no longer communicating with the control software or there was an error during the handling of messages
    ''' </summary>
    Public Event TestSetCommunicationFailure As TestSetCommunicationFailureEventHandler

    ''' <summary>
    ''' Returns Flash Progress
    ''' </summary>
    Public Event ProgFlashProgress As ProgFlashProgressEventHandler

    ''' <summary>
    ''' Indicates that the status of the test set has changed
    ''' </summary>
    Public Event TestSetStatusReport As TestSetStatusReportEventHandler

#End Region

    ''' <summary>
    ''' Stores all of the test set details
    ''' </summary>
    Private Shared mDevInfo(25) As MT8855xDriverAPI.DevIdInfo

    ''' <summary>
    ''' Reports what type of test set is located at a given index
    ''' </summary>
    ''' <param name="discoveredNum"></param>
    ''' <remarks>Thrown if the given index is invalid</remarks>
    Public Shared ReadOnly Property CodeType(ByVal discoveredNum As Integer) As Integer
        Get
            ' mDevInfo is Shared with 26 slots (indices 0 to 25). An index outside that range
            ' throws IndexOutOfRangeException rather than returning a default code type.
            Return mDevInfo(discoveredNum).codeType
        End Get
    End Property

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

    Public ReadOnly Property ModelSerialName() As ModelSerial
        Get
            ' A new ModelSerial is built on each access from the current model and serial
            ' values.
            Return New ModelSerial(Model, Serial)
        End Get
    End Property

    Public ReadOnly Property ArmVersion() As String
        Get
            Return mArmVer
        End Get
    End Property

    Public ReadOnly Property BTVersion() As String
        Get
            Return mBTVer
        End Get
    End Property

    Public ReadOnly Property SystemVersion() As String
        Get
            Return mSysVer
        End Get
    End Property

    Public ReadOnly Property BTAddress() As String
        Get
            Return mBTAddr
        End Get
    End Property

    Public ReadOnly Property CurrentTestSetState() As TestSetState
        Get
            Return mCurrentTestSetState
        End Get
    End Property

    Public ReadOnly Property TestSetConnected() As Boolean
        Get
            ' Delegates to the USB connection object, so it reflects that object's state at
            ' the time of the call.
            Return mUsbConnection.Connected
        End Get
    End Property

    Public ReadOnly Property TestSetId() As Byte
        Get
            Return mUsbConnection.TestSetId
        End Get
    End Property

    Public ReadOnly Property TestSetCompatibility() As TestSetCompatibilityStatus
        Get
            Return mCompatibleTestSet
        End Get
    End Property

    Public ReadOnly Property RequiredTestSetFirmwareVersion() As String
        Get
            Dim ver As String

            ' With the constants above this gives "1.29.19".
            ver = String.Format("{0}.{1}.{2}", REQ_TEST_SET_VER_MAJOR, REQ_TEST_SET_VER_MINOR, REQ_TEST_SET_VER_RELEASE)
            Return ver
        End Get
    End Property

    Public ReadOnly Property RequiredClassLibraryVersion() As String
        Get
            Dim ver As String

            ' The Undetermined check must come first so stale or zero version fields are never
            ' reported. With release 0 the result is two parts, e.g. 1 and 4 give "1.4".
            ' Otherwise it has three parts, e.g. "1.4.2".
            If mCompatibleTestSet = TestSetCompatibilityStatus.Undetermined Then
                ver = "Undetermined"
            ElseIf mRequiredClassLibVerRelease = 0 Then
                ver = String.Format("{0}.{1}", mRequiredClassLibVerMajor, mRequiredClassLibVerMinor)
            Else
                ver = String.Format("{0}.{1}.{2}", mRequiredClassLibVerMajor, mRequiredClassLibVerMinor, mRequiredClassLibVerRelease)
            End If

            Return ver
        End Get
    End Property

    Public Shared ReadOnly Property RequiredSettingsVersion() As Version
        Get
            Return New Version(REQ_SETTINGS_VERSION_MAJOR, REQ_SETTINGS_VERSION_MINOR, REQ_SETTINGS_VERSION_BUILD, REQ_SETTINGS_VERSION_REVISION)
        End Get
    End Property

    Public ReadOnly Property InquiryResults() As List(Of DutBluetoothInfo)
        Get
            Return mConnectionControl.InquiryResults
        End Get
    End Property

    Public ReadOnly Property ConnectionHistory() As List(Of DutBluetoothInfo)
        Get
            Return mConnectionControl.ConnectionHistory
        End Get
    End Property

    Public ReadOnly Property DutBluetoothInformation() As DutBluetoothInfo
        Get
            Return mConnectionControl.DutBluetoothInformation
        End Get
    End Property

    Public ReadOnly Property ConnectionState() As BluetoothConnectionState
        Get
            Return mConnectionControl.ConnectionState
        End Get
    End Property

    Public ReadOnly Property PassThroughModeEnabled() As Boolean
        Get
            ' Pass-through only counts as enabled while the Bluetooth connection is also
            ' enabled. A stored PassThroughEnabled on its own returns False.
            Return mBluetoothConfig.BluetoothConnectionEnabled AndAlso mBluetoothConfig.PassThroughEnabled
        End Get
    End Property

    Public Property DebugLogState() As Boolean
        Get
            ' Reads the state from the driver for this test set, not from mDebugLogControl, so
            ' the two can differ if the driver call in the setter fails.
            Return MT8855xDriverAPI.ReadDebugStatusState(mUsbConnection.TestSetId)
        End Get
        Set(ByVal value As Boolean)
            ' The local log control is updated before the driver. If SetDebugStatusState
            ' throws, the local flag has already changed.
            mDebugLogControl.enabled = value
            MT8855xDriverAPI.SetDebugStatusState(mUsbConnection.TestSetId, value)
        End Set
    End Property
End Class
