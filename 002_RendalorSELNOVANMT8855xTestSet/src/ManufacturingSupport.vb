' Wraps the password-protected manufacturing commands of the MT8855x driver for a single
' USB-connected test set. These cover identity and system version, RF attenuation, output ranging,
' LCD contrast, Bluetooth radio test mode, and flash programming of the ARM and BC05 processors.
' Almost every public function follows one path: check the connection, validate arguments against
' the class constants, pass the password as a null-terminated char array, then map the driver's
' UsbCmdStatusCode to MT8855.StatusCode. Two lock objects serialize the programming commands so
' that the multi-step ARM and BC05 sequences are not interleaved across threads. The only state
' kept between calls is the connection reference and a locally tracked test-mode flag.
Imports Rendalor.SELNOVAN.MT8855x.Driver
Imports Rendalor.SELNOVAN.MT8855x.TestSet.MT8855
Imports Rendalor.SELNOVAN.FirmwareUpdate

''' <summary>
''' Each public function reports failure through its return value: NoTestSetConnected when the
''' connection is down or the code-type check fails, InvalidSetting for out-of-range arguments,
''' InvalidPassword when the driver rejects the password, and TestSetCommsFailure for any other
''' non-success code.
''' </summary>
Friend Class ManufacturingSupport

    ''' <summary>
    ''' Shared with the caller, so Connected and TestSetId are read fresh on every call rather than
    ''' cached here.
    ''' </summary>
    Private mUsbConnection As UsbConnection
    ''' <summary>
    ''' Tracks test mode only as far as this instance has changed it; it starts False and is never
    ''' read back from the test set.
    ''' </summary>
    Private mBluetoothRadioInTestMode As Boolean

    'Public CSR_BC05_DFU_ID For Bluetooth Upgrade
    Public Const CSR_BC05_DFU_ID As String = "CSR-dfu2"

    ''' <summary>
    ''' Guards every ARM erase and program command. Because string literals are interned, all
    ''' instances of this class lock on the same object.
    ''' </summary>
    Private syncLockProgArmFlash As String = "SyncLockArm"
    ''' <summary>
    ''' Guards the BC05 programming commands independently of the ARM lock, so one ARM command and
    ''' one BC05 command can run at the same time.
    ''' </summary>
    Private syncLockProgBc05Flash As String = "SyncLockBC05"

    ''' <summary>
    ''' Inclusive range accepted by SetManualOutputRange, so values 1 through 6 pass and 0 or 7 are
    ''' rejected.
    ''' </summary>
    Private Const MIN_OUTPUT_RANGE As Byte = 1
    Private Const MAX_OUTPUT_RANGE As Byte = 6
    ''' <summary>
    ''' Upper limit in the caller's units; SetManualDacAttenuation sends ten times this value, so
    ''' the largest raw value sent is 1270.
    ''' </summary>
    Private Const MAX_DAC_ATTENUATION As Single = 127.0
    ''' <summary>
    ''' Shared upper limit for the RF attenuation and LCD contrast DAC values; 1023 passes and 1024
    ''' returns InvalidSetting.
    ''' </summary>
    Private Const MAX_SLOW_DAC_SETTING As UShort = 1023
    ''' <summary>
    ''' The test-mode flag always starts False, whatever state the radio is actually in.
    ''' </summary>
    Public Sub New(ByRef usb As UsbConnection)
        mUsbConnection = usb
        mBluetoothRadioInTestMode = False
    End Sub
    ''' <summary>
    ''' Read-only to callers; only the two test-mode functions change it, and only after the driver
    ''' reports success.
    ''' </summary>
    Public Property BluetoothRadioInTestMode As Boolean 'TM-2000
        Get
            Return mBluetoothRadioInTestMode
        End Get
        Private Set(value As Boolean)
            mBluetoothRadioInTestMode = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the serial number and model type as two separate driver commands under the same
    ''' password. It proceeds only when CodeType of the connected test set equals 77.
    ''' </summary>
    Public Function SetTestSetInformation(ByVal password As String, _
                                            ByVal serialNumber As String, _
                                            ByVal model As String) As MT8855.StatusCode        'TM-2000
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            Dim settingValue(7) As Char
            ' Appending vbNullChar gives the driver a C-style terminated string. The ToCharArray
            ' result replaces the 8-element array, so the array length is the password length plus
            ' one.
            tempPassword = (password & vbNullChar).ToCharArray()
            settingValue = (serialNumber & vbNullChar).ToCharArray()
            Dim settingValue2(7) As Char
            settingValue2 = (model & vbNullChar).ToCharArray()
            ' The null terminator counts toward the limit, so each string may hold at most 7
            ' characters: "1234567" becomes 8 chars and passes, while "12345678" becomes 9 and
            ' returns InvalidSetting before anything is sent.
            If settingValue.Length > 8 Or settingValue2.Length > 8 Then
                Return StatusCode.InvalidSetting
            End If
            ' The serial number is written first. If the model write below then fails, the new
            ' serial number is already stored and the function still reports failure.
            usbErrorCode = MT8855xDriverAPI.SetSerialNum(mUsbConnection.TestSetId, tempPassword, settingValue)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            ' The same terminated password array is reused for the second command.
            usbErrorCode = MT8855xDriverAPI.SetModelType(mUsbConnection.TestSetId, tempPassword, settingValue2)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Needs only a live connection; unlike most functions here it does not check CodeType.
    ''' </summary>
    Public Function SetTestSetSystemVersion(ByVal password As String, ByVal systemVersion As String) As MT8855.StatusCode        'TM-2000
        Dim tempPass() As Char
        Dim sysVer() As Char
        Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
        If mUsbConnection.Connected Then
            tempPass = (password + vbNullChar).ToCharArray()
            sysVer = (systemVersion + vbNullChar).ToCharArray()
            ' With the terminator included, the version may hold up to 18 characters: an
            ' 18-character string gives 19 chars and is accepted, while 19 characters gives 20 and
            ' is rejected.
            If sysVer.Length > 19 Then
                Return StatusCode.InvalidSetting
            End If
            usbErrorCode = MT8855xDriverAPI.SetSystemVersion(mUsbConnection.TestSetId, tempPass, sysVer)
            If usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword Then
                Return StatusCode.InvalidPassword
            ElseIf usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success Then
                Return StatusCode.TestSetCommsFailure
            End If
            Return StatusCode.Success
        End If
        Return StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Sends an RF attenuator DAC value for the given Bluetooth power level. The value is
    ''' range-checked against MAX_SLOW_DAC_SETTING after the password is prepared, so the password
    ''' array is built even when the setting is rejected.
    ''' </summary>
    Public Function SetRfAtten(ByVal password As String, _
                                ByVal rfAttenDac As UShort, _
                                ByVal level As MT8855xDriverAPI.BluetoothPwrLevel) As MT8855.StatusCode        'TM-2000

        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            If rfAttenDac > MAX_SLOW_DAC_SETTING Then
                Return StatusCode.InvalidSetting
            End If
            usbErrorCode = MT8855xDriverAPI.SetRfAtten(mUsbConnection.TestSetId, tempPassword, rfAttenDac, level)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Applies the same validation and status mapping as SetRfAtten but issues the driver's
    ''' StoreRfAtten command instead.
    ''' </summary>
    Public Function StoreRfAtten(ByVal password As String, _
                                ByVal rfAttenDac As UShort, _
                                ByVal level As MT8855xDriverAPI.BluetoothPwrLevel) As MT8855.StatusCode        'TM-2000

        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            If rfAttenDac > MAX_SLOW_DAC_SETTING Then
                Return StatusCode.InvalidSetting
            End If
            usbErrorCode = MT8855xDriverAPI.StoreRfAtten(mUsbConnection.TestSetId, tempPassword, rfAttenDac, level)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Needs only a live connection. On failure versionNumber is left unchanged.
    ''' </summary>
    Public Function ReadBootloaderVersion(ByRef versionNumber As String) As MT8855.StatusCode        'TM-2000
        If mUsbConnection.Connected Then
            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            ' Twenty characters are provided for the driver to fill.
            Dim newBuf(19) As Char

            usbErrorCode = MT8855xDriverAPI.ReadBootloaderVersion(mUsbConnection.TestSetId, newBuf)
            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return MT8855.StatusCode.TestSetCommsFailure
            Else
                ' Char() widens to String, so the result holds all 20 buffer characters, including
                ' any null characters that follow the version text.
                versionNumber = newBuf
                Return MT8855.StatusCode.Success
            End If
        End If
        Return MT8855.StatusCode.NoTestSetConnected
    End Function

