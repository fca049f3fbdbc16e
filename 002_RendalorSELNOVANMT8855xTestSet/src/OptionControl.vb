Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

''' <summary>
''' Caches the numbers of the enabled options so that state queries need no USB traffic.
''' UsbConnectionUpdatedHandler(True) must run first: until then mOptionList is Nothing, and
''' EnableOption, DisableOption and DisableAllOptions update it without a null check.
''' </summary>
Friend Class OptionControl

#Region "Members"

    ''' <summary>
    ''' While False, every public call returns IncompatibleTestSetVersion or False and sends
    ''' nothing over USB.
    ''' </summary>
    Private mFirmwareSupportsOptionControl As Boolean = False

    Private mUsbConnection As UsbConnection

    Private mOptionList As List(Of UInt16)

#End Region

#Region "Interface methods and properties"

    ''' <summary>
    ''' Set this before UsbConnectionUpdatedHandler(True) runs. The flag is only read when the
    ''' cache is built, so changing it later does not refresh the cached list.
    ''' </summary>
    Public WriteOnly Property FirmwareSupportsOptionControl() As Boolean
        Set(ByVal value As Boolean)
            mFirmwareSupportsOptionControl = value
        End Set
    End Property

#End Region

#Region "Constructor"

    Sub New(ByRef usb As UsbConnection)
        mUsbConnection = usb
    End Sub

#End Region

#Region "Public API functions"

    Public Function EnableOption(ByVal optionNumber As UInt16, ByVal enableCode As UInt32) As MT8855.StatusCode
        Dim statusCode As MT8855.StatusCode

        If mFirmwareSupportsOptionControl = False Then
            Return MT8855.StatusCode.IncompatibleTestSetVersion
        End If

        Dim optionId As OptionIdentity = GetOptionIdentity(optionNumber)

        If optionId = OptionIdentity.NoOption Then
            Return MT8855.StatusCode.InvalidOptionNumber
        End If

        ' Send the USB command to enable the option
        Dim opsStatus As OptionOperationStatus

        ' opsStatus is only read on Failure. The cache changes only on Success, so a failed
        ' enable leaves it as it was.
        Dim usbstatus As UsbCmdStatusCode = Driver.MT8855xDriverAPI.EnableOption(mUsbConnection.TestSetId, optionId, enableCode, opsStatus)

        ' Check for success
        If usbstatus = UsbCmdStatusCode.Success Then

            ' Option enabled OK
            mOptionList.Add(optionNumber)

            statusCode = MT8855.StatusCode.Success

        ElseIf usbstatus = UsbCmdStatusCode.Failure Then

            ' Maps the firmware's reason to an API status. Any reason not listed here becomes
            ' Failed.
            Select Case opsStatus
                Case OptionOperationStatus.InvalidOptionId
                    statusCode = MT8855.StatusCode.InvalidOptionNumber

                Case OptionOperationStatus.InvalidOptionEnableCode
                    statusCode = MT8855.StatusCode.InvalidOptionEnableCode

                Case OptionOperationStatus.OptionAlreadyEnabled
                    statusCode = MT8855.StatusCode.OptionAlreadyEnabled

                Case OptionOperationStatus.OptionStorageFull
                    statusCode = MT8855.StatusCode.OptionStorageFull

                Case Else
                    statusCode = MT8855.StatusCode.Failed

            End Select

        Else
            ' Any status other than Success or Failure is treated as lost communication, and
            ' the connection is told about it.
            mUsbConnection.HandleCommsFailure()
            statusCode = MT8855.StatusCode.TestSetCommsFailure
        End If
        Return statusCode
    End Function

    Public Function DisableOption(ByVal optionNumber As UInt16) As MT8855.StatusCode
        Dim statusCode As MT8855.StatusCode

        If mFirmwareSupportsOptionControl = False Then
            Return MT8855.StatusCode.IncompatibleTestSetVersion
        End If
        Dim optionId As OptionIdentity = GetOptionIdentity(optionNumber)
        If optionId = OptionIdentity.NoOption Then
            Return MT8855.StatusCode.InvalidOptionNumber
        End If
        ' Send the USB command to disable the option
        Dim opsStatus As OptionOperationStatus

        Dim usbstatus As UsbCmdStatusCode = Driver.MT8855xDriverAPI.DisableOption(mUsbConnection.TestSetId, optionId, opsStatus)
        ' Check for success
        If usbstatus = UsbCmdStatusCode.Success Then

            ' Option disabled OK
            mOptionList.Remove(optionNumber)

            statusCode = MT8855.StatusCode.Success

        ElseIf usbstatus = UsbCmdStatusCode.Failure Then

            Select Case opsStatus
                Case OptionOperationStatus.InvalidOptionId
                    statusCode = MT8855.StatusCode.InvalidOptionNumber

                Case OptionOperationStatus.OptionAlreadyDisabled
                    statusCode = MT8855.StatusCode.OptionAlreadyDisabled

                Case OptionOperationStatus.OptionStorageEmpty
                    statusCode = MT8855.StatusCode.NoOptionsEnabled

                Case Else
                    statusCode = MT8855.StatusCode.Failed

            End Select

        Else
            mUsbConnection.HandleCommsFailure()
            statusCode = MT8855.StatusCode.TestSetCommsFailure

        End If

        Return statusCode

    End Function

    ''' <summary>
    ''' There is no per-option failure reason here, so any non-success result counts as a comms
    ''' failure.
    ''' </summary>
    Public Function DisableAllOptions() As MT8855.StatusCode

        Dim statusCode As MT8855.StatusCode

        If mFirmwareSupportsOptionControl = False Then
            Return MT8855.StatusCode.IncompatibleTestSetVersion
        End If
        ' Send the USB command to disable all options
        Dim usbstatus As UsbCmdStatusCode = Driver.MT8855xDriverAPI.DisableAllOptions(mUsbConnection.TestSetId)
        ' Check for success
        If usbstatus = UsbCmdStatusCode.Success Then

            ' Option disabled OK
            mOptionList.Clear()

            statusCode = MT8855.StatusCode.Success

        Else
            mUsbConnection.HandleCommsFailure()
            statusCode = MT8855.StatusCode.TestSetCommsFailure

        End If

        Return statusCode

    End Function

    ''' <summary>
    ''' Copies the cache rather than querying the instrument. A null list returns Failed.
    ''' </summary>
    Public Function GetEnabledOptions(ByRef optionList As List(Of UInt16)) As MT8855.StatusCode
        If optionList Is Nothing Then
            Return MT8855.StatusCode.Failed
        End If
        ' Cleared before the firmware check, so the caller gets an empty list even when
        ' IncompatibleTestSetVersion is returned.
        optionList.Clear()
        If mFirmwareSupportsOptionControl = False Then
            Return MT8855.StatusCode.IncompatibleTestSetVersion
        End If
        ' Extract the option numbers
        If mOptionList IsNot Nothing Then
            For Each optionNumber As UInt16 In mOptionList
                optionList.Add(optionNumber)
            Next optionNumber
        End If
        ' Successful return
        Return MT8855.StatusCode.Success
    End Function

    ''' <summary>
    ''' Reads only the cache. Returns False for unsupported firmware, for unknown option
    ''' numbers, and before the first connect.
    ''' </summary>
    Public Function GetOptionState(ByVal optionNumber As UInt16) As Boolean

        If mFirmwareSupportsOptionControl = False Then
            Return False
        End If

        Dim optionId As OptionIdentity = GetOptionIdentity(optionNumber)
        If optionId = OptionIdentity.NoOption Then
            Return False
        End If

        ' Retrieve the option state from the cached list (we assume here that the 
        ' UsbConnectionUpdatedHandler will be called first and there will always
        ' be a current list available for us to query)
        If mOptionList Is Nothing Then
            Return False
        End If

        Return mOptionList.Contains(optionNumber)
    End Function

    Public Function GetOptionState(ByVal optionId As OptionIdentity) As Boolean

        ' NoOption converts to its own number, which GetOptionState rejects, so the result is
        ' False.
        Return GetOptionState(GetOptionNumber(optionId))
    End Function

    ' Called when the USB has been connected to the instrument to update the cached
    ' list of installed options
    Public Sub UsbConnectionUpdatedHandler(ByVal connected As Boolean)
        If connected Then

            ' Create storage for the option state if needed
            If mOptionList Is Nothing Then
                mOptionList = New List(Of UInt16)
            End If

            If mFirmwareSupportsOptionControl = False Then
                mOptionList.Clear()

            Else

                Dim statusCode As MT8855.StatusCode = MT8855.StatusCode.Success

                ' Query the state of each option in the system by sending the USB message
                Dim optionIdArray As Array = System.Enum.GetValues(GetType(OptionIdentity))
                ' Sends one USB read for each defined OptionIdentity. On the first failure the
                ' cache is emptied and the loop stops, so the cache is either complete or
                ' empty, never partial.
                For Each optionIdEnum In optionIdArray

                    Dim optionId As OptionIdentity = CType(optionIdEnum, OptionIdentity)

                    ' Ignore the dummy 'no option'
                    If optionId <> OptionIdentity.NoOption Then

                        Dim optionNumber As UInt16 = GetOptionNumber(optionId)
                        Dim enabled As Boolean

                        ' On a comms error this call has already invoked HandleCommsFailure.
                        statusCode = GetOptionStateFromTestSet(optionNumber, enabled)

                        If statusCode <> MT8855.StatusCode.Success Then
                            ' Error reading option state.  To avoid reading invalid data,
                            ' clear the cache and ignore any further options
                            mOptionList.Clear()
                            Exit For
                        End If

                        If enabled Then
                            mOptionList.Add(optionNumber)
                        End If

                    End If

                Next optionIdEnum

            End If

        Else
            ' Disconnected so clear the current option list
            ' (no need to check the firmware is new enough to support options here)
            If mOptionList IsNot Nothing Then
                mOptionList.Clear()
            End If
        End If
    End Sub

