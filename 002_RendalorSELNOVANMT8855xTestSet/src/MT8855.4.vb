' Covers three jobs of the MT8855 class: programming the test set's ARM flash, raising the class's
' events, and public instrument operations such as configuration, preset and status queries. The
' flash routines drive mManufacturingSupport and report progress through ProgFlashProgress. The
' erase routine polls progress until it reaches the reported total or stalls. The load routine
' streams Intel hex data records in batches of up to 50, each tagged with the current extended
' address. The end routines then send the closing record and report ALLFinished. Comms failures go
' to mUsbConnection.HandleCommsFailure before the status is returned, and mCurrentTestSetState is
' changed by the measurement start/stop raisers and by Preset.
Imports Rendalor.SELNOVAN.FirmwareUpdate
Imports Rendalor.SELNOVAN.MT8855x.Driver
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

Partial Public Class MT8855
    Implements IDisposable

#Region "TestSet Details"

#End Region

#Region "Events"

    ''' <summary>
    ''' Arm Erase function
    ''' </summary>
    ''' <returns>Successful, Test set or Timeout Error</returns>
    Private Function ArmFlashErase() As StatusCode
        ' Starts the erase and then polls it until the progress count equals the total reported by
        ' the first call, or until no progress change is seen for more than 10 seconds.
        Dim status As StatusCode = StatusCode.Success
        Dim currentProgress As Byte
        Dim tempProgress As Byte = 0
        Dim bytesToEraseFlash As Byte
        ' The ArmErase request returns the total amount to erase in bytesToEraseFlash, which later
        ' ends the poll loop and is the maximum in the progress events; only a comms failure stops
        ' here.
        status = mManufacturingSupport.EraseArm(BootLoadRecordType.ArmErase, bytesToEraseFlash)
        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
            Return status
        End If
        ' The stopwatch measures time since the last progress change, not total erase time, so a
        ' slow erase that keeps advancing never times out.
        Dim EraseTimer = New Stopwatch()
        EraseTimer.Start()
        Do
            ' The ArmEraseStatus request puts the current erase progress in currentProgress.
            status = mManufacturingSupport.EraseArm(BootLoadRecordType.ArmEraseStatus, currentProgress)
            If status = StatusCode.TestSetCommsFailure Then
                mUsbConnection.HandleCommsFailure()
                Return status
            End If
            If status <> StatusCode.Success Then
                Return status
            End If
            ' Restarting the timer whenever progress moves makes the 10 second limit a stall
            ' limit. For example, with a total of 40, progress 0, 10, 20 and 30 each restart the
            ' timer; if progress then stays at 30 for over 10 seconds, the loop exits and TimeOut
            ' is returned.
            If currentProgress <> tempProgress Then
                EraseTimer.Reset()
                EraseTimer.Start()
            End If
            tempProgress = currentProgress
            RaiseEvent ProgFlashProgress(Me, New FlashUpdateEventArgs(Serial, FlashUpdateType.ArmErasing, currentProgress, bytesToEraseFlash, 0, 0))
            ' With a 100 ms pause, about 100 polls fit in one stall window.
            Threading.Thread.Sleep(100)
        Loop Until ((bytesToEraseFlash - currentProgress = 0) Or (EraseTimer.ElapsedMilliseconds > 10000))

        EraseTimer.Stop()

        'Took too long raise timeout
        If EraseTimer.ElapsedMilliseconds > 10000 Then
            ' The loop can only leave through the elapsed-time test when progress is incomplete,
            ' so this separates a stall from a finished erase, which returns the last poll status.
            Return StatusCode.TimeOut
        End If

        Return status
    End Function

    ''' <summary>
    ''' ARM Flash loading function
    ''' </summary>
    Private Function ArmFlashLoad(ByVal HexDecoder As IntelHexFileDecoder) As StatusCode
        ' Walks the decoded hex records from the first one, batching data records and sending each
        ' batch with the extended linear address that was active when its records were read. The
        ' record list must contain an end-of-file record, because only that record or a
        ' non-success status ends the loop.
        Dim status As StatusCode
        Dim ExtendedAddress As UInt32
        Dim currentRecord As IntelHexRecord
        Dim progressIndex As Integer = 0
        Dim count As UInt16
        ' Holds the pending batch; count is the number of records in it.
        Dim ProgData(0) As IntelHexRecord

        count = 0

        Do
            currentRecord = HexDecoder.HexRecords(progressIndex) 'start with address 0
            progressIndex += 1

            Select Case currentRecord.Type
                ' A new extended address flushes the pending records under the old address first,
                ' so a batch never mixes records from two address segments.
                Case IntelHexRecord.RecordType.ExtendedLinearAddressRecord
                    'Flush what ever is already in the buffer
                    If count <> 0 Then
                        status = mManufacturingSupport.ProgramArm(BootLoadRecordType.ArmData, ProgData, count, ExtendedAddress)
                        count = 0
                    End If
                    ExtendedAddress = currentRecord.Value16
                Case IntelHexRecord.RecordType.Data
                    ' Each batch starts in a newly allocated 50-element array rather than reusing
                    ' the one passed to the previous ProgramArm call.
                    If count = 0 Then ReDim ProgData(49)
                    ProgData(count) = currentRecord
                    count = count + 1
                    'every 50 records send over USB
                    If count = 50 Then
                        status = mManufacturingSupport.ProgramArm(BootLoadRecordType.ArmData, ProgData, count, ExtendedAddress)
                        count = 0
                    End If
                ' Sends whatever partial batch remains, since the loop stops after this record.
                Case IntelHexRecord.RecordType.EndOfFileRecord
                    If count <> 0 Then
                        status = mManufacturingSupport.ProgramArm(BootLoadRecordType.ArmData, ProgData, count, ExtendedAddress)
                        count = 0
                    End If
            End Select
            ' Progress is reported after every record as records read out of the total record
            ' count, not as bytes programmed.
            RaiseEvent ProgFlashProgress(Me, New FlashUpdateEventArgs(Serial, FlashUpdateType.ArmProgramming, progressIndex, HexDecoder.HexRecords.Count, 0, 0))

            If status = StatusCode.TestSetCommsFailure Then
                mUsbConnection.HandleCommsFailure()
                Exit Do
            End If
            ' Any other failed send also stops programming, and the last status is returned to the
            ' caller.
            If status <> StatusCode.Success Then Exit Do
        Loop Until currentRecord.Type = IntelHexRecord.RecordType.EndOfFileRecord

        Return status

    End Function
    ''' <summary>
    ''' Function Informs Test Set that all records have been programmed
    ''' </summary>

    Private Function BootloadEnd() As StatusCode
        ' Sends the ArmEnd record with no data, address or count, then reports completion as 0 of
        ' 100 with the ALLFinished type.
        Dim status As StatusCode


        status = mManufacturingSupport.ProgramArm(BootLoadRecordType.ArmEnd, Nothing, 0, 0)
        ' Any failure returns without raising the finished event and without calling
        ' HandleCommsFailure.
        If status <> StatusCode.Success Then
            Return status
        End If

        RaiseEvent ProgFlashProgress(Me, New FlashUpdateEventArgs(Serial, FlashUpdateType.ALLFinished, 0, 100, 0, 0))
        Return StatusCode.Success

    End Function

    ''' <summary>
    ''' Sends the Bc05End record; StatusFromBC05 receives a byte from the call but is not examined.
    ''' </summary>
    Private Function BootloadBC05End() As StatusCode
        Dim StatusFromBC05 As Byte = 0
        Dim status As StatusCode

        status = mManufacturingSupport.ProgramBC05(BootLoadRecordType.Bc05End, Nothing, StatusFromBC05)

        'if failed then report status error.
        If status = StatusCode.TestSetCommsFailure Then
            'on serious error call dispose function
            mUsbConnection.HandleCommsFailure()
            Return status
        End If
        ' Only a comms failure returns early; any other status still raises the finished event and
        ' returns Success.
        RaiseEvent ProgFlashProgress(Me, New FlashUpdateEventArgs(Serial, FlashUpdateType.ALLFinished, 0, 100, 0, 0))
        Return StatusCode.Success

    End Function

    ''' <summary>
    ''' These protected raisers let other parts of the class fire the public events with this
    ''' instance as sender.
    ''' </summary>
    Protected Sub OnApplicableMeasurementsChanged(ByVal e As EventArgs)
        RaiseEvent ApplicableMeasurementsChanged(Me, e)
    End Sub

    Protected Sub OnBluetoothConnectionUpdate(ByVal e As BluetoothConnectionUpdateEventArgs)
        RaiseEvent BluetoothConnectionUpdate(Me, e)
    End Sub

    Protected Sub OnBluetoothInquiryUpdate(ByVal e As BluetoothInquiryUpdateEventArgs)
        RaiseEvent BluetoothInquiryUpdate(Me, e)
    End Sub

    Protected Sub OnDutInitiatedConnectionRequest(ByVal e As DutInitiatedConnectionRequestEventArgs)
        RaiseEvent DutInitiatedConnectionRequest(Me, e)
    End Sub

    Protected Sub OnDutBluetoothInfoUpdate(ByVal e As DutBluetoothInfoUpdateEventArgs)
        RaiseEvent DutBluetoothInfoUpdate(Me, e)
    End Sub

    Protected Sub OnFFTMeasusurementResultsUpdated(ByVal e As EventArgs)
        RaiseEvent FFTMeasurementResultUpdated(Me, e)
    End Sub

    Protected Sub OnLevelMeasurementResultUpdated(ByVal e As EventArgs)
        RaiseEvent LevelMeasurementResultUpdated(Me, e)
    End Sub

    Protected Sub OnMeasurementsStarted()
        ' The state is set before raising so handlers already see Measuring.
        mCurrentTestSetState = TestSetState.Measuring
        RaiseEvent MeasurementsStarted(Me)
    End Sub

    ''' <summary>
    ''' Sets the state that follows measuring: Connected only when Bluetooth connection is enabled
    ''' and the link is connected with or without audio, otherwise Idle. The state is set before
    ''' MeasurementsStopped is raised.
    ''' </summary>
    Protected Sub OnMeasurementsStopped()

        'Check to see if we are still connected via bluetooth.
        If mBluetoothConfig.BluetoothConnectionEnabled Then
            If mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedNoAudio OrElse _
               mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedWithAudio Then

                mCurrentTestSetState = TestSetState.Connected
            Else
                mCurrentTestSetState = TestSetState.Idle

            End If
        Else
            mCurrentTestSetState = TestSetState.Idle
        End If

        RaiseEvent MeasurementsStopped(Me)
    End Sub
    Protected Sub OnMeasurementRoundComplete()
        RaiseEvent MeasurementRoundComplete(Me)
    End Sub

    Protected Sub OnPesqCalibrationComplete(ByVal automaticCalibration As Boolean)
        RaiseEvent PesqCalibrationComplete(Me, automaticCalibration)
    End Sub

    Protected Sub OnPesqCalibrationStopped()
        RaiseEvent PesqCalibrationStopped(Me)
    End Sub

    Protected Sub OnThdPlusNMeasurementResultUpdated(ByVal e As EventArgs)
        RaiseEvent ThdPlusNMeasurementResultUpdated(Me, e)
    End Sub

    Protected Sub OnThdMeasurementResultUpdated(ByVal e As EventArgs)
        RaiseEvent ThdMeasurementResultUpdated(Me, e)
    End Sub

    Protected Sub OnSinadMeasurementResultUpdated(ByVal e As EventArgs)
        RaiseEvent SinadMeasurementResultUpdated(Me, e)
    End Sub

    Protected Sub OnStereoPhaseMeasurementResultUpdated(ByVal e As EventArgs)
        RaiseEvent StereoPhaseMeasurementResultUpdated(Me, e)
    End Sub

    Protected Sub OnTestSetCommsFailureEvent(ByVal e As EventArgs)
        RaiseEvent TestSetCommunicationFailure(Me, e)
    End Sub

    Protected Sub OnStereoSeparationMeasurementResultUpdated(ByVal e As EventArgs)
        RaiseEvent StereoSeparationMeasurementResultUpdated(Me, e)
    End Sub

    Protected Sub OnPesqMeasurementResultUpdated(ByVal e As EventArgs)
        RaiseEvent PesqMeasurementResultUpdated(Me, e)
    End Sub

    Protected Sub OnTHDPlusNvsFrequencyMeasurementResultUpdated(ByVal e As EventArgs)
        RaiseEvent THDPlusNvsFrequencyMeasurementResultUpdated(Me, e)
    End Sub

    Protected Sub OnTHDPlusNvsLevelMeasurementResultUpdated(ByVal e As EventArgs)
        RaiseEvent THDPlusNvsLevelMeasurementResultUpdated(Me, e)
    End Sub

    Protected Sub OnFrequencyResponseMeasurementResultUpdated(ByVal e As EventArgs)
        RaiseEvent FrequencyResponseMeasurementResultUpdated(Me, e)
    End Sub


