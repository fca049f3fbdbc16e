' Adds serializable value types for instrument settings, Bluetooth addresses and device-under-test
' identity to the MT8855 class, along with wrappers for reading measurement results, managing
' options, manufacturing and calibration commands, firmware loading, PESQ calibration files and
' the debug log. Most instance methods first check that a call may go ahead, through the USB
' connection state and/or OkToTryRequestedFunction. They then pass the work to helper objects such
' as mOptionControl, mManufacturingSupport and mMeasurementControl, or to the driver API. Along
' the way they convert public enums to their driver equivalents, and many pass TestSetCommsFailure
' to mUsbConnection.HandleCommsFailure before returning the status. Firmware loading checks the
' whole update package first, then flashes each part in mBootLoadFileOrder order, records the
' system version and ends the bootload session.
Imports System.IO
Imports System.Globalization
Imports System.ComponentModel
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI
Imports Rendalor.SELNOVAN.FirmwareUpdate

Partial Public Class MT8855
    Implements IDisposable

#Region "Constants"

#End Region

#Region "User Defined Types"

    ''' <summary>
    '''  A structure that allows derived classes to access the various instrument settings.
    ''' </summary>
    <Serializable()> Public Structure InstrumentSettings
        ''' <summary>
        ''' Stored configurations are kept side by side for each operating mode. The Current
        ''' properties below choose one of them from the flags in bluetoothConfig, so callers can
        ''' read or write whichever set applies to the active mode without testing the flags
        ''' themselves.
        ''' </summary>
        Public bluetoothConfig As BluetoothConfiguration
        Public measurementsBluetoothProfileConfig As BluetoothProfileConfiguration
        Public passThroughBluetoothProfileConfig As BluetoothProfileConfiguration
        Public bluetoothConnectionHistory As List(Of DutBluetoothInfo)

        Public bluetoothTestSetConfig As TestSetConfiguration
        Public passThroughTestSetConfig As TestSetConfiguration
        Public analogueTestSetConfig As TestSetConfiguration

        Public a2dpMeasurementConfig As MeasurementConfiguration
        Public hfpHspMeasurementConfig As MeasurementConfiguration
        Public analogueMeasurementConfig As MeasurementConfiguration

        ''' <summary>
        ''' Routes both get and set by bluetoothConfig.passThroughEnabled alone. The pass-through
        ''' profile is used when that flag is set, and the measurements profile otherwise;
        ''' bluetoothConnectionEnabled is not consulted here.
        ''' </summary>
        Public Property CurrentBluetoothProfileConfig() As BluetoothProfileConfiguration
            Get
                If bluetoothConfig.passThroughEnabled Then
                    Return passThroughBluetoothProfileConfig
                Else
                    Return measurementsBluetoothProfileConfig
                End If
            End Get
            Set(ByVal value As BluetoothProfileConfiguration)
                If bluetoothConfig.passThroughEnabled Then
                    passThroughBluetoothProfileConfig = value
                Else
                    measurementsBluetoothProfileConfig = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Three-way choice: with no Bluetooth connection enabled, the analogue configuration is
        ''' used regardless of the pass-through flag. With a connection enabled, passThroughEnabled
        ''' picks between the pass-through and Bluetooth configurations.
        ''' </summary>
        Public Property CurrentTestSetConfig() As TestSetConfiguration
            Get
                If bluetoothConfig.bluetoothConnectionEnabled Then
                    If bluetoothConfig.passThroughEnabled Then
                        Return passThroughTestSetConfig
                    Else
                        Return bluetoothTestSetConfig
                    End If
                Else
                    Return analogueTestSetConfig
                End If
            End Get
            Set(ByVal value As TestSetConfiguration)
                If bluetoothConfig.bluetoothConnectionEnabled Then
                    If bluetoothConfig.passThroughEnabled Then
                        passThroughTestSetConfig = value
                    Else
                        bluetoothTestSetConfig = value
                    End If
                Else
                    analogueTestSetConfig = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The choice depends on CurrentBluetoothProfileConfig, so it also follows
        ''' passThroughEnabled. Example: connection enabled, pass-through off, measurements profile
        ''' type Hfp; the getter returns hfpHspMeasurementConfig and the setter writes to it.
        ''' </summary>
        Public Property CurrentMeasurementConfig() As MeasurementConfiguration
            Get
                If bluetoothConfig.bluetoothConnectionEnabled Then
                    Select Case (CurrentBluetoothProfileConfig.profileType)
                        Case BluetoothProfileType.A2dp
                            Return a2dpMeasurementConfig
                        Case BluetoothProfileType.Hfp, BluetoothProfileType.Hsp, BluetoothProfileType.ScoEscoOnly
                            Return hfpHspMeasurementConfig
                        Case Else
                            ' Any profile type other than A2dp, Hfp, Hsp or ScoEscoOnly makes both
                            ' the getter and the setter throw, whenever a Bluetooth connection is
                            ' enabled.
                            Throw New Exception("Invalid bluetooth profile type set")
                    End Select
                Else
                    Return analogueMeasurementConfig
                End If
            End Get
            Set(ByVal value As MeasurementConfiguration)
                If bluetoothConfig.bluetoothConnectionEnabled Then
                    Select Case (CurrentBluetoothProfileConfig.profileType)
                        Case BluetoothProfileType.A2dp
                            a2dpMeasurementConfig = value
                        Case BluetoothProfileType.Hfp, BluetoothProfileType.Hsp, BluetoothProfileType.ScoEscoOnly
                            hfpHspMeasurementConfig = value
                        Case Else
                            Throw New Exception("Invalid bluetooth profile type set")
                    End Select
                Else
                    analogueMeasurementConfig = value
                End If
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' The address is held as three numeric fields. Its text form, produced and parsed by Address,
    ''' is 12 hex digits: 4 for nap, then 2 for uap, then 6 for lap.
    ''' </summary>
    <Serializable()> Public Structure BluetoothAddress
        Public lap As UInt32
        Public uap As Byte
        Public nap As UInt16

        Public Sub New(ByVal lap As UInt32, ByVal uap As Byte, ByVal nap As UInt16)
            Me.lap = lap
            Me.uap = uap
            Me.nap = nap
        End Sub

        ''' <summary>
        ''' All parsing goes through the Address setter. A string that is not 12 characters long
        ''' raises ArgumentException, and non-hex characters make the Parse calls throw
        ''' FormatException.
        ''' </summary>
        Public Sub New(ByVal BluetoothAddress As String)

            If (Address.Length <> 12) Then
                Throw New ArgumentException("Address must be 12 characters in length.", "BluetoothAddress")
            End If

            Me.Address = BluetoothAddress
        End Sub

        Public Overrides Function ToString() As String
            Return Me.Address
        End Function

        Public Property Address() As String
            Get
                Dim tempAddress As String
                ' Example: nap 0x0012, uap 0x34, lap 0x56789A formats as 0012 + 34 + 56789A,
                ' giving 00123456789A. Zero padding keeps each field at its fixed width, and
                ' ToUpper gives one canonical letter case.
                tempAddress = String.Format("{0:x4}{1:x2}{2:x6}", nap, uap, lap).ToUpper()
                Return tempAddress
            End Get
            Set(ByVal value As String)
                If (value.Length <> 12) Then
                    Throw New ArgumentException("Address must be 12 characters in length.", "Address")
                End If

                ' Fixed character positions split the string back into fields. With 00123456789A,
                ' characters 0-3 give nap 0x12, characters 4-5 give uap 0x34, and characters 6-11
                ' give lap 0x56789A.
                nap = UInt16.Parse(value.Substring(0, 4), Globalization.NumberStyles.HexNumber)
                uap = Byte.Parse(value.Substring(4, 2), Globalization.NumberStyles.HexNumber)
                lap = UInt32.Parse(value.Substring(6, 6), Globalization.NumberStyles.HexNumber)
            End Set
        End Property

        ''' <summary>
        ''' Equality compares the uppercase text forms, so two addresses are equal exactly when
        ''' their formatted 12-digit strings match.
        ''' </summary>
        Public Shared Operator <>(ByVal x As BluetoothAddress, ByVal y As BluetoothAddress) As Boolean
            Return x.ToString().ToUpper <> y.ToString().ToUpper
        End Operator

        Public Shared Operator =(ByVal x As BluetoothAddress, ByVal y As BluetoothAddress) As Boolean
            Return x.ToString().ToUpper = y.ToString().ToUpper
        End Operator

    End Structure

    <Serializable()> Partial Public Structure DutBluetoothInfo
        Public address As BluetoothAddress
        Public friendlyName As String

        Public Sub New(ByVal address As BluetoothAddress, ByVal friendlyName As String)
            Me.address = address
            Me.friendlyName = friendlyName
        End Sub

        ''' <summary>
        ''' An address counts as invalid only when all three fields hold the sentinel pattern: lap
        ''' equal to INVALID_BT_ADDR_LAP, uap 255 and nap 65535. Any other combination is reported
        ''' as valid.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                If (address.lap = INVALID_BT_ADDR_LAP AndAlso address.uap = 255 AndAlso address.nap = 65535) Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
    End Structure

#End Region

#Region "Member variables"


#End Region

#Region "Events"

#End Region

#Region "Instrument measurement results"

    ''' <summary>
    ''' Each result getter follows the same pattern. If OkToTryRequestedFunction does not return
    ''' Success, the sub exits without touching the ByRef argument and gives no status back, so the
    ''' caller's variable keeps whatever value it had before.
    ''' </summary>
    Public Sub GetThdMeasurementResult(ByRef thdMeasurementResult As ThdMeasurementResult)

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Exit Sub
        End If
        thdMeasurementResult = mMeasurementResults.ThdMeasurementResult

    End Sub

    Public Sub GetSinadMeasurementResult(ByRef sinadMeasurementResult As SinadMeasurementResult)

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Exit Sub
        End If

        sinadMeasurementResult = mMeasurementResults.SinadMeasurementResult

    End Sub

    Public Sub GetStereoSeparationMeasurementResult(ByRef stereoSeparationMeasurementResult As StereoSeparationMeasurementResult)

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Exit Sub
        End If

        stereoSeparationMeasurementResult = mMeasurementResults.StereoSeparationMeasurementResult

    End Sub

    Public Sub GetPesqMeasurementResult(ByRef pesqMeasurementResult As PesqMeasurementResult)

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Exit Sub
        End If

        pesqMeasurementResult = mMeasurementResults.PesqMeasurementResult

    End Sub

    Public Sub GetTHDPlusNvsLevelMeasurementResult(ByRef THDPlusNvsLevelMeasurementResult As ThdPlusNvsLevelMeasurementResult)

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Exit Sub
        End If

        THDPlusNvsLevelMeasurementResult = mMeasurementResults.ThdPlusNvsLevelMeasurementResult

    End Sub

    Public Sub GetTHDPlusNvsFrequencyMeasurementResult(ByRef THDPlusNvsFrequencyMeasurementResult As ThdPlusNvsFrequencyMeasurementResult)

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Exit Sub
        End If

        THDPlusNvsFrequencyMeasurementResult = mMeasurementResults.ThdPlusNvsFrequencyMeasurementResult

    End Sub

    ''' <summary>
    ''' Copies the stored frequency response result, then sets its reference units on the caller's
    ''' copy from the left channel reference value.
    ''' </summary>
    Public Sub GetFrequencyResponseMeasurementResult(ByRef FrequencyResponseMeasurementResult As FrequencyResponseMeasurementResult)

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Exit Sub
        End If

        FrequencyResponseMeasurementResult = mMeasurementResults.FrequencyResponseMeasurementResult

        ' A reference of zero or below is treated as dBFS, and a positive one as volts. For
        ' example, -3.0 gives dBFS and 0.5 gives Volts.
        If (FrequencyResponseMeasurementResult.leftChannelReference <= 0.0F) Then
            FrequencyResponseMeasurementResult.channelReferenceUnits = MeasurementLevelUnits.dBFS
        Else
            FrequencyResponseMeasurementResult.channelReferenceUnits = MeasurementLevelUnits.Volts
        End If

    End Sub

    Public Sub GetStereoPhaseMeasurementResult(ByRef stereoPhaseMeasurementResult As StereoPhaseMeasurementResult)

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Exit Sub
        End If

        stereoPhaseMeasurementResult = mMeasurementResults.StereoPhaseMeasurementResult

    End Sub