#End Region

#Region "Private methods"

    Private Function GetOptionIdentity(ByVal optionNumber As UInt16) As OptionIdentity
        ' Enum.IsDefined throws ArgumentException if the value's type differs from the enum's
        ' underlying type, so this conversion must match how OptionIdentity is declared.
        If System.Enum.IsDefined(GetType(OptionIdentity), CInt(optionNumber)) Then
            ' Option numbers equal the enum values, so the mapping is a plain cast in both
            ' directions.
            Return CType(optionNumber, OptionIdentity)
        End If
        ' Instrument firmware has introduced a new option
        ' Cannot enable or disable this option from the API, so return a safe value
        Return OptionIdentity.NoOption
    End Function

    Private Function GetOptionNumber(ByVal optionId As OptionIdentity) As UInt16
        Return CType(optionId, UInt16)
    End Function

#End Region

#Region "Commands to MT8855 Test Set via firmware API"

    ''' <summary>
    ''' Does not check the firmware flag or touch the cache. On Failure optionEnabled is forced
    ''' to False.
    ''' </summary>
    Public Function GetOptionStateFromTestSet(ByVal optionNumber As UInt16, ByRef optionEnabled As Boolean) As MT8855.StatusCode
        Dim optionId As OptionIdentity = GetOptionIdentity(optionNumber)

        If optionId = OptionIdentity.NoOption Then
            Return MT8855.StatusCode.InvalidOptionNumber
        End If

        ' Send the USB command to read the option state
        Dim opsStatus As OptionOperationStatus
        Dim usbstatus As UsbCmdStatusCode = ReadOptionState(mUsbConnection.TestSetId, optionId, opsStatus, optionEnabled)

        ' Check for success
        If usbstatus = UsbCmdStatusCode.Success Then
            ' Option state read OK.  Return success
            Return MT8855.StatusCode.Success

        ElseIf usbstatus = UsbCmdStatusCode.Failure Then
            ' Error encountered reading option state
            optionEnabled = False
            Select Case opsStatus
                Case OptionOperationStatus.InvalidOptionId
                    Return MT8855.StatusCode.InvalidOptionNumber

                Case Else
                    Return MT8855.StatusCode.Failed

            End Select
        Else
            mUsbConnection.HandleCommsFailure()
            Return MT8855.StatusCode.TestSetCommsFailure
        End If
    End Function

#End Region
End Class
