' Drives Bluetooth connection and device discovery on the test set through the imported driver
' API, and turns the driver's events into state and .NET events for the rest of the program. Each
' command method (connect, disconnect, inquiry, cancel, AT command, accepting a DUT request)
' checks the USB link and boot mode, makes one driver call and maps its result to a StatusCode.
' Each driver event is handled in two steps. A Process method updates the connection state, the
' current DUT information, the inquiry results and two flags. The matching Raise method then reads
' that state to choose which event to raise, so Process has to run first for the same event.
' Successful connections, and names learned while connected, feed a short connection history kept
' most recent first.
#Region " Imports "

Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

#End Region ' Imports

''' -------------------------------------------------------------------------------------------------
''' <summary>Manages the Bluetooth connection to the DUT</summary>
''' -------------------------------------------------------------------------------------------------
Friend Class ConnectionControl

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Limit on how many entries to keep in the Connection History (how many
    '''          addresses to remember).</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private Const mConnectionHistoryMaximumEntries As Integer = 5

    ''' <summary>
    ''' Supplies the Connected flag and the TestSetId that every driver call in this class is given.
    ''' </summary>
    Private mUsbConnection As UsbConnection

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Bluetooth configuration</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private mBluetoothConfiguration As BluetoothConfiguration
    ''' <summary>
    ''' Read by the inquiry-timeout, inquiry-complete and DUT-request handlers for its address
    ''' source and allowDutInitiatedConnection. The constructor does not set it, so whatever it
    ''' holds when an event arrives decides those branches.
    ''' </summary>
    Friend Property BluetoothConfiguration() As BluetoothConfiguration
        Get
            Return mBluetoothConfiguration
        End Get
        Set(ByVal value As BluetoothConfiguration)
            mBluetoothConfiguration = value
        End Set
    End Property

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Information currently being used for communicating with the DUT (BD Address and
    '''          friendly name)</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private mDutBluetoothInformation As DutBluetoothInfo
    ''' <summary>
    ''' Set by ConnectToDut, by a name read while connected, and by a DUT connection request. It is
    ''' invalidated at construction and after the failing connection events in
    ''' ProcessConnectionEvent.
    ''' </summary>
    Public ReadOnly Property DutBluetoothInformation() As DutBluetoothInfo
        Get
            Return mDutBluetoothInformation
        End Get
    End Property

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Results from the DUT discovery inquiry</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private mInquiryResults As List(Of DutBluetoothInfo)
    ''' <summary>
    ''' Returns the live list: PerformInquiry clears it, and the inquiry events add to it and edit
    ''' it in place.
    ''' </summary>
    Friend ReadOnly Property InquiryResults() As List(Of DutBluetoothInfo)
        Get
            Return mInquiryResults
        End Get
    End Property

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>A list of addresses (and their friendly names) that have been recently connected
    '''          to.</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private mConnectionHistory As List(Of DutBluetoothInfo)
    ''' <summary>
    ''' Stores the given list object itself as the history, so later changes made by
    ''' UpdateConnectionHistory go into that same list.
    ''' </summary>
    Friend WriteOnly Property SetConnectionHistory() As List(Of DutBluetoothInfo)
        Set(ByVal value As List(Of DutBluetoothInfo))
            mConnectionHistory = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live history list, most recent first, in the order kept by
    ''' UpdateConnectionHistory.
    ''' </summary>
    Public ReadOnly Property ConnectionHistory() As List(Of DutBluetoothInfo)
        Get
            Return mConnectionHistory
        End Get
    End Property

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Whether or not the inquiry has timed out</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private mInquiryTimedout As Boolean

    ''' <summary>
    ''' Changed only by the constructor and ProcessConnectionEvent. RaiseConnectionEvent reports it,
    ''' and the inquiry handlers use it to decide whether a name belongs to the connected DUT.
    ''' </summary>
    Private mConnectionState As BluetoothConnectionState
    Public ReadOnly Property ConnectionState() As BluetoothConnectionState
        Get
            Return mConnectionState
        End Get
    End Property

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Whether or not the DUT has requested a connection (to find out what the DUT's BD
    '''          address/friendly name are)</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private mDutConnectionRequestReceived As Boolean


    ''' <summary>
    ''' These events are raised only through the On helpers, which the Raise methods call after the
    ''' Process methods have updated the state being reported.
    ''' </summary>
    Public Event BluetoothConnectionUpdate(ByVal sender As Object, ByVal e As BluetoothConnectionUpdateEventArgs)

    Public Event BluetoothInquiryUpdate(ByVal sender As Object, ByVal e As BluetoothInquiryUpdateEventArgs)

    Public Event DutBluetoothInfoUpdate(ByVal sender As Object, ByVal e As DutBluetoothInfoUpdateEventArgs)

    Public Event DutInitiatedConnectionRequest(ByVal sender As Object, ByVal e As DutInitiatedConnectionRequestEventArgs)

    ''' <summary>
    ''' Starts disconnected, with empty inquiry results and history, and no DUT address.
    ''' </summary>
    Public Sub New(ByRef usb As UsbConnection)
        mUsbConnection = usb
        mConnectionState = BluetoothConnectionState.Disconnected
        mInquiryResults = New List(Of DutBluetoothInfo)
        mConnectionHistory = New List(Of DutBluetoothInfo)
        ' Marks the DUT information as holding no address until a connect call, a name read while
        ' connected, or a DUT request fills it.
        mDutBluetoothInformation.Invalidate()
    End Sub


    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Add the friendly name to the appropriate BD address in the inquiry results.</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private Sub AddInquiryResultsFriendlyName(ByVal dutInfo As DutBluetoothInfo)

        Dim ixResult As Integer
        For ixResult = 0 To (mInquiryResults.Count - 1)
            ' Matches by address with Object.Equals and updates only the first match. A name whose
            ' address is not in the results, for example after PerformInquiry cleared them, is
            ' dropped.
            If (Object.Equals(mInquiryResults.Item(ixResult).address, dutInfo.address) = True) Then
                ' The entry is copied out, edited and stored back, so the change sticks even when
                ' the element is a structure, for which the indexer hands back a copy.
                Dim editResult As DutBluetoothInfo = mInquiryResults.Item(ixResult)
                editResult.friendlyName = dutInfo.friendlyName
                mInquiryResults.Item(ixResult) = editResult
                Exit For
            End If
        Next

    End Sub

    Protected Sub OnBluetoothConnectionUpdate(ByVal e As BluetoothConnectionUpdateEventArgs)
        RaiseEvent BluetoothConnectionUpdate(Me, e)
    End Sub

    Protected Sub OnBluetoothInquiryUpdate(ByVal e As BluetoothInquiryUpdateEventArgs)
        RaiseEvent BluetoothInquiryUpdate(Me, e)
    End Sub

    Protected Sub OnDutBluetoothInfoUpdate(ByVal e As DutBluetoothInfoUpdateEventArgs)
        RaiseEvent DutBluetoothInfoUpdate(Me, e)
    End Sub

    Protected Sub OnDutInitiatedConnectionRequest()
        ' The event carries the address that ProcessConnectionEvent read when the request arrived,
        ' so it has to be raised after that call.
        RaiseEvent DutInitiatedConnectionRequest(Me, New DutInitiatedConnectionRequestEventArgs(mDutBluetoothInformation.address))
    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Reads the BD address from the test set driver.</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private Function ReadInquiryAddressResult() As DutBluetoothInfo

        Dim coreBluetoothAddress As BluetoothAddr
        ' The driver fills the address structure passed by reference. Its lap, uap and nap are
        ' rewrapped with an empty name, which a later name event fills in by matching the address.
        ReadInqAddr(mUsbConnection.TestSetId, coreBluetoothAddress)
        Return New DutBluetoothInfo(New BluetoothAddress(coreBluetoothAddress.lap, coreBluetoothAddress.uap, coreBluetoothAddress.nap), "")

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Reads the friendly name from the test set driver.</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private Function ReadInquiryNameResult() As DutBluetoothInfo

        Dim coreBluetoothAddress As BluetoothAddr
        ' A 21-element buffer (indices 0 to 20) receives the name from the driver.
        Dim friendlyName(20) As Char

        Dim trimChars As Char() = New Char(0) {ChrW(0)}
        ReadInqName(mUsbConnection.TestSetId, coreBluetoothAddress, friendlyName)
        ' Trailing NUL characters are trimmed, so seven letters followed by fourteen NULs come
        ' back as just the seven letters.
        Return New DutBluetoothInfo(New BluetoothAddress(coreBluetoothAddress.lap, coreBluetoothAddress.uap, coreBluetoothAddress.nap), New String(friendlyName).TrimEnd(trimChars))

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Add the currently configured DUT address/friendly name to the connection history.</summary>
    ''' -------------------------------------------------------------------------------------------------
    Private Sub UpdateConnectionHistory()

        ' Works on mDutBluetoothInformation, so callers set it first: a successful
        ' ConnectionComplete uses what ConnectToDut or a DUT request stored, and a name read while
        ' connected replaces it just before the call.
        Dim addressInList As Boolean
        Dim ixAddress As Integer
        Dim ixAddressCount As Integer

        ' Nothing to do if we are using the default address.
        If (mDutBluetoothInformation.address.lap = &HFFFFFFUI) AndAlso (mDutBluetoothInformation.address.nap = &HFFFF) AndAlso (mDutBluetoothInformation.address.uap = &HFF) Then
            Return
        End If

        ' The scan compares lap, nap and uap separately. ixAddress is only advanced past entries
        ' that do not match, so on a match it holds that entry's index.
        addressInList = False
        ixAddress = 0
        For Each connectionHistoryEntry As DutBluetoothInfo In mConnectionHistory
            If (mDutBluetoothInformation.address.lap = connectionHistoryEntry.address.lap) AndAlso (mDutBluetoothInformation.address.nap = connectionHistoryEntry.address.nap) AndAlso (mDutBluetoothInformation.address.uap = connectionHistoryEntry.address.uap) Then
                ' The same address with the same name means the history is already current, so
                ' nothing is reordered.
                If (mDutBluetoothInformation.friendlyName = connectionHistoryEntry.friendlyName) Then
                    Exit Sub
                End If
                addressInList = True
                Exit For
            End If
            ixAddress = ixAddress + 1
        Next

        ' add the address to the list of recently connected BD addresses if it is not there already.
        If (addressInList = True) Then
            ' A known address with a new name is updated where it stands; it is not moved to the
            ' front.
            mConnectionHistory.Item(ixAddress) = mDutBluetoothInformation
        ElseIf (mConnectionHistory.Count = mConnectionHistoryMaximumEntries) Then
            ' At the limit, entries 3 down to 0 each move one place later, overwriting the oldest
            ' at index 4, and the new entry takes index 0. For example, [A,B,C,D,E] plus F gives
            ' [F,A,B,C,D].
            For ixAddressCount = mConnectionHistory.Count - 2 To 0 Step -1
                mConnectionHistory.Item(ixAddressCount + 1) = mConnectionHistory.Item(ixAddressCount)
            Next
            mConnectionHistory.Item(0) = mDutBluetoothInformation
        Else
            ' Below the limit, a new address is inserted at the front, so the newest entry
            ' comes first.
            mConnectionHistory.Insert(0, mDutBluetoothInformation)
        End If

    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Forces a Bluetooth connection to the DUT. It first stores the provided address and
    '''          name in the DUT Bluetooth information. </summary>
    ''' <param name="dutBluetoothAddress">[in] Bluetooth address of the DUT </param>
    ''' <param name="dutFriendlyName">[in] Friendly name of the DUT </param>
    ''' -------------------------------------------------------------------------------------------------
    Public Function ConnectToDut(ByVal dutBluetoothAddress As BluetoothAddress, ByVal dutFriendlyName As String) As StatusCode
        ' Boot mode is refused first. With no test set connected, the method does nothing and
        ' still returns Success.
        If ((mUsbConnection.Connected = True) And (MT8855.CodeType(mUsbConnection.TestSetId) = CodeType.BootCode)) Then
            Return StatusCode.TestSetInBootMode
        End If

        If (mUsbConnection.Connected = True) Then

            ' The address and name are stored before the driver call, so they stay set even if the
            ' call fails. ProcessConnectionEvent puts them in the history only on a successful
            ' ConnectionComplete.
            mDutBluetoothInformation.address = dutBluetoothAddress
            mDutBluetoothInformation.friendlyName = dutFriendlyName

            Dim usbCmdStatus As UsbCmdStatusCode
            ' Only this call's driver status is checked here; mConnectionState is changed solely
            ' by ProcessConnectionEvent.
            usbCmdStatus = Driver.MT8855xDriverAPI.ConnectToDut(mUsbConnection.TestSetId)
            If (usbCmdStatus <> UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

        End If

        Return StatusCode.Success

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Disconnect from the DUT.</summary>
    ''' -------------------------------------------------------------------------------------------------
    Public Function DisconnectFromDut() As StatusCode
        ' Boot mode is refused, and no test set means Success with no action. The resulting state
        ' comes through the DisconnectionComplete event in ProcessConnectionEvent.
        If ((mUsbConnection.Connected = True) And (MT8855.CodeType(mUsbConnection.TestSetId) = CodeType.BootCode)) Then
            Return StatusCode.TestSetInBootMode
        End If

        If (mUsbConnection.Connected = True) Then
            Dim usbCmdStatus As UsbCmdStatusCode
            usbCmdStatus = Driver.MT8855xDriverAPI.DisconnectFromDut(mUsbConnection.TestSetId)
            If (usbCmdStatus <> UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If
        End If

        Return StatusCode.Success
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Performs the inquiry on the test set and updates inquiry results on the UI. </summary>
    ''' -------------------------------------------------------------------------------------------------
    Public Function PerformInquiry() As StatusCode

        If ((mUsbConnection.Connected = True) And (MT8855.CodeType(mUsbConnection.TestSetId) = CodeType.BootCode)) Then
            Return StatusCode.TestSetInBootMode
        End If

        If (mUsbConnection.Connected = True) Then
            ' The old results and the timeout flag are reset before the driver call, so they are
            ' cleared even when the call then fails. mInquiryTimedout is reset nowhere else.
            mInquiryResults.Clear()
            mInquiryTimedout = False

            Dim usbCmdStatus As UsbCmdStatusCode
            usbCmdStatus = Driver.MT8855xDriverAPI.PerformInquiry(mUsbConnection.TestSetId)
            If (usbCmdStatus <> UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If
        End If

        Return StatusCode.Success

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Cancels an inquiry on the test set. </summary>
    ''' -------------------------------------------------------------------------------------------------
    Public Function CancelInquiry() As StatusCode

        ' With no test set connected, this returns Success without calling the driver. An
        ' EvInqCancelled event is later turned into a Cancelled inquiry update by
        ' RaiseInquiryEvent.
        If ((mUsbConnection.Connected = True) And (MT8855.CodeType(mUsbConnection.TestSetId) = CodeType.BootCode)) Then
            Return StatusCode.TestSetInBootMode
        End If

        If (mUsbConnection.Connected = True) Then
            Dim usbCmdStatus As UsbCmdStatusCode
            usbCmdStatus = Driver.MT8855xDriverAPI.CancelInquiry(mUsbConnection.TestSetId)
            If (usbCmdStatus <> UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If
        End If

        Return StatusCode.Success

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Sends an AT command to the DUT. </summary>
    ''' -------------------------------------------------------------------------------------------------
    Public Function SendAtCommandToDut(ByVal atCommand As String) As StatusCode

        ' Unlike the connect, disconnect and inquiry commands, a missing test set is an error here
        ' rather than a silent Success.
        If (mUsbConnection.Connected = False) Then
            Return StatusCode.NoTestSetConnected
        End If

        If (MT8855.CodeType(mUsbConnection.TestSetId) = CodeType.BootCode) Then
            Return StatusCode.TestSetInBootMode
        End If

        ' Commands longer than AT_CMD_STR_LEN characters are rejected before reaching the driver. A
        ' Nothing command throws at the Length access.
        If (atCommand.Length > AT_CMD_STR_LEN) Then
            Return StatusCode.InvalidSetting
        End If

        Dim usbCmdStatus As UsbCmdStatusCode = UsbCmdStatusCode.Success
        ' The command goes to the driver as a character array, and any driver failure becomes
        ' TestSetCommsFailure.
        usbCmdStatus = Driver.MT8855xDriverAPI.SendAtCommandToDut(mUsbConnection.TestSetId, atCommand.ToCharArray)
        If (usbCmdStatus <> UsbCmdStatusCode.Success) Then
            Return StatusCode.TestSetCommsFailure
        Else
            Return StatusCode.Success
        End If

    End Function

    ''' <summary>
    ''' Only usable after a DutConnectionRequestReceived event was processed while
    ''' allowDutInitiatedConnection was set. The state argument is passed to the driver unchanged.
    ''' </summary>
    Public Function AcceptConnectionFromDut(ByVal state As Boolean) As StatusCode

        Dim connectionStatus As UsbCmdStatusCode

        ' The checks run in this order, so without a pending request the result is
        ' NoDutConnectionRequestReceived even when no test set is connected.
        If (mDutConnectionRequestReceived = False) Then
            Return StatusCode.NoDutConnectionRequestReceived
        ElseIf (mUsbConnection.Connected = False) Then
            Return StatusCode.NoTestSetConnected
        ElseIf (MT8855.CodeType(mUsbConnection.TestSetId) = CodeType.BootCode) Then
            Return StatusCode.TestSetInBootMode
        End If

        connectionStatus = UsbCmdStatusCode.Success
        ' The pending request is cleared before the driver call, so a failed call cannot be
        ' repeated until the DUT sends another request.
        mDutConnectionRequestReceived = False

        connectionStatus = AcceptDutInitiatedConnection(mUsbConnection.TestSetId, state)
        If (connectionStatus <> UsbCmdStatusCode.Success) Then
            Return StatusCode.TestSetCommsFailure
        Else
            Return StatusCode.Success
        End If

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Processes events related to the Bluetooth inquiry.</summary>
    ''' -------------------------------------------------------------------------------------------------
    Public Sub ProcessInquiryEvent(ByVal eventStatusCode As UsbEventStatusCode)

        ' Called before RaiseInquiryEvent for the same code. This step stores data and the timeout
        ' flag and raises nothing.
        Select Case eventStatusCode

            Case UsbEventStatusCode.EvInqAddrAvailable

                ' Each address event appends one entry with an empty name; repeated addresses are
                ' not filtered.
                mInquiryResults.Add(ReadInquiryAddressResult())

            Case UsbEventStatusCode.EvInqNameAvailable

                Dim dutInfo As DutBluetoothInfo = ReadInquiryNameResult()

                ' While connected, a name result is taken as the connected DUT's details and
                ' recorded in the history. Otherwise it is merged into the matching inquiry
                ' result.
                If (mConnectionState = BluetoothConnectionState.ConnectedNoAudio) OrElse (mConnectionState = BluetoothConnectionState.ConnectedWithAudio) Then
                    mDutBluetoothInformation = dutInfo
                    UpdateConnectionHistory()
                Else
                    AddInquiryResultsFriendlyName(dutInfo)
                End If
            Case UsbEventStatusCode.EvInqComplete

            Case UsbEventStatusCode.EvInqTimeout

                ' With no results, or when the DUT address comes from inquiry, RaiseInquiryEvent
                ' reports the timeout directly. Otherwise the flag makes the later name-discovery
                ' events report TimedOut instead.
                If ((mInquiryResults.Count = 0) Or (mBluetoothConfiguration.dutAddressSource = BluetoothDutAddressSource.Inquiry) = True) Then
                Else
                    ' Will have to do it on the TimedOut event- need to complete the Inquiry
                    mInquiryTimedout = True
                End If

            ' These remaining codes change no state here.
            Case UsbEventStatusCode.EvInqNameComplete

            Case UsbEventStatusCode.EvInqNameStarted

            Case UsbEventStatusCode.EvInqCancelled

            Case UsbEventStatusCode.EvSuccess

        End Select
    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Processes events related to the Bluetooth inquiry.</summary>
    ''' -------------------------------------------------------------------------------------------------
    Public Sub RaiseInquiryEvent(ByVal eventStatusCode As UsbEventStatusCode)

        ' Reads the state that ProcessInquiryEvent just updated, so it has to be called after it
        ' for the same code.
        Select Case eventStatusCode

            Case UsbEventStatusCode.EvInqAddrAvailable
                OnBluetoothInquiryUpdate(New BluetoothInquiryUpdateEventArgs(BluetoothInquiryStatus.InquiryUpdated))

            Case UsbEventStatusCode.EvInqNameAvailable
                ' Uses the same connection-state test as ProcessInquiryEvent, so the event raised
                ' matches where the name was stored.
                If (mConnectionState = BluetoothConnectionState.ConnectedNoAudio) OrElse (mConnectionState = BluetoothConnectionState.ConnectedWithAudio) Then
                    OnDutBluetoothInfoUpdate(New DutBluetoothInfoUpdateEventArgs(mDutBluetoothInformation))
                Else
                    OnBluetoothInquiryUpdate(New BluetoothInquiryUpdateEventArgs(BluetoothInquiryStatus.NameDiscoveryUpdated))
                End If

            Case UsbEventStatusCode.EvInqComplete
                ' Completion is reported only when the configuration takes the DUT address from
                ' inquiry.
                If (mBluetoothConfiguration.dutAddressSource = BluetoothDutAddressSource.Inquiry) Then
                    OnBluetoothInquiryUpdate(New BluetoothInquiryUpdateEventArgs(BluetoothInquiryStatus.InquiryComplete))
                End If

            Case UsbEventStatusCode.EvInqTimeout

                If ((mInquiryResults.Count = 0) Or (mBluetoothConfiguration.dutAddressSource = BluetoothDutAddressSource.Inquiry) = True) Then
                    OnBluetoothInquiryUpdate(New BluetoothInquiryUpdateEventArgs(BluetoothInquiryStatus.TimedOut))
                End If

            Case UsbEventStatusCode.EvInqNameStarted

                ' After a recorded timeout, name-discovery start and completion are both reported
                ' as TimedOut until PerformInquiry clears the flag.
                If (mInquiryTimedout = True) Then
                    OnBluetoothInquiryUpdate(New BluetoothInquiryUpdateEventArgs(BluetoothInquiryStatus.TimedOut))
                Else
                    OnBluetoothInquiryUpdate(New BluetoothInquiryUpdateEventArgs(BluetoothInquiryStatus.NameDiscoveryStarted))
                End If

            Case UsbEventStatusCode.EvInqNameComplete

                If (mInquiryTimedout = True) Then
                    OnBluetoothInquiryUpdate(New BluetoothInquiryUpdateEventArgs(BluetoothInquiryStatus.TimedOut))
                Else
                    OnBluetoothInquiryUpdate(New BluetoothInquiryUpdateEventArgs(BluetoothInquiryStatus.NameDiscoveryComplete))
                End If

            Case UsbEventStatusCode.EvInqCancelled

                OnBluetoothInquiryUpdate(New BluetoothInquiryUpdateEventArgs(BluetoothInquiryStatus.Cancelled))

            Case UsbEventStatusCode.EvSuccess

        End Select

    End Sub


    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Processes Bluetooth connection-related events</summary>
    ''' -------------------------------------------------------------------------------------------------
    Public Sub ProcessConnectionEvent(ByVal eventId As Driver.MT8855xDriverAPI.UsbEventId, ByVal eventStatusCode As UsbEventStatusCode)

        ' default value.
        Dim valid As Boolean = True

        ' valid starts True. Branches that set it False keep the DUT information, and every other
        ' path invalidates it at the end. That covers every DisconnectionComplete,
        ' BluetoothConnectionFailed, and the failing ConnectionComplete and pairing outcomes.
        Select Case eventId

            Case UsbEventId.ConnectionComplete

                Select Case eventStatusCode

                    ' On success the history is updated before the state changes, using the DUT
                    ' information stored by ConnectToDut or by a DUT request.
                    Case UsbEventStatusCode.EvSuccess
                        UpdateConnectionHistory()
                        mConnectionState = BluetoothConnectionState.ConnectedNoAudio
                        valid = False

                    ' Under ConnectionComplete the status codes serve as outcome codes:
                    ' EvInqAddrAvailable means connected with audio, and each code below maps to
                    ' one failure state.
                    Case UsbEventStatusCode.EvInqAddrAvailable
                        UpdateConnectionHistory()
                        mConnectionState = BluetoothConnectionState.ConnectedWithAudio
                        valid = False

                    Case UsbEventStatusCode.EvInqNameAvailable
                        mConnectionState = BluetoothConnectionState.ConnectionTimeout

                    Case UsbEventStatusCode.EvInqComplete
                        mConnectionState = BluetoothConnectionState.HostTimeout

                    Case UsbEventStatusCode.EvInqNameStarted
                        mConnectionState = BluetoothConnectionState.AuthenticationFailed

                    Case UsbEventStatusCode.EvConnCmpltRejected
                        mConnectionState = BluetoothConnectionState.ConnectionRejected

                    Case UsbEventStatusCode.EvConnCmpltPageTimeout
                        mConnectionState = BluetoothConnectionState.PageTimeout

                    Case UsbEventStatusCode.EvInqNameComplete
                        mConnectionState = BluetoothConnectionState.UnsupportedProfile

                    Case UsbEventStatusCode.EvInqTimeout
                        mConnectionState = BluetoothConnectionState.UnsupportedPacketType

                    Case UsbEventStatusCode.EvInqCancelled
                        mConnectionState = BluetoothConnectionState.UnsupportedVoiceSetting

                    Case UsbEventStatusCode.EvConnCmpltAirCodeRejectionFailed
                        mConnectionState = BluetoothConnectionState.VoiceSettingRejected

                    ' An unlisted status keeps both the previous state and the DUT information.
                    Case Else
                        valid = False

                End Select

            Case UsbEventId.DisconnectionComplete

                ' Disconnection invalidates the DUT information whatever the status, because valid
                ' is never cleared on this path.
                If (eventStatusCode = UsbEventStatusCode.EvSuccess) Then
                    mConnectionState = BluetoothConnectionState.Disconnected
                ElseIf (eventStatusCode = UsbEventStatusCode.EvInqAddrAvailable) Then
                    mConnectionState = BluetoothConnectionState.DisconnectionTimeout
                Else
                    mConnectionState = BluetoothConnectionState.DisconnectionFailed
                End If

            Case UsbEventId.BluetoothConnectionFailed
                mConnectionState = BluetoothConnectionState.ConnectionFailed

            Case UsbEventId.PairingComplete

                ' Only pairing success keeps the DUT information. Any status not listed leaves the
                ' state unchanged but still invalidates the DUT information.
                Select Case eventStatusCode

                    Case UsbEventStatusCode.EvSuccess
                        mConnectionState = BluetoothConnectionState.PairingComplete
                        valid = False
                    Case UsbEventStatusCode.EvInqNameAvailable
                        mConnectionState = BluetoothConnectionState.PairingFailed
                    Case UsbEventStatusCode.EvInqAddrAvailable
                        mConnectionState = BluetoothConnectionState.PairingTimeout

                End Select

            Case UsbEventId.UnpairingComplete

                Select Case eventStatusCode

                    Case UsbEventStatusCode.EvSuccess
                        mConnectionState = BluetoothConnectionState.UnPairingComplete
                    Case Else
                        mConnectionState = BluetoothConnectionState.UnPairingFailed
                End Select

                ' Unpairing keeps the DUT information whether it succeeded or failed.
                valid = False
            Case UsbEventId.CallAlert
                ' EvInqAddrAvailable marks the call as ringing. Any other status moves a ringing
                ' call to answered and otherwise leaves the state as it was.
                If (eventStatusCode = UsbEventStatusCode.EvInqAddrAvailable) Then
                    mConnectionState = BluetoothConnectionState.CallRinging
                ElseIf (mConnectionState = BluetoothConnectionState.CallRinging) Then
                    mConnectionState = BluetoothConnectionState.CallAnswered
                End If
                valid = False
            Case UsbEventId.DutConnectionRequestReceived
                ' A request is recorded only when the configuration allows it. The requesting
                ' DUT's address is read with the same driver call used for inquiry addresses, with
                ' an empty name.
                If (mBluetoothConfiguration.allowDutInitiatedConnection = True) Then
                    mDutConnectionRequestReceived = True
                    mDutBluetoothInformation = ReadInquiryAddressResult()
                End If
                valid = False

            ' These ids, like any unlisted id, change no state and keep the DUT information.
            Case UsbEventId.Bc05ConnectionTimeOut, UsbEventId.AnalogueOutputLevellingStatus, UsbEventId.ATCommandComplete, UsbEventId.MeasurementDataAvailable, UsbEventId.MeasurementsStopped, UsbEventId.ProfileConfigurationComplete
                valid = False

            Case Else
                valid = False

        End Select

        If (valid = True) Then
            mDutBluetoothInformation.Invalidate()
        End If

    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>Processes Bluetooth connection-related events</summary>
    ''' -------------------------------------------------------------------------------------------------
    Public Sub RaiseConnectionEvent(ByVal eventId As Driver.MT8855xDriverAPI.UsbEventId, ByVal eventStatusCode As UsbEventStatusCode)

        ' Raises an update carrying the state that ProcessConnectionEvent set, so it has to run
        ' after that call; ids not listed raise nothing.
        Select Case eventId

            Case UsbEventId.ConnectionComplete
                OnBluetoothConnectionUpdate(New BluetoothConnectionUpdateEventArgs(mConnectionState))

            Case UsbEventId.DisconnectionComplete
                OnBluetoothConnectionUpdate(New BluetoothConnectionUpdateEventArgs(mConnectionState))

            Case UsbEventId.BluetoothConnectionFailed
                OnBluetoothConnectionUpdate(New BluetoothConnectionUpdateEventArgs(mConnectionState))

            Case UsbEventId.PairingComplete
                OnBluetoothConnectionUpdate(New BluetoothConnectionUpdateEventArgs(mConnectionState))

            Case UsbEventId.UnpairingComplete
                OnBluetoothConnectionUpdate(New BluetoothConnectionUpdateEventArgs(mConnectionState))

            Case UsbEventId.CallAlert
                ' Both branches raise the same update; whether the call is ringing or answered is
                ' already held in mConnectionState.
                If (eventStatusCode = UsbEventStatusCode.EvInqAddrAvailable) Then
                    OnBluetoothConnectionUpdate(New BluetoothConnectionUpdateEventArgs(mConnectionState))
                Else
                    OnBluetoothConnectionUpdate(New BluetoothConnectionUpdateEventArgs(mConnectionState))
                End If

            Case UsbEventId.DutConnectionRequestReceived
                ' Uses the same configuration check as ProcessConnectionEvent, so a request that
                ' was ignored there is not announced either.
                If (mBluetoothConfiguration.allowDutInitiatedConnection = True) Then
                    OnDutInitiatedConnectionRequest()
                End If

        End Select

    End Sub

End Class
