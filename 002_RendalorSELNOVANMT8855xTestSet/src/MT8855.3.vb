' Turns queued instrument events into class events, forwards events from internal components,
' chooses which stored configuration objects are current, and loads BC05 firmware. A background
' worker fills mTestSetEvents and mNumberOfTestSetEvents; RaiseTestSetEvents empties that queue
' under mTestSetEventsLock and then sets mEventsRaised under mEventsRaisedLock. Which profile,
' test set and measurement objects are current depends on whether Bluetooth is enabled, on
' pass-through and on the profile type. PresetSettings updates the Bluetooth profile first, then
' the test set configuration, then the measurement configuration, because each later choice reads
' the object chosen before it.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Resources
Imports Rendalor.SELNOVAN.FirmwareUpdate.FirmwareUpdater
Imports Rendalor.SELNOVAN.MT8855x.Driver
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI
Imports Rendalor.SELNOVAN.MT8855x.Driver.Internal
Partial Public Class MT8855
    Implements IDisposable



    'Support Measurement events 

    ''' <summary>
    ''' Raise events from Measurement interrupts queued by the BackgroundWorker
    ''' </summary>
    Private Sub RaiseTestSetEvents()
        Dim index As Integer

        ' The lock is held for the whole dispatch and for the reset of the count, so any other
        ' code taking mTestSetEventsLock cannot change the queue or its count partway through a
        ' batch.
        SyncLock mTestSetEventsLock
            ' Only the first mNumberOfTestSetEvents entries are dispatched; array entries beyond
            ' that count are ignored.
            For index = 0 To mNumberOfTestSetEvents - 1
                Dim tsEvent As AudioTestSetEvent = mTestSetEvents(index)
                ' Connection-related ids go to mConnectionControl with the id and status code, and
                ' measurement start, stop, round and PESQ calibration ids go to
                ' mMeasurementControl with the id. Data availability goes to mMeasurementResults,
                ' which needs no id.
                Select Case tsEvent.id
                    Case UsbEventId.InquiryProgress
                        ' Inquiry progress passes only the status code, unlike the other
                        ' connection events, which also pass the id.
                        mConnectionControl.RaiseInquiryEvent(tsEvent.statusCode)

                    Case UsbEventId.ConnectionComplete
                        mConnectionControl.RaiseConnectionEvent(tsEvent.id, tsEvent.statusCode)

                    Case UsbEventId.DisconnectionComplete
                        mConnectionControl.RaiseConnectionEvent(tsEvent.id, tsEvent.statusCode)

                    Case UsbEventId.BluetoothConnectionFailed
                        mConnectionControl.RaiseConnectionEvent(tsEvent.id, tsEvent.statusCode)

                    Case UsbEventId.PairingComplete
                        mConnectionControl.RaiseConnectionEvent(tsEvent.id, tsEvent.statusCode)

                    Case UsbEventId.UnpairingComplete
                        mConnectionControl.RaiseConnectionEvent(tsEvent.id, tsEvent.statusCode)

                    Case UsbEventId.MeasurementDataAvailable
                        mMeasurementResults.RaiseMeasurementEvents()

                    Case UsbEventId.MeasurementsStarted
                        mMeasurementControl.RaiseMeasurementEvents(tsEvent.id)

                    Case UsbEventId.MeasurementsStopped
                        mMeasurementControl.RaiseMeasurementEvents(tsEvent.id)

                    ' This id and the other empty cases below are accepted but raise nothing.
                    Case UsbEventId.PassThroughCalibrationComplete

                    Case UsbEventId.Bc05ConnectionTimeOut
                        ' A BC05 connection timeout becomes a status report that carries a fixed
                        ' numeric code instead of a StatusReportType member.
                        RaiseEvent TestSetStatusReport(Me, New TestSetStatusReportEventArgs(56UI))

                    Case UsbEventId.ProfileConfigurationComplete

                    Case UsbEventId.CallAlert
                        mConnectionControl.RaiseConnectionEvent(tsEvent.id, tsEvent.statusCode)

                    Case UsbEventId.AnalogueOutputLevellingStatus
                        ' For levelling events, the status code EvInqAddrAvailable selects the
                        ' unlevelled report and EvInqNameAvailable selects the low-load report;
                        ' any other status code raises nothing.
                        Select Case tsEvent.statusCode
                            Case UsbEventStatusCode.EvInqAddrAvailable
                                RaiseEvent TestSetStatusReport(Me, New TestSetStatusReportEventArgs(TestSetStatusReportEventArgs.StatusReportType.AnalogueOutputUnlevelled))
                            Case UsbEventStatusCode.EvInqNameAvailable
                                RaiseEvent TestSetStatusReport(Me, New TestSetStatusReportEventArgs(TestSetStatusReportEventArgs.StatusReportType.AnalogueOutputLoadLow))

                        End Select

                    Case UsbEventId.DutConnectionRequestReceived
                        mConnectionControl.RaiseConnectionEvent(tsEvent.id, tsEvent.statusCode)

                    Case UsbEventId.MeasurementRoundComplete
                        mMeasurementControl.RaiseMeasurementEvents(tsEvent.id)

                    Case UsbEventId.StartPesqMeasurement

                    Case UsbEventId.ReadyForAudioSamples

                    Case UsbEventId.AudioSamplesAvailable
                        ' The PESQ result event fires once for each time
                        ' mRaisePesqResultsAvailableEvent is set. Clearing the flag means later
                        ' samples-available events with the same status raise nothing until the
                        ' flag is set again.
                        If tsEvent.statusCode = UsbEventStatusCode.EvInqNameAvailable AndAlso mRaisePesqResultsAvailableEvent Then
                            mMeasurementResults.RaisePesqMeasurementEvent()
                            mRaisePesqResultsAvailableEvent = False
                        End If

                    Case UsbEventId.AudioStreamCorrupt

                    Case UsbEventId.PesqAutoCalibrationComplete
                        mMeasurementControl.RaiseMeasurementEvents(tsEvent.id)

                    Case UsbEventId.PesqAutoCalibrationStopped
                        mMeasurementControl.RaiseMeasurementEvents(tsEvent.id)

                    Case UsbEventId.PesqManualCalibrationComplete
                        mMeasurementControl.RaiseMeasurementEvents(tsEvent.id)

                    Case UsbEventId.PesqManualCalibrationStopped
                        mMeasurementControl.RaiseMeasurementEvents(tsEvent.id)

                    ' Unrecognised ids are dropped without any event.
                    Case Else
                End Select
            Next
            ' Resetting the count inside the same lock starts the next batch at index 0, so no
            ' event is dispatched twice.
            mNumberOfTestSetEvents = 0
            'Flag that we should be ready to raise the class event
            SyncLock mEventsRaisedLock
                ' mEventsRaisedLock is taken while mTestSetEventsLock is still held; other code
                ' that takes both locks should take them in this order to avoid deadlock.
                mEventsRaised = True
            End SyncLock
        End SyncLock
    End Sub


    ''' <summary>
    ''' Initalises and starts the backgroundworker
    ''' </summary>
    Private Sub StartBackGroundWorker()


        'Setup the BackgroundWorker
        mTestSetEventBackgroundWorker = New BackgroundWorker
        ' Cancellation support is required because StopBackGroundWorker calls CancelAsync.
        ' Progress reporting is how the worker thread reaches the ProgressChanged handler, which
        ' runs on the creating thread when a synchronization context exists.
        mTestSetEventBackgroundWorker.WorkerSupportsCancellation = True
        mTestSetEventBackgroundWorker.WorkerReportsProgress = True
        AddHandler mTestSetEventBackgroundWorker.DoWork, AddressOf TestSetEventBackgroundWorkerDoWorkEventHandlingMethod
        AddHandler mTestSetEventBackgroundWorker.ProgressChanged, AddressOf TestSetEventBackgroundWorkerUpdateProgressEventHandlingMethod
        ' Cleared for every new worker so a disconnect request left from an earlier error stop
        ' does not carry over.
        mBackgroundWorkerShouldDisconnect = False

        ' Set before RunWorkerAsync, while no worker thread is running yet. This puts the worker
        ' in the same state RaiseTestSetEvents leaves after finishing a batch.
        mEventsRaised = True
        ' A fresh BackgroundWorker is created on each call, so RunWorkerAsync is never called on a
        ' worker that is already busy.
        mTestSetEventBackgroundWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Stops the backgroundworker
    ''' </summary>
    ''' <param name="disconnect">Specifies if we should disconnect the usb connection 
    ''' when the thread has exited. Disconnection is necessary if the backgroundworker have
    ''' stopped due to an error </param>
    Friend Sub StopBackGroundWorker(ByVal disconnect As Boolean)


        ' counter counts 100 ms sleeps, and 20 of them limit the wait.
        Dim counter As Integer = 0
        ' Returns at once if no worker was ever started.
        If Not IsNothing(mTestSetEventBackgroundWorker) Then
            ' Stored before CancelAsync so the worker can read the choice when it notices the
            ' cancellation.
            mBackgroundWorkerShouldDisconnect = disconnect
            ' CancelAsync only sets CancellationPending; the wait below ends early only when
            ' mTestSetEventBackgroundWorkerExited becomes True.
            mTestSetEventBackgroundWorker.CancelAsync()
            ' The caller blocks for up to 20 × 100 ms, about 2 s, and after that returns even if
            ' the worker is still running.
            While (mTestSetEventBackgroundWorkerExited = False And counter < 20) '2 seconds timeout, few events rarely seen to remain unpicked so just abort
                Threading.Thread.Sleep(100)

                counter = counter + 1
            End While
        End If
    End Sub