#End Region

#Region "Options"

    ''' <summary>
    ''' Each option method checks the USB connection first, then OkToTryRequestedFunction, and
    ''' returns the first failing status. Only when both pass is the request passed to
    ''' mOptionControl, whose status is returned unchanged without a HandleCommsFailure call.
    ''' </summary>
    Public Function EnableOption(ByVal optionNumber As UInt16, ByVal enableCode As UInt32) As StatusCode

        If Not mUsbConnection.Connected Then
            Return StatusCode.NoTestSetConnected
        End If

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Return status
        End If

        status = mOptionControl.EnableOption(optionNumber, enableCode)

        Return status

    End Function

    Public Function DisableOption(ByVal optionNumber As UInt16) As StatusCode
        If Not mUsbConnection.Connected Then
            Return StatusCode.NoTestSetConnected
        End If

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Return status
        End If

        status = mOptionControl.DisableOption(optionNumber)

        Return status

    End Function

    Public Function DisableAllOptions() As StatusCode
        If Not mUsbConnection.Connected Then
            Return StatusCode.NoTestSetConnected
        End If

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Return status
        End If

        status = mOptionControl.DisableAllOptions()

        Return status

    End Function

    ''' <summary>
    ''' optionEnabled is set only by mOptionControl. On the early NoTestSetConnected or gate-failure
    ''' returns it keeps the caller's value.
    ''' </summary>
    Public Function GetOptionState(ByVal optionNumber As UInt16, ByRef optionEnabled As Boolean) As StatusCode

        If Not mUsbConnection.Connected Then
            Return StatusCode.NoTestSetConnected
        End If

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Return status
        End If

        status = mOptionControl.GetOptionStateFromTestSet(optionNumber, optionEnabled)

        Return status

    End Function

    ''' <summary>
    ''' optionList is filled or replaced by mOptionControl. As with GetOptionState, it is untouched
    ''' when either check fails.
    ''' </summary>
    Public Function GetEnabledOptions(ByRef optionList As List(Of UInt16)) As StatusCode
        If Not mUsbConnection.Connected Then
            Return StatusCode.NoTestSetConnected
        End If

        Dim status As StatusCode = OkToTryRequestedFunction()

        If (status <> StatusCode.Success) Then
            Return status
        End If

        status = mOptionControl.GetEnabledOptions(optionList)

        Return status
    End Function
#End Region

#Region "Manufacturing Support"

    ''' <summary>
    ''' Manufacturing wrappers do not check the connection or OkToTryRequestedFunction first. They
    ''' call mManufacturingSupport directly, and on TestSetCommsFailure hand the failure to the USB
    ''' connection before returning the same status.
    ''' </summary>
    Public Function SetTestSetInformation(ByVal password As String, ByVal serialNum As String, ByVal model As String) As StatusCode

        Dim status As StatusCode = mManufacturingSupport.SetTestSetInformation(password, serialNum, model)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function

    ''' <summary>
    ''' version is filled by mManufacturingSupport; the status tells the caller whether it can be
    ''' used.
    ''' </summary>
    Public Function ReadBootloaderVersion(ByRef version As String) As StatusCode

        Dim status As StatusCode = mManufacturingSupport.ReadBootloaderVersion(version)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function

    ''' <summary>
    '''  Bootload the test set in one atomic operation
    ''' </summary>
    ''' <param name="AFUFilename">AFU firmware image file</param>
    ''' <returns>
    '''  Success: the operation completed successfully
    '''  FileDataCorrupt: the update file could not be read or the CRC check failed on one of the loaded files
    '''  FileDataInvalid: the file provided doesn't support this test set
    ''' </returns>
    ''' <remarks>
    '''  This method loads the ARM flash and any other firmware required during product lifetime
    '''  from a single .AFU container file.
    ''' </remarks>
    Public Function BootLoad(ByVal AFUFilename As String) As StatusCode
        ' Starts at Success, so if mBootLoadFileOrder lists no part that the Select below handles,
        ' the method goes straight on to writing the system version and ending the bootload.
        Dim retStatus As StatusCode = StatusCode.Success
        Dim updateLoader As Loader
        Dim fileindex As Integer
        Dim partname As String
        Dim currentCodeFile As CodeFile
        Dim filename As String
        Dim dfuImage As DFUFile

        ' The extension test ignores case because both sides are uppercase, so file.afu is
        ' accepted. Anything else is rejected before the file is opened.
        If Path.GetExtension(AFUFilename).ToUpper <> ".AFU" Then
            Return StatusCode.FileDataInvalid
        End If

        updateLoader = New Loader
        ' A package that the loader cannot read is reported as corrupt, not invalid.
        If updateLoader.ReadUpdateFile(AFUFilename) <> Loader.StatusCode.Success Then
            Return StatusCode.FileDataCorrupt
        End If

        'Make sure that the AFU has all the files needed for a successful update
        For fileindex = 0 To (mBootLoadFileOrder.Length - 1)
            ' Every required part is checked for presence and CRC before any flashing begins. A
            ' missing part returns FileDataInvalid and a CRC failure returns FileDataCorrupt, so a
            ' bad package is refused before any flash is erased.
            partname = mBootLoadFileOrder(fileindex).mFilename
            If (Not updateLoader.Package.ContainsFile(partname)) Then
                Return StatusCode.FileDataInvalid
            End If
            If updateLoader.Package.CodeFiles.Item(partname).CRCFailed Then
                Return StatusCode.FileDataCorrupt
            End If
        Next

        'Start the loading process
        For fileindex = 0 To (mBootLoadFileOrder.Length - 1)
            filename = mBootLoadFileOrder(fileindex).mFilename
            currentCodeFile = updateLoader.Package.CodeFile(filename)
            ' Progress counts from one. With two parts, listeners see NextFile events for 1 of 2
            ' and then 2 of 2, each raised before that part is flashed.
            RaiseEvent ProgFlashProgress(Me, New FlashUpdateEventArgs(Me.Serial, FlashUpdateType.NextFile, 0, 0, fileindex + 1, mBootLoadFileOrder.Length))

            ' Parts whose names match neither case raise a progress event but are not flashed, and
            ' they leave retStatus as it was.
            Select Case filename
                Case ARM_MAIN_FILE
                    retStatus = Me.BootLoadArm(currentCodeFile.ToByteArray)

                Case CSR_BC05_MAIN_FILE
                    dfuImage = New DFUFile(currentCodeFile.ToByteArray)
                    ' The BC05 image is accepted only when its DFU file identifier matches the
                    ' expected value. Only the vendor-specific payload is passed to the flash
                    ' loader.
                    If dfuImage.file_id = "CSR-dfu2" Then
                        retStatus = BC05FlashLoad(dfuImage.VendorSpecific())
                    Else
                        retStatus = StatusCode.FileDataInvalid
                    End If
            End Select
            ' The first failing part stops the loop, so later parts are not flashed and the
            ' version step and end step below are skipped.
            If retStatus <> StatusCode.Success Then Exit For
        Next

        'Save system version
        If retStatus = StatusCode.Success Then
            ' After every part is flashed, the package's version string is stored as the test set
            ' system version.
            retStatus = mManufacturingSupport.SetTestSetSystemVersion("MANUFACTURING-PASSWORD", updateLoader.Package.Version)
        End If
        If retStatus = StatusCode.Success Then
            ' The bootload session is ended only after flashing and version storage have both
            ' succeeded.
            retStatus = BootloadEnd()
        End If

        Return retStatus

    End Function

    ''' <summary>
    ''' Loads an ARM image from an Intel hex file on disk. A path that does not exist returns
    ''' FilePathInvalid before anything is read or erased.
    ''' </summary>
    Public Function BootLoadArm(ByVal filename As String) As StatusCode
        If Not File.Exists(filename) Then
            Return StatusCode.FilePathInvalid
        End If

        Dim byteArray As Byte()
        Dim status As StatusCode

        byteArray = File.ReadAllBytes(filename)
        status = BootLoadArm(byteArray)

        If status <> StatusCode.Success Then
            Return status
        End If

        ' A standalone ARM load has no package version, so the stored system version is set to an
        ' empty string before the bootload is ended.
        status = mManufacturingSupport.SetTestSetSystemVersion("MANUFACTURING-PASSWORD", "")

        If status <> StatusCode.Success Then
            Return status
        End If

        status = BootloadEnd()

        Return status

    End Function

    ''' <summary>
    ''' The image is decoded before the flash is erased, so a file that fails to load returns
    ''' FileDataCorrupt while the existing firmware is still in place.
    ''' </summary>
    Private Function BootLoadArm(ByVal byteArray As Byte()) As StatusCode

        Dim singleITDecode As New IntelHexFileDecoder
        Dim status As StatusCode

        If Not singleITDecode.LoadFile(byteArray) Then
            Return StatusCode.FileDataCorrupt
        End If

        If Not singleITDecode.Valid Then
            Return status
        End If

        ' Erase must succeed before loading. A failed erase returns its status, and the load is
        ' not attempted.
        status = ArmFlashErase()
        If status <> StatusCode.Success Then
            Return status
        End If

        status = ArmFlashLoad(singleITDecode)
        If status <> StatusCode.Success Then
            Return status
        End If

        ' Signals that the ARM part has finished, with a progress value of 100, only after both
        ' erase and load have succeeded.
        RaiseEvent ProgFlashProgress(Me, New FlashUpdateEventArgs(Serial, FlashUpdateType.ArmFinished, 0, 100, 0, 0))
        Return status

    End Function

    ''' <summary>
    ''' Flashes the BC05 part from a DFU file on disk. Unlike the ARM path, it ends with
    ''' BootloadBC05End and does not change the stored system version.
    ''' </summary>
    Public Function BootLoadBC05(ByVal filename As String) As StatusCode

        Dim dfuFileInfo As DFUFile
        Dim status As StatusCode = StatusCode.Success

        Try

            dfuFileInfo = New DFUFile(filename)

        Catch e As FileNotFoundException

            ' Only a missing file is turned into FilePathInvalid; any other exception from reading
            ' the DFU file reaches the caller.
            Return StatusCode.FilePathInvalid

        End Try

        If (dfuFileInfo.file_id = "CSR-dfu2") Then
            status = BC05FlashLoad(dfuFileInfo.VendorSpecific())
        Else
            status = StatusCode.FileDataInvalid
        End If

        If (status = StatusCode.Success) Then
            ' The BC05 bootload is ended only when the flash load succeeded. Otherwise the load or
            ' identifier status is returned as it is.
            status = BootloadBC05End()
        End If

        Return status

    End Function

    Public Function SetTestSetSystemVersion(ByVal password As String, ByVal systemVersion As String) As StatusCode

        Dim status As StatusCode = mManufacturingSupport.SetTestSetSystemVersion(password, systemVersion)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function

    ''' <summary>
    ''' Converts the public power level to the driver enum: AirConnection becomes OverAir, and every
    ''' other value becomes Cable.
    ''' </summary>
    Public Function SetRfAtten(ByVal password As String, ByVal rfAttenDac As UInt16, ByVal level As BluetoothPowerLevel) As StatusCode
        Dim apiLevel As Driver.MT8855xDriverAPI.BluetoothPwrLevel

        If level = BluetoothPowerLevel.AirConnection Then
            apiLevel = BluetoothPwrLevel.OverAir
        Else
            apiLevel = BluetoothPwrLevel.Cable
        End If

        Dim status As StatusCode = mManufacturingSupport.SetRfAtten(password, rfAttenDac, apiLevel)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function

    ''' <summary>
    ''' Uses the same level mapping as SetRfAtten, but calls StoreRfAtten on the manufacturing
    ''' support object.
    ''' </summary>
    Public Function StoreRfAtten(ByVal password As String, ByVal rfAttenDac As UInt16, ByVal level As BluetoothPowerLevel) As StatusCode
        Dim apiLevel As Driver.MT8855xDriverAPI.BluetoothPwrLevel

        If level = BluetoothPowerLevel.AirConnection Then
            apiLevel = BluetoothPwrLevel.OverAir
        Else
            apiLevel = BluetoothPwrLevel.Cable
        End If

        Dim status As StatusCode = mManufacturingSupport.StoreRfAtten(password, rfAttenDac, apiLevel)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function


    Public Function PutBluetoothRadioIntoTestMode(ByVal password As String) As StatusCode

        Dim status As StatusCode = mManufacturingSupport.PutBluetoothRadioIntoTestMode(password)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function


    ''' <summary>
    ''' Leaving test mode is followed by sending the current Bluetooth configuration and then the
    ''' current profile to the test set, so the test set again holds the configuration kept by
    ''' mBluetoothConfig and mBluetoothProfile.
    ''' </summary>
    Public Function TakeBluetoothRadioOutOfTestMode(ByVal password As String) As StatusCode
        Dim status As StatusCode = mManufacturingSupport.TakeBluetoothRadioOutOfTestMode(password)


        If status = StatusCode.Success Then
            status = mBluetoothConfig.SendCurrentConfigurationToTestSet()

            ' If either resend step fails, the method returns that step's status, handing a comms
            ' failure to the USB connection first. The profile is not sent when the configuration
            ' step fails.
            If status <> StatusCode.Success Then
                If status = StatusCode.TestSetCommsFailure Then
                    mUsbConnection.HandleCommsFailure()
                End If
                Return status
            End If

            status = mBluetoothProfile.SendCurrentProfileToTestSet()

            If status <> StatusCode.Success Then
                If status = StatusCode.TestSetCommsFailure Then
                    mUsbConnection.HandleCommsFailure()
                End If
                Return status
            End If


        ElseIf (status = StatusCode.TestSetCommsFailure) Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function

    ''' <summary>
    ''' Returns mManufacturingSupport's test-mode flag directly, with no password, status code or
    ''' comms-failure handling.
    ''' </summary>
    Public Function RefRadioTestModeState() As Boolean
        Dim status As Boolean = mManufacturingSupport.BluetoothRadioInTestMode
        Return status
    End Function

    ''' <summary>
    ''' Enable and disable share one support call and differ only in the Boolean passed to it: True
    ''' here, False in DisableManualOutputRange.
    ''' </summary>
    Public Function EnableManualOutputRange(ByVal password As String) As StatusCode

        Dim status As StatusCode = mManufacturingSupport.EnableManualOutputRange(password, True)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function

    Public Function DisableManualOutputRange(ByVal password As String) As StatusCode

        Dim status As StatusCode = mManufacturingSupport.EnableManualOutputRange(password, False)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function

    Public Function SetManualOutputRange(ByVal password As String, ByVal outputRange As Byte) As StatusCode
        Dim status As StatusCode = mManufacturingSupport.SetManualOutputRange(password, outputRange)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status
    End Function


    ''' <summary>
    ''' Chooses between two fixed attenuation values, 12.0 when apply is True and zero otherwise,
    ''' rather than taking the value from the caller.
    ''' </summary>
    Public Function ApplyManualDacAttenuation(ByVal password As String, ByVal apply As Boolean) As StatusCode

        Dim dacAtten As Single

        If (apply) Then
            dacAtten = 12.0F
        Else
            dacAtten = 0.0
        End If

        Dim status As StatusCode = mManufacturingSupport.SetManualDacAttenuation(password, dacAtten)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status
    End Function

    ''' <summary>
    ''' The three arrays are filled by mManufacturingSupport. Callers should check for Success
    ''' before reading them.
    ''' </summary>
    Public Function ReadOutputRangeSettings(ByVal password As String, ByRef outputRange As Byte(), ByRef dacAttenuation As Single(), ByRef resonatorGain As Single()) As StatusCode

        Dim status As StatusCode = mManufacturingSupport.ReadOutputRangeSettings(password, outputRange, dacAttenuation, resonatorGain)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status
    End Function

    Public Function SetLcdContrastDac(ByVal password As String, ByVal dacValue As UInt16) As StatusCode
        Dim status As StatusCode = mManufacturingSupport.SetLcdContrastDac(password, dacValue)
        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status
    End Function

    ''' <summary>
    ''' Converts the public calibration point to the driver enum. Top and Middle map directly, and
    ''' any other value, including one outside the enum, becomes Bottom.
    ''' </summary>
    Public Function StoreLcdContrastDacCalValue(ByVal password As String, ByVal calPoint As LcdContrastCalPoint, ByVal dacValue As UInt16) As StatusCode
        Dim apiCalPoint As Driver.MT8855xDriverAPI.LcdContrastCalPoint

        If calPoint = LcdContrastCalPoint.Top Then
            apiCalPoint = Driver.MT8855xDriverAPI.LcdContrastCalPoint.Top
        ElseIf calPoint = LcdContrastCalPoint.Middle Then
            apiCalPoint = Driver.MT8855xDriverAPI.LcdContrastCalPoint.Middle
        Else
            apiCalPoint = Driver.MT8855xDriverAPI.LcdContrastCalPoint.Bottom
        End If

        Dim status As StatusCode = mManufacturingSupport.StoreLcdContrastDacCalValue(password, apiCalPoint, dacValue)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status
    End Function


    ''' <summary>
    ''' Uses the same calibration-point mapping as StoreLcdContrastDacCalValue. dacValue is filled
    ''' by mManufacturingSupport.
    ''' </summary>
    Public Function ReadLcdContrastDacCalValue(ByVal password As String, ByVal calPoint As LcdContrastCalPoint, ByRef dacValue As UInt16) As StatusCode
        Dim apiCalPoint As Driver.MT8855xDriverAPI.LcdContrastCalPoint

        If calPoint = LcdContrastCalPoint.Top Then
            apiCalPoint = Driver.MT8855xDriverAPI.LcdContrastCalPoint.Top
        ElseIf calPoint = LcdContrastCalPoint.Middle Then
            apiCalPoint = Driver.MT8855xDriverAPI.LcdContrastCalPoint.Middle
        Else
            apiCalPoint = Driver.MT8855xDriverAPI.LcdContrastCalPoint.Bottom
        End If

        Dim status As StatusCode = mManufacturingSupport.ReadLcdContrastDacCalValue(password, apiCalPoint, dacValue)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status
    End Function


    Public Function SetLcdContrastCalState(ByVal password As String, ByVal displayState As LcdDisplayState) As StatusCode

        Dim status As StatusCode = mManufacturingSupport.SetLcdContrastCalState(password, displayState)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function

    ''' <summary>
    ''' Set a unique default filename for PESQ degraded audio storage on connection 
    ''' </summary>
    ''' <param name="filename">Complete path and filename</param>
    ''' <returns>StatusCode</returns>
    ''' <remarks>
    ''' All PESQ results are written to the file specified here.  It is 
    ''' intended that each test setup would require a different results file,
    ''' but all tests from one setup would be written to the same file.
    ''' </remarks>
    Public Function SetDegradedPesqAudioFilename(ByVal password As String, ByVal filename As String) As StatusCode
        ' The password is passed to CheckPassword as a character array with a null character
        ' appended at the end.
        Dim passwd() As Char = (password & vbNullChar).ToCharArray
        Dim normPassword As Driver.MT8855xDriverAPI.UsbCmdStatusCode

        normPassword = CheckPassword(passwd)

        ' Only InvalidPassword is rejected. Any other result from CheckPassword lets the filename
        ' be set.
        If normPassword = UsbCmdStatusCode.InvalidPassword Then
            Return StatusCode.InvalidPassword
        End If

        ' Only the filename held by the measurement control is changed. No USB traffic or
        ' connection check is involved, so Success is returned whenever the password is accepted.
        mMeasurementControl.PesqDegradedFilename = filename

        Return StatusCode.Success

    End Function