#Region "FMTM-54 - Unit Software Upgrades"
    ''' <summary>
    ''' Handles one step of the ARM flash sequence. ArmData sends a batch of Intel hex records, and
    ''' ArmEnd sends a record-less terminator. Only the driver call is made under
    ''' syncLockProgArmFlash; building the record array happens outside it.
    ''' </summary>
    Public Function ProgramArm(ByVal BootLoadType As MT8855xDriverAPI.BootLoadRecordType, _
                                                  ByVal ArmFlashDataRecord() As IntelHexRecord, _
                                                  ByVal numRecords As UShort, _
                                                  ByVal baseAddress As UInteger) As MT8855.StatusCode     'FMTM-54 - Unit Software Upgrades

        Dim upLoadInfo As New MT8855xDriverAPI.BootLoadInfo()
        Dim retCode As MT8855xDriverAPI.UsbCmdStatusCode
        Dim bootLoadDataArray() As MT8855xDriverAPI.BootLoadData
        Dim dataSize As UShort
        If mUsbConnection.Connected Then
            ' Any exception from building the records or from the driver call is turned into a
            ' Failure code, so the caller sees TestSetCommsFailure rather than an exception.
            Try
                Select Case BootLoadType
                    Case MT8855xDriverAPI.BootLoadRecordType.ArmEnd

                        'grab the syncObject to prevent getting commands out of order
                        SyncLock (syncLockProgArmFlash)
                            upLoadInfo.flashProgRecordType = MT8855xDriverAPI.BootLoadRecordType.ArmEnd
                            ' The end marker carries no records, so the count is 0 and the data
                            ' array is Nothing.
                            retCode = MT8855xDriverAPI.Bootload(mUsbConnection.TestSetId, upLoadInfo, 0, Nothing)
                        End SyncLock
                        'Get the return code
                    Case MT8855xDriverAPI.BootLoadRecordType.ArmData
                        ' The array is sized from numRecords, not from the length of
                        ' ArmFlashDataRecord. If numRecords is larger than the supplied array, the
                        ' loop throws and the Catch reports a comms failure.
                        ReDim bootLoadDataArray(numRecords - 1)
                        'For each record copy data over to buffer, there will be numRecords buffers
                        upLoadInfo.flashProgRecordType = MT8855xDriverAPI.BootLoadRecordType.ArmData
                        For i As Integer = 0 To numRecords - 1
                            'build Data buffer out of record, ArmFlashData BitArray
                            Dim tempBuffer As MT8855xDriverAPI.BootLoadData
                            tempBuffer = New MT8855xDriverAPI.BootLoadData()
                            ' baseAddress supplies the upper 16 bits and the record offset the
                            ' lower 16. For example, base &H0800 and offset &H1234 give
                            ' &H08001234. A base of 65536 or more overflows UInteger and ends in
                            ' the Catch.
                            tempBuffer.Address = (baseAddress * 65536UI) + ArmFlashDataRecord(i).Offset
                            tempBuffer.Length = ArmFlashDataRecord(i).Length
                            ' Each record has a fixed 16-byte payload buffer. A record Length
                            ' above 16 makes the copy loop throw, which is caught as a failure.
                            tempBuffer.Data = New Byte(15) {}
                            For k As Integer = 0 To tempBuffer.Length - 1
                                tempBuffer.Data(k) = ArmFlashDataRecord(i).Content(k)
                            Next
                            bootLoadDataArray(i) = tempBuffer
                            ' Each record adds 5 bytes of overhead to its payload. Three 16-byte
                            ' records give 3 × (5 + 16) = 63, and two records of 16 and 4 bytes
                            ' give 21 + 9 = 30.
                            dataSize += CType(5 + tempBuffer.Length, UShort)
                        Next
                        upLoadInfo.dataSize = dataSize
                        'grab the syncObject to prevent getting commands out of order
                        SyncLock (syncLockProgArmFlash)
                            'Send the upload Data to the Test Set
                            retCode = MT8855xDriverAPI.Bootload(mUsbConnection.TestSetId, upLoadInfo, numRecords, bootLoadDataArray)
                        End SyncLock
                        'Get the return code
                End Select
            Catch ex As Exception
                'Flag an error
                retCode = MT8855xDriverAPI.UsbCmdStatusCode.Failure
            End Try

            If retCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success Then
                Return MT8855.StatusCode.TestSetCommsFailure
            End If
            Return StatusCode.Success
        End If
        Return MT8855.StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Erases ARM flash sectors for the given record type, passed to the driver as a byte. The
    ''' driver writes the number of sectors erased into numErasedSectors through the ByRef argument.
    ''' </summary>
    Public Function EraseArm(ByVal BootLoadType As MT8855xDriverAPI.BootLoadRecordType, _
                             ByRef numErasedSectors As Byte) As MT8855.StatusCode         'FMTM-54 - Unit Software Upgrades
        Dim retCode As MT8855xDriverAPI.UsbCmdStatusCode

        If mUsbConnection.Connected Then
            ' This takes the same lock as ProgramArm, so an erase cannot run in the middle of
            ' another thread's ARM data transfer.
            Try
                'grab the syncObject to prevent getting commands out of order
                SyncLock (syncLockProgArmFlash)
                    'Send the actual request to the Test Set
                    retCode = MT8855xDriverAPI.EraseArmFlash(mUsbConnection.TestSetId, CByte(BootLoadType), numErasedSectors)
                End SyncLock
            Catch ex As Exception
                'Flag an error
                retCode = MT8855xDriverAPI.UsbCmdStatusCode.Failure
            End Try

            If retCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success Then
                Return StatusCode.TestSetCommsFailure
            End If
            Return StatusCode.Success
        End If
        Return StatusCode.NoTestSetConnected

    End Function

    ''' <summary>
    ''' Handles one step of the BC05 sequence, chosen by BootLoadType: initialise, send data,
    ''' complete the data phase (which returns timeRemaining), and end. Unlike ProgramArm there is
    ''' no Try, so exceptions such as a null data array reach the caller.
    ''' </summary>
    Public Function ProgramBC05(ByVal BootLoadType As MT8855xDriverAPI.BootLoadRecordType, _
                                                ByVal data As Byte(), _
                                                ByRef timeRemaining As Byte) As MT8855.StatusCode     'FMTM-54 - Unit Software Upgrades
        ' Starts at Success, so a BootLoadType that matches none of the cases sends nothing and
        ' returns Success.
        Dim retCode As MT8855xDriverAPI.UsbCmdStatusCode = MT8855xDriverAPI.UsbCmdStatusCode.Success
        If mUsbConnection.Connected Then
            Dim upLoadInfo As New MT8855xDriverAPI.BootLoadInfo
            Dim bootDataArray(0) As MT8855xDriverAPI.BootLoadData
            Select Case BootLoadType
                ' The init command sends a single zeroed record with no data and a record count of
                ' 0.
                Case MT8855xDriverAPI.BootLoadRecordType.BC05ProgInit
                    Dim databuffer As New MT8855xDriverAPI.BootLoadData
                    bootDataArray(0) = databuffer
                    upLoadInfo.dataSize = 0
                    upLoadInfo.flashProgRecordType = MT8855xDriverAPI.BootLoadRecordType.BC05ProgInit
                    bootDataArray(0).Address = 0
                    bootDataArray(0).Data = Nothing
                    'grab the syncObject to prevent getting commands out of order
                    SyncLock (syncLockProgBc05Flash)
                        retCode = MT8855xDriverAPI.Bootload(mUsbConnection.TestSetId, upLoadInfo, 0, bootDataArray)
                    End SyncLock
                Case MT8855xDriverAPI.BootLoadRecordType.BC05Data
                    Dim loopCounter, dataPacketSize, numRecords, indexCounter, i As Integer
                    ' This is a ceiling division into 16-byte records. For 40 bytes, 40 \ 16 = 2
                    ' with remainder 8, giving 3 records of 16, 16 and 8 bytes. Empty data gives 0
                    ' records and an empty array.
                    numRecords = (data.Length \ 16)
                    If (data.Length Mod 16) <> 0 Then
                        numRecords = numRecords + 1
                    End If
                    ReDim bootDataArray(numRecords - 1)
                    loopCounter = data.Length
                    indexCounter = 0
                    For i = 0 To numRecords - 1
                        bootDataArray(i).Data = New Byte(15) {}
                        ' Every record except possibly the last is full. The final record takes
                        ' whatever remains, and a remainder of exactly 16 gives the same result
                        ' through the Else branch.
                        If loopCounter > 16 Then
                            dataPacketSize = 16
                        Else
                            dataPacketSize = loopCounter
                        End If
                        For j As Integer = 0 To dataPacketSize - 1
                            bootDataArray(i).Data(j) = data(indexCounter + j)
                        Next
                        bootDataArray(i).Length = CByte(dataPacketSize)
                        loopCounter = loopCounter - dataPacketSize
                        indexCounter = indexCounter + dataPacketSize
                    Next
                    upLoadInfo.flashProgRecordType = MT8855xDriverAPI.BootLoadRecordType.BC05Data
                    ' Unlike the ARM path, dataSize is the raw byte count with no per-record
                    ' overhead. Data longer than 65535 bytes overflows this conversion and throws.
                    upLoadInfo.dataSize = CType(data.Length, UShort)
                    SyncLock (syncLockProgBc05Flash)
                        retCode = MT8855xDriverAPI.Bootload(mUsbConnection.TestSetId, upLoadInfo, CType(numRecords, UShort), bootDataArray)
                    End SyncLock
                Case MT8855xDriverAPI.BootLoadRecordType.BC05DataComplete
                    SyncLock (syncLockProgBc05Flash)
                        ' The driver writes the remaining time into the caller's timeRemaining
                        ' through the ByRef argument. The other cases leave it unchanged.
                        retCode = MT8855xDriverAPI.Bc05DataComplete(mUsbConnection.TestSetId, timeRemaining)
                    End SyncLock
                Case MT8855xDriverAPI.BootLoadRecordType.BC05End
                    ' The end command reuses the single-element array from the start of the
                    ' function, zeroing its address and data before sending it with a record count
                    ' of 0.
                    upLoadInfo.dataSize = 0
                    upLoadInfo.flashProgRecordType = MT8855xDriverAPI.BootLoadRecordType.BC05End
                    bootDataArray(0).Address = 0
                    bootDataArray(0).Data = Nothing
                    'grab the syncObject to prevent getting commands out of order
                    SyncLock (syncLockProgBc05Flash)
                        retCode = MT8855xDriverAPI.Bootload(mUsbConnection.TestSetId, upLoadInfo, 0, bootDataArray)
                    End SyncLock
            End Select
            If retCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success Then
                Return MT8855.StatusCode.TestSetCommsFailure
            End If
            Return MT8855.StatusCode.Success
        End If
        Return MT8855.StatusCode.NoTestSetConnected
    End Function
