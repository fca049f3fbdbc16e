' Drives measurement runs, PESQ audio-quality measurements and PESQ level calibrations on a test
' set reached through a shared UsbConnection. Run and stop requests are sent through
' MT8855xDriverAPI. The caller then waits on AutoResetEvents that the *EventRx methods set, while
' RaiseMeasurementEvents turns driver event ids into this class's public events. A PESQ
' measurement uses state that builds up across StartPesqMeasurement,
' SendPesqMeasurementAudioSamples, RecoverPesqMeasurementDegradedAudioSamples and
' PerformPesqMeasurement: the AudioStreamer, the reference samples, the channel mode and the lock
' code. Calibration results are read into driver structures and checked into
' mPesqCalibrationStatus, which the Save methods require to be Valid before they write a file.
Option Strict On
Option Explicit On

Imports System.Threading

Imports Rendalor.SELNOVAN.MT8855x.Driver

Friend Class InstrMeasurementControl


    ''' <summary>
    ''' Used twice: as the largest allowed absolute auto-calibration level difference, and as the
    ''' number of Single slots in the unmanaged buffer that PesqToolRun fills with level components.
    ''' </summary>
    Private Const PESQ_CAL_ABSOLUTE_MAX_LEVEL_DIFF As Integer = 100

    ''' <summary>
    ''' Explicit layout puts the four byte fields over the same four bytes as singleVal. Writing
    ''' bytes and then reading singleVal reinterprets the raw bit pattern with no numeric
    ''' conversion.
    ''' </summary>
    <System.Runtime.Interopservices.StructLayout(System.Runtime.Interopservices.LayoutKind.Explicit)> _
    Private Structure ByteSingleUnion
        <System.Runtime.InteropServices.FieldOffset(0)> Public singleVal As Single
        <System.Runtime.InteropServices.FieldOffset(0)> Public byteVal1 As Byte
        <System.Runtime.InteropServices.FieldOffset(1)> Public byteVal2 As Byte
        <System.Runtime.InteropServices.FieldOffset(2)> Public byteVal3 As Byte
        <System.Runtime.InteropServices.FieldOffset(3)> Public byteVal4 As Byte
    End Structure

    ''' <summary>
    ''' These are raised only from RaiseMeasurementEvents, through the On* helpers. Those helpers
    ''' clear the matching running flags before they raise the event.
    ''' </summary>
    Public Event MeasurementsStarted()
    Public Event MeasurementsStopped()
    Public Event MeasurementRoundComplete()
    Public Event PesqCalibrationComplete(ByVal automaticCalibration As Boolean)
    Public Event PesqCalibrationStopped()

    Private mUsbConnection As UsbConnection

    ''' <summary>
    ''' Written by the MeasRunning property under mMeasRunningLock so reads from other threads see a
    ''' consistent value. OnMeasurementsStopped writes it directly.
    ''' </summary>
    Private mMeasRunning As Boolean
    Private mMeasRunningLock As New Object()
    ''' <summary>
    ''' True while StopMeasurements is in progress. StartPesqMeasurement and
    ''' SendPesqMeasurementAudioSamples check it and return Success without doing anything.
    ''' </summary>
    Private mMeasStopping As Boolean
    ''' <summary>
    ''' AutoResetEvents let a caller block until the test set reports a state change. A Set that
    ''' arrives before WaitOne is held until one wait consumes it.
    ''' </summary>
    Private mMeasStartedEventRx As New Threading.AutoResetEvent(False)
    Private mMeasStoppedEventRx As New Threading.AutoResetEvent(False)

    Private mPassThroughIsCalibrated As Boolean
    Private mPassThroughCalibrationCompleteEventRx As New Threading.AutoResetEvent(False)

    Private mPesqMeasurementEnabled As Boolean
    Private mPesqMeasurementRunning As Boolean
    ''' <summary>
    ''' Read from the test set in StartPesqMeasurement, passed to every PesqToolRun call, and
    ''' cleared to zero by StopMeasurements.
    ''' </summary>
    Private mPesqLockCode As UInt32
    Private mTestSetRole As HsHfTestSetRole
    Private mDutMeasurementTarget As DutMeasurementTarget
    Private mTestSetFunction As TestSetFunction
    Private mPesqDelayTime As UInt16
    Private mPesqReferenceFile As String
    ''' <summary>
    ''' Nothing means in-memory mode: samples come from the AudioStreamer. A filename switches
    ''' PerformPesqMeasurement to passing packed file paths instead of sample data.
    ''' </summary>
    Private mPesqDegradedFile As String
    Private mPesqAveragingEnabled As Boolean
    ''' <summary>
    ''' Window length for the PESQ/MOS sliding average. It comes from the measurement configuration
    ''' in Notify and is used as an index limit into the 128-entry buffers below.
    ''' </summary>
    Private mPesqAveragingNumber As Integer
    Private mPesqAveragingCompleteLeft As Boolean
    Private mPesqAveragingCompleteRight As Boolean
    Private mPesqAveragingCountLeft As Integer
    Private mPesqAveragingCountRight As Integer
    Private mPesqAveragingIndexLeft As Integer
    Private mPesqAveragingIndexRight As Integer
    ''' <summary>
    ''' Ring buffers holding the last scores per channel. PerformAveraging subtracts the oldest
    ''' entry once the window is full.
    ''' </summary>
    Private mPesqAveragingBufferLeft(127) As Single
    Private mPesqAveragingBufferRight(127) As Single
    Private mMosAveragingBufferLeft(127) As Single
    Private mMosAveragingBufferRight(127) As Single
    Private mPesqAveragedScoreLeft As Single
    Private mPesqAveragedScoreRight As Single
    Private mMosAveragedScoreLeft As Single
    Private mMosAveragedScoreRight As Single
    ''' <summary>
    ''' Set in StartPesqMeasurement for the audio gateway role when the target is neither Microphone
    ''' nor OneSpeaker. When True, PerformPesqMeasurement scores a left and a right received channel
    ''' separately.
    ''' </summary>
    Private mPesqRxMonoDualChannelAnalogue As Boolean
    Private mPesqAudioStreamer As AudioStreamer
    Private mPesqTxSignalCorrupted As Boolean
    Private mPesqRxSignalCorrupted As Boolean
    ''' <summary>
    ''' Reference audio as Single values. These are copied from the streamer's transmitted samples
    ''' in in-memory mode, or replaced by the packed reference path in file mode.
    ''' </summary>
    Private mPesqNumReferenceSamples As Integer
    Private mPesqReferenceSamples() As Single

    Private mPesqCalibrationRunning As Boolean
    ''' <summary>
    ''' Invalid until a Read*CalibrationResult call sets it. Both the auto and the manual paths
    ''' share this one field, and the Save methods require it to be Valid.
    ''' </summary>
    Private mPesqCalibrationStatus As PesqCalibrationStatus
    Private mPesqAutoCalibrationResults As MT8855xDriverAPI.PesqAutoCalResult
    Private mPesqManualCalibrationResults As MT8855xDriverAPI.PesqManualCalResult
    ''' <summary>
    ''' Recorded by the StartPesq*Calibration overloads. The Save methods use it to choose whether
    ''' output (DAC attenuation and range) or input (range) fields go to the calibration file.
    ''' </summary>
    Private mPesqCalibrationType As PesqCalibration.CalibrationType
    Private mPesqCalibrationInputSource As TestSetInputSource
    Private mPesqCalibrationOutputSource As TestSetOutputMode
    Private mPesqCalibrationFullScaleVoltage As UInt16

    ''' <summary>
    ''' Stores the connection and builds one AudioStreamer on it. That streamer is reused for every
    ''' PESQ measurement of this instance.
    ''' </summary>
    Public Sub New(ByRef usb As UsbConnection)
        mUsbConnection = usb

        mMeasRunning = False
        mMeasStopping = False

        mPassThroughIsCalibrated = False

        mPesqMeasurementEnabled = False
        mPesqMeasurementRunning = False
        mPesqAveragingEnabled = False
        mPesqAveragingNumber = 0

        mPesqCalibrationStatus = PesqCalibrationStatus.Invalid
        mPesqCalibrationRunning = False

        mPesqAudioStreamer = New AudioStreamer(usb)

        mPesqDegradedFile = Nothing
    End Sub

    ''' <summary>
    ''' The getter takes the same lock as the setter. Only this class can change the flag.
    ''' </summary>
    Public Property MeasRunning() As Boolean
        Get
            SyncLock (mMeasRunningLock)
                Return mMeasRunning
            End SyncLock
        End Get
        Private Set(ByVal value As Boolean)
            SyncLock (mMeasRunningLock)
                mMeasRunning = value
            End SyncLock
        End Set
    End Property

    Public Property PassThroughIsCalibrated() As Boolean
        Get
            Return (mPassThroughIsCalibrated)
        End Get
        Set(ByVal value As Boolean)
            mPassThroughIsCalibrated = value
        End Set
    End Property

    Public ReadOnly Property PesqMeasRunning() As Boolean
        Get
            Return (mPesqMeasurementRunning)
        End Get
    End Property

    Public Property PesqTxSignalCorrupted() As Boolean
        Get
            Return (mPesqTxSignalCorrupted)
        End Get
        Set(ByVal value As Boolean)
            mPesqTxSignalCorrupted = value
        End Set
    End Property

    Public Property PesqRxSignalCorrupted() As Boolean
        Get
            Return (mPesqRxSignalCorrupted)
        End Get
        Set(ByVal value As Boolean)
            mPesqRxSignalCorrupted = value
        End Set
    End Property

    Public Property PesqCalibrationRunning() As Boolean
        Get
            Return (mPesqCalibrationRunning)
        End Get
        Set(ByVal value As Boolean)
            mPesqCalibrationRunning = value
        End Set
    End Property

    Public Property PesqCalibrationStatus() As PesqCalibrationStatus
        Get
            Return (mPesqCalibrationStatus)
        End Get
        Set(ByVal value As PesqCalibrationStatus)
            mPesqCalibrationStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Valid only after ReadPesqAutoCalibrationResult has filled mPesqAutoCalibrationResults.
    ''' Before that it returns the structure's default value.
    ''' </summary>
    Public ReadOnly Property PesqAutoCalibrationLevelDifference() As Integer
        Get
            Return (mPesqAutoCalibrationResults.levelDifference)
        End Get
    End Property

    ''' <summary>
    ''' Setting a filename before StartPesqMeasurement selects file mode for the streamer and for
    ''' PerformPesqMeasurement. Nothing keeps in-memory mode.
    ''' </summary>
    Friend Property PesqDegradedFilename() As String
        Get
            Return (mPesqDegradedFile)
        End Get
        Set(ByVal value As String)
            mPesqDegradedFile = value
        End Set
    End Property

    Private Sub OnMeasurementsStarted()
        RaiseEvent MeasurementsStarted()
    End Sub

    ''' <summary>
    ''' Clears the PESQ, running and stopping flags before raising the event, so handlers already
    ''' see the idle state.
    ''' </summary>
    Private Sub OnMeasurementsStopped()
        mPesqMeasurementRunning = False
        mMeasRunning = False
        mMeasStopping = False

        RaiseEvent MeasurementsStopped()
    End Sub

    Private Sub OnMeasurementRoundComplete()
        RaiseEvent MeasurementRoundComplete()
    End Sub

    ''' <summary>
    ''' The Boolean tells handlers whether the auto or the manual calibration finished. In both
    ''' cases mPesqCalibrationRunning is cleared first, which unblocks the Read*CalibrationResult
    ''' methods.
    ''' </summary>
    Private Sub OnPesqCalibrationComplete(ByVal automaticCalibration As Boolean)
        mPesqCalibrationRunning = False

        RaiseEvent PesqCalibrationComplete(automaticCalibration)
    End Sub

    Private Sub OnPesqCalibrationStopped()
        mPesqCalibrationRunning = False

        RaiseEvent PesqCalibrationStopped()
    End Sub

    ''' <summary>
    ''' Maps a driver USB event id to the matching private raiser. Auto and manual calibration stops
    ''' share one handler. Ids not listed here are ignored.
    ''' </summary>
    Public Sub RaiseMeasurementEvents(ByVal eventId As MT8855xDriverAPI.UsbEventId)
        Select Case (eventId)
            Case MT8855xDriverAPI.UsbEventId.MeasurementsStarted
                OnMeasurementsStarted()
            Case MT8855xDriverAPI.UsbEventId.MeasurementsStopped
                OnMeasurementsStopped()
            Case MT8855xDriverAPI.UsbEventId.MeasurementRoundComplete
                OnMeasurementRoundComplete()
            Case MT8855xDriverAPI.UsbEventId.PesqAutoCalibrationComplete
                OnPesqCalibrationComplete(True)
            Case MT8855xDriverAPI.UsbEventId.PesqAutoCalibrationStopped
                OnPesqCalibrationStopped()
            Case MT8855xDriverAPI.UsbEventId.PesqManualCalibrationComplete
                OnPesqCalibrationComplete(False)
            Case MT8855xDriverAPI.UsbEventId.PesqManualCalibrationStopped
                OnPesqCalibrationStopped()
        End Select
    End Sub

    ''' <summary>
    ''' Caches the PESQ part of a new measurement configuration. The next Run* call uses it to check
    ''' the reference file, and StartPesqMeasurement uses it to set up streaming.
    ''' </summary>
    Public Sub Notify(ByVal sender As Object, ByVal e As MeasurementConfigurationUpdatedEventArgs)
        mPesqMeasurementEnabled = e.MeasurementConfig.pesqMeasurementEnabled
        mPesqReferenceFile = e.MeasurementConfig.pesqMeasurementConfiguration.referenceFilename
        ' The configured delay in seconds is converted into milliseconds and written into
        ' mPesqDelayTime, which is later handed to AudioStreamer.Start.
        Convert.SecondsToMilliseconds(e.MeasurementConfig.pesqMeasurementConfiguration.delayTime, mPesqDelayTime)
        mPesqAveragingEnabled = e.MeasurementConfig.pesqMeasurementConfiguration.averagingEnabled
        mPesqAveragingNumber = e.MeasurementConfig.pesqMeasurementConfiguration.averagingNumber
    End Sub

    ''' <summary>
    ''' Caches role, target and function. StartPesqMeasurement combines these three to choose the
    ''' analogue or Bluetooth transport for each direction.
    ''' </summary>
    Public Sub Notify(ByVal sender As Object, ByVal e As BluetoothProfileConfigurationUpdatedEventArgs)
        mTestSetRole = e.BluetoothProfileConfig.hsHfRole
        mDutMeasurementTarget = e.BluetoothProfileConfig.dutMeasurementTarget
        mTestSetFunction = e.BluetoothProfileConfig.testSetFunction
    End Sub

    ''' <summary>
    ''' Starts exactly one single-shot measurement. If the connection check fails, nothing is sent
    ''' and Success is returned.
    ''' </summary>
    Public Function RunMeasurementsOnce() As StatusCode
        ' Uses And rather than AndAlso, so CodeType is evaluated even when Connected is False.
        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            ' Refuses to start before any state changes when PESQ is enabled but the reference
            ' file is missing.
            If ((mPesqMeasurementEnabled = True) AndAlso (System.IO.File.Exists(mPesqReferenceFile) = False)) Then
                Return (StatusCode.FileDoesNotExist)
            End If

            ' Marks the run as started before the driver commands. Every failure path below resets
            ' it so a failed start never leaves MeasRunning True.
            MeasRunning = True
            mMeasStopping = False

            Dim status As MT8855xDriverAPI.UsbCmdStatusCode

            status = MT8855xDriverAPI.SetMeasurementMode(mUsbConnection.TestSetId, MT8855xDriverAPI.MeasMode.Singleshot)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                MeasRunning = False
                Return (StatusCode.TestSetCommsFailure)
            End If

            status = MT8855xDriverAPI.SetSingleShotMeasCount(mUsbConnection.TestSetId, 1)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                MeasRunning = False
                Return (StatusCode.TestSetCommsFailure)
            End If

            status = MT8855xDriverAPI.StartMeasurements(mUsbConnection.TestSetId)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                MeasRunning = False
                Return (StatusCode.TestSetCommsFailure)
            End If

            ' Waits up to one second for MeasurementsStartedEventRx to be called. Without that
            ' signal the start is reported as TimeOut even though StartMeasurements succeeded.
            Dim ret = mMeasStartedEventRx.WaitOne(1000)
            If (ret = False) Then
                MeasRunning = False
                Return (StatusCode.TimeOut)
            End If
        End If

        Return (StatusCode.Success)
    End Function

    ''' <summary>
    ''' Same sequence as RunMeasurementsOnce, but the single-shot count is the caller's value. A
    ''' Byte limits it to 0 to 255.
    ''' </summary>
    Public Function RunMeasurementsNTimes(ByVal numberOfMeas As Byte) As StatusCode
        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            If ((mPesqMeasurementEnabled = True) AndAlso (System.IO.File.Exists(mPesqReferenceFile) = False)) Then
                Return (StatusCode.FileDoesNotExist)
            End If

            MeasRunning = True
            mMeasStopping = False

            Dim status As MT8855xDriverAPI.UsbCmdStatusCode

            status = MT8855xDriverAPI.SetMeasurementMode(mUsbConnection.TestSetId, MT8855xDriverAPI.MeasMode.Singleshot)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                MeasRunning = False
                Return (StatusCode.TestSetCommsFailure)
            End If

            status = MT8855xDriverAPI.SetSingleShotMeasCount(mUsbConnection.TestSetId, numberOfMeas)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                MeasRunning = False
                Return (StatusCode.TestSetCommsFailure)
            End If

            status = MT8855xDriverAPI.StartMeasurements(mUsbConnection.TestSetId)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                MeasRunning = False
                Return (StatusCode.TestSetCommsFailure)
            End If

            Dim ret = mMeasStartedEventRx.WaitOne(1000)
            If (ret = False) Then
                MeasRunning = False
                Return (StatusCode.TimeOut)
            End If
        End If

        Return (StatusCode.Success)
    End Function

    ''' <summary>
    ''' Unlike the single-shot variants, the PESQ file check and the running flag come before the
    ''' connection check. A call on a disconnected test set therefore returns Success with
    ''' MeasRunning left True.
    ''' </summary>
    Public Function RunMeasurementsContinuous() As StatusCode
        If ((mPesqMeasurementEnabled = True) AndAlso (System.IO.File.Exists(mPesqReferenceFile) = False)) Then
            Return (StatusCode.FileDoesNotExist)
        End If

        MeasRunning = True
        mMeasStopping = False

        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            Dim status As MT8855xDriverAPI.UsbCmdStatusCode

            status = MT8855xDriverAPI.SetMeasurementMode(mUsbConnection.TestSetId, MT8855xDriverAPI.MeasMode.Continuous)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                MeasRunning = False
                Return (StatusCode.TestSetCommsFailure)
            End If

            status = MT8855xDriverAPI.StartMeasurements(mUsbConnection.TestSetId)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                MeasRunning = False
                Return (StatusCode.TestSetCommsFailure)
            End If

            Dim ret = mMeasStartedEventRx.WaitOne(1000)
            If (ret = False) Then
                MeasRunning = False
                Return (StatusCode.TimeOut)
            End If
        End If

        Return (StatusCode.Success)
    End Function

    ''' <summary>
    ''' Cancels any PESQ streaming, then asks the test set to stop and waits for the stop signal. A
    ''' timeout here still clears the running flags and the lock code; only a command failure
    ''' returns early.
    ''' </summary>
    Public Function StopMeasurements() As StatusCode
        Dim statusCode As StatusCode = StatusCode.Success

        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            ' The streamer is cancelled before the stop command, so no further audio is sent while
            ' the test set is shutting down its measurements.
            If (mPesqMeasurementRunning = True) Then
                mPesqAudioStreamer.Cancel()
                mPesqMeasurementRunning = False
            End If

            ' Set before the USB stop so that PESQ calls arriving from event handlers during the
            ' stop become no-ops.
            mMeasStopping = True


            Dim status As MT8855xDriverAPI.UsbCmdStatusCode

            status = MT8855xDriverAPI.StopMeasurements(mUsbConnection.TestSetId)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                MeasRunning = False
                Return (StatusCode.TestSetCommsFailure)
            End If

            ' Waits up to five seconds for MeasurementsStoppedEventRx. On timeout the method goes
            ' on clearing state and reports TimeOut instead of returning early.
            Dim ret = mMeasStoppedEventRx.WaitOne(5000)
            If (ret = False) Then
                statusCode = StatusCode.TimeOut
            End If

        End If

        MeasRunning = False
        mMeasStopping = False

        ' A new lock code must be read by the next StartPesqMeasurement before PesqToolRun can be
        ' called again.
        mPesqLockCode = 0

        Return (statusCode)
    End Function

    ''' <summary>
    ''' Starts pass-through calibration and waits up to ten seconds for
    ''' PassThroughCalibrationCompleteEventRx. The wait happens even if the command failed. A
    ''' timeout replaces a comms-failure status and clears PassThroughIsCalibrated; success does not
    ''' set that flag here.
    ''' </summary>
    Public Function CalibratePassThroughOutputLevel() As StatusCode
        Dim statusCode As StatusCode = StatusCode.Success

        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            Dim status As MT8855xDriverAPI.UsbCmdStatusCode

            status = MT8855xDriverAPI.PerformPassThroughCalibration(mUsbConnection.TestSetId)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                statusCode = StatusCode.TestSetCommsFailure
            End If

            Dim ret = mPassThroughCalibrationCompleteEventRx.WaitOne(10000)
            If (ret = False) Then
                statusCode = StatusCode.TimeOut
            End If
        End If

        If (statusCode = StatusCode.TimeOut) Then
            PassThroughIsCalibrated = False
        End If

        Return (statusCode)
    End Function

    ''' <summary>
    ''' These three methods only signal the wait handles. They are the counterpart to the WaitOne
    ''' calls in the Run*, Stop and calibration methods.
    ''' </summary>
    Public Sub MeasurementsStartedEventRx()
        mMeasStartedEventRx.Set()
    End Sub

    Public Sub MeasurementsStoppedEventRx()
        mMeasStoppedEventRx.Set()
    End Sub

    Public Sub PassThroughCalibrationCompleteEventRx()
        mPassThroughCalibrationCompleteEventRx.Set()
    End Sub

    ''' <summary>
    ''' Prepares and starts bidirectional PESQ audio streaming. It reads the lock code, resets the
    ''' corruption flags, picks the transports and, in in-memory mode, captures the transmitted
    ''' reference samples.
    ''' </summary>
    Public Function StartPesqMeasurement() As StatusCode
        ' Returns Success without starting anything if a stop is under way.
        If (mMeasStopping = True) Then
            Return (StatusCode.Success)
        End If

        Dim status As MT8855xDriverAPI.UsbCmdStatusCode
        ' The lock code is filled in through the ByRef argument and kept for the later PesqToolRun
        ' calls.
        status = MT8855xDriverAPI.ReadPesqLockCode(mUsbConnection.TestSetId, mPesqLockCode)
        If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
            Return (StatusCode.TestSetCommsFailure)
        End If
        mPesqTxSignalCorrupted = False
        mPesqRxSignalCorrupted = False
        mPesqRxMonoDualChannelAnalogue = False

        Dim txAudioDest As AudioStreamer.AudioTransport
        Dim rxAudioDest As AudioStreamer.AudioTransport
        ' For the audio gateway role, the DUT target picks the direction. Microphone transmits
        ' analogue and receives over Bluetooth. OneSpeaker and every other target transmit over
        ' Bluetooth and receive analogue. Any other role uses the test set function, where
        ' Analyser transmits analogue.
        If (mTestSetRole = HsHfTestSetRole.AudioGateway) Then
            If (mDutMeasurementTarget = DutMeasurementTarget.Microphone) Then
                txAudioDest = AudioStreamer.AudioTransport.Analogue
                rxAudioDest = AudioStreamer.AudioTransport.Bluetooth
            ElseIf (mDutMeasurementTarget = DutMeasurementTarget.OneSpeaker) Then
                txAudioDest = AudioStreamer.AudioTransport.Bluetooth
                rxAudioDest = AudioStreamer.AudioTransport.Analogue
            Else
                txAudioDest = AudioStreamer.AudioTransport.Bluetooth
                rxAudioDest = AudioStreamer.AudioTransport.Analogue
                ' Only this branch records dual-channel analogue reception. PerformPesqMeasurement
                ' reads the flag to choose separate left and right sample sets.
                mPesqRxMonoDualChannelAnalogue = True
            End If
        Else
            If (mTestSetFunction = TestSetFunction.Analyser) Then
                txAudioDest = AudioStreamer.AudioTransport.Analogue
                rxAudioDest = AudioStreamer.AudioTransport.Bluetooth
            Else
                txAudioDest = AudioStreamer.AudioTransport.Bluetooth
                rxAudioDest = AudioStreamer.AudioTransport.Analogue
            End If
        End If

        Dim streamStatus As AudioStreamer.Status
        ' Streaming uses 8 kHz mono, which matches the 8000 sample rate passed to PesqToolRun.
        streamStatus = mPesqAudioStreamer.Start(AudioStreamer.AudioStreamDirection.TxAndRx, txAudioDest, rxAudioDest, AudioStreamer.AudioSampleRate.Mono_8kHz, mPesqDelayTime, mPesqRxMonoDualChannelAnalogue, mPesqReferenceFile, mPesqDegradedFile)
        ' In in-memory mode the streamer's transmitted Short samples are widened element by
        ' element into Single, because PerformPesqMeasurement passes the reference as Single data.
        ' An empty sample array gives an empty reference array.
        If (mPesqDegradedFile Is Nothing) Then
            Dim refSamples() As Short = mPesqAudioStreamer.TransmittedSamples
            mPesqNumReferenceSamples = refSamples.Length

            ReDim mPesqReferenceSamples(mPesqNumReferenceSamples - 1)

            Dim indx As Integer
            For indx = 0 To mPesqNumReferenceSamples - 1
                mPesqReferenceSamples(indx) = refSamples(indx)
            Next
        End If

        ' A streamer failure is reported as AudioStreamTxFailed and leaves mPesqMeasurementRunning
        ' False.
        If (streamStatus <> AudioStreamer.Status.Success) Then
            Return (StatusCode.AudioStreamTxFailed)
        End If

        ' Set only after a successful start. StopMeasurements uses it to decide whether the
        ' streamer needs cancelling.
        mPesqMeasurementRunning = True

        Return (StatusCode.Success)
    End Function

    ''' <summary>
    ''' Pushes the next block of reference audio through the streamer. A failure ends the PESQ run
    ''' by clearing mPesqMeasurementRunning.
    ''' </summary>
    Public Function SendPesqMeasurementAudioSamples() As StatusCode
        If (mMeasStopping = True) Then
            Return (StatusCode.Success)
        End If

        Dim streamStatus As AudioStreamer.Status
        streamStatus = mPesqAudioStreamer.SendSamples()

        If (streamStatus <> AudioStreamer.Status.Success) Then
            mPesqMeasurementRunning = False
            Return (StatusCode.AudioStreamTxFailed)
        End If

        Return (StatusCode.Success)
    End Function

    ''' <summary>
    ''' Pulls received audio back from the streamer. Passing lastSet True marks the final block and
    ''' ends the PESQ run on success; any failure also ends it.
    ''' </summary>
    Public Function RecoverPesqMeasurementDegradedAudioSamples(ByVal lastSet As Boolean) As StatusCode
        Dim streamStatus As AudioStreamer.Status
        streamStatus = mPesqAudioStreamer.RecoverSamples(lastSet)

        If (streamStatus <> AudioStreamer.Status.Success) Then
            mPesqMeasurementRunning = False
            Return (StatusCode.AudioStreamTxFailed)
        End If

        If (lastSet = True) Then
            mPesqMeasurementRunning = False
        End If

        Return (StatusCode.Success)
    End Function

    ''' <summary>
    ''' Scores the recorded audio, applies averaging and quality checks, and fills results. pesqLock
    ''' is locked around each native PesqToolRun call so callers sharing one lock object never run
    ''' it at the same time. SendPesqMeasurementComplete is sent on every path, and any non-Success
    ''' return forces results.status to Invalid.
    ''' </summary>
    Public Function PerformPesqMeasurement(ByRef results As PesqMeasurementResult, ByRef avgComplete As Boolean, ByRef pesqLock As Object) As StatusCode
        avgComplete = False
        ' When either direction was marked corrupted, no scoring is done. Fixed placeholder values
        ' are returned with status Invalid, and the test set is still told the measurement is
        ' complete.
        If ((mPesqTxSignalCorrupted = True) OrElse (mPesqRxSignalCorrupted = True)) Then
            results.status = PesqMeasurementStatus.Invalid
            results.leftChannelPesqScore = -1
            results.leftChannelMosScore = 1
            results.rightChannelPesqScore = -1
            results.rightChannelMosScore = 1

            Dim status As MT8855xDriverAPI.UsbCmdStatusCode
            status = MT8855xDriverAPI.SendPesqMeasurementComplete(mUsbConnection.TestSetId)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return (StatusCode.TestSetCommsFailure)
            End If

            Return (StatusCode.Success)
        End If

        ' From here on, errors only change returnCode. The completion message after the Try block
        ' is always sent.
        Dim returnCode As StatusCode = StatusCode.Success

        Try
            Dim degLen As Integer
            Dim refSamples() As Single
            Dim degSamples() As Single
            ' In file mode, the reference and degraded paths are packed into Single arrays with a
            ' terminating null character, and both sample counts passed to PesqToolRun are zero.
            If (mPesqDegradedFile IsNot Nothing) Then
                mPesqReferenceSamples = ConvertStringToSingleArray(mPesqReferenceFile & ControlChars.NullChar)
                mPesqNumReferenceSamples = 0
                If (mPesqRxMonoDualChannelAnalogue = False) Then
                    degSamples = ConvertStringToSingleArray(mPesqDegradedFile & ControlChars.NullChar)
                    refSamples = Nothing
                Else
                    ' In dual-channel file mode the degraded file name gains _L and _R suffixes
                    ' before the extension. For example, rec.wav becomes rec_L.wav (sent as
                    ' degSamples) and rec_R.wav (sent as refSamples).
                    Dim dir As String = System.IO.Path.GetDirectoryName(mPesqDegradedFile)
                    Dim fn As String = System.IO.Path.GetFileNameWithoutExtension(mPesqDegradedFile)
                    Dim ext As String = System.IO.Path.GetExtension(mPesqDegradedFile)
                    Dim filenameL As String = System.IO.Path.Combine(dir, fn & "_L" & ext)
                    Dim filenameR As String = System.IO.Path.Combine(dir, fn & "_R" & ext)
                    degSamples = ConvertStringToSingleArray(filenameL & ControlChars.NullChar)
                    refSamples = ConvertStringToSingleArray(filenameR & ControlChars.NullChar)
                End If
                degLen = 0
            Else
                ' In mono in-memory mode only degSamples is filled. refSamples stays Nothing and
                ' is used only by the second PesqToolRun call, which this mode skips.
                If (mPesqRxMonoDualChannelAnalogue = False) Then
                    Dim degTemp() As Short = mPesqAudioStreamer.ReceivedSamples
                    degLen = degTemp.Length
                    ReDim degSamples(degLen - 1)
                    refSamples = Nothing
                    Dim indx As Integer
                    For indx = 0 To degLen - 1
                        degSamples(indx) = degTemp(indx)
                    Next
                Else
                    ' In dual-channel in-memory mode the left channel goes into degSamples and the
                    ' right channel into refSamples. The left length is used for both, so both
                    ' arrays are scored with degLen samples.
                    Dim degTempL() As Short = mPesqAudioStreamer.ReceivedMonoLeftSamples
                    Dim degTempR() As Short = mPesqAudioStreamer.ReceivedMonoRightSamples
                    degLen = degTempL.Length
                    ReDim degSamples(degLen - 1)
                    ReDim refSamples(degLen - 1)
                    Dim indx As Integer
                    For indx = 0 To degLen - 1
                        degSamples(indx) = degTempL(indx)
                        refSamples(indx) = degTempR(indx)
                    Next
                End If
            End If

            ' Managed copies of the level components that PesqToolRun writes into unmanaged
            ' memory, one array for each channel.
            Dim unalignedLevelComponentsL(PESQ_CAL_ABSOLUTE_MAX_LEVEL_DIFF - 1) As Single
            Dim unalignedLevelComponentsR(PESQ_CAL_ABSOLUTE_MAX_LEVEL_DIFF - 1) As Single
            ' Four bytes per Single: 100 slots need 400 bytes in each unmanaged buffer. The inner
            ' Finally frees both buffers.
            Dim numBytes As Integer = unalignedLevelComponentsL.Length * 4
            Dim buffPtr As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(numBytes)
            Dim buffPtrR As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(numBytes)
            Try
            Dim pesqRet As Integer = 0
            Dim measStatusL As PesqMeasurementStatus = PesqMeasurementStatus.OK
            Dim measStatusR As PesqMeasurementStatus = PesqMeasurementStatus.OK
            Dim pesqScore As Single
            Dim pesqOut1 As Single
            Dim pesqOut2 As Single
            Dim pesqOut3 As Single
            Dim mosScore As Single
            Dim numUnsuitableFrames As Integer

            Dim pesqScoreR As Single
            Dim pesqOut1R As Single
            Dim pesqOut2R As Single
            Dim pesqOut3R As Single
            Dim mosScoreR As Single
            Dim numUnsuitableFramesR As Integer
            ' Each native call passes the first element of the reference and degraded arrays
            ' together with their lengths. An empty array makes the (0) index throw, and the outer
            ' Catch turns that into Failed.
            SyncLock pesqLock
                PesqApi.PesqToolRun(mPesqReferenceSamples(0), mPesqNumReferenceSamples, degSamples(0), degLen, 8000, 0, pesqRet, pesqScore, pesqOut1, pesqOut2, buffPtr, pesqOut3, mosScore, numUnsuitableFrames, CInt(mPesqLockCode))
            End SyncLock
            ' The right channel is scored against the same reference only if the left run returned
            ' zero. A right-channel error then overwrites pesqRet and sends the whole measurement
            ' to the error mapping.
            If ((pesqRet = 0) AndAlso (mPesqRxMonoDualChannelAnalogue = True)) Then
                SyncLock pesqLock
                    PesqApi.PesqToolRun(mPesqReferenceSamples(0), mPesqNumReferenceSamples, refSamples(0), degLen, 8000, 0, pesqRet, pesqScoreR, pesqOut1R, pesqOut2R, buffPtrR, pesqOut3R, mosScoreR, numUnsuitableFramesR, CInt(mPesqLockCode))
                End SyncLock
            End If

            ' The level components are copied back only on success, because only then does the
            ' code rely on the buffer having been written.
            If (pesqRet = 0) Then
                System.Runtime.InteropServices.Marshal.Copy(buffPtr, unalignedLevelComponentsL, 0, unalignedLevelComponentsL.Length)

                ' Elements 4, 6, 9, 5 and 7 are passed as the reference count, degraded count,
                ' sample rate and the two speech-activity values. CInt rounds the first three to
                ' whole numbers.
                measStatusL = CheckPesqMeasurementQuality(CInt(unalignedLevelComponentsL(4)), CInt(unalignedLevelComponentsL(6)), CInt(unalignedLevelComponentsL(9)), unalignedLevelComponentsL(5), unalignedLevelComponentsL(7))

                ' With averaging off, each measurement stands alone and counts as complete
                ' immediately.
                If (mPesqAveragingEnabled = True) Then
                    PerformAveraging(pesqScore, mPesqAveragedScoreLeft, mPesqAveragingBufferLeft, mosScore, mMosAveragedScoreLeft, mMosAveragingBufferLeft, mPesqAveragingIndexLeft, mPesqAveragingNumber, mPesqAveragingCountLeft, mPesqAveragingCompleteLeft)
                Else
                    mPesqAveragedScoreLeft = pesqScore
                    mMosAveragedScoreLeft = mosScore
                    mPesqAveragingCompleteLeft = True
                End If

                If (mPesqRxMonoDualChannelAnalogue = True) Then
                    System.Runtime.InteropServices.Marshal.Copy(buffPtrR, unalignedLevelComponentsR, 0, unalignedLevelComponentsR.Length)

                    measStatusR = CheckPesqMeasurementQuality(CInt(unalignedLevelComponentsR(4)), CInt(unalignedLevelComponentsR(6)), CInt(unalignedLevelComponentsR(9)), unalignedLevelComponentsR(5), unalignedLevelComponentsR(7))


                    If (mPesqAveragingEnabled = True) Then
                        PerformAveraging(pesqScoreR, mPesqAveragedScoreRight, mPesqAveragingBufferRight, mosScoreR, mMosAveragedScoreRight, mMosAveragingBufferRight, mPesqAveragingIndexRight, mPesqAveragingNumber, mPesqAveragingCountRight, mPesqAveragingCompleteRight)
                    Else
                        mPesqAveragedScoreRight = pesqScoreR
                        mMosAveragedScoreRight = mosScoreR
                        mPesqAveragingCompleteRight = True
                    End If
                Else
                    ' In mono mode the right-channel scores are reported as zero and marked
                    ' complete, so avgComplete depends only on the left channel.
                    mPesqAveragedScoreRight = 0
                    mMosAveragedScoreRight = 0
                    mPesqAveragingCompleteRight = True
                End If

                ' A left-channel quality problem takes priority. Otherwise the right status is
                ' reported, and in mono mode that is still the OK it started with.
                If (measStatusL <> PesqMeasurementStatus.OK) Then
                    results.status = measStatusL
                Else
                    results.status = measStatusR
                End If
                ' Scores are rounded to two decimals with midpoint away from zero, for example
                ' 3.125 becomes 3.13.
                results.leftChannelPesqScore = CSng(Math.Round(mPesqAveragedScoreLeft, 2, MidpointRounding.AwayFromZero))
                results.rightChannelPesqScore = CSng(Math.Round(mPesqAveragedScoreRight, 2, MidpointRounding.AwayFromZero))
                results.leftChannelMosScore = CSng(Math.Round(mMosAveragedScoreLeft, 2, MidpointRounding.AwayFromZero))
                results.rightChannelMosScore = CSng(Math.Round(mMosAveragedScoreRight, 2, MidpointRounding.AwayFromZero))
                ' True only once both channels have filled their averaging windows, or straight
                ' away when averaging is off.
                avgComplete = (mPesqAveragingCompleteLeft And mPesqAveragingCompleteRight)
            Else
                ' Non-zero native return codes are mapped to FileDataInvalid or Failed. Any code
                ' not listed also gives Failed.
                Select Case (pesqRet)
                    Case &H1010181
                        returnCode = StatusCode.Failed
                    Case &H1010191
                        returnCode = StatusCode.FileDataInvalid
                    Case &H1010194
                        returnCode = StatusCode.FileDataInvalid
                    Case &H1010101
                        returnCode = StatusCode.FileDataInvalid
                    Case &H1010111
                        returnCode = StatusCode.Failed
                    Case &H1010112
                        returnCode = StatusCode.Failed
                    Case Else
                        returnCode = StatusCode.Failed
                End Select
            End If

            Finally
                System.Runtime.InteropServices.Marshal.FreeHGlobal(buffPtr)
                System.Runtime.InteropServices.Marshal.FreeHGlobal(buffPtrR)
            End Try

        Catch ex As AccessViolationException
            ' An access violation from the native call is caught on its own, and like any other
            ' exception it becomes Failed, so the completion message below is still sent.
            returnCode = StatusCode.Failed

        Catch ex As Exception
            returnCode = StatusCode.Failed
        End Try

        Dim usbStatus As MT8855xDriverAPI.UsbCmdStatusCode
        ' Sent on every non-corrupted path, including after exceptions. A USB failure here
        ' overrides any earlier return code.
        usbStatus = MT8855xDriverAPI.SendPesqMeasurementComplete(mUsbConnection.TestSetId)

        If (usbStatus <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
            returnCode = StatusCode.TestSetCommsFailure
        End If

        If (returnCode <> StatusCode.Success) Then
            results.status = PesqMeasurementStatus.Invalid
        End If

        Return (returnCode)
    End Function

    ''' <summary>
    ''' The two overloads differ only in which source they record and which calibration type they
    ''' set. Both then start the auto calibration through StartPesqAutoCal.
    ''' </summary>
    Public Function StartPesqAutoCalibration(ByVal outputSource As TestSetOutputMode) As StatusCode
        mPesqCalibrationType = PesqCalibration.CalibrationType.analogueOutput
        mPesqCalibrationOutputSource = outputSource

        Dim st As StatusCode = StartPesqAutoCal()
        Return (st)
    End Function

    Public Function StartPesqAutoCalibration(ByVal inputSource As TestSetInputSource) As StatusCode
        mPesqCalibrationType = PesqCalibration.CalibrationType.analogueInput
        mPesqCalibrationInputSource = inputSource

        Dim st As StatusCode = StartPesqAutoCal()
        Return (st)
    End Function

    ''' <summary>
    ''' The status starts as Invalid and becomes Valid only when results are read while calibration
    ''' is not running and the level difference is within limits. If the connection check fails, the
    ''' status stays Invalid and Success is still returned.
    ''' </summary>
    Public Function ReadPesqAutoCalibrationResult() As StatusCode
        mPesqCalibrationStatus = PesqCalibrationStatus.Invalid

        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            ' Reading while a calibration is still running is refused. The flag is cleared only by
            ' the calibration complete or stopped events.
            If (mPesqCalibrationRunning = True) Then
                mPesqCalibrationStatus = PesqCalibrationStatus.Failed
                Return (StatusCode.NotAllowed)
            End If
            Dim status As MT8855xDriverAPI.UsbCmdStatusCode
            status = MT8855xDriverAPI.ReadPesqAutoCalibrationResults(mUsbConnection.TestSetId, mPesqAutoCalibrationResults)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                mPesqCalibrationStatus = PesqCalibrationStatus.Failed
                Return (StatusCode.TestSetCommsFailure)
            End If
            ' The bound is inclusive in both directions. For example, a level difference of -100
            ' is Valid, while 101 or -120 gives LevelDifferenceTooGreat.
            If (Math.Abs(mPesqAutoCalibrationResults.levelDifference) <= PESQ_CAL_ABSOLUTE_MAX_LEVEL_DIFF) Then
                mPesqCalibrationStatus = PesqCalibrationStatus.Valid
            Else
                mPesqCalibrationStatus = PesqCalibrationStatus.LevelDifferenceTooGreat
            End If
        End If

        Return (StatusCode.Success)
    End Function

    Public Function StopPesqAutoCalibration() As StatusCode
        Dim statusCode As StatusCode = StatusCode.Success

        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            Dim status As MT8855xDriverAPI.UsbCmdStatusCode
            status = MT8855xDriverAPI.StopPesqAutoCalibration(mUsbConnection.TestSetId)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                statusCode = StatusCode.TestSetCommsFailure
            End If
        End If

        Return (statusCode)
    End Function

    ''' <summary>
    ''' Writes only a calibration whose status is Valid. The last StartPesqAutoCalibration overload
    ''' called decides which result fields are saved.
    ''' </summary>
    Public Function SavePesqAutoCalibration(ByVal calFilename As String) As StatusCode
        Dim statusCode As StatusCode = StatusCode.Success

        If (mPesqCalibrationStatus <> PesqCalibrationStatus.Valid) Then
            Return (StatusCode.FileDataInvalid)
        End If

        Dim calibrationFile As PesqCalibration

        ' Output calibrations save the output source with the DAC attenuation and output range.
        ' Input calibrations save the input source and input range.
        If (mPesqCalibrationType = PesqCalibration.CalibrationType.analogueOutput) Then
            calibrationFile = New PesqCalibration(mPesqCalibrationOutputSource, mPesqAutoCalibrationResults.outputDacAtten, mPesqAutoCalibrationResults.outputRange)
        Else
            calibrationFile = New PesqCalibration(mPesqCalibrationInputSource, mPesqAutoCalibrationResults.inputRange)
        End If

        statusCode = calibrationFile.WriteCalibrationFile(calFilename)
        Return (statusCode)
    End Function

    ''' <summary>
    ''' Same pattern as the auto overloads, but the full-scale voltage in millivolts is stored and
    ''' sent with the manual start command.
    ''' </summary>
    Public Function StartPesqManualCalibration(ByVal outputSource As TestSetOutputMode, ByVal fullScaleVoltagemV As UInt16) As StatusCode
        mPesqCalibrationType = PesqCalibration.CalibrationType.analogueOutput
        mPesqCalibrationOutputSource = outputSource
        mPesqCalibrationFullScaleVoltage = fullScaleVoltagemV

        Dim st As StatusCode = StartPesqManualCal()
        Return (st)
    End Function

    Public Function StartPesqManualCalibration(ByVal inputSource As TestSetInputSource, ByVal fullScaleVoltagemV As UInt16) As StatusCode
        mPesqCalibrationType = PesqCalibration.CalibrationType.analogueInput
        mPesqCalibrationInputSource = inputSource
        mPesqCalibrationFullScaleVoltage = fullScaleVoltagemV

        Dim st As StatusCode = StartPesqManualCal()
        Return (st)
    End Function

    ''' <summary>
    ''' Unlike the auto result, a successful read is marked Valid with no level-difference check.
    ''' </summary>
    Public Function ReadPesqManualCalibrationResult() As StatusCode
        mPesqCalibrationStatus = PesqCalibrationStatus.Invalid

        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            If (mPesqCalibrationRunning = True) Then
                mPesqCalibrationStatus = PesqCalibrationStatus.Failed
                Return (StatusCode.NotAllowed)
            End If
            Dim status As MT8855xDriverAPI.UsbCmdStatusCode
            status = MT8855xDriverAPI.ReadPesqManualCalibrationResults(mUsbConnection.TestSetId, mPesqManualCalibrationResults)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                mPesqCalibrationStatus = PesqCalibrationStatus.Failed
                Return (StatusCode.TestSetCommsFailure)
            End If
            ' This shared status field is what SavePesqManualCalibration checks. An earlier auto
            ' result that was marked Valid would also pass that check.
            mPesqCalibrationStatus = PesqCalibrationStatus.Valid
        End If

        Return (StatusCode.Success)
    End Function

    Public Function StopPesqManualCalibration() As StatusCode
        Dim statusCode As StatusCode = StatusCode.Success

        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            Dim status As MT8855xDriverAPI.UsbCmdStatusCode
            status = MT8855xDriverAPI.StopPesqManualCalibration(mUsbConnection.TestSetId)
            If (status <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                statusCode = StatusCode.TestSetCommsFailure
            End If
        End If

        Return (statusCode)
    End Function

    Public Function SavePesqManualCalibration(ByVal calFilename As String) As StatusCode
        Dim statusCode As StatusCode = StatusCode.Success

        If (mPesqCalibrationStatus <> PesqCalibrationStatus.Valid) Then
            Return (StatusCode.FileDataInvalid)
        End If

        Dim calibrationFile As PesqCalibration

        If (mPesqCalibrationType = PesqCalibration.CalibrationType.analogueOutput) Then
            calibrationFile = New PesqCalibration(mPesqCalibrationOutputSource, mPesqManualCalibrationResults.outputDacAtten, mPesqManualCalibrationResults.outputRange)
        Else
            calibrationFile = New PesqCalibration(mPesqCalibrationInputSource, mPesqManualCalibrationResults.inputRange)
        End If

        statusCode = calibrationFile.WriteCalibrationFile(calFilename)
        Return (statusCode)
    End Function

    ''' <summary>
    ''' The running flag is set only when the start command succeeds, so a failed start never blocks
    ''' ReadPesqAutoCalibrationResult.
    ''' </summary>
    Private Function StartPesqAutoCal() As StatusCode
        Dim statusCode As StatusCode = StatusCode.Success

        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            Dim status As MT8855xDriverAPI.UsbCmdStatusCode
            status = MT8855xDriverAPI.StartPesqAutoCalibration(mUsbConnection.TestSetId)
            If (status = MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                mPesqCalibrationRunning = True
            Else
                statusCode = StatusCode.TestSetCommsFailure
            End If
        End If

        Return (statusCode)
    End Function

    Private Function StartPesqManualCal() As StatusCode
        Dim statusCode As StatusCode = StatusCode.Success

        If (mUsbConnection.Connected And (CodeType(mUsbConnection.TestSetId) = 77)) Then
            Dim status As MT8855xDriverAPI.UsbCmdStatusCode
            status = MT8855xDriverAPI.StartPesqManualCalibration(mUsbConnection.TestSetId, mPesqCalibrationFullScaleVoltage)
            If (status = MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                mPesqCalibrationRunning = True
            Else
                statusCode = StatusCode.TestSetCommsFailure
            End If
        End If

        Return (statusCode)
    End Function

    ''' <summary>
    ''' Packs the ASCII bytes of a string four at a time into Singles, zero-padding the last one, so
    ''' a path can travel in a Single array argument. For example, a 7-character string gives two
    ''' Singles: bytes 0 to 3, then bytes 4 to 6 plus one zero byte.
    ''' </summary>
    Private Function ConvertStringToSingleArray(ByVal inStr As String) As Single()
        Dim inBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(inStr)
        Dim numSingleBytes As Integer
        Dim i As Integer
        Dim j As Integer

        ' This is a ceiling division of the character count by four, for example 8 characters give
        ' 2 elements and 9 give 3. ASCII encoding yields one byte per character, so the byte count
        ' matches.
        numSingleBytes = (inStr.Length \ 4)
        If ((inStr.Length Mod 4) <> 0) Then
            numSingleBytes = numSingleBytes + 1
        End If

        Dim singleArray(numSingleBytes - 1) As Single
        Dim temp As ByteSingleUnion

        ' Fills every element except the last. The last element is always built by the Select
        ' below, whether or not the length divides evenly.
        For i = 0 To numSingleBytes - 2
            j = i * 4
            temp.byteVal1 = inBytes(j)
            temp.byteVal2 = inBytes(j + 1)
            temp.byteVal3 = inBytes(j + 2)
            temp.byteVal4 = inBytes(j + 3)

            singleArray(i) = temp.singleVal
        Next

        ' j points one past the final byte, so the remainder cases count back from the end of the
        ' string.
        j = inStr.Length

        ' With a remainder of 0 (Case Else), the last element takes the final four bytes. For
        ' example, an 8-character string sets element 0 in the loop and element 1 from bytes 4 to
        ' 7.
        Select Case (inStr.Length Mod 4)
            Case 3
                temp.byteVal1 = inBytes(j - 3)
                temp.byteVal2 = inBytes(j - 2)
                temp.byteVal3 = inBytes(j - 1)
                temp.byteVal4 = 0
            Case 2
                temp.byteVal1 = inBytes(j - 2)
                temp.byteVal2 = inBytes(j - 1)
                temp.byteVal3 = 0
                temp.byteVal4 = 0
            Case 1
                temp.byteVal1 = inBytes(j - 1)
                temp.byteVal2 = 0
                temp.byteVal3 = 0
                temp.byteVal4 = 0
            Case Else
                temp.byteVal1 = inBytes(j - 4)
                temp.byteVal2 = inBytes(j - 3)
                temp.byteVal3 = inBytes(j - 2)
                temp.byteVal4 = inBytes(j - 1)
        End Select

        singleArray(numSingleBytes - 1) = temp.singleVal

        Return (singleArray)
    End Function

    ''' <summary>
    ''' Keeps a running mean until avgLimit values have been seen, then turns it into a sliding mean
    ''' over a ring buffer. avgCompletion is set once the first avgLimit values have been seen,
    ''' since avgIndex first reaches avgLimit then.
    ''' </summary>
    Private Sub PerformAveraging(ByVal newPesqValue As Single, ByRef avgPesqValue As Single, ByRef avgPesqBuff() As Single, ByVal newMosValue As Single, ByRef avgMosValue As Single, ByRef avgMosBuff() As Single, ByRef avgIndex As Integer, ByVal avgLimit As Integer, ByRef avgCounter As Integer, ByRef avgCompletion As Boolean)
        Dim divisor As Single

        Dim avgPesqBuffCurrVal As Single
        Dim avgMosBuffCurrVal As Single

        avgPesqBuffCurrVal = avgPesqBuff(avgIndex)
        avgMosBuffCurrVal = avgMosBuff(avgIndex)

        ' While the window is filling, the mean is updated incrementally. On the first value after
        ' a reset the divisor is 1, so any old average is multiplied by zero and replaced.
        If (avgCounter < avgLimit) Then
            avgCounter += 1
            divisor = avgCounter
            ' With a limit of 3, the values 2, 3 and 4 give averages of 2, 2.5 and 3.
            avgPesqValue = (avgPesqValue * (divisor - 1) + newPesqValue) / divisor
            avgMosValue = (avgMosValue * (divisor - 1) + newMosValue) / divisor
        Else
            ' Once the window is full, the oldest stored value is swapped out for the new one.
            ' Continuing the example, adding 5 over the stored 2 gives 3 - 2/3 + 5/3 = 4, which is
            ' the mean of 3, 4 and 5.
            divisor = avgCounter
            avgPesqValue = (avgPesqValue - (avgPesqBuffCurrVal / divisor) + (newPesqValue / divisor))
            avgMosValue = (avgMosValue - (avgMosBuffCurrVal / divisor) + (newMosValue / divisor))
        End If

        avgPesqBuff(avgIndex) = newPesqValue
        avgMosBuff(avgIndex) = newMosValue

        ' The index wraps to 0 at avgLimit, so only the first avgLimit slots of the 128-entry
        ' buffers are used.
        avgIndex += 1
        If (avgIndex >= avgLimit) Then
            avgCompletion = True
            avgIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first failure, so a signal with several
    ''' problems reports only the earliest one. The Integer divisions below use VB's "/" and produce
    ''' Double results.
    ''' </summary>
    Private Function CheckPesqMeasurementQuality(ByVal numReferenceSamples As Integer, ByVal numDegradedSamples As Integer, ByVal sampleRate As Integer, ByVal referenceSpeechActivity As Single, ByVal degradedSpeechActivity As Single) As PesqMeasurementStatus
        'Audio signal recorded from the DAI or IIS Input must not be longer than 35 seconds – else IPcore might crash with exit code 0xC0000005. 
        'Audio input signal must have maximum 960.000 samples.
        If (numReferenceSamples > 960000) Then
            Return (PesqMeasurementStatus.TooManyReferenceAudioSamples)
        End If

        If (numDegradedSamples > 960000) Then
            Return (PesqMeasurementStatus.TooManyDegradedAudioSamples)
        End If

        ' For example, 300000 reference samples at 8000 Hz last 37.5 seconds, which exceeds 35 and
        ' gives ReferenceAudioTooLong.
        If ((numReferenceSamples / sampleRate) > 35) Then
            Return (PesqMeasurementStatus.ReferenceAudioTooLong)
        End If

        'Difference between reference and degraded speech activity must not be greater than 0.2.
        If (Math.Abs(referenceSpeechActivity - degradedSpeechActivity) > 0.2F) Then
            Return (PesqMeasurementStatus.DifferenceInSpeechActivityTooGreat)
        End If

        'Difference between length of audio samples must not be greater than 20% in after both are aligned.
        If (Math.Abs((numReferenceSamples - numDegradedSamples) / numReferenceSamples) > 0.2) Then
            ' The length check is relative to the reference length, for example 100000 reference
            ' samples against 125000 degraded gives 0.25 and fails. A zero reference count divides
            ' by zero as a Double and also fails this check.
            Return (PesqMeasurementStatus.DifferenceInAudioLengthTooGreat)
        End If

        'Reference speech activity must be between 0.35 and 0.85 to obtain reliable results
        If (referenceSpeechActivity <= 0.35F) Then
            Return (PesqMeasurementStatus.ReferenceSpeechActivityTooLow)
        End If
        If (referenceSpeechActivity >= 0.85F) Then
            Return (PesqMeasurementStatus.ReferenceSpeechActivityTooHigh)
        End If

        'Degraded speech activity must be between 0.35 and 0.85 to obtain reliable results
        If (degradedSpeechActivity <= 0.35F) Then
            Return (PesqMeasurementStatus.DegradedSpeechActivityTooLow)
        End If
        If (degradedSpeechActivity >= 0.85F) Then
            Return (PesqMeasurementStatus.DegradedSpeechActivityTooHigh)
        End If

        Return (PesqMeasurementStatus.OK)
    End Function

    ''' <summary>
    ''' Restarts both channels' averaging windows. With the counters at zero, the next
    ''' PerformAveraging call replaces the averages outright, and the stored values are not
    ''' subtracted until each window has been refilled.
    ''' </summary>
    Friend Sub ResetAveraging()
        mPesqAveragedScoreLeft = 0
        mPesqAveragedScoreRight = 0

        mPesqAveragingCompleteLeft = False
        mPesqAveragingCompleteRight = False
        mPesqAveragingCountLeft = 0
        mPesqAveragingCountRight = 0
        mPesqAveragingIndexLeft = 0
        mPesqAveragingIndexRight = 0

        Dim indx As Integer
        For indx = 0 To mPesqAveragingBufferLeft.Length - 1
            mPesqAveragingBufferLeft(indx) = 0
            mPesqAveragingBufferRight(indx) = 0
        Next
    End Sub
End Class
