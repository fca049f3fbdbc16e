' Keeps the shared state of the USB link to the test set behind one lock, so configuration objects
' on any thread can read it before issuing driver commands. The state is the connected flag, the
' identification code and the last driver errors. Setting Connected raises UsbConnectionUpdated.
' HandleCommsFailure turns a failed driver command into stored error codes, a disconnect unless
' the error was a timeout, and a TestSetCommunicationFailure event.
Imports Rendalor.SELNOVAN.MT8855x.Driver

Friend Class UsbConnection

    ''' <summary>
    ''' Guards every field, so reads and writes from different threads see whole values.
    ''' </summary>
    Private mPadlock As New Object()
    Private mConnected As Boolean = False
    ''' <summary>
    ''' Senders treat this unknown code as not connected, even when mConnected is True.
    ''' </summary>
    Private mTestSetId As Byte = Identification.IdentificationHelper.IdentificationCodeType.CODE_UNKNOWN
    Private mLastCommsError As MT8855xDriverAPI.UsbCmdStatusCode = MT8855xDriverAPI.UsbCmdStatusCode.Success
    Private mLastSysError As UInt32 = 0

    Public Delegate Sub UsbConnectionUpdatedHandler(ByVal connectedState As Boolean)

    Public Event UsbConnectionUpdated As UsbConnectionUpdatedHandler
    Public Event TestSetCommunicationFailure(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Indicates if attempt(s) to connect to Test Set are currently underway
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Will set to True when a connection attempt is underway and False when a connection attempt fails or the test set becomes disconnected.</remarks>
    Public Property Connected() As Boolean
        Get
            SyncLock mPadlock
                Return mConnected
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock mPadlock
                mConnected = value
                ' The event is raised inside the lock. Handlers on this thread can still read the
                ' properties, since SyncLock is re-entrant, but other threads block until every
                ' handler returns.
                RaiseEvent UsbConnectionUpdated(mConnected)
            End SyncLock
        End Set
    End Property

    Public Property TestSetId() As Byte
        Get
            SyncLock mPadlock
                Return mTestSetId
            End SyncLock
        End Get
        Set(ByVal value As Byte)
            SyncLock mPadlock
                mTestSetId = value
            End SyncLock
        End Set
    End Property

    Public Property LastCommsError() As MT8855xDriverAPI.UsbCmdStatusCode
        Get
            SyncLock mPadlock
                Return mLastCommsError
            End SyncLock
        End Get
        Private Set(ByVal value As MT8855xDriverAPI.UsbCmdStatusCode)
            SyncLock mPadlock
                mLastCommsError = value
            End SyncLock
        End Set
    End Property

    Public Property LastSysError() As UInt32
        Get
            SyncLock mPadlock
                Return mLastSysError
            End SyncLock
        End Get
        Private Set(ByVal value As UInt32)
            SyncLock mPadlock
                mLastSysError = value
            End SyncLock
        End Set
    End Property

    Protected Sub OnTestSetCommunicationFailure(ByVal e As EventArgs)

        RaiseEvent TestSetCommunicationFailure(Me, e)

    End Sub

    Public Sub HandleCommsFailure()
        LastCommsError = MT8855xDriverAPI.GetStoredCommsError()
        ' The system error is fetched only for SystemError; otherwise LastSysError keeps its
        ' earlier value.
        If (LastCommsError = MT8855xDriverAPI.UsbCmdStatusCode.SystemError) Then
            LastSysError = MT8855xDriverAPI.GetStoredSystemError()
        End If

        ' A timeout leaves the link up. Any other error disconnects and sets Connected to False,
        ' so UsbConnectionUpdated(False) fires before the failure event.
        If (LastCommsError <> MT8855xDriverAPI.UsbCmdStatusCode.Bc05CommsTimedOut) Then
            Dim status As MT8855xDriverAPI.UsbCmdStatusCode = MT8855xDriverAPI.DisconnectFromAudioTestSet(mTestSetId)
            Connected = False
        End If
        OnTestSetCommunicationFailure(EventArgs.Empty)
    End Sub


End Class
