' Exposes the test set's public operations as one partial class, and turns settings identifiers
' into readable error labels. Most instance methods follow the same sequence:
' OkToTryRequestedFunction gates the call, the work goes to a member object such as
' mBluetoothConfig, mConnectionControl or mFileAccess, and a TestSetCommsFailure status is passed
' to mUsbConnection.HandleCommsFailure. After a successful configuration change, the dependent
' current configurations are refreshed, and mMeasurementResults has its stereo flag and
' measurement source recopied. Connection methods set mCurrentTestSetState before calling the
' driver and reset it to Idle only on a comms failure. The shared FindTestSets fills
' mNumOfTestSetsFound and mDevInfo, which GetTestSetInformation reads afterwards.
Option Explicit On
Option Strict On


Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml.Serialization
Imports AnrMeasApp_MT8855
Imports Rendalor.SELNOVAN.MT8855x.Driver
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI
Imports ARL422x_Interface
Imports FirmwareUpdate


Partial Public Class MT8855
    Implements IDisposable

#Region "Private Members"

    ''' <summary>
    ''' Returns a readable label for a settings identifier. Names containing abbreviations are
    ''' spelled out explicitly, because the generic rule in Case Else would turn ThdUpperLimit into
    ''' "Thd Upper Limit" instead of "THD Upper Limit".
    ''' </summary>
    Public Shared Function GetErrorTextFromSettingsID(id As MT8855.SettingsId) As String

        Select Case id

            Case SettingsId.MultipleFrequencyLevelMultitoneSeparation
                Return "Multitone Frequency Separation"
            Case SettingsId.ThdPlusNvsFrequencyAveragingNumber
                Return "THD+N vs Frequency Averaging Number"
            Case SettingsId.ThdPlusNvsFrequencyLevel
                Return "THD+N vs Frequency Level"
            Case SettingsId.ThdPlusNvsFrequencyMeasurement
                Return "THD+N vs Frequency Measurement"
            Case SettingsId.ThdPlusNvsFrequencyNumberOfFrequencySteps
                Return "THD+N vs Frequency Number of Steps"
            Case SettingsId.ThdPlusNvsFrequencyStartFrequency
                Return "THD+N vs Frequency Start Frequency"
            Case SettingsId.ThdPlusNvsFrequencyStartStopFrequency
                Return "THD+N vs Frequency Start/Stop Frequency"
            Case SettingsId.ThdPlusNvsFrequencyStepSize
                Return "THD+N vs Frequency Step Size"
            Case SettingsId.ThdPlusNvsFrequencyStopFrequency
                Return "THD+N vs Frequency Stop Frequency"
            Case SettingsId.ThdPlusNvsLevelAveragingNumber
                Return "THD+N vs Level Averaging Number"
            Case SettingsId.ThdPlusNvsLevelFrequency
                Return "THD+N vs Level Frequency"
            Case SettingsId.ThdPlusNvsLevelMeasurement
                Return "THD+N vs Level Measurement"
            Case SettingsId.ThdPlusNvsLevelNumberOfLevelSteps
                Return "THD+N vs Level Number of Steps"
            Case SettingsId.ThdPlusNvsLevelStartLevel
                Return "THD+N vs Level Start Level"
            Case SettingsId.ThdPlusNvsLevelStartStopLevel
                Return "THD+N vs Level Start/Stop Level"
            Case SettingsId.ThdPlusNvsLevelStepSize
                Return "THD+N vs Level Step Size"
            Case SettingsId.ThdPlusNvsLevelStopLevel
                Return "THD+N vs Level Stop Level"
            Case SettingsId.ThdPlusNAveragingNumber
                Return "THD+N Averaging Number"
            Case SettingsId.ThdPlusNMeasurement
                Return "THD+N Measurement"
            Case SettingsId.ThdAveragingNumber
                Return "THD Averaging Number"
            Case SettingsId.ThdNumberOfHarmonics
                Return "THD Number of Harmonics"
            Case SettingsId.ThdUpperLimit
                Return "THD Upper Limit"
            Case SettingsId.SinadMeasurement
                Return "SINAD Measurement"
            Case SettingsId.SinadLowerLimit
                Return "SINAD Lower Limit"
            Case SettingsId.SinadAveragingNumber
                Return "SINAD Averaging Number"
            Case SettingsId.PesqMeasurement
                Return "PESQ Measurement"
            Case SettingsId.PesqReferenceFile
                Return "PESQ Reference File"
            Case SettingsId.PesqCalibrationFile
                Return "PESQ Calibration File"
            Case SettingsId.PesqCalibrationInputRange
                Return "PESQ Calibration Input Range"
            Case SettingsId.PesqCalibrationOutputDacAttenuation
                Return "PESQ Calibration Output DAC Attenuation"
            Case SettingsId.PesqCalibrationOutputRange
                Return "PESQ Calibration Output Range"
            Case SettingsId.PesqDelayTime
                Return "PESQ Delay Time"
            Case SettingsId.PesqAveragingNumber
                Return "PESQ Averaging Number"
            Case SettingsId.PesqLowerLimit
                Return "PESQ Lower Limit"
            Case SettingsId.MosLowerLimit
                Return "MOS Lower Limit"
            Case SettingsId.LcdContrast
                Return "LCD Contrast"
            Case SettingsId.DutAddress
                Return "DUT Address"
            Case SettingsId.AdvancedScoDutMicrophoneLevel
                Return "Advanced SCO DUT Microphone Level"
            Case SettingsId.AdvancedScoDutSpeakerLevel
                Return "Advanced SCO DUT Speaker Level"
            Case SettingsId.AdvancedScoPacketType
                Return "Advanced SCO Packet Type"

            Case Else
                ' Splits the enum name into words. The first character is copied as is, so the
                ' result never starts with a space. Every later character that equals its own
                ' uppercase form gets a space in front, so "PesqDelayTime" becomes "Pesq Delay
                ' Time". Adjacent capitals are separated one by one, and digits also match their
                ' uppercase form, so they are preceded by a space too.
                Dim sb1 As StringBuilder = New StringBuilder()
                Dim s = id.ToString()
                sb1.Append(s(0))
                For i = 1 To s.Length - 1
                    If Char.ToUpper(s(i)) = s(i) Then
                        sb1.Append(New Char() {" "c, s(i)})
                    Else
                        sb1.Append(s(i))
                    End If
                Next i
                Return sb1.ToString()
        End Select

    End Function

#End Region

#Region "Public Methods"

    ' Get detailed configuration of system
    Public Sub GetInstrumentConfiguration(ByRef config As InstrumentSettings)

        ' Fills the current-selection fields first, then asks each mode-specific configuration
        ' holder to fill its own field of the same structure. The caller therefore receives the
        ' active settings together with every per-mode set.
        Call Me.GetCurrentConfig(config)
        Call mBluetoothProfileMeasurements.GetConfiguration(config.measurementsBluetoothProfileConfig)
        Call mBluetoothProfilePassThrough.GetConfiguration(config.passThroughBluetoothProfileConfig)
        Call mTestSetConfigBluetooth.GetConfiguration(config.bluetoothTestSetConfig)
        Call mTestSetConfigPassThrough.GetConfiguration(config.passThroughTestSetConfig)
        Call mTestSetConfigAnalogue.GetConfiguration(config.analogueTestSetConfig)
        Call mMeasurementConfigA2dp.GetConfiguration(config.a2dpMeasurementConfig)
        Call mMeasurementConfigHfHs.GetConfiguration(config.hfpHspMeasurementConfig)
        Call mMeasurementConfigAnalogue.GetConfiguration(config.analogueMeasurementConfig)

    End Sub

    'Get Current configuration of system
    Public Sub GetCurrentConfig(ByRef config As InstrumentSettings)
        Call mBluetoothConfig.GetConfiguration(config.bluetoothConfig)
        Call mBluetoothProfile.GetConfiguration(config.CurrentBluetoothProfileConfig)
        Call mTestSetConfig.GetConfiguration(config.CurrentTestSetConfig)
        ' The connection history is assigned from the controller's property rather than filled
        ' through a GetConfiguration call like the other fields.
        config.bluetoothConnectionHistory = mConnectionControl.ConnectionHistory
        Call mMeasurementConfig.GetConfiguration(config.CurrentMeasurementConfig)
    End Sub

#Region "XML Save File Methods"

    Public Function CheckSettingsFileVersion(filePath As String) As MT8855.StatusCode
        ' Unlike the load and save methods, this does not call OkToTryRequestedFunction, so the
        ' version check is not gated by the test set's state.
        Return mFileAccess.CheckSettingsFileVersion(filePath)
    End Function

    ' Deserialize settings type file - not for calibration files
    Public Function LoadSettings(filePath As String, ByRef invalidList As List(Of InvalidSettingInfo)) As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        ' Any status other than Success from the gate is returned unchanged, before the file is
        ' opened.
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' A fresh empty list replaces whatever the caller passed in, so earlier entries are
        ' discarded and the list is non-null even when loading fails.
        invalidList = New List(Of InvalidSettingInfo)

        status = Me.mFileAccess.LoadSettingsFile(Me, filePath, invalidList)

        If status = MT8855.StatusCode.Success Then
            ' A loaded file can change every layer, so all three current configurations are
            ' refreshed before the results object below copies from them.
            Me.UpdateCurrentBluetoothProfileConfig(False)
            Me.UpdateCurrentTestSetConfig(False)
            Me.UpdateCurrentMeasurementConfig(False)

            ' The results object takes a snapshot of the measurement configuration, stereo mode,
            ' measurement source and analogue input type, so later results carry the settings that
            ' were in effect.
            Call mMeasurementConfig.GetConfiguration(Me.mMeasurementResults.MeasurementConfiguration)
            Me.mMeasurementResults.IsStereoResult = Me.IsStereoMode()
            Me.mMeasurementResults.MeasurementSource = Me.GetMeasurementSource()
            Me.mMeasurementResults.AnalogueInputSource = mTestSetConfig.AnalogueAudioInputType
        ElseIf status = MT8855.StatusCode.TestSetCommsFailure Then
            ' Any other failure status is returned without refreshing the current configurations.
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function

    ' Serialize settings to file - not for calibration file.
    Public Function SaveSettings(filePath As String) As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' Saving refreshes nothing; the file access object receives this instance and reads the
        ' settings from it.
        Return Me.mFileAccess.SaveSettingsFile(Me, filePath)

    End Function

    Public Function ReadCalibrationFile(filePath As String, ByRef calibrationData() As CalibrationData) As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()


        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' The calibration array is filled by the file access object, and no instance configuration
        ' is changed here.
        Return Me.mFileAccess.ReadCalibrationFile(filePath, calibrationData)

    End Function

    ' This doesn't currently change the test set configuration because
    '  it is only called to copy calibration data to buffers.
    Public Function WriteCalibrationFile(filePath As String, ByRef calibrationData As CalibrationData()) As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        Return Me.mFileAccess.WriteCalibrationFile(filePath, calibrationData)

    End Function

#End Region

#Region "Bluetooth Configuration"

    Public Function SetBluetoothConfiguration(newConfiguration As MT8855.BluetoothConfiguration, ByRef invalidList As List(Of InvalidSettingInfo)) As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' invalidList is passed through as given, not replaced with a new list as LoadSettings
        ' does.
        status = mBluetoothConfig.SetConfiguration(newConfiguration, invalidList)

        If status = MT8855.StatusCode.Success Then
            ' On success the profile, test set and measurement configurations are refreshed in the
            ' same order LoadSettings uses, and the results flags are then recomputed from the new
            ' state.
            Me.UpdateCurrentBluetoothProfileConfig(False)
            Me.UpdateCurrentTestSetConfig(False)
            Me.UpdateCurrentMeasurementConfig(False)
            ' The connection controller is handed the new configuration only after it has been
            ' accepted, so a rejected change leaves the controller on the old one.
            Me.mConnectionControl.BluetoothConfiguration = newConfiguration
            Me.mMeasurementResults.IsStereoResult = Me.IsStereoMode()
            Me.mMeasurementResults.MeasurementSource = Me.GetMeasurementSource()
        ElseIf status = MT8855.StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function


    Public Sub GetBluetoothConfiguration(ByRef configuration As BluetoothConfiguration)
        Call mBluetoothConfig.GetConfiguration(configuration)
    End Sub

    Public Function SetBluetoothConnectionEnable(ByRef enable As Boolean) As MT8855.StatusCode
        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mBluetoothConfig.SetBluetoothConnectionEnable(enable)

        If status = MT8855.StatusCode.Success Then
            Me.UpdateCurrentBluetoothProfileConfig(False)
            Me.UpdateCurrentTestSetConfig(False)
            Me.UpdateCurrentMeasurementConfig(False)
            Me.mMeasurementResults.IsStereoResult = Me.IsStereoMode()
            Me.mMeasurementResults.MeasurementSource = Me.GetMeasurementSource()
            ' When the connection is being disabled, any connection that is not fully Disconnected
            ' is dropped after the refresh. The disconnect's status is not kept, so the returned
            ' status reflects only the enable change.
            If Not enable Then
                If mConnectionControl.ConnectionState <> BluetoothConnectionState.Disconnected Then
                    mConnectionControl.DisconnectFromDut()
                End If
            End If
        ElseIf status = MT8855.StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status
    End Function

    Public Function SetPassThroughEnable(ByRef enable As Boolean) As MT8855.StatusCode
        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' Same refresh sequence as SetBluetoothConnectionEnable, but with no disconnect step.
        status = mBluetoothConfig.SetPassThroughEnable(enable)

        If status = MT8855.StatusCode.Success Then
            Me.UpdateCurrentBluetoothProfileConfig(False)
            Me.UpdateCurrentTestSetConfig(False)
            Me.UpdateCurrentMeasurementConfig(False)
            Me.mMeasurementResults.IsStereoResult = Me.IsStereoMode()
            Me.mMeasurementResults.MeasurementSource = Me.GetMeasurementSource()
        ElseIf status = MT8855.StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status
    End Function

#End Region

#Region "Bluetooth Profile Configuration"

    Public Function SetBluetoothProfile(newProfileConfiguration As MT8855.BluetoothProfileConfiguration, ByRef invalidList As List(Of InvalidSettingInfo)) As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        status = mBluetoothProfile.SetConfiguration(newProfileConfiguration, invalidList, True)

        If status = MT8855.StatusCode.Success Then
            ' A profile change refreshes only the measurement layer. The results snapshot is taken
            ' before UpdateTestSetAudioConfiguration runs last.
            Me.UpdateCurrentMeasurementConfig(False)
            Me.mMeasurementResults.IsStereoResult = Me.IsStereoMode()
            Me.mMeasurementResults.MeasurementSource = Me.GetMeasurementSource()
            Call mMeasurementConfig.GetConfiguration(Me.mMeasurementResults.MeasurementConfiguration)
            Me.UpdateTestSetAudioConfiguration()
        ElseIf status = MT8855.StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status

    End Function

    Public Sub GetBluetoothProfile(ByRef profileConfiguration As BluetoothProfileConfiguration)
        Call mBluetoothProfile.GetConfiguration(profileConfiguration)
    End Sub

#End Region

#Region "Bluetooth Connection"

    Public Function PerformInquiry() As MT8855.StatusCode
        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' The state is set before the driver call. It goes back to Idle only on a comms failure,
        ' so any other failure status leaves it at Inquiring.
        Me.mCurrentTestSetState = TestSetState.Inquiring

        status = Me.mConnectionControl.PerformInquiry()

        If status = MT8855.StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
            Me.mCurrentTestSetState = TestSetState.Idle
        End If

        Return status
    End Function

    Public Function CancelInquiry() As MT8855.StatusCode
        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' CancelInquiry does not set a state itself; it only resets to Idle when comms fail.
        status = Me.mConnectionControl.CancelInquiry()

        If status = MT8855.StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
            Me.mCurrentTestSetState = TestSetState.Idle
        End If

        Return status
    End Function

    Public Function ConnectToDut(inquiryBluetoothAddress As MT8855.BluetoothAddress, dutFriendlyName As String) As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If


        ' As with inquiry, a non-comms failure at any later step returns with the state still at
        ' Connecting.
        Me.mCurrentTestSetState = TestSetState.Connecting

        ' Select inquired information or manual entry of BD address
        If (mBluetoothConfig.DutAddressSource <> BluetoothDutAddressSource.Manual) Then
            ' With any address source other than Manual, the inquired address becomes the stored
            ' DUT address. With Manual, inquiryBluetoothAddress is ignored and the previously
            ' stored address is used.
            status = mBluetoothConfig.SetDutAddress(inquiryBluetoothAddress)

            If status <> MT8855.StatusCode.Success Then
                If status = MT8855.StatusCode.TestSetCommsFailure Then
                    mUsbConnection.HandleCommsFailure()
                    Me.mCurrentTestSetState = TestSetState.Idle
                End If
                Return status
            End If
        End If

        ' The connection always uses the stored address, so the inquired address takes effect only
        ' through the SetDutAddress call above.
        status = Me.mConnectionControl.ConnectToDut(mBluetoothConfig.DutAddress, dutFriendlyName)

        If status = MT8855.StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
            Me.mCurrentTestSetState = TestSetState.Idle
        End If

        Return status
    End Function

    Public Function DisconnectFromDut() As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' Disconnecting is set before the driver call and reset to Idle only on a comms failure.
        Me.mCurrentTestSetState = TestSetState.Disconnecting

        status = Me.mConnectionControl.DisconnectFromDut()

        If status = MT8855.StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
            Me.mCurrentTestSetState = TestSetState.Idle
        End If

        Return status
    End Function

    Private Function SendAtCommandToDut(atCommand As String) As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' Sending an AT command never changes mCurrentTestSetState, not even on a comms failure.
        status = Me.mConnectionControl.SendAtCommandToDut(atCommand)

        If status = MT8855.StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status
    End Function

    Public Function AcceptConnectionFromDut(state As Boolean) As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        status = Me.OkToTryRequestedFunction()

        If status <> MT8855.StatusCode.Success Then
            Return status
        End If

        ' The flag is passed straight to the connection controller; no configuration is refreshed.
        status = mConnectionControl.AcceptConnectionFromDut(state)

        If status = MT8855.StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        Return status
    End Function

#End Region

#Region "Test Set Communication"

    ''' <summary>
    ''' Shared discovery call that fills the shared count and device table read by
    ''' GetTestSetInformation. errCode receives the driver status as a number, and the function
    ''' returns True only when the driver reports Success.
    ''' </summary>
    Public Shared Function FindTestSets(ByRef numOfTestSets As UInt32, ByRef errCode As UInt16, ByRef sysErr As UInt32, ByRef msg As String) As Boolean

        errCode = 0
        sysErr = 0
        msg = Nothing

        Try

            Dim status As UsbCmdStatusCode
            ' The driver writes the count and the device table straight into the shared fields, so
            ' every instance sees the latest discovery.
            status = MT8855xDriverAPI.LookForTestSets(MT8855.mNumOfTestSetsFound, MT8855.mDevInfo)
            errCode = CUShort(status)

            If status = UsbCmdStatusCode.Success Then
                FindTestSets = True
            Else
                ' Assigning Nothing to the UInt32 count sets it to 0, so numOfTestSets is 0 after
                ' any failure.
                MT8855.mNumOfTestSetsFound = Nothing
                FindTestSets = False
                If errCode = 3 Then
                    ' Only for driver status value 3 is the stored system error read into sysErr;
                    ' for other failures it stays 0.
                    sysErr = MT8855xDriverAPI.GetStoredSystemError()
                End If
            End If

        Catch ex As DllNotFoundException
            ' could fail if 8855 or winusb driver not installed

            Dim hDLL As IntPtr = MT8855xDriverAPI.LoadLibrary("winusb.dll")
            ' If winusb.dll cannot be loaded either, errCode is set to 12 with a fixed message.
            ' Otherwise the exception's own message is returned and errCode stays 0.
            If hDLL = IntPtr.Zero Then
                errCode = 12
                msg = "MT8855A driver not installed."
            Else
                msg = String.Copy(ex.Message)
            End If
            MT8855.mNumOfTestSetsFound = Nothing
            FindTestSets = False

        Catch ex As Exception

            MT8855.mNumOfTestSetsFound = Nothing
            FindTestSets = False
            ' Any other exception also zeroes the count and returns its message, with errCode left
            ' at 0.
            msg = String.Copy(ex.Message)

        End Try

        ' Copied from the shared field on every path, including after an exception.
        numOfTestSets = mNumOfTestSetsFound

    End Function

    ''' <summary>
    ''' discoveredNum counts only valid table entries, starting at 0. Example: with valid flags
    ''' False, True, True and discoveredNum 1, the loop stops at array index 2, the second valid
    ''' entry. An index at or above the discovered count throws.
    ''' </summary>
    Public Shared Sub GetTestSetInformation(discoveredNum As Byte, ByRef model As String, ByRef serialNum As String)

        Dim arrayIndex As Integer = 0
        Dim numFound As Integer = 0

        If discoveredNum >= mNumOfTestSetsFound Then
            Throw New IndexOutOfRangeException("Test set index out of range.")
        End If

        arrayIndex = 0
        For Each d As DevIdInfo In MT8855.mDevInfo
            If d.valid Then
                numFound += 1
            End If
            ' The check comes after counting but before the increment, so arrayIndex stays on the
            ' entry that reached the target count.
            If numFound = discoveredNum + 1 Then
                Exit For
            End If
            arrayIndex += 1
        Next

        ' Model and serial number are built from the char arrays of the matched table entry.
        model = Convert.CharsToString(mDevInfo(arrayIndex).product)
        serialNum = Convert.CharsToString(mDevInfo(arrayIndex).serialNumber)

    End Sub

    Public Function ConnectToTestSet(discoveredNum As Byte) As MT8855.StatusCode

        ' A second connect while one is open is refused without touching the driver.
        If Me.mUsbConnection.Connected Then
            Return MT8855.StatusCode.AlreadyConnectedToTestSet
        End If

        Dim actualTestSetNum As Byte
        ' The caller's discovered index is converted to the number the driver uses; a failed
        ' conversion returns TestSetNotFound before any driver call.
        If (Not MT8855.ConvertDiscoveredToActualTestSetNumber(discoveredNum, actualTestSetNum)) Then
            Return MT8855.StatusCode.TestSetNotFound
        End If

        Dim status As MT8855xDriverAPI.UsbCmdStatusCode = MT8855xDriverAPI.ConnectToAudioTestSet(actualTestSetNum)

        If (status <> UsbCmdStatusCode.Success) Then
            Return MT8855.StatusCode.UnableToConnectToTestSet
        End If

        ' The identity is read from the slot first: the option control and compatibility
        ' checks below parse the system version that it holds.
        Me.mUsbConnection.TestSetId = actualTestSetNum

        Dim identityStatus As MT8855.StatusCode = GetTestSetIdentity(mModel, mSerial, mSysVer, mArmVer, mBTVer, mBTAddr)

        If identityStatus <> MT8855.StatusCode.Success Then
            Return identityStatus
        End If

        ' If we are connected to a device we must've enumerated so there
        '  is no harm in checking for an option control at this point.
        mOptionControl.FirmwareSupportsOptionControl = TestSetHasOptionControl()

        ' The connection is marked open before the compatibility check. If it fails, the
        ' early return leaves Connected set, and DisconnectFromTestSet is still needed before
        ' another ConnectToTestSet.
        Me.mUsbConnection.Connected = True

        CheckTestSetCompatibility()

        ' CheckTestSetCompatibility sets mCompatibleTestSet, and only Compatible lets the
        ' connection continue.
        If Me.mCompatibleTestSet <> TestSetCompatibilityStatus.Compatible Then
            Return MT8855.StatusCode.IncompatibleTestSetVersion
        End If

        ' The background worker starts first. The LCD contrast is then read from the test set
        ' before the in-memory configurations are sent to it, and the state becomes Idle only
        ' after all of that.
        Me.StartBackGroundWorker()
        mTestSetConfig.GetLcdContrastFromTestSet()
        Call Me.SendCurrentConfigsToTestSet()

        Me.mCurrentTestSetState = MT8855.TestSetState.Idle

        Return MT8855.StatusCode.Success

    End Function

    Public Function ConnectToTestSet(serialNum As String) As MT8855.StatusCode

        Dim numb As Byte
        ' An unknown serial number returns TestSetNotFound without any driver call.
        If MT8855.GetDiscoveredNumber(serialNum, numb) Then
            Dim temp = ConnectToTestSet(numb)
            Return temp
        End If

        Return MT8855.StatusCode.TestSetNotFound
    End Function

    Public Function DisconnectFromTestSet() As MT8855.StatusCode

        Dim cmdStatus As MT8855.StatusCode = MT8855.StatusCode.Success

        ' Returns NoTestSetConnected when nothing is open, so no cleanup runs in that case.
        If (Not Me.mUsbConnection.Connected) Then
            Return MT8855.StatusCode.NoTestSetConnected
        End If

        Dim status As MT8855xDriverAPI.UsbCmdStatusCode = MT8855xDriverAPI.DisconnectFromAudioTestSet(mUsbConnection.TestSetId)

        If (status <> UsbCmdStatusCode.Success) Then
            ' A driver failure is recorded but does not stop the cleanup below, so the instance
            ' always ends up marked disconnected.
            cmdStatus = MT8855.StatusCode.UnableToDisconnectFromTestSet
        End If

        ' Ensure these are all stopped
        Me.StopBackGroundWorker(True)
        ' Option control support is cleared so the next connection detects it again.
        mOptionControl.FirmwareSupportsOptionControl = False

        Me.mUsbConnection.Connected = False
        Me.mUsbConnection.TestSetId = Nothing

        Return cmdStatus

    End Function

#End Region

#End Region

End Class