#End Region

#Region "Methods"

    ''' <summary>
    ''' Close the instrument
    ''' </summary>
    Public Sub Close()
        ' Close and Dispose release the instrument the same way.
        Dispose()
    End Sub


    ''' <summary>
    ''' ToString method for the class
    ''' </summary>
    ''' <returns>String whcih contains the product details</returns>
    Public Overrides Function ToString() As String
        ' Gives text in the form Model:Serial.
        Return String.Format("{0}:{1}", Model, Serial)
    End Function

    ''' <summary>
    ''' The driver DLL fills a 20-character buffer, which is converted to the version string.
    ''' </summary>
    Public Shared Sub GetDriverVersion(ByRef version As String)
        Dim VersionToGet(19) As Char
        MT8855xDriverAPI.GetDllVersion(VersionToGet)
        version = Convert.CharsToString(VersionToGet)
    End Sub

    Public Shared Sub GetPesqMeasurementsVersion(ByRef version As String)
        ' Same 20-character buffer scheme, but for the PESQ measurement DLL.
        Dim VersionToGet(19) As Char
        PesqApi.GetDllVersion(VersionToGet)
        version = Convert.CharsToString(VersionToGet)
    End Sub

    ''' <summary>
    ''' Finds the test set by serial number, maps its discovered index to the actual test set
    ''' number, and reads that entry in mDevInfo. MainCode gives Running and any other code type
    ''' gives Bootstrap. Needs an open USB connection, and codeType is left unchanged on any
    ''' failure.
    ''' </summary>
    Public Function GetCodeType(ByVal serialNum As String, ByRef codeType As TestSetCodeStatus) As StatusCode
        Dim serialNumberFound As Boolean
        Dim discoveredTestSetNumber As Byte
        Dim testSetNumber As Byte

        If mUsbConnection.Connected = False Then
            Return StatusCode.NoTestSetConnected
        End If

        'First obtain the test set number. This will be same as index to mDevInfo but could be different
        'to enumeration specified by test set number in command packet.
        serialNumberFound = GetDiscoveredNumber(serialNum, discoveredTestSetNumber)

        If serialNumberFound = False Then Return StatusCode.TestSetNotFound

        If ConvertDiscoveredToActualTestSetNumber(discoveredTestSetNumber, testSetNumber) = False Then
            Return StatusCode.TestSetNotFound
        End If

        'Return whether it is bootstrap or running code
        If mDevInfo(testSetNumber).codeType = MT8855xDriverAPI.CodeType.MainCode Then
            codeType = TestSetCodeStatus.Running
        Else
            codeType = TestSetCodeStatus.Bootstrap
        End If

        Return StatusCode.Success

    End Function

    Public Function GetUSBConnectedState() As Boolean
        Return mUsbConnection.Connected
    End Function

    ''' <summary>
    ''' Turns the last USB error code into text for display. Synchronisation and timeout errors
    ''' share a message and carry the numeric code to tell them apart.
    ''' </summary>
    Public Function GetCommunicationError() As String
        Select Case mUsbConnection.LastCommsError

            Case UsbCmdStatusCode.Success
                Return "No error."
            Case UsbCmdStatusCode.TestSetDataInvalid
                Return "Test set identity data is invalid."
            Case UsbCmdStatusCode.TestSetNotConnected
                Return "Test set not connected."
            Case UsbCmdStatusCode.SystemError
                ' For a system error, the stored system error is added to the message.
                Return "System error: " & GetStoredSystemError().ToString
            Case UsbCmdStatusCode.CommandIdMismatch, UsbCmdStatusCode.TransactionIdMismatch, UsbCmdStatusCode.TxLengthIncorrect, UsbCmdStatusCode.RxLengthIncorrect
                Return "Command synchronisation error: " & CInt(mUsbConnection.LastCommsError)
            Case UsbCmdStatusCode.UsbNotAvailable
                Return "USB not available."
            Case UsbCmdStatusCode.UsbTxTimeout, UsbCmdStatusCode.UsbRxTimeout
                Return "USB timeout: " & CInt(mUsbConnection.LastCommsError)
            Case Else
                Return "Error: " & CInt(mUsbConnection.LastCommsError)
        End Select
    End Function

    ''' <summary>
    ''' Runs the steps in fixed order: the readiness check, test set config, measurement config,
    ''' Bluetooth config and Bluetooth profile. It stops at the first step that fails.
    ''' </summary>
    Public Function SendCurrentConfigsToTestSet() As StatusCode
        Dim status As StatusCode
        Dim stateMachine As Integer = 0

        Do
            Select Case stateMachine
                Case 0
                    status = OkToTryRequestedFunction()
                Case 1
                    status = mTestSetConfig.SendCurrentConfigurationToTestSet()
                Case 2
                    status = mMeasurementConfig.SendConfigsToTestSet()
                Case 3
                    status = mBluetoothConfig.SendCurrentConfigurationToTestSet()
                Case 4
                    status = mBluetoothProfile.SendCurrentProfileToTestSet()
                Case 5
                    ' Reaching step 5 means every step succeeded, so status still holds Success
                    ' from step 4.
                    Exit Do
            End Select
            If status <> StatusCode.Success Then
                Exit Do
            End If
            stateMachine = stateMachine + 1
        Loop
        ' Comms failure is handled once here, whichever step reported it.
        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If
        Return status
    End Function

    ''' <summary>
    ''' Applies each section of a full instrument configuration in turn. A comms failure returns at
    ''' once and leaves later sections unapplied. An invalid setting is recorded in returnStatus
    ''' while the remaining sections are still applied, so invalidList can gather entries from every
    ''' section.
    ''' </summary>
    Public Function SetInstrumentConfiguration(ByVal newConfiguration As InstrumentSettings, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
        Dim status As StatusCode
        Dim returnStatus As StatusCode
        Dim InstrBluetoothProfileType As BluetoothProfileType
        Dim InstrBluetoothConnectionEnabled As Boolean
        Dim oldOutputLevel As UInt16

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then Return status

        ' Any Bluetooth activity is stopped first: the inquiry is cancelled, and the DUT is
        ' disconnected only if that succeeds.
        If ConnectionState <> BluetoothConnectionState.Disconnected Then
            status = CancelInquiry()
            If status = StatusCode.Success Then
                status = DisconnectFromDut()
                If status <> StatusCode.Success Then Return status
            Else
                Return status
            End If
        End If

        ' The requested profile type and connection enable are saved because both are overwritten
        ' below while each measurement config is validated.
        InstrBluetoothProfileType = newConfiguration.CurrentBluetoothProfileConfig.profileType

        InstrBluetoothConnectionEnabled = newConfiguration.bluetoothConfig.bluetoothConnectionEnabled

        'if the bluetooth config fails then return straight away with comms error.

        status = mBluetoothConfig.SetConfiguration(newConfiguration.bluetoothConfig, invalidList)

        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        'The measurements bluetooth profile contains the Bluetooth Profile Remove BR/EDR Pairing Setting
        'which must be sent before the Bluetooth Inquiry setting is sent. To handle this the measurements
        'profile is sent and also the pass-through profile is sent. The pass-through profile also contains
        'the Bluetooth Profile Remove BR/EDR Pairing Setting but this will never be set to True.            
        status = mBluetoothProfileMeasurements.SetConfiguration(newConfiguration.measurementsBluetoothProfileConfig, invalidList, False)

        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        status = mBluetoothProfilePassThrough.SetConfiguration(newConfiguration.passThroughBluetoothProfileConfig, invalidList, False)

        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        ' The current profile and test set configs are refreshed before their SetConfiguration
        ' calls, which are the only ones here passed True.
        UpdateCurrentBluetoothProfileConfig(True)

        status = SetBluetoothConnectionEnable(newConfiguration.bluetoothConfig.bluetoothConnectionEnabled)

        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        status = mBluetoothProfile.SetConfiguration(newConfiguration.CurrentBluetoothProfileConfig, invalidList, True)

        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        ' The connection history is applied directly and produces no status.
        mConnectionControl.SetConnectionHistory = newConfiguration.bluetoothConnectionHistory

        status = mTestSetConfigBluetooth.SetConfiguration(newConfiguration.bluetoothTestSetConfig, invalidList, False)

        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        ' The line-out level is read before the pass-through config is applied, so a change in
        ' that level can be detected afterwards.
        oldOutputLevel = mTestSetConfigPassThrough.LineOutLevelmV

        status = mTestSetConfigPassThrough.SetConfiguration(newConfiguration.passThroughTestSetConfig, invalidList, False)

        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        ElseIf (oldOutputLevel <> mTestSetConfigPassThrough.LineOutLevelmV) Then
            ' Pass thru line out level has changed so re-calibration is required
            mMeasurementControl.PassThroughIsCalibrated = False
        End If

        status = mTestSetConfigAnalogue.SetConfiguration(newConfiguration.analogueTestSetConfig, invalidList, False)

        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        UpdateCurrentTestSetConfig(True)

        status = mTestSetConfig.SetConfiguration(newConfiguration.CurrentTestSetConfig, invalidList, True)

        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        ' making sure we have the latest values for calculations.
        UpdateCurrentMeasurementConfig(True)
        mBluetoothProfile.ProfileType = BluetoothProfileType.A2dp
        mBluetoothConfig.BluetoothConnectionEnabled = True
        UpdateCurrentMeasurementConfig(True)

        ' after all configs sent and status determined, set a2dp measurement config
        status = mMeasurementConfigA2dp.SetConfiguration(newConfiguration.a2dpMeasurementConfig, False, MeasurementValidationSettingsId.AllMeasurements, invalidList)
        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        ' making sure we have the latest values for calculations.
        mBluetoothProfile.ProfileType = BluetoothProfileType.Hfp
        mBluetoothConfig.BluetoothConnectionEnabled = True
        UpdateCurrentMeasurementConfig(True)

        ' after all configs sent and status determined, set hfhs measurement config
        status = mMeasurementConfigHfHs.SetConfiguration(newConfiguration.hfpHspMeasurementConfig, False, MeasurementValidationSettingsId.AllMeasurements, invalidList)
        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        ' making sure we have the latest values for calculations.
        mBluetoothConfig.BluetoothConnectionEnabled = False
        UpdateCurrentMeasurementConfig(True)

        ' after all configs sent and status determined, set analogue measurement config
        status = mMeasurementConfigAnalogue.SetConfiguration(newConfiguration.analogueMeasurementConfig, False, MeasurementValidationSettingsId.AllMeasurements, invalidList)
        If status = StatusCode.TestSetCommsFailure Then
            Return StatusCode.TestSetCommsFailure
        ElseIf status = StatusCode.InvalidSetting Then
            returnStatus = StatusCode.InvalidSetting
        End If

        ' The profile and connection enable are restored to the requested values, not to those
        ' held before the call, and the measurement config is refreshed for that final mode.
        mBluetoothProfile.ProfileType = InstrBluetoothProfileType
        mBluetoothConfig.BluetoothConnectionEnabled = InstrBluetoothConnectionEnabled

        UpdateCurrentMeasurementConfig(True)

        ' The connection controller and the measurement results get copies of the final
        ' configuration, so later connections and result processing use the new settings.
        mBluetoothConfig.GetConfiguration(mConnectionControl.BluetoothConfiguration)
        mMeasurementConfig.GetConfiguration(mMeasurementResults.MeasurementConfiguration)

        mMeasurementResults.IsStereoResult = Me.IsStereoMode

        ' The results also record the measurement source and analogue input, so results are read
        ' against the configuration just applied.
        mMeasurementResults.MeasurementSource = GetMeasurementSource()
        mMeasurementResults.AnalogueInputSource = mTestSetConfig.AnalogueAudioInputType

        Return returnStatus

    End Function

    ''' <summary>
    ''' Stops any running measurements and any Bluetooth activity, restores default settings, sets
    ''' the state to Idle and pushes every configuration to the test set. Any failure before the
    ''' push returns at once without presetting.
    ''' </summary>
    Public Function Preset() As StatusCode
        Dim status As StatusCode = StatusCode.Success

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then Return status

        If MeasurementsRunning() = True Then
            status = StopMeasurements()
            If status <> StatusCode.Success Then Return status
        End If

        If ConnectionState <> BluetoothConnectionState.Disconnected Then
            status = CancelInquiry()
            If status = StatusCode.Success Then
                status = DisconnectFromDut()
                If status <> StatusCode.Success Then Return status
            Else
                Return status
            End If
        End If

        ' PresetSettings changes only the local settings; the following
        ' SendCurrentConfigsToTestSet call sends them to the test set, and its status is the
        ' result of Preset.
        PresetSettings()

        mCurrentTestSetState = TestSetState.Idle

        Return SendCurrentConfigsToTestSet()

    End Function

#End Region

End Class
