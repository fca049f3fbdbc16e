' Checks a connected test set's identity and firmware version, maps between raw device slots and
' the numbering of valid discovered sets, and runs the background loop that drains events from the
' test set. A BackgroundWorker repeatedly calls ReadEvents. DecodeTestSetEvents updates
' connection, test set and measurement state from each event and queues the event in
' mTestSetEvents under mTestSetEventsLock. ReportProgress then hands control to a handler that
' calls RaiseTestSetEvents. CheckTestSetCompatibility sets mCompatibleTestSet, which
' OkToTryRequestedFunction later checks before a request is attempted. Comms failures go to
' mUsbConnection.HandleCommsFailure, and Dispose stops the worker before disconnecting.
Option Explicit On
Option Strict On
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Xml.Serialization

Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

Partial Public Class MT8855
   Implements IDisposable

#Region "Declarations"

#End Region 'Declarations

#Region "Properties"
   ''' <summary>
   ''' The getter always queries the test set through ReadDebugStatusFilter and never reads or
   ''' updates mDebugLogControl.filter. The setter caches the value in mDebugLogControl.filter first
   ''' and only then sends it to the test set.
   ''' </summary>
   Public Property DebugLogFilter() As UInt16
      Get
         Dim NumEvents As UInt16
         NumEvents = ReadDebugStatusFilter(mUsbConnection.TestSetId)
         Return NumEvents
      End Get
      Set(ByVal value As UInt16)
         mDebugLogControl.filter = value
         SetDebugStatusFilter(mUsbConnection.TestSetId, value)
      End Set
   End Property

   ''' <summary>
   ''' Shared fixed limit: it returns the same value for every instance and does not ask the test
   ''' set.
   ''' </summary>
   Public Shared ReadOnly Property InquiryMaxDiscoveredDevices() As Integer
      Get
         Return 8
      End Get
   End Property

#End Region 'Properties

#Region "Methods"

#Region "Private methods"


   ''' <summary>
   ''' Finds serialNum among the valid entries of mDevInfo and returns its position counted over
   ''' valid entries only, so invalid slots are skipped in the numbering. Example: valid flags
   ''' False, True, True with the match in the third slot gives discoveredNum = 1. When nothing
   ''' matches, the result is False and discoveredNum equals the number of valid entries.
   ''' ConvertDiscoveredToActualTestSetNumber performs the reverse mapping.
   ''' </summary>
   Private Shared Function GetDiscoveredNumber(ByVal serialNum As String, ByRef discoveredNum As Byte) As Boolean
      Dim found As Boolean = False
      discoveredNum = 0
      For Each testSet As DevIdInfo In mDevInfo
         If testSet.valid Then
            ' The whole char array becomes the compared string, and String.Compare here is
            ' case-sensitive and uses the current culture.
            If String.Compare(serialNum, New String(testSet.serialNumber)) = 0 Then
               found = True
               Exit For
            End If
            ' Incremented only for valid entries that did not match, so on a match the count holds
            ' the number of valid entries before it.
            discoveredNum += CType(1, Byte)
         End If

      Next
      Return found
   End Function

   ''' <summary>
   ''' Turns a position among valid entries back into the raw mDevInfo index. Example: valid flags
   ''' False, True, True and discoveredNum = 1. Slot 0 is skipped (actualNum 1), slot 1 makes
   ''' discovered 1 (actualNum 2), and slot 2 makes discovered 2, which equals discoveredNum + 1, so
   ''' found is True and actualNum stays 2. With no match, actualNum ends at the total number of
   ''' entries.
   ''' </summary>
   Private Shared Function ConvertDiscoveredToActualTestSetNumber(ByVal discoveredNum As Byte, ByRef actualNum As Byte) As Boolean
      Dim found As Boolean = False
      Dim discovered As Integer
      actualNum = 0
      For Each testSet As DevIdInfo In mDevInfo
         If testSet.valid Then
            discovered += 1
         End If
         ' Tested on every entry, but discovered changes only on valid ones, so a match always
         ' lands on a valid slot. Exiting before the increment below keeps actualNum equal to that
         ' slot's index.
         If discovered = discoveredNum + 1 Then
            found = True
            Exit For
         End If
         actualNum += CType(1, Byte)
      Next
      Return found
   End Function

   ''' <summary>
   ''' Gets the test set identity.
   ''' </summary>
   ''' <param name="model">The model.</param>
   ''' <param name="serialNum">The serial num.</param>
   ''' <param name="systemVersionNumber">The system version number.</param>
   ''' <param name="armVersionNumber">The arm version number.</param>
   ''' <param name="bluetoothAddress">The bluetooth address.</param>
   ''' <returns>The status of the action</returns>
   Private Function GetTestSetIdentity(ByRef model As String, ByRef serialNum As String, ByRef systemVersionNumber As String, ByRef armVersionNumber As String, ByRef BTRadioVersionNumber As String, ByRef bluetoothAddress As String) As StatusCode
      Dim mod_Renamed(), serial(), BTRadioVersionNum() As Char
      Dim sysVer(), armVer(), BTAddress() As Char
      Dim statusVal As UsbCmdStatusCode
      ' ReDim n creates n + 1 elements, so model and serial get 9-character buffers and the other
      ' four get 20. ReadTestSetId is given these buffers, and they are read back afterwards.
      ReDim mod_Renamed(8)
      ReDim serial(8)
      ReDim sysVer(19)
      ReDim armVer(19)
      ReDim BTRadioVersionNum(19)
      ReDim BTAddress(19)
      statusVal = ReadTestSetId(mUsbConnection.TestSetId, mod_Renamed, serial, sysVer, armVer, BTRadioVersionNum, BTAddress)

      ' Invalid data from the test set is reported as InvalidSetting without treating the link as
      ' failed. On this path and the comms-failure path, the ByRef outputs are left unchanged.
      If statusVal = UsbCmdStatusCode.TestSetDataInvalid Then
         Return StatusCode.InvalidSetting
      End If

      ' Any other non-success status marks the connection as failed through HandleCommsFailure
      ' before returning.
      If statusVal <> UsbCmdStatusCode.Success Then
         'Set offline Flag
         mUsbConnection.HandleCommsFailure()
         Return StatusCode.TestSetCommsFailure
      End If
      'Convert the char array to string
      model = Convert.CharsToString(mod_Renamed)
      serialNum = Convert.CharsToString(serial)
      systemVersionNumber = Convert.CharsToString(sysVer)
      armVersionNumber = Convert.CharsToString(armVer)
      BTRadioVersionNumber = Convert.CharsToString(BTRadioVersionNum)
      bluetoothAddress = Convert.CharsToString(BTAddress)
      Return StatusCode.Success
   End Function

   ''' <summary>
   ''' Decides mCompatibleTestSet from the connection state, the code type and the firmware version
   ''' in SystemVersion, then asks the test set whether this assembly's version is acceptable. The
   ''' required class library version fields are zeroed first, so every early exit leaves them at 0
   ''' rather than at a value from an earlier check.
   ''' </summary>
   Private Sub CheckTestSetCompatibility()
      Dim recommendedClassLibraryVer As Boolean
      Dim intTemp As Integer
      Dim VerMajor, VerMinor, VerRelease As UInt16
      Dim systemVer As String = Me.SystemVersion
      Dim returnStatus As UsbCmdStatusCode

      mRequiredClassLibVerMajor = 0
      mRequiredClassLibVerMinor = 0
      mRequiredClassLibVerRelease = 0

      ' Without a connection nothing can be checked, so the status is Undetermined rather than
      ' incompatible.
      If mUsbConnection.Connected = False Then
         'There is no communication with the Test Set 
         mCompatibleTestSet = TestSetCompatibilityStatus.Undetermined
         Exit Sub
      End If
      ' Boot code is reported as Compatible with no version parsing. OkToTryRequestedFunction
      ' still blocks requests in boot mode through its own check.
      If MT8855.CodeType(mUsbConnection.TestSetId) = Driver.MT8855xDriverAPI.CodeType.BootCode Then
         'Test set is in boot mode so do not do more than just give initial status of compatible
         mCompatibleTestSet = TestSetCompatibilityStatus.Compatible
         Exit Sub
      End If

      ' A trailing _R suffix, in any letter case, is removed so it does not end up in the last
      ' version part. Example: V1.29.20_R becomes V1.29.20.
      If systemVer.EndsWith("_R", StringComparison.CurrentCultureIgnoreCase) Then
         intTemp = systemVer.LastIndexOf("_R", StringComparison.CurrentCultureIgnoreCase)
         systemVer = systemVer.Remove(intTemp, 2)
      End If

      'Trim any leading text from the version number string
      Dim validVerChars() As Char = {"0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c}
      ' Drops everything before the first digit, so V1.29.20 becomes 1.29.20. A string that
      ' already starts with a digit, or has no digit at all, is left as it is.
      intTemp = systemVer.IndexOfAny(validVerChars)
      If intTemp > 0 Then
         systemVer = systemVer.Substring(intTemp)
      End If

      'Get the System Version
      Dim myVersions() As String = systemVer.Split("."c)
      ' Split always yields at least one element, so missing minor or release parts stay 0 and
      ' parts after the third are ignored. Example: 1.29.20 gives 1, 29, 20 and 2 gives 2, 0, 0.
      ' Each part used must be a plain number, or UInt16.Parse throws.
      Dim majorVer As UInt16 = 0
      Dim minorVer As UInt16 = 0
      Dim releaseVer As UInt16 = 0
      If myVersions.Length > 0 Then
         majorVer = UInt16.Parse(myVersions(0))
         If myVersions.Length > 1 Then
            minorVer = UInt16.Parse(myVersions(1))
            releaseVer = 0
            If myVersions.Length >= 3 Then
               releaseVer = UInt16.Parse(myVersions(2))
            End If
         End If
      End If

      ' Firmware gate: the version is too old when the major is 0, when the major is 1 and the
      ' minor is below 29, or when the major is 1, the minor equals REQ_SETTINGS_VERSION_MINOR and
      ' the release is below 19. Any other major 1 minor and any major above 1 pass. Example:
      ' 1.28.40 fails on the minor check and 2.0.0 passes.
      If majorVer < 1 Then
         mCompatibleTestSet = TestSetCompatibilityStatus.TestSetFirmwareTooOld
         Exit Sub
      ElseIf majorVer = 1 Then
         If minorVer < 29 Then
            mCompatibleTestSet = TestSetCompatibilityStatus.TestSetFirmwareTooOld
            Exit Sub
         ElseIf minorVer = REQ_SETTINGS_VERSION_MINOR Then
            If releaseVer < 19 Then
               mCompatibleTestSet = TestSetCompatibilityStatus.TestSetFirmwareTooOld
               Exit Sub
            End If
         End If
      End If

      'Get the Recommended Class Library version from the Rendalor MT8855 test set
      recommendedClassLibraryVer = False
      ' This assembly's Major, Minor and Revision fields are sent as the class library version;
      ' the Build field is not used.
      VerMajor = CUShort(System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.Major)
      VerMinor = CUShort(System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.Minor)
      VerRelease = CUShort(System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.Revision)
      ' The test set judges compatibility and sets recommendedClassLibraryVer. A failed exchange
      ' leaves the status Undetermined, marks a comms failure and keeps the required version
      ' fields at 0.
      returnStatus = CheckClassLibCompatibility(mUsbConnection.TestSetId, recommendedClassLibraryVer, VerMajor, VerMinor, VerRelease)
      If returnStatus <> UsbCmdStatusCode.Success Then
         mCompatibleTestSet = TestSetCompatibilityStatus.Undetermined
         mUsbConnection.HandleCommsFailure()
         Exit Sub
      End If
      ' Whatever VerMajor, VerMinor and VerRelease hold after the driver call is kept as the
      ' required class library version.
      mRequiredClassLibVerMajor = VerMajor
      mRequiredClassLibVerMinor = VerMinor
      mRequiredClassLibVerRelease = VerRelease
      ' Only a True answer from the test set gives Compatible. Otherwise the firmware passed, but
      ' this library is reported as too old.
      If recommendedClassLibraryVer = True Then
         mCompatibleTestSet = TestSetCompatibilityStatus.Compatible
      Else
         mCompatibleTestSet = TestSetCompatibilityStatus.ClassLibraryTooOld
      End If
   End Sub

   ''' <summary>
   ''' Repeats the version clean-up and parsing of CheckTestSetCompatibility and returns True
   ''' exactly where that method's firmware gate passes. It returns False in boot mode. Unlike that
   ''' method, it does not check mUsbConnection.Connected first. Example: 1.28.5 gives False and 2.0
   ''' gives True.
   ''' </summary>
   Private Function TestSetHasOptionControl() As Boolean
      Dim intTemp As Integer
      Dim VerMajor, VerMinor, VerRelease As UInt16
      Dim systemVer As String = Me.SystemVersion
      Dim myVersions() As String
      Dim hasOptionControl As Boolean

      If MT8855.CodeType(mUsbConnection.TestSetId) = Driver.MT8855xDriverAPI.CodeType.BootCode Then
         hasOptionControl = False
         Return hasOptionControl
      End If

      If systemVer.EndsWith("_R", StringComparison.CurrentCultureIgnoreCase) Then
         intTemp = systemVer.LastIndexOf("_R", StringComparison.CurrentCultureIgnoreCase)
         systemVer = systemVer.Remove(intTemp, 2)
      End If

      'Trim any leading text from the version number string
      Dim validVerChars() As Char = {"0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c}
      intTemp = systemVer.IndexOfAny(validVerChars)
      If intTemp > 0 Then
         systemVer = systemVer.Substring(intTemp)
      End If

      'Get the System Version
      myVersions = systemVer.Split("."c)
      VerMajor = 0
      VerMinor = 0
      VerRelease = 0
      If myVersions.Length > 0 Then
         VerMajor = UInt16.Parse(myVersions(0))
         If myVersions.Length > 1 Then
            VerMinor = UInt16.Parse(myVersions(1))
            VerRelease = 0
            If myVersions.Length >= 3 Then
               VerRelease = UInt16.Parse(myVersions(2))
            End If
         End If
      End If

      If VerMajor < 1 Then
         hasOptionControl = False
      ElseIf VerMajor = 1 Then
         If VerMinor < 29 Then
            hasOptionControl = False
         ElseIf VerMinor = REQ_SETTINGS_VERSION_MINOR Then
            If VerRelease < 19 Then
               hasOptionControl = False
            Else
               hasOptionControl = True
            End If
         Else
            hasOptionControl = True
         End If
      Else
         hasOptionControl = True
      End If

      Return hasOptionControl
   End Function

   ''' <summary>
   ''' The connection check comes first, so mDevInfo is indexed by TestSetId only while connected;
   ''' with no connection the result is Success and the request goes ahead. Boot mode is tested
   ''' before compatibility, so a set running boot code gives TestSetInBootMode even though
   ''' CheckTestSetCompatibility marks it Compatible.
   ''' </summary>
   Private Function OkToTryRequestedFunction() As StatusCode
      If mUsbConnection.Connected = False Then
         Return StatusCode.Success
      ElseIf mDevInfo(CInt(mUsbConnection.TestSetId)).codeType = Driver.MT8855xDriverAPI.CodeType.BootCode Then
         Return StatusCode.TestSetInBootMode
      ElseIf mCompatibleTestSet <> TestSetCompatibilityStatus.Compatible Then
         Return StatusCode.IncompatibleTestSetVersion
      End If
      Return StatusCode.Success
   End Function

#End Region 'Private methods

#Region "Event handlers"

   ''' <summary>
   ''' Runs on the BackgroundWorker thread and loops until cancellation is requested or a read ends
   ''' the loop. Each pass reads a batch of events into mRxTestSetEvents and decodes it. When
   ''' mEventsRaised is set, it clears the flag and calls ReportProgress so the progress handler can
   ''' notify subscribers.
   ''' </summary>
   Private Sub TestSetEventBackgroundWorkerDoWorkEventHandlingMethod(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
      Dim returnStatus As UsbCmdStatusCode
      Do
         'Check for events
         returnStatus = ReadEvents(mUsbConnection.TestSetId, mNumberOfRxTestSetEvents, mRxTestSetEvents)
         ' A read timeout only means no events arrived. Resetting the status to Success keeps the
         ' loop going and prevents the disconnect after the loop.
         If returnStatus = UsbCmdStatusCode.UsbRxTimeout Then
            'No events on the USB comms channel  
            returnStatus = UsbCmdStatusCode.Success
         ElseIf returnStatus = UsbCmdStatusCode.Success Then
            'Process any events that were read
            If DecodeTestSetEvents() = StatusCode.Success Then
               ' Progress is reported only when DecodeTestSetEvents returned Success. Testing and
               ' clearing the flag under one lock makes each setting of it lead to a single
               ' ReportProgress call.
               SyncLock mEventsRaisedLock
                  If mEventsRaised = True Then
                     mEventsRaised = False
                     mTestSetEventBackgroundWorker.ReportProgress(0)
                  End If
               End SyncLock
            End If
            'Is there an asynchronous request for the background worker to stop
         ElseIf returnStatus = UsbCmdStatusCode.SystemError And GetStoredSystemError() = WINERR_ERROR_OPERATION_ABORTED Then
            'The background worker has been aborted
            mBackgroundWorkerShouldDisconnect = True
            ' An aborted operation ends the loop and flags a disconnect without calling
            ' HandleCommsFailure.
            Exit Do
         Else
            'Some form of communication break with the test set or usb 
            mUsbConnection.HandleCommsFailure()
            ' Any other status is treated as a broken link: HandleCommsFailure runs and the loop
            ' ends.
            mBackgroundWorkerShouldDisconnect = True
            Exit Do
            'End the background worker
         End If
      Loop While Not mTestSetEventBackgroundWorker.CancellationPending

      ' This status is not Success only after an abort or failure. A normal cancellation leaves
      ' returnStatus at Success and skips this disconnect.
      If returnStatus <> UsbCmdStatusCode.Success Then
         Try
            DisconnectFromAudioTestSet(mUsbConnection.TestSetId)
         Catch
            'Ignore any errors as this is likely due to the cancellation of the USB communication interrupt pending within the DLL
         End Try
      End If
      ' Set on every exit path, before the option control and connection flags are cleared.
      mTestSetEventBackgroundWorkerExited = True
      ' Only an abort or failure turns off option control support and marks the connection as
      ' down.
      If mBackgroundWorkerShouldDisconnect Then
         mOptionControl.FirmwareSupportsOptionControl = False
         mUsbConnection.Connected = False
      End If
   End Sub

   ''' <summary>
   ''' BackgroundWorker raises ProgressChanged through the synchronization context captured when the
   ''' work was started, so RaiseTestSetEvents runs there rather than on the reading thread. The
   ''' progress value 0 carries no meaning.
   ''' </summary>
   Private Sub TestSetEventBackgroundWorkerUpdateProgressEventHandlingMethod(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
      RaiseTestSetEvents()
   End Sub
#End Region 'Event handlers

   ''' <summary>
   ''' Processes the batch of mNumberOfRxTestSetEvents events just read. Each event updates
   ''' connection, test set, measurement or PESQ state according to its id. Every event, including
   ''' ids with no handling, is then appended to mTestSetEvents. returnStatus is overwritten by each
   ''' case that assigns it, so the value returned comes from the last such event, not the first
   ''' failure.
   ''' </summary>
   Private Function DecodeTestSetEvents() As StatusCode
      Dim disconnectionRequired As Boolean
      Dim returnStatus As StatusCode = StatusCode.Success
      Dim locIdx As Integer
      Dim previousConnectionState As BluetoothConnectionState
      Dim currentConnectionState As BluetoothConnectionState
      Dim pesqMeas As PesqMeasurementResult
      Dim systemError As UsbCmdStatusCode
      Dim pesqMeasSlot As Boolean
      Dim isDiscoverableEvent As Boolean

      disconnectionRequired = False
      For locIdx = 0 To mNumberOfRxTestSetEvents - 1
         Select Case mRxTestSetEvents(locIdx).id
            Case UsbEventId.InquiryProgress
               ' Every inquiry status goes to the connection control. Only name discovery start
               ' and the inquiry end states change mCurrentTestSetState; other statuses leave it
               ' as it was.
               mConnectionControl.ProcessInquiryEvent(mRxTestSetEvents(locIdx).statusCode)
               Select Case mRxTestSetEvents(locIdx).statusCode
                  Case UsbEventStatusCode.EvInqNameStarted       'Name discovery in progress
                     mCurrentTestSetState = TestSetState.NameDiscovery
                  Case UsbEventStatusCode.EvInqComplete, _
                     UsbEventStatusCode.EvInqNameComplete, _
                     UsbEventStatusCode.EvInqTimeout, _
                     UsbEventStatusCode.EvInqCancelled
                     mCurrentTestSetState = TestSetState.Idle
               End Select
            Case UsbEventId.ConnectionComplete
               ' The state is sampled before and after processing to detect a missed
               ' disconnection. A drop from ConnectedWithAudio to ConnectedNoAudio, or ending in
               ' any state other than the two connected ones, sets disconnectionRequired.
               previousConnectionState = mConnectionControl.ConnectionState
               mConnectionControl.ProcessConnectionEvent(mRxTestSetEvents(locIdx).id, _
                                                         mRxTestSetEvents(locIdx).statusCode)
               currentConnectionState = mConnectionControl.ConnectionState
               If previousConnectionState = BluetoothConnectionState.ConnectedWithAudio AndAlso _
                  currentConnectionState = BluetoothConnectionState.ConnectedNoAudio Then
                  'A Disconnect complete event must have been lost
                  disconnectionRequired = True
               ElseIf currentConnectionState <> BluetoothConnectionState.ConnectedNoAudio AndAlso _
                  currentConnectionState <> BluetoothConnectionState.ConnectedWithAudio Then
                  'A Disconnect complete event must have been lost
                  disconnectionRequired = True
               End If

               ' A successful result (EvSuccess or EvInqAddrAvailable) moves to Connected unless a
               ' measurement or pass-through is running, so those states are kept. Any other
               ' status returns to Idle.
               If mRxTestSetEvents(locIdx).statusCode = UsbEventStatusCode.EvSuccess OrElse _
                  mRxTestSetEvents(locIdx).statusCode = UsbEventStatusCode.EvInqAddrAvailable Then
                  If mCurrentTestSetState <> TestSetState.Measuring AndAlso _
                     mCurrentTestSetState <> TestSetState.PassThroughRunning Then
                     mCurrentTestSetState = TestSetState.Connected
                  End If
               Else
                  mCurrentTestSetState = TestSetState.Idle
               End If
            ' A disconnection always requests that running measurements be stopped, but only a
            ' successful one sets Idle.
            Case UsbEventId.DisconnectionComplete
               mConnectionControl.ProcessConnectionEvent(mRxTestSetEvents(locIdx).id, _
                                                         mRxTestSetEvents(locIdx).statusCode)
               'Drop the audio call anyway
               disconnectionRequired = True
               If mRxTestSetEvents(locIdx).statusCode = UsbEventStatusCode.EvSuccess Then
                  mCurrentTestSetState = TestSetState.Idle
               End If
            ' A failed connection both requests the stop and sets Idle, whatever its status.
            Case UsbEventId.BluetoothConnectionFailed
               mConnectionControl.ProcessConnectionEvent(mRxTestSetEvents(locIdx).id, _
                                                         mRxTestSetEvents(locIdx).statusCode)

               disconnectionRequired = True
               'Drop the audio call anyway
               mCurrentTestSetState = TestSetState.Idle
            ' A successful pairing leaves the state unchanged; only a failure returns to Idle.
            Case UsbEventId.PairingComplete
               mConnectionControl.ProcessConnectionEvent(mRxTestSetEvents(locIdx).id, _
                                                         mRxTestSetEvents(locIdx).statusCode)
               If mRxTestSetEvents(locIdx).statusCode <> UsbEventStatusCode.EvSuccess Then
                  mCurrentTestSetState = TestSetState.Idle
               End If
            Case UsbEventId.UnpairingComplete
               mConnectionControl.ProcessConnectionEvent(mRxTestSetEvents(locIdx).id, _
                                                         mRxTestSetEvents(locIdx).statusCode)
            Case UsbEventId.MeasurementDataAvailable
               ' A comms failure while reading the new data is only passed back through
               ' returnStatus.
               returnStatus = mMeasurementResults.UpdateMeasurementResults(mMeasurementControl.MeasRunning)
               If returnStatus = StatusCode.TestSetCommsFailure Then
                  'Comms with the test set failed
               End If
            Case UsbEventId.MeasurementsStarted
               mMeasurementControl.MeasurementsStartedEventRx()
            Case UsbEventId.MeasurementsStopped
               mMeasurementControl.MeasurementsStoppedEventRx()
            Case UsbEventId.PassThroughCalibrationComplete
               ' The calibrated flag is set from the status before the completion notice, so it
               ' already holds the result when the notice is given.
               mMeasurementControl.PassThroughIsCalibrated = (mRxTestSetEvents(locIdx).statusCode = UsbEventStatusCode.EvSuccess)
               mMeasurementControl.PassThroughCalibrationCompleteEventRx()
            ' A connection timeout is handled like a disconnection: a stop is requested and the
            ' state is set to Idle.
            Case UsbEventId.Bc05ConnectionTimeOut
               'TimeOut Has happened So updating the Disconnection request to True 
               disconnectionRequired = True
               mCurrentTestSetState = TestSetState.Idle
            Case UsbEventId.ProfileConfigurationComplete
               mBluetoothProfile.UpdateCompleteEventRx()
            Case UsbEventId.CallAlert
               mConnectionControl.ProcessConnectionEvent(mRxTestSetEvents(locIdx).id, _
                                                         mRxTestSetEvents(locIdx).statusCode)
            ' This id and MeasurementRoundComplete need no handling here, but they are still
            ' queued below.
            Case UsbEventId.AnalogueOutputLevellingStatus
            Case UsbEventId.DutConnectionRequestReceived
               mConnectionControl.ProcessConnectionEvent(mRxTestSetEvents(locIdx).id, _
                                                         mRxTestSetEvents(locIdx).statusCode)
            Case UsbEventId.MeasurementRoundComplete
            Case UsbEventId.StartPesqMeasurement
               returnStatus = mMeasurementControl.StartPesqMeasurement()
            Case UsbEventId.ReadyForAudioSamples
               ' Audio samples are sent only while a PESQ measurement is running; otherwise the
               ' request is ignored.
               If mMeasurementControl.PesqMeasRunning Then
                  returnStatus = mMeasurementControl.SendPesqMeasurementAudioSamples()
               End If
            Case UsbEventId.AudioSamplesAvailable
               If mMeasurementControl.PesqMeasRunning Then
                  ' The status code acts as a flag here. Only EvInqNameAvailable, after a
                  ' successful recovery, leads to PerformPesqMeasurement; its outputs are stored
                  ' through UpdatePesqMeasurementResult, and mRaisePesqResultsAvailableEvent is
                  ' set. Other statuses only recover the samples.
                  pesqMeasSlot = mRxTestSetEvents(locIdx).statusCode = UsbEventStatusCode.EvInqNameAvailable
                  returnStatus = mMeasurementControl.RecoverPesqMeasurementDegradedAudioSamples(pesqMeasSlot)
                  If returnStatus = StatusCode.Success Then
                     If pesqMeasSlot Then
                        returnStatus = mMeasurementControl.PerformPesqMeasurement(pesqMeas, isDiscoverableEvent, mPesqLock)
                        mMeasurementResults.UpdatePesqMeasurementResult(pesqMeas, isDiscoverableEvent)
                        mRaisePesqResultsAvailableEvent = True
                     End If
                  End If
               End If
            Case UsbEventId.AudioStreamCorrupt
               If mMeasurementControl.PesqMeasRunning Then
                  ' EvInqAddrAvailable marks the transmit side as corrupt and any other status
                  ' marks the receive side. Nothing changes when no PESQ measurement is running.
                  If mRxTestSetEvents(locIdx).statusCode = UsbEventStatusCode.EvInqAddrAvailable Then
                     mMeasurementControl.PesqTxSignalCorrupted = True
                  Else
                     mMeasurementControl.PesqRxSignalCorrupted = True
                  End If
               End If
            Case UsbEventId.PesqAutoCalibrationComplete
               ' The running flag is cleared before the result is read, so a failed read leaves
               ' calibration stopped with status Failed.
               mMeasurementControl.PesqCalibrationRunning = False
               returnStatus = mMeasurementControl.ReadPesqAutoCalibrationResult()
               If returnStatus <> StatusCode.Success Then
                  mMeasurementControl.PesqCalibrationStatus = PesqCalibrationStatus.Failed
               End If
            Case UsbEventId.PesqAutoCalibrationStopped
               mMeasurementControl.PesqCalibrationRunning = False
               ' A stopped calibration, manual or automatic, leaves the status Invalid rather than
               ' Failed.
               mMeasurementControl.PesqCalibrationStatus = PesqCalibrationStatus.Invalid
            Case UsbEventId.PesqManualCalibrationComplete
               mMeasurementControl.PesqCalibrationRunning = False
               returnStatus = mMeasurementControl.ReadPesqManualCalibrationResult()
               If returnStatus <> StatusCode.Success Then
                  mMeasurementControl.PesqCalibrationStatus = PesqCalibrationStatus.Failed
               End If
            Case UsbEventId.PesqManualCalibrationStopped
               mMeasurementControl.PesqCalibrationRunning = False
               mMeasurementControl.PesqCalibrationStatus = PesqCalibrationStatus.Invalid
         End Select

         ' Every event is appended under mTestSetEventsLock, which guards the shared queue; this
         ' method only ever increases mNumberOfTestSetEvents.
         SyncLock mTestSetEventsLock
            mTestSetEvents(mNumberOfTestSetEvents) = mRxTestSetEvents(locIdx)
            mNumberOfTestSetEvents += 1
         End SyncLock
      Next

      'Disconnection of an audio call is not instantaneous
      If disconnectionRequired AndAlso mMeasurementControl.MeasRunning Then
         'Stop Any current Bluetooth Measurements
         systemError = Driver.MT8855xDriverAPI.StopMeasurements(mUsbConnection.TestSetId)
         ' Stop requests are acted on once per batch and only while measurements run. The state
         ' then follows the connection: Connected if Bluetooth connections are enabled and one of
         ' the two connected states remains, otherwise Idle.
         If mBluetoothConfig.BluetoothConnectionEnabled Then
            If mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedNoAudio OrElse _
               mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedWithAudio Then
               'Update state if we are still connected
               mCurrentTestSetState = TestSetState.Connected
            Else
               'Update state if we are not connected
               mCurrentTestSetState = TestSetState.Idle
            End If
         Else
            mCurrentTestSetState = TestSetState.Idle
         End If
      End If
      Return returnStatus
   End Function

#End Region 'Methods

   ''' <summary>
   ''' Private, so it is reached only through the IDisposable interface, for example by a Using
   ''' block. The measurement control is first given the pass-through calibration complete and
   ''' measurements stopped notices. Then, only while connected, the background worker is stopped
   ''' before DisconnectFromAudioTestSet is called, and the disconnect status is not used.
   ''' </summary>
   Private Sub Dispose() Implements System.IDisposable.Dispose
      If mMeasurementControl IsNot Nothing Then
         mMeasurementControl.PassThroughCalibrationCompleteEventRx()
         mMeasurementControl.MeasurementsStoppedEventRx()
      End If
      If mUsbConnection IsNot Nothing Then
         If mUsbConnection.Connected Then
            Me.StopBackGroundWorker(True)
            Dim statusVal As UsbCmdStatusCode
            statusVal = DisconnectFromAudioTestSet(mUsbConnection.TestSetId)
         End If
      End If
      GC.SuppressFinalize(Me)
   End Sub

End Class