#End Region 'FMTM-54 - Unit Software Upgrades

    ''' <summary>
    ''' Refuses with InvalidSetting if this instance already believes the radio is in test mode, so
    ''' repeated calls do not resend the command.
    ''' </summary>
    Public Function PutBluetoothRadioIntoTestMode(ByVal password As String) As MT8855.StatusCode        'TM-2000
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            If Me.BluetoothRadioInTestMode Then
                Return StatusCode.InvalidSetting
            End If

            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            usbErrorCode = MT8855xDriverAPI.EnterBluetoothRadioTestMode(mUsbConnection.TestSetId, tempPassword)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            ' The flag is set only after the driver reports success, so a failed attempt can be
            ' retried.
            Me.BluetoothRadioInTestMode = True
            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Mirrors PutBluetoothRadioIntoTestMode. It returns InvalidSetting unless this instance
    ''' previously entered test mode, even if the radio was put into test mode some other way.
    ''' </summary>
    Public Function TakeBluetoothRadioOutOfTestMode(ByVal password As String) As MT8855.StatusCode        'TM-2000
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            If Not Me.BluetoothRadioInTestMode Then
                Return StatusCode.InvalidSetting
            End If

            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            usbErrorCode = MT8855xDriverAPI.LeaveBluetoothRadioTestMode(mUsbConnection.TestSetId, tempPassword)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            ' This is cleared only on success, so after a failed exit the flag still reads True
            ' and the exit can be retried.
            Me.BluetoothRadioInTestMode = False
            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Passes the enable or disable state straight to the driver; there is no local validation
    ''' beyond the connection and code-type check.
    ''' </summary>
    Public Function EnableManualOutputRange(ByVal password As String, ByVal state As Boolean) As MT8855.StatusCode
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            usbErrorCode = MT8855xDriverAPI.SetManualOutputRangingState(mUsbConnection.TestSetId, tempPassword, state)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

    Public Function SetManualOutputRange(ByVal password As String, ByVal outputRange As Byte) As MT8855.StatusCode
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            ' The range is checked before the password is prepared, so out-of-range values return
            ' InvalidSetting without contacting the test set.
            If outputRange < MIN_OUTPUT_RANGE Or outputRange > MAX_OUTPUT_RANGE Then
                Return StatusCode.InvalidSetting
            End If

            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            usbErrorCode = MT8855xDriverAPI.SetManualOutputRange(mUsbConnection.TestSetId, tempPassword, outputRange)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function


    Public Function SetManualDacAttenuation(ByVal password As String, ByVal attenuation As Single) As MT8855.StatusCode
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            ' Negative values and values above 127.0 are rejected before conversion.
            If attenuation < 0 Or attenuation > MAX_DAC_ATTENUATION Then
                Return StatusCode.InvalidSetting
            End If

            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode

            ' The attenuation is sent in tenths. 12.3 becomes 123 and 127.0 becomes 1270. CUShort
            ' rounds to the nearest whole number, so 12.34 sends 123.
            Dim realValue = CUShort(attenuation * 10.0F)
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            usbErrorCode = MT8855xDriverAPI.SetManualOutputDacAttenuation(mUsbConnection.TestSetId, tempPassword, realValue)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Reads the current range settings for two entries. outputRange is filled directly by the
    ''' driver, while dacAttenuation and resonatorGain must be arrays of at least two elements
    ''' allocated by the caller, because only their elements are written.
    ''' </summary>
    Public Function ReadOutputRangeSettings(ByVal password As String, _
                                            ByRef outputRange As Byte(), _
                                            ByRef dacAttenuation As Single(), _
                                            ByRef resonatorGain As Single()) _
                                            As MT8855.StatusCode
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode

            Dim tempAttenuation(1) As UShort
            Dim tempResonator(1) As UInteger
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            ' The raw attenuation and resonator values arrive in two-element integer arrays and
            ' are scaled below.
            usbErrorCode = MT8855xDriverAPI.ReadCurrentOutputRangeSettings(mUsbConnection.TestSetId, _
                                                                        tempPassword, _
                                                                        outputRange, _
                                                                        tempAttenuation, _
                                                                        tempResonator)

            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            ' The output arrays are written only after a successful read. Attenuation arrives in
            ' tenths, so a raw 1270 becomes 127.0, matching the scaling in
            ' SetManualDacAttenuation.
            dacAttenuation(0) = CSng(tempAttenuation(0)) / 10.0F
            dacAttenuation(1) = CSng(tempAttenuation(1)) / 10.0F
            ' Resonator gain arrives in millionths, so a raw 1500000 becomes 1.5.
            resonatorGain(0) = CSng(tempResonator(0)) / 1000000.0F
            resonatorGain(1) = CSng(tempResonator(1)) / 1000000.0F

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function
    ''' <summary>
    ''' Validates the contrast DAC value against the same 1023 limit used for RF attenuation before
    ''' sending it.
    ''' </summary>
    Public Function SetLcdContrastDac(ByVal password As String, ByVal dacValue As UShort) As MT8855.StatusCode        'TM-2000
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            If dacValue > MAX_SLOW_DAC_SETTING Then
                Return StatusCode.InvalidSetting
            End If
            usbErrorCode = MT8855xDriverAPI.SetLcdContrastDac(mUsbConnection.TestSetId, tempPassword, dacValue)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Stores a contrast DAC value for the chosen calibration point, using the same 1023 limit and
    ''' status mapping as SetLcdContrastDac.
    ''' </summary>
    Public Function StoreLcdContrastDacCalValue(ByVal password As String, _
                                                ByVal calPoint As MT8855xDriverAPI.LcdContrastCalPoint, _
                                                ByVal dacValue As UShort) As MT8855.StatusCode        'TM-2000

        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            If dacValue > MAX_SLOW_DAC_SETTING Then
                Return StatusCode.InvalidSetting
            End If
            usbErrorCode = MT8855xDriverAPI.StoreLcdContrastDacCalValue(mUsbConnection.TestSetId, tempPassword, calPoint, dacValue)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Reads the stored contrast value for a calibration point into dacValue.
    ''' </summary>
    Public Function ReadLcdContrastDacCalValue(ByVal password As String, _
                                             ByVal calPoint As MT8855xDriverAPI.LcdContrastCalPoint, _
                                             ByRef dacValue As UShort) As MT8855.StatusCode        'TM-2000
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            ' The driver writes dacValue directly. If the read fails, the caller's value may or
            ' may not have been touched, so it should be used only after a Success result.
            usbErrorCode = MT8855xDriverAPI.ReadLcdContrastDacCalValue(mUsbConnection.TestSetId, tempPassword, calPoint, dacValue)
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

    ''' <summary>
    ''' Selects one of three driver commands from the requested display state.
    ''' </summary>
    Public Function SetLcdContrastCalState(ByVal password As String, _
                                           ByVal displayState As LcdDisplayState) _
                                           As MT8855.StatusCode        'TM-2000
        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            Dim usbErrorCode As MT8855xDriverAPI.UsbCmdStatusCode
            Dim tempPassword(7) As Char
            tempPassword = (password & vbNullChar).ToCharArray()

            If displayState = MT8855.LcdDisplayState.AllPixelsOn Then
                usbErrorCode = MT8855xDriverAPI.TurnAllLcdPixelsOn(mUsbConnection.TestSetId, tempPassword)
            ElseIf displayState = MT8855.LcdDisplayState.AllPixelsOff Then
                usbErrorCode = MT8855xDriverAPI.TurnAllLcdPixelsOff(mUsbConnection.TestSetId, tempPassword)
            Else
                ' Any state other than AllPixelsOn or AllPixelsOff is treated as a request to
                ' restore the normal display.
                usbErrorCode = MT8855xDriverAPI.RestoreLcd(mUsbConnection.TestSetId, tempPassword)
            End If
            If (usbErrorCode = MT8855xDriverAPI.UsbCmdStatusCode.InvalidPassword) Then
                Return StatusCode.InvalidPassword
            End If

            If (usbErrorCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success) Then
                Return StatusCode.TestSetCommsFailure
            End If

            Return StatusCode.Success
        End If

        Return StatusCode.NoTestSetConnected
    End Function

End Class