#End Region

#Region "PESQ Calibration"

    ''' <summary>
    ''' Shared, so it needs no connected instance. After the same password check, it builds an input
    ''' calibration from the source and range and returns the write status from PesqCalibration.
    ''' </summary>
    Public Shared Function WritePesqCalFile(ByVal password As String, ByVal filePath As String, ByVal inputSource As TestSetInputSource, ByVal inputRange As Byte) As StatusCode
        Dim passwd() As Char = (password & vbNullChar).ToCharArray
        Dim pesqCal As PesqCalibration
        Dim normPassword As Driver.MT8855xDriverAPI.UsbCmdStatusCode

        normPassword = CheckPassword(passwd)

        If normPassword = UsbCmdStatusCode.InvalidPassword Then
            Return StatusCode.InvalidPassword
        End If

        pesqCal = New PesqCalibration(inputSource, inputRange)
        Return pesqCal.WriteCalibrationFile(filePath)

    End Function

    ''' <summary>
    ''' Output overload of the same shared write. The calibration is built from the output mode, DAC
    ''' attenuation and range.
    ''' </summary>
    Public Shared Function WritePesqCalFile(ByVal password As String, ByVal filePath As String, ByVal outputSource As TestSetOutputMode, ByVal outputDacAttenuation As UInt16, ByVal outputRange As Byte) As StatusCode
        Dim passwd() As Char = (password & vbNullChar).ToCharArray
        Dim pesqCal As PesqCalibration
        Dim normPassword As Driver.MT8855xDriverAPI.UsbCmdStatusCode

        normPassword = CheckPassword(passwd)

        If normPassword = UsbCmdStatusCode.InvalidPassword Then
            Return StatusCode.InvalidPassword
        End If

        pesqCal = New PesqCalibration(outputSource, outputDacAttenuation, outputRange)
        Return pesqCal.WriteCalibrationFile(filePath)

    End Function

    ''' <summary>
    ''' Reads a calibration file and copies its contents into the ByRef arguments, which stay
    ''' unchanged if the password check or the file read fails.
    ''' </summary>
    Public Shared Function ReadPesqCalFile(ByVal password As String, ByVal filePath As String, ByRef inputCal As Boolean,
                                           ByRef inputSource As TestSetInputSource, ByRef inputRange As Byte, ByRef outputSource As TestSetOutputMode,
                                           ByRef outputDacAttenuation As UInt16, ByRef outputRange As Byte) As StatusCode

        Dim passwd() As Char = (password & vbNullChar).ToCharArray
        Dim pesqCal As PesqCalibration
        Dim normPassword As Driver.MT8855xDriverAPI.UsbCmdStatusCode
        Dim status As StatusCode

        normPassword = CheckPassword(passwd)

        If normPassword = UsbCmdStatusCode.InvalidPassword Then
            Return StatusCode.InvalidPassword
        End If

        pesqCal = New PesqCalibration
        status = pesqCal.ReadCalibrationFile(filePath)

        If status <> StatusCode.Success Then
            Return status
        End If

        ' inputCal is True only for the analogueInput calibration type. All five source, range and
        ' attenuation values are copied whatever the type, so the caller uses inputCal to decide
        ' which group applies.
        If pesqCal.CalType = PesqCalibration.CalibrationType.analogueInput Then
            inputCal = True
        Else
            inputCal = False
        End If

        inputSource = pesqCal.InputSource
        inputRange = pesqCal.InputRange

        outputSource = pesqCal.OutputSource
        outputDacAttenuation = pesqCal.OutputDacAtten
        outputRange = pesqCal.OutputRange

        Return status

    End Function

#End Region

#Region "Debug Log Methods"

    ''' <summary>
    ''' The debug log methods call the driver directly with the current TestSetId. They skip the
    ''' connection and OkToTryRequestedFunction checks and the comms-failure handling.
    ''' </summary>
    Public Sub DebugLogClear()
        Driver.MT8855xDriverAPI.ClearDebugLog(mUsbConnection.TestSetId)
    End Sub

    Public Function GetDebugLogSize() As UInt16
        Return Driver.MT8855xDriverAPI.ReadDebugLogSize(mUsbConnection.TestSetId)
    End Function

    ''' <summary>
    ''' Passes Start, Length and the ByRef DataBuffer to the driver unchanged and returns the
    ''' driver's UInt16 result as it is.
    ''' </summary>
    Public Function ReadDebugLogBlock(ByVal Start As UInt16, ByVal Length As UInt16, ByRef DataBuffer As Byte) As UInt16
        Return Driver.MT8855xDriverAPI.ReadDebugLogBlock(mUsbConnection.TestSetId, Start, Length, DataBuffer)
    End Function

#End Region

End Class