#Region "Strongly typed delegates for event handlers"

    ''' <summary>
    ''' Each handler in this region is wired to an internal component's event and passes its
    ''' EventArgs, or no arguments, to the matching On method, discarding the component's sender.
    ''' </summary>
    Private Sub ApplicableMeasurementsChangedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnApplicableMeasurementsChanged(e)
    End Sub

    Private Sub DutInitiatedConnectionRequestEventHandlingMethod(ByVal sender As Object, ByVal e As DutInitiatedConnectionRequestEventArgs)
        OnDutInitiatedConnectionRequest(e)
    End Sub

    Private Sub BluetoothConnectionUpdateEventHandlingMethod(ByVal sender As Object, ByVal e As BluetoothConnectionUpdateEventArgs)
        OnBluetoothConnectionUpdate(e)
    End Sub

    Private Sub BluetoothInquiryUpdateEventHandlingMethod(ByVal sender As Object, ByVal e As BluetoothInquiryUpdateEventArgs)
        OnBluetoothInquiryUpdate(e)
    End Sub

    Private Sub DutBluetoothInfoUpdateEventHandlingMethod(ByVal sender As Object, ByVal e As DutBluetoothInfoUpdateEventArgs)
        OnDutBluetoothInfoUpdate(e)
    End Sub

    Private Sub FFTMeasusurementResultsUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnFFTMeasusurementResultsUpdated(e)
    End Sub

    Private Sub LevelMeasurementResultsUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnLevelMeasurementResultUpdated(e)
    End Sub

    Private Sub MeasurementsStartedEventHandlingMethod()
        OnMeasurementsStarted()
    End Sub

    Private Sub MeasurementsStoppedEventHandlingMethod()
        OnMeasurementsStopped()
    End Sub

    Private Sub MeasurementRoundCompleteEventHandlingMethod()
        OnMeasurementRoundComplete()
    End Sub

    ''' <summary>
    ''' automaticCalibration passes on whether the completed PESQ calibration was automatic or
    ''' manual.
    ''' </summary>
    Private Sub PesqCalibrationCompleteEventHandlingMethod(automaticCalibration As Boolean)
        OnPesqCalibrationComplete(automaticCalibration)
    End Sub

    Private Sub PesqCalibrationStoppedEventHandlingMethod()
        OnPesqCalibrationStopped()
    End Sub

    Private Sub ThdPlusNMeasurementResultsUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnThdPlusNMeasurementResultUpdated(e)
    End Sub
    Private Sub ThdMeasurementResultsUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnThdMeasurementResultUpdated(e)
    End Sub
    Private Sub SinadMeasurementResultsUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnSinadMeasurementResultUpdated(e)
    End Sub
    Private Sub StereoPhaseMeasurementResultsUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnStereoPhaseMeasurementResultUpdated(e)
    End Sub
    Private Sub StereoSeparationMeasurementResultsUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnStereoSeparationMeasurementResultUpdated(e)
    End Sub
    Private Sub PesqMeasurementResultsUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnPesqMeasurementResultUpdated(e)
    End Sub

    Private Sub THDPlusNvsLevelMeasurementUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnTHDPlusNvsLevelMeasurementResultUpdated(e)
    End Sub

    Private Sub THDPlusNvsFrequencyMeasurementUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnTHDPlusNvsFrequencyMeasurementResultUpdated(e)
    End Sub

    Private Sub FrequencyResponseMeasurementUpdatedEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        OnFrequencyResponseMeasurementResultUpdated(e)
    End Sub

    ''' <summary>
    ''' On a comms failure, running measurements are stopped first. The worker is then stopped with
    ''' disconnect only if the USB link is already down; that stop can block for up to 2 s. Finally
    ''' the state becomes Idle and subscribers are told.
    ''' </summary>
    Private Sub TestSetCommsFailureEventHandlingMethod(ByVal sender As Object, ByVal e As EventArgs)
        ' AndAlso skips reading MeasRunning when mMeasurementControl is Nothing.
        If mMeasurementControl IsNot Nothing AndAlso mMeasurementControl.MeasRunning Then
            mMeasurementControl.StopMeasurements()
        End If
        If mUsbConnection.Connected = False Then
            StopBackGroundWorker(True)
        End If
        ' The state is set to Idle before OnTestSetCommsFailureEvent runs, so handlers that read
        ' it see Idle.
        mCurrentTestSetState = TestSetState.Idle
        OnTestSetCommsFailureEvent(e)
    End Sub

#End Region

#Region "NonPublic Methods"

    '*******************************************************************
    ' Section:     Internal class handling
    '*******************************************************************

    Private Function IsStereoMode() As Boolean

        ' Returns whether results have two channels. A2DP is always stereo, and SCO/eSCO only when
        ' generating to two speakers. Other Bluetooth profiles are stereo only with the audio
        ' gateway role and two speakers. Without Bluetooth, the analogue audio type decides. A
        ' combination no case matches falls out of the Select and returns the default False.
        Select Case mBluetoothConfig.BluetoothConnectionEnabled
            Case True
                Select Case mBluetoothProfile.ProfileType
                    Case BluetoothProfileType.A2dp
                        Return True
                    Case BluetoothProfileType.ScoEscoOnly
                        If mBluetoothProfile.TestSetFunction = TestSetFunction.Generator Then
                            Select Case mBluetoothProfile.DutMeasurementTarget
                                Case DutMeasurementTarget.Microphone
                                    Return False
                                Case DutMeasurementTarget.OneSpeaker
                                    Return False
                                Case DutMeasurementTarget.TwoSpeakers
                                    Return True
                            End Select
                        Else
                            Return False
                        End If
                    ' Example: HFP with the test set as audio gateway and DutMeasurementTarget
                    ' TwoSpeakers gives True, while the Device role gives False whatever the
                    ' target.
                    Case Else ' Includes BluetoothProfileType.Hfp and BluetoothProfileType.Hsp 
                        If mBluetoothProfile.TestSetHsHfRole = HsHfTestSetRole.AudioGateway Then
                            Select Case mBluetoothProfile.DutMeasurementTarget
                                Case DutMeasurementTarget.Microphone
                                    Return False
                                Case DutMeasurementTarget.OneSpeaker
                                    Return False
                                Case DutMeasurementTarget.TwoSpeakers
                                    Return True
                            End Select
                        Else
                            Return False
                        End If
                End Select

            Case False
                ' MonoTwoSpeakers counts as stereo here because two result channels are measured,
                ' the same as Stereo.
                Select Case mTestSetConfig.AnalogueAudioType
                    Case AnalogueAudioType.MonoOneSpeaker
                        Return False
                    Case AnalogueAudioType.MonoTwoSpeakers, AnalogueAudioType.Stereo
                        Return True
                End Select
        End Select


    End Function


    ''' <summary>
    ''' Returns where the analysed signal arrives from: Bluetooth when the test set receives audio
    ''' over the link, otherwise the analogue input. Without Bluetooth the result is always
    ''' Analogue.
    ''' </summary>
    Private Function GetMeasurementSource() As InstrMeasurementResults.MeasurementSignalSource
        Select Case mBluetoothConfig.BluetoothConnectionEnabled
            Case True
                Select Case mBluetoothProfile.ProfileType

                    Case BluetoothProfileType.A2dp
                        ' Only the Sink role receives A2DP audio; every other role measures
                        ' through the analogue path.
                        Select Case mBluetoothProfile.TestSetA2dpRole
                            Case A2dpTestSetRole.Sink
                                Return InstrMeasurementResults.MeasurementSignalSource.Bluetooth
                            Case Else
                                Return InstrMeasurementResults.MeasurementSignalSource.Analogue
                        End Select
                    Case BluetoothProfileType.ScoEscoOnly
                        If mBluetoothProfile.TestSetFunction = TestSetFunction.Analyser Then
                            Return InstrMeasurementResults.MeasurementSignalSource.Bluetooth
                        Else
                            Return InstrMeasurementResults.MeasurementSignalSource.Analogue
                        End If
                    Case Else
                        ' Every profile type other than A2DP and SCO/eSCO is handled as HFP/HSP
                        ' here. Example: HFP as audio gateway measuring the DUT microphone gives
                        ' Bluetooth, while OneSpeaker gives Analogue.
                        Select Case mBluetoothProfile.TestSetHsHfRole 'Includes BluetoothProfileType.Hfp and BluetoothProfileType.Hsp
                            Case HsHfTestSetRole.AudioGateway
                                If mBluetoothProfile.DutMeasurementTarget = DutMeasurementTarget.Microphone Then
                                    Return InstrMeasurementResults.MeasurementSignalSource.Bluetooth
                                Else
                                    Return InstrMeasurementResults.MeasurementSignalSource.Analogue
                                End If
                            Case Else
                                If mBluetoothProfile.TestSetFunction = TestSetFunction.Analyser Then
                                    Return InstrMeasurementResults.MeasurementSignalSource.Bluetooth
                                Else
                                    Return InstrMeasurementResults.MeasurementSignalSource.Analogue
                                End If

                        End Select
                End Select

            Case False
                Return InstrMeasurementResults.MeasurementSignalSource.Analogue
        End Select

    End Function

    ''' <summary>
    ''' Returns whether the test stimulus is sent to the DUT over Bluetooth, which is broadly the
    ''' counterpart of GetMeasurementSource. Unlike that method, only Hfp and Hsp are named
    ''' explicitly, so any other profile type returns False.
    ''' </summary>
    Private Function MeasurementStimulusIsViaBluetooth() As Boolean
        If Not (mBluetoothConfig.BluetoothConnectionEnabled) Then
            Return False
        Else
            Select Case mBluetoothProfile.ProfileType
                Case BluetoothProfileType.A2dp
                    If (mBluetoothProfile.TestSetA2dpRole = A2dpTestSetRole.Source) Then
                        Return True
                    Else
                        Return False
                    End If

                Case BluetoothProfileType.Hfp, BluetoothProfileType.Hsp
                    ' Example: HSP in the Device role with TestSetFunction Generator gives True.
                    ' As audio gateway, any target except Microphone gives True, because the test
                    ' set then plays audio to the DUT speakers.
                    If (mBluetoothProfile.TestSetHsHfRole = HsHfTestSetRole.Device) Then
                        If (mBluetoothProfile.TestSetFunction = TestSetFunction.Generator) Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        If (mBluetoothProfile.DutMeasurementTarget = DutMeasurementTarget.Microphone) Then
                            Return False
                        Else
                            Return True
                        End If
                    End If

                Case BluetoothProfileType.ScoEscoOnly
                    If (mBluetoothProfile.TestSetFunction = TestSetFunction.Analyser) Then
                        Return False
                    Else
                        Return True
                    End If

                Case Else
                    Return False
            End Select
        End If
    End Function


    ''' <summary>
    ''' With Bluetooth measurements active, the analogue side that the link replaces is switched
    ''' off. When the test set receives over Bluetooth, the analogue input is turned off and monitor
    ''' sources tied to transmitted Bluetooth audio or the analogue input are reset to Off. When it
    ''' sends over Bluetooth, the same is done for the analogue output and received audio.
    ''' </summary>
    Private Sub UpdateTestSetAudioConfiguration()
        If mBluetoothConfig.BluetoothConnectionEnabled Then
            ' In pass-through, nothing is changed or sent to the instrument.
            If mBluetoothConfig.PassThroughEnabled Then Exit Sub
            Select Case mBluetoothProfile.ProfileType
                Case BluetoothProfileType.A2dp
                    Select Case mBluetoothProfile.TestSetA2dpRole
                        Case A2dpTestSetRole.Sink
                            mTestSetConfig.AnalogueAudioInputType = TestSetInputSource.Off
                            If mTestSetConfig.MonitorSrc = TestSetMonitorSource.TransmittedBluetoothAudio _
                                OrElse mTestSetConfig.MonitorSrc = TestSetMonitorSource.AnalogueAudioInput Then
                                mTestSetConfig.MonitorSrc = TestSetMonitorSource.Off
                            End If
                        Case A2dpTestSetRole.Source
                            mTestSetConfig.AnalogueAudioOutputType = TestSetOutputMode.Off
                            If mTestSetConfig.MonitorSrc = TestSetMonitorSource.ReceivedBluetoothAudio _
                                OrElse mTestSetConfig.MonitorSrc = TestSetMonitorSource.AnalogueAudioOutput Then
                                mTestSetConfig.MonitorSrc = TestSetMonitorSource.Off
                            End If
                    End Select

                Case BluetoothProfileType.Hfp, BluetoothProfileType.Hsp
                    Select Case mBluetoothProfile.TestSetHsHfRole
                        Case HsHfTestSetRole.AudioGateway
                            Select Case mBluetoothProfile.DutMeasurementTarget
                                Case DutMeasurementTarget.Microphone
                                    mTestSetConfig.AnalogueAudioInputType = TestSetInputSource.Off
                                    If mTestSetConfig.MonitorSrc = TestSetMonitorSource.TransmittedBluetoothAudio _
                                        OrElse mTestSetConfig.MonitorSrc = TestSetMonitorSource.AnalogueAudioInput Then
                                        mTestSetConfig.MonitorSrc = TestSetMonitorSource.Off
                                    End If
                                Case DutMeasurementTarget.OneSpeaker, DutMeasurementTarget.TwoSpeakers
                                    mTestSetConfig.AnalogueAudioOutputType = TestSetOutputMode.Off
                                    If mTestSetConfig.MonitorSrc = TestSetMonitorSource.ReceivedBluetoothAudio _
                                        OrElse mTestSetConfig.MonitorSrc = TestSetMonitorSource.AnalogueAudioOutput Then
                                        mTestSetConfig.MonitorSrc = TestSetMonitorSource.Off
                                    End If
                            End Select
                        Case HsHfTestSetRole.Device
                            Select Case mBluetoothProfile.TestSetFunction
                                Case TestSetFunction.Analyser
                                    mTestSetConfig.AnalogueAudioInputType = TestSetInputSource.Off
                                    If mTestSetConfig.MonitorSrc = TestSetMonitorSource.TransmittedBluetoothAudio _
                                        OrElse mTestSetConfig.MonitorSrc = TestSetMonitorSource.AnalogueAudioInput Then
                                        mTestSetConfig.MonitorSrc = TestSetMonitorSource.Off
                                    End If
                                Case TestSetFunction.Generator
                                    mTestSetConfig.AnalogueAudioOutputType = TestSetOutputMode.Off
                                    If mTestSetConfig.MonitorSrc = TestSetMonitorSource.ReceivedBluetoothAudio _
                                        OrElse mTestSetConfig.MonitorSrc = TestSetMonitorSource.AnalogueAudioOutput Then
                                        mTestSetConfig.MonitorSrc = TestSetMonitorSource.Off
                                    End If
                            End Select
                    End Select
                Case BluetoothProfileType.ScoEscoOnly
                    Select Case mBluetoothProfile.TestSetFunction
                        Case TestSetFunction.Analyser
                            mTestSetConfig.AnalogueAudioInputType = TestSetInputSource.Off
                            If mTestSetConfig.MonitorSrc = TestSetMonitorSource.TransmittedBluetoothAudio _
                                OrElse mTestSetConfig.MonitorSrc = TestSetMonitorSource.AnalogueAudioInput Then
                                mTestSetConfig.MonitorSrc = TestSetMonitorSource.Off
                            End If
                        Case TestSetFunction.Generator
                            mTestSetConfig.AnalogueAudioOutputType = TestSetOutputMode.Off
                            If mTestSetConfig.MonitorSrc = TestSetMonitorSource.ReceivedBluetoothAudio _
                                OrElse mTestSetConfig.MonitorSrc = TestSetMonitorSource.AnalogueAudioOutput Then
                                mTestSetConfig.MonitorSrc = TestSetMonitorSource.Off
                            End If
                    End Select
            End Select
            ' The configuration is sent whenever Bluetooth is enabled and pass-through is off,
            ' even if no setting above changed.
            mTestSetConfig.SendCurrentConfigurationToTestSet()
        End If
    End Sub

    ''' <summary>
    ''' Makes mBluetoothProfile the pass-through or the measurements object when Bluetooth is
    ''' enabled, and sends it to the instrument when it was switched or when forceUpdate is True.
    ''' Sending also needs OkToTryRequestedFunction to report Success.
    ''' </summary>
    Private Sub UpdateCurrentBluetoothProfileConfig(Optional ByVal forceUpdate As Boolean = False)
        Dim targetProfile As InstrBluetoothProfileConfiguration
        Dim dataHasChanged As Boolean = False
        If (mBluetoothConfig.BluetoothConnectionEnabled) Then
            If (mBluetoothConfig.PassThroughEnabled) Then
                targetProfile = Me.mBluetoothProfilePassThrough
            Else
                targetProfile = Me.mBluetoothProfileMeasurements
            End If
        Else
            ' With Bluetooth disabled, the target is the current profile object, so nothing
            ' switches and only forceUpdate can cause a send.
            targetProfile = Me.mBluetoothProfile
        End If

        ' IsNot compares object identity, so a switch is detected even when both objects hold
        ' equal settings.
        If (targetProfile IsNot mBluetoothProfile) Then
            mBluetoothProfile = targetProfile
            dataHasChanged = True
        End If

        ' From here forceUpdate means "forced or switched". Example: a False argument with a
        ' switched object still sends.
        forceUpdate = forceUpdate Or dataHasChanged

        If (forceUpdate AndAlso Me.OkToTryRequestedFunction() = StatusCode.Success) Then
            Dim retVal As StatusCode = mBluetoothProfile.SendCurrentProfileToTestSet()
        End If

    End Sub

    ''' <summary>
    ''' Chooses among three stored test set configurations: pass-through and Bluetooth when
    ''' Bluetooth is enabled, analogue otherwise. It sends the current one under the same
    ''' switch-or-force rule as the profile update.
    ''' </summary>
    Private Sub UpdateCurrentTestSetConfig(Optional ByVal forceUpdate As Boolean = False)
        Dim targetConfig As InstrTestSetConfiguration
        Dim dataHasChanged As Boolean = False
        If (mBluetoothConfig.BluetoothConnectionEnabled) Then
            If (mBluetoothConfig.PassThroughEnabled) Then
                targetConfig = Me.mTestSetConfigPassThrough
            Else

                targetConfig = Me.mTestSetConfigBluetooth
            End If
        Else
            targetConfig = Me.mTestSetConfigAnalogue
        End If

        If (targetConfig IsNot mTestSetConfig) Then
            mTestSetConfig = targetConfig
            dataHasChanged = True
        End If

        forceUpdate = forceUpdate Or dataHasChanged

        If (forceUpdate AndAlso Me.OkToTryRequestedFunction() = StatusCode.Success) Then
            Dim retVal As StatusCode = mTestSetConfig.SendCurrentConfigurationToTestSet()
        End If
    End Sub

    ''' <summary>
    ''' Reads mBluetoothProfile.ProfileType, so it must run after
    ''' UpdateCurrentBluetoothProfileConfig. HFP, HSP and SCO/eSCO share one measurement
    ''' configuration; A2DP and analogue each have their own.
    ''' </summary>
    Private Sub UpdateCurrentMeasurementConfig(Optional ByVal forceUpdate As Boolean = False)

        Dim targetConfig As InstrMeasurementConfiguration
        Dim dataHasChanged As Boolean = False

        If (mBluetoothConfig.BluetoothConnectionEnabled) Then
            If ((Me.mBluetoothProfile.ProfileType = BluetoothProfileType.A2dp)) Then
                targetConfig = Me.mMeasurementConfigA2dp
            ElseIf ((Me.mBluetoothProfile.ProfileType = BluetoothProfileType.Hfp) Or (Me.mBluetoothProfile.ProfileType = BluetoothProfileType.Hsp) Or _
                    (Me.mBluetoothProfile.ProfileType = BluetoothProfileType.ScoEscoOnly)) Then
                targetConfig = Me.mMeasurementConfigHfHs
            Else
                ' Throws before any field is changed, so an unknown profile leaves the previous
                ' measurement configuration current.
                Throw New Exception("Unknown Bluetooth profile.")
            End If
        Else
            targetConfig = Me.mMeasurementConfigAnalogue
        End If

        If (mMeasurementConfig IsNot targetConfig) Then
            mMeasurementConfig = targetConfig
            ' Observers are notified only when a different configuration object becomes current,
            ' not on every call.
            mMeasurementConfig.UpdateObservers()
            dataHasChanged = True
        End If

        'Provide the class with knowledge of the measurement stimulus environment.
        mMeasurementConfig.ThdPlusNvsMeasurementsStimulusIsBluetooth = Me.MeasurementStimulusIsViaBluetooth()
        mMeasurementConfig.BluetoothConnectionState = mBluetoothConfig.BluetoothConnectionEnabled
        mMeasurementConfig.BluetoothProfileConfiguration = mBluetoothProfile
        mMeasurementConfig.TestSetConfiguration = mTestSetConfig

        forceUpdate = mMeasurementConfig.SettingsForceMeasStateUpdate()

        ' Sends when the object was switched or SettingsForceMeasStateUpdate returned True, and
        ' only if OkToTryRequestedFunction reports Success.
        If ((dataHasChanged Or forceUpdate) AndAlso Me.OkToTryRequestedFunction() = StatusCode.Success) Then
            Dim retval As StatusCode
            retval = mMeasurementConfig.SendConfigsToTestSet()

        End If

    End Sub

    ''' <summary>
    ''' Presets all nine stored objects, including those not currently selected, so a later switch
    ''' lands on preset values.
    ''' </summary>
    Private Sub PresetSettings()
        mTestSetConfigBluetooth.Preset()
        mTestSetConfigPassThrough.Preset()
        mTestSetConfigAnalogue.Preset()
        mBluetoothConfig.Preset()
        mBluetoothProfileMeasurements.Preset()
        mBluetoothProfilePassThrough.Preset()
        mMeasurementConfigA2dp.Preset()
        mMeasurementConfigHfHs.Preset()
        mMeasurementConfigAnalogue.Preset()

        'Make sure all "current" classes are in sync with all presets
        UpdateCurrentBluetoothProfileConfig(True)
        UpdateCurrentTestSetConfig(True)
        UpdateCurrentMeasurementConfig(True)

        ' Done after the forced updates, so the results object gets the measurement configuration
        ' that is now current.
        mMeasurementConfig.GetConfiguration(mMeasurementResults.MeasurementConfiguration)
        'Update classes to ensure all settings knowledge is current
        mMeasurementResults.IsStereoResult = IsStereoMode()
        mMeasurementResults.MeasurementSource = GetMeasurementSource()
        mMeasurementResults.AnalogueInputSource = mTestSetConfig.AnalogueAudioInputType
    End Sub

    ''' <summary>
    ''' Stops event handling, erases the BC05 with an init record, sends the image in records of at
    ''' most 1023 bytes, then repeats the data-complete record while goToIdle is above 0. Any comms
    ''' failure hands over to HandleCommsFailure and returns at once. The worker is not restarted
    ''' here.
    ''' </summary>
    Private Function BC05FlashLoad(ByRef bytes As Byte()) As StatusCode
        Dim retVal As StatusCode = StatusCode.Success
        Dim goToIdle As Byte

        Dim numberOfBytesRead As Integer = 0
        ' The progress total is 1.5 times the image length, so sending the data reaches about two
        ' thirds. Example: a 10000-byte image gives a total of 15000, and data transfer ends at
        ' 10000.
        Dim numberOfBytesToTransfer As Integer = bytes.Length + bytes.Length \ 2
        ' Each wait second in the completion loop adds one step of total \ 90. Example: 15000 \ 90
        ' = 166, and 30 capped steps add 4980, reaching 14980 of 15000.
        Dim updatePercent As Integer = numberOfBytesToTransfer \ 90
        Dim buffer As Byte()
        Dim idleCount As Integer

        ' Stopped without disconnecting, which may block for up to 2 s, so queued events are not
        ' dispatched while the BC05 is being programmed.
        StopBackGroundWorker(False)
        RaiseEvent ProgFlashProgress(Me, New FlashUpdateEventArgs(Serial, FlashUpdateType.BC05Erasing, 0, 100, 0, 0))
        retVal = mManufacturingSupport.ProgramBC05(BootLoadRecordType.BC05ProgInit, Nothing, 0)
        If retVal = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
            Return retVal
        End If
        RaiseEvent ProgFlashProgress(Me, New FlashUpdateEventArgs(Serial, FlashUpdateType.BC05Erasing, 100, 100, 0, 0))

        Do
            ' ReDim buffer(1022) gives 1023 elements. Example: 2500 bytes go as 1023, 1023 and
            ' 454. An empty image produces one zero-length record, because the loop body always
            ' runs once.
            If bytes.Length - numberOfBytesRead < 1023 Then
                ReDim buffer(bytes.Length - numberOfBytesRead - 1)
            Else
                ReDim buffer(1022)
            End If

            Array.Copy(bytes, numberOfBytesRead, buffer, 0, buffer.Length)
            retVal = mManufacturingSupport.ProgramBC05(BootLoadRecordType.BC05Data, buffer, 0)


            If retVal = StatusCode.TestSetCommsFailure Then
                mUsbConnection.HandleCommsFailure()
                Return retVal
            End If

            numberOfBytesRead = numberOfBytesRead + buffer.Length

            RaiseEvent ProgFlashProgress(Me, New FlashUpdateEventArgs(Serial, FlashUpdateType.BC05Programming, numberOfBytesRead, numberOfBytesToTransfer, 0, 0))
        Loop Until numberOfBytesRead = bytes.Length

        idleCount = 0
        Do
            ' goToIdle starts at 0, and the loop repeats only while it is above 0 after this call.
            retVal = mManufacturingSupport.ProgramBC05(BootLoadRecordType.BC05DataComplete, Nothing, goToIdle)
            If retVal = StatusCode.TestSetCommsFailure Then
                mUsbConnection.HandleCommsFailure()
                Return retVal
            End If
            RaiseEvent ProgFlashProgress(Me, New FlashUpdateEventArgs(Serial, FlashUpdateType.BC05Programming, numberOfBytesRead + idleCount * updatePercent, numberOfBytesToTransfer, 0, 0))
            ' Each repeat waits 1 s before the data-complete record is sent again.
            If goToIdle > 0 Then  'wait for the device to set up in this case
                Threading.Thread.Sleep(1000)
                ' The cap only limits how far progress advances; the loop itself has no retry
                ' limit.
                If idleCount < 30 Then
                    idleCount += 1
                End If
            End If
        Loop While goToIdle > 0
        ' Returns the status of the last data-complete call.
        Return retVal
    End Function

#End Region


End Class
