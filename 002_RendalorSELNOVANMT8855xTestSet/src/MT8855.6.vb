Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

Partial Public Class MT8855

#Region "Test Set Settings"

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the model, serial number, versions, and Bluetooth address for the currently connected Test Set.
    ''' </summary>
    ''' <param name="model">Label to use for the Test Set</param>
    ''' <param name="serialNum">Alphanumeric serial number</param>
    ''' <param name="systemVersionNumber">System software version number</param>
    ''' <param name="armVersionNumber">ARM software version number</param>
    ''' <param name="BTRadioVersionNumber">Bluetooth radio version number</param>
    ''' <param name="bluetoothAddress">Bluetooth Address</param>
    ''' <returns>
    ''' <para>Success: Test Set configuration retrieved successfully.</para>
    ''' <para>UnknownFailure: An unrecoverable communication error has occurred. </para>
    ''' </returns>
    ''' <remarks>Use this command to obtain the details of the Test Set to which the computer is connected.
    ''' </remarks>
    ''' ************************************************************************************************
    <Obsolete("Please use the Model, Serial, BTVersion, ArmVersion, SystemVersion, and BTAddress properties instead", False)>
    Public Function GetTestSetId(ByRef model As String, ByRef serialNum As String, ByRef systemVersionNumber As String,
                                 ByRef armVersionNumber As String, ByRef BTRadioVersionNumber As String, ByRef bluetoothAddress As String) As StatusCode
        ' This method only forwards to GetTestSetIdentity. The Obsolete attribute is marked
        ' with False, so callers get a compiler warning rather than an error.
        GetTestSetId = GetTestSetIdentity(model, serialNum, systemVersionNumber, armVersionNumber, BTRadioVersionNumber, bluetoothAddress)
    End Function


    ' ************************************************************************************************
    ''' <summary>
    ''' Sets the basic analogue settings of the Test Set into a unit.
    ''' These settings are analogue related settings, Rx levels are the PassThrough result.
    ''' </summary>
    ''' <param name="newConfiguration">New Test Set configuration</param>
    ''' <param name="invalidList">List of invalid parameters</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function SetTestSetConfiguration(ByVal newConfiguration As TestSetConfiguration, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
        Dim status As StatusCode
        Dim prevLineOutLevel As UShort

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            SetTestSetConfiguration = status
            Exit Function
        End If

        ' Capture previous analogue output level
        prevLineOutLevel = 0
        ' The previous level is captured only when Bluetooth pass-through is active. Otherwise
        ' it stays 0, and the comparison below is skipped by the same condition.
        If mBluetoothConfig.BluetoothConnectionEnabled AndAlso mBluetoothConfig.PassThroughEnabled Then
            prevLineOutLevel = mTestSetConfig.LineOutLevelmV
        End If

        ' Only on Success are the cached profile, test set and measurement configurations
        ' refreshed. A rejected configuration leaves them and the results object as they were.
        status = mTestSetConfig.SetConfiguration(newConfiguration, invalidList, True)
        If status = StatusCode.Success Then
            UpdateCurrentBluetoothProfileConfig(False)

            UpdateCurrentTestSetConfig(False)

            UpdateCurrentMeasurementConfig(False)

            ' Update measurement results so it is ready for any queries that might come
            mMeasurementResults.IsStereoResult = IsStereoMode()
            mMeasurementResults.AnalogueInputSource = mTestSetConfig.AnalogueAudioInputType

            ' If analogue output changed and we are in pass-through mode then invalidate PassThrough calibration
            If mBluetoothConfig.BluetoothConnectionEnabled AndAlso mBluetoothConfig.PassThroughEnabled AndAlso prevLineOutLevel <> mTestSetConfig.LineOutLevelmV Then
                ' A changed line-out level voids the pass-through calibration, so
                ' PerformPassThroughCalibration must run again before
                ' PassThroughOutputLevelCalibrated can report True. The Bluetooth and
                ' pass-through flags are read again here, after the update. If they become set
                ' during the call, the default of 0 captured above makes any nonzero level
                ' count as a change.
                mMeasurementControl.PassThroughIsCalibrated = False
            End If
        ElseIf status = StatusCode.TestSetCommsFailure Then
            ' A comms failure skips every update above. The pass-through calibration flag is
            ' also left untouched.
            mUsbConnection.HandleCommsFailure()
        End If

        SetTestSetConfiguration = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the Test Set analogue settings.
    ''' </summary>
    ''' <param name="configuration">Configuration</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Sub GetTestSetConfiguration(ByRef configuration As TestSetConfiguration)
        mTestSetConfig.GetConfiguration(configuration)
    End Sub


    ' ************************************************************************************************
    ''' <summary>
    ''' Set the LCD contrast into a unit.
    ''' </summary>
    ''' <param name="newLcdContrast">New LCD contrast. (0x01-0x3F)</param>
    ''' <param name="invalidList">List of invalid parameters</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function SetTestSetLcdContrast(ByVal newLcdContrast As Byte, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
        Dim status As StatusCode
        Dim tempList As New List(Of InvalidSettingInfo)

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            SetTestSetLcdContrast = status
            Exit Function
        End If

        ' Set the LCD contrast for each setting so at least the changed modes will have the proper LCD contrast at startup if needed
        status = mTestSetConfigBluetooth.SetLcdContrast(newLcdContrast, tempList, False)
        status = mTestSetConfigPassThrough.SetLcdContrast(newLcdContrast, tempList, False)
        status = mTestSetConfigAnalogue.SetLcdContrast(newLcdContrast, tempList, False)
        ' Change the live LCD contrast, It is a global parameter, TestSet current config is a new config class that can hold all of
        ' these variables before they get put into one of the localized storage classes.
        status = mTestSetConfig.SetLcdContrast(newLcdContrast, invalidList, True)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        SetTestSetLcdContrast = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the Test Set LCD contrast.
    ''' </summary>
    ''' <param name="lcdContrast">LCD Contrast</param>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Sub GetTestSetLcdContrast(ByRef lcdContrast As Integer)
        Dim contrast As Byte
        mTestSetConfig.GetLcdContrast(contrast)
        ' The Byte value is widened to Integer. The documented contrast range is 0x01..0x3F,
        ' which is 1..63.
        lcdContrast = contrast
    End Sub

    ' ************************************************************************************************
    ''' <summary>
    ''' Sets the Test Set monitor level setting into a unit.
    ''' These settings are analogue related settings.
    ''' </summary>
    ''' <param name="newMonitorLevel">New monitor level</param>
    ''' <param name="invalidList">List of invalid parameters</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= 4000 Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function SetTestSetMonitorLevel(ByVal newMonitorLevel As Byte, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            SetTestSetMonitorLevel = status
            Exit Function
        End If

        ' Unlike the line-out level, the monitor level takes no part in the pass-through
        ' calibration check.
        status = mTestSetConfig.SetMonitorLevel(newMonitorLevel, invalidList)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        SetTestSetMonitorLevel = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the Test Set monitor level
    ''' </summary>
    ''' <param name="monitorLevel">Monitor level</param>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Sub GetTestSetMonitorLevel(ByRef monitorLevel As Byte)
        mTestSetConfig.GetMonitorLevel(monitorLevel)
    End Sub

    ' ************************************************************************************************
    ''' <summary>
    ''' Sets the basic analogue settings of the Test Set into a unit.
    ''' These settings are analogue related settings.
    ''' </summary>
    ''' <param name="newOutputLevel">New output level.</param>
    ''' <param name="invalidList">List of invalid parameters</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= 4000 Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function SetTestSetOutputLevel(ByVal newOutputLevel As Single, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
        Dim status As StatusCode
        Dim prevLineOutLevel As UShort

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            SetTestSetOutputLevel = status
            Exit Function
        End If

        ' Capture previous analogue output level
        prevLineOutLevel = 0
        If mBluetoothConfig.BluetoothConnectionEnabled AndAlso mBluetoothConfig.PassThroughEnabled Then
            prevLineOutLevel = mTestSetConfig.LineOutLevelmV
        End If

        ' Unlike SetTestSetConfiguration, the calibration check below runs whatever status
        ' SetOutputLevel returned, including failures. It still only clears the flag when the
        ' stored line-out level now differs from the captured one.
        status = mTestSetConfig.SetOutputLevel(newOutputLevel, invalidList)
        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        ' If analogue output changed and we are in pass-through mode then invalidate PassThrough calibration
        If mBluetoothConfig.BluetoothConnectionEnabled AndAlso mBluetoothConfig.PassThroughEnabled AndAlso prevLineOutLevel <> mTestSetConfig.LineOutLevelmV Then
            mMeasurementControl.PassThroughIsCalibrated = False
        End If

        SetTestSetOutputLevel = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the Test Set output level
    ''' </summary>
    ''' <param name="outputLevel">Output level</param>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Sub GetTestSetOutputLevel(ByRef outputLevel As Single)
        mTestSetConfig.GetOutputLevel(outputLevel)
    End Sub


    ' ************************************************************************************************
    ''' <summary>
    ''' Returns the line in voltage levels for the specified range.
    ''' </summary>
    ''' <param name="range">Manual range setting</param>
    ''' <param name="mVRMS">Computed value in mV</param>
    ''' <param name="mVPeak">Computed value in mV</param>
    ''' <returns>Success: Operation succeeded.</returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Shared Function GetLineInRangeValues(ByVal range As TestSetManualInputRange, ByRef mVRMS As Single, ByRef mVPeak As Single) As StatusCode

        ' Values are RMS millivolts. From Range2 on, each range halves the one above it,
        ' except that Range2 is 1880 rather than 2048. Ranges 4, 6 and 8 use the literals 512,
        ' 128 and 32 instead of constants. A range value outside Range1..Range9 matches no
        ' case, so mVRMS keeps whatever the caller passed in. mVPeak is computed from that
        ' value and the status is still Success.
        Select Case range
            Case TestSetManualInputRange.Range1
                mVRMS = LINE_IN_RANGE1
            Case TestSetManualInputRange.Range2
                mVRMS = LINE_IN_RANGE2
            Case TestSetManualInputRange.Range3
                mVRMS = LINE_IN_RANGE3
            Case TestSetManualInputRange.Range4
                mVRMS = 512
            Case TestSetManualInputRange.Range5
                mVRMS = LINE_IN_RANGE5
            Case TestSetManualInputRange.Range6
                mVRMS = 128
            Case TestSetManualInputRange.Range7
                mVRMS = LINE_IN_RANGE7
            Case TestSetManualInputRange.Range8
                mVRMS = 32
            Case TestSetManualInputRange.Range9
                mVRMS = LINE_IN_RANGE9
        End Select

        ' The peak value assumes a sine wave, so peak = RMS × √2. Range3 gives 1024 mV RMS and
        ' about 1448.2 mV peak. Range1 gives 4096 mV RMS and about 5792.6 mV peak.
        mVPeak = mVRMS * CSng(Math.Sqrt(2))

        GetLineInRangeValues = StatusCode.Success
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Returns the microphone in voltage levels for the specified range.
    ''' </summary>
    ''' <param name="range">Manual range setting</param>
    ''' <param name="mVRMS">Computed value in mV</param>
    ''' <param name="mVPeak">Computed value in mV</param>
    ''' <returns>
    ''' Success: Operation succeeded.
    ''' InvalidSetting: The range provided in not valid for this test.
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Shared Function GetMicrophoneRangeValues(ByVal range As TestSetManualInputRange, ByRef mVRMS As Single, ByRef mVPeak As Single) As StatusCode
        Dim status As StatusCode = StatusCode.Success

        Select Case range
            Case TestSetManualInputRange.Range1
                mVRMS = MIC_RANGE1
            Case TestSetManualInputRange.Range2
                mVRMS = MIC_RANGE2
            Case TestSetManualInputRange.Range3
                mVRMS = MIC_RANGE3
            Case TestSetManualInputRange.Range4
                mVRMS = MIC_RANGE4
            Case TestSetManualInputRange.Range5
                mVRMS = MIC_RANGE5
            Case TestSetManualInputRange.Range6
                mVRMS = MIC_RANGE6
            Case TestSetManualInputRange.Range7
                mVRMS = MIC_RANGE7
            Case TestSetManualInputRange.Range8
                mVRMS = MIC_RANGE8
            Case TestSetManualInputRange.Range9
                ' Range9 has no microphone value. mVRMS is left as the caller passed it and
                ' mVPeak is still computed from it, so callers must check the returned status
                ' before using either output.
                status = StatusCode.InvalidSetting
        End Select

        ' The same sine relation as the line input applies. Range1 at 200 mV RMS gives about
        ' 282.8 mV peak, and Range5 at 12.5 mV RMS gives about 17.7 mV peak.
        mVPeak = mVRMS * CSng(Math.Sqrt(2))

        GetMicrophoneRangeValues = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Sets the DUT microphone level setting into a unit.
    ''' These settings are Bluetooth related settings.
    ''' </summary>
    ''' <param name="newDutMicrophoneLevel">New DUT microphone level. (0..15)</param>
    ''' <param name="invalidList">List of invalid parameters</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= 4000 Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function SetDutMicrophoneLevel(ByVal newDutMicrophoneLevel As Byte, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            SetDutMicrophoneLevel = status
            Exit Function
        End If

        ' The DUT microphone level is stored in the Bluetooth profile object rather than in
        ' mTestSetConfig, and GetDutMicrophoneLevel reads it back from there.
        status = mBluetoothProfile.SetDutMicrophoneLevel(newDutMicrophoneLevel, invalidList)
        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        SetDutMicrophoneLevel = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the DUT microphone level setting of the Test Set.
    ''' </summary>
    ''' <param name="dutMicrophoneLevel">DUT microphone level</param>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Sub GetDutMicrophoneLevel(ByRef dutMicrophoneLevel As Byte)
        mBluetoothProfile.GetDutMicrophoneLevel(dutMicrophoneLevel)
    End Sub

    ' ************************************************************************************************
    ''' <summary>
    ''' Sets the DUT speaker volume setting into a unit.
    ''' These settings are Bluetooth related settings.
    ''' </summary>
    ''' <param name="newDutSpeakerLevel">New DUT speaker level. (0..15)</param>
    ''' <param name="invalidList">List of invalid parameters</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= 4000 Hz).</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function SetDutSpeakerLevel(ByVal newDutSpeakerLevel As Byte, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            SetDutSpeakerLevel = status
            Exit Function
        End If

        ' Like the microphone level, the DUT speaker level lives in the Bluetooth profile
        ' object.
        status = mBluetoothProfile.SetDutSpeakerLevel(newDutSpeakerLevel, invalidList)
        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        SetDutSpeakerLevel = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the DUT speaker level setting of the Test Set.
    ''' </summary>
    ''' <param name="dutSpeakerLevel">DUT speaker level</param>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Sub GetDutSpeakerLevel(ByRef dutSpeakerLevel As Byte)
        mBluetoothProfile.GetDutSpeakerLevel(dutSpeakerLevel)
    End Sub

#End Region

#Region "Measurement List Settings"

    ' ************************************************************************************************
    ''' <summary>
    ''' Get the applicable measurements based on the current test set configuration.
    ''' </summary>
    ''' <param name="applicableMeasurementList">Applicable measurement list.
    ''' <para>If the flag is set to true then the measurement is applicable otherwise the measurement is not applicable.</para></param>
    ''' <remarks>There are values that are always applicable and not included in this routine.</remarks>
    ' ************************************************************************************************
    Public Sub GetApplicableMeasurements(ByRef applicableMeasurementList As ApplicableMeasurements)
        ' Only these three flags are written. Any other fields of the structure keep the
        ' values the caller passed in.
        applicableMeasurementList.stereoPhaseMeasurementApplicable = mMeasurementConfig.StereoPhaseMeasurementApplicable
        applicableMeasurementList.stereoSeparationMeasurementApplicable = mMeasurementConfig.StereoSeparationMeasurementApplicable
        applicableMeasurementList.pesqMeasurementApplicable = mMeasurementConfig.PesqMeasurementApplicable
    End Sub

#End Region

#Region "File Control"

    ' ************************************************************************************************
    ''' <summary>
    ''' Returns the Measurement Result as specified by the Export Option.
    ''' This function returns the current measurement results.
    ''' </summary>
    ''' <param name="filePath">
    ''' For Windows environments, this parameter specifies a string which is either the name of the directory that the file will reside in, or the full path and filename which can
    ''' contain up to 255 characters and indicates the path of the file to be saved.
    ''' If a directory is passed into the parameter, the file will be saved in the currently active directory.
    ''' </param>
    ''' <param name="exportOptions">File format to export as</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>FileIoError: A file needed for the test could not be found.</para>
    ''' <para>DriveFull: There is insufficient memory in the computer to store the data requested to be stored.</para>
    ''' <para>DirectoryFull: The directory file list is full.</para>
    ''' <para>FileNameFormat: The file name given is not in the correct format.</para>
    ''' <para>FileDoesNotExist: The specified file could not be located.</para>
    ''' </returns>
    ''' <remarks>Measurement results will be exported to a file.</remarks>
    ' ************************************************************************************************
    Public Function ExportMeasurementResults(ByVal filePath As String, ByVal exportOptions As ExportOptions) As StatusCode
        Dim currentSettings As InstrumentSettings
        Dim status As StatusCode

        ' A new settings object is filled on every call, so the file records the configuration
        ' in force at export time. This method applies no OkToTryRequestedFunction gate of its
        ' own.
        currentSettings = New InstrumentSettings
        GetCurrentConfig(currentSettings)
        status = mFileAccess.ExportResultsFile(exportOptions, currentSettings, mMeasurementResults, filePath)
        ExportMeasurementResults = status
    End Function

#End Region

#Region "Measurement Setup Information"

    ' ************************************************************************************************
    ''' <summary>
    ''' Sets the measurement setup information into a unit.
    ''' These settings are measurement related settings.
    ''' NOTE: New measurement settings should be set before applying change to test set. There is no way
    '''   to check this now, it is the responsibility of the programmer to handle this.
    ''' Doing so in reverse could cause unexpected results, or overwrite a setting
    '''   changed using the test set menu.
    ''' </summary>
    ''' <param name="newConfiguration">New measurement setting</param>
    ''' <param name="invalidList">List of invalid parameters</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= 4000 Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function SetMeasurementConfiguration(ByVal newConfiguration As MeasurementConfiguration, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            SetMeasurementConfiguration = status
            Exit Function
        End If

        ' The ValidateMeasurementConfiguration overloads use the same SetConfiguration call
        ' with True. This path passes False and covers all measurement groups.
        status = mMeasurementConfig.SetConfiguration(newConfiguration, False, MeasurementValidationSettingsId.AllMeasurements, invalidList)
        ' On success, the results object receives a copy of the accepted configuration, so
        ' later result queries and exports carry these settings. On failure it keeps the
        ' previous configuration.
        If status = StatusCode.Success Then
            ' Get measurement config
            mMeasurementConfig.GetConfiguration(mMeasurementResults.MeasurementConfiguration)
        ElseIf status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
        End If

        SetMeasurementConfiguration = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Resets all measurement setup information of a unit.
    ''' These settings are validated but not sent to the unit. Since there is a low probability of validation failure, 2 validate return values were created.
    ''' If a failure occurs with this function, you can use the individual validation function to isolate which measurement is not being validated.
    ''' Doing so in reverse could cause unexpected results, or overwrite a setting
    '''   changed using the test set menu.
    ''' </summary>
    ''' <param name="newConfiguration">New measurement setting</param>
    ''' <param name="invalidList">List of invalid parameters</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= 4000 Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    <Obsolete("Calling the method using this signature is now obsolete.", False)>
    Public Function ValidateMeasurementConfiguration(ByVal newConfiguration As MeasurementConfiguration, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            ValidateMeasurementConfiguration = status
            Exit Function
        End If

        ' Comms failures on this path are returned to the caller but not passed to
        ' HandleCommsFailure.
        ValidateMeasurementConfiguration = mMeasurementConfig.SetConfiguration(newConfiguration, True, MeasurementValidationSettingsId.AllMeasurements, invalidList)
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Resets  measurement setup information of a unit. Only 1 measurement at a time can be validated based on the settingsId parameter
    ''' even though current numberic silver interface can handle multiple values at once. 
    ''' Empty values will be untouched and  not validated in the measurement setup. Once a measurement is now active or untouched
    ''' it is not validated.  A measurement is said to be active or touched if it is required for all specification and not optional like
    ''' THD Frequency. Please refer to a specification or documentation to see a complete list of active and touched measurement parameters.
    ''' Once a measurement is validated (untouched or active), you can add to it by setting another parameter. If you reset a measurement, you will
    ''' clobber all of the parameters associated to that particular measurement.
    ''' These settings are validated but not sent to the unit. Since there is a low probability of validation failure, 2 validate return values were created.
    ''' If a failure occurs with this function, you can use the individual validation function to isolate which measurement is not being validated.
    ''' Doing so in reverse could cause unexpected results, or overwrite a setting
    '''   changed using the test set menu.
    ''' </summary>
    ''' <param name="newConfiguration">New measurement setting</param>
    ''' <param name="invalidList">List of invalid parameters</param>
    ''' <param name="settingsId">Enumerated type that represent a particular set of measurement parameters.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function ValidateMeasurementConfiguration(ByVal newConfiguration As MeasurementConfiguration, settingsId As MeasurementValidationSettingsId, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            ValidateMeasurementConfiguration = status
            Exit Function
        End If

        ' settingsId limits validation to one group of measurement parameters. As in the
        ' obsolete overload, the flag is True and comms failures are not handled here.
        ValidateMeasurementConfiguration = mMeasurementConfig.SetConfiguration(newConfiguration, True, settingsId, invalidList)
    End Function
    ' ************************************************************************************************
    ''' <summary>
    ''' Get measurement setup information sets of a current unit.
    ''' To Get the measurement configuration from the test set call this function. To set values to the
    ''' test set call  the SetMeasurementConfiguration with the appropriate parameters.
    ''' </summary>
    ''' <param name="configuration">Measurement setting</param>
    ''' <returns></returns>
    ''' <remarks>To set values to the test set call SetMeasurementConfiguration function.</remarks>
    ' ************************************************************************************************
    Public Sub GetMeasurementConfiguration(ByRef configuration As MeasurementConfiguration)
        mMeasurementConfig.GetConfiguration(configuration)
    End Sub

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the THD measurement result value in dB or Percentage.
    ''' </summary>
    ''' <param name="value">Value</param>
    ''' <param name="newValue">Result value</param>
    ''' <param name="newResultUnits">Result of value</param>
    ''' <returns>True if success otherwise false.</returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Shared Function ConvertThdMeasurementResult(ByVal value As Single, ByRef newValue As Single, ByVal newResultUnits As ThdMeasurementResultUnits) As Boolean
        Dim scaleddB As Integer

        ' The direction is fixed by newResultUnits. Asking for dB treats value as a
        ' percentage, and asking for any other unit treats value as dB and returns a
        ' percentage. Both paths pass through an Integer scaled-dB value, so the result is
        ' limited to the steps of that scale.
        If newResultUnits = ThdMeasurementResultUnits.dB Then
            If Not Convert.PctToScaleddB(value, scaleddB) Then
                ' When the first conversion fails, newValue is left as the caller passed it
                ' and False is returned.
                Return False
            Else
                Convert.ScaleddBTodB(scaleddB, newValue)
            End If
        Else
            If Not Convert.dBToScaleddB(value, scaleddB) Then
                Return False
            Else
                Convert.ScaleddBToPct(scaleddB, newValue)
            End If
        End If
        Return True
    End Function
#End Region

#Region "Perform Measurement"
    ' ************************************************************************************************
    ''' <summary>
    ''' Starts the measurement.
    ''' </summary>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= 4000 Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function RunMeasurementsOnce() As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            RunMeasurementsOnce = status
            Exit Function
        End If

        If mMeasurementControl.MeasRunning Then
            RunMeasurementsOnce = StatusCode.NotAllowed
            Exit Function
        End If

        ' Single and N-times runs refuse pass-through with InvalidFunction; only
        ' RunMeasurementsContinuously runs in pass-through. ConnectedNoAudio is accepted only
        ' for the A2dp profile. Any other state than ConnectedWithAudio gives
        ' NoBluetoothConnection. With the Bluetooth connection disabled, no link checks are
        ' made at all.
        If mBluetoothConfig.BluetoothConnectionEnabled Then
            If mBluetoothConfig.PassThroughEnabled Then
                RunMeasurementsOnce = StatusCode.InvalidFunction
                Exit Function
            ElseIf mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedNoAudio Then
                If mBluetoothProfile.ProfileType <> BluetoothProfileType.A2dp Then
                    RunMeasurementsOnce = StatusCode.NoBluetoothAudioPath
                    Exit Function
                End If
            ElseIf mConnectionControl.ConnectionState <> BluetoothConnectionState.ConnectedWithAudio Then
                RunMeasurementsOnce = StatusCode.NoBluetoothConnection
                Exit Function
            End If
        End If

        ' The state is set to Measuring before the hardware call. Below, only
        ' TestSetCommsFailure and FileDoesNotExist put it back to Idle, so every other status,
        ' Success included, leaves it at Measuring.
        mCurrentTestSetState = TestSetState.Measuring
        ' Graphs, frequency-response limits and averaging are prepared before the start call,
        ' so the first result of this run is taken against the current limits. It is not
        ' averaged with counts left from an earlier run.
        mMeasurementResults.ConfigureGraphResults()
        mMeasurementResults.ConfigureFreqResponseLimits(mMeasurementConfig.FrequencyResponseMeasurementLimits)
        mMeasurementResults.ResetAvgCounters()
        mMeasurementControl.ResetAveraging()

        status = mMeasurementControl.RunMeasurementsOnce()

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
            mCurrentTestSetState = TestSetState.Idle
        ElseIf status = StatusCode.FileDoesNotExist Then
            mCurrentTestSetState = TestSetState.Idle
        End If

        RunMeasurementsOnce = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Runs the measurement for the number of times requested. 
    ''' </summary>
    ''' <param name="numberOfMeas">1..255; The number of times that the measurement shall run.</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= 4000 Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function RunMeasurementsNTimes(ByVal numberOfMeas As Byte) As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            RunMeasurementsNTimes = status
            Exit Function
        End If

        If mMeasurementControl.MeasRunning Then
            RunMeasurementsNTimes = StatusCode.NotAllowed
            Exit Function
        End If

        ' Same entry rules as RunMeasurementsOnce: pass-through gives InvalidFunction, and
        ' ConnectedNoAudio is allowed only with A2dp.
        If mBluetoothConfig.BluetoothConnectionEnabled Then
            If mBluetoothConfig.PassThroughEnabled Then
                RunMeasurementsNTimes = StatusCode.InvalidFunction
                Exit Function
            ElseIf mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedNoAudio Then
                If mBluetoothProfile.ProfileType <> BluetoothProfileType.A2dp Then
                    RunMeasurementsNTimes = StatusCode.NoBluetoothAudioPath
                    Exit Function
                End If
            ElseIf mConnectionControl.ConnectionState <> BluetoothConnectionState.ConnectedWithAudio Then
                RunMeasurementsNTimes = StatusCode.NoBluetoothConnection
                Exit Function
            End If
        End If


        ' As in RunMeasurementsOnce, the state is Measuring from here on. Only a comms failure
        ' or FileDoesNotExist reverts it to Idle.
        mCurrentTestSetState = TestSetState.Measuring
        mMeasurementResults.ConfigureGraphResults()
        mMeasurementResults.ConfigureFreqResponseLimits(mMeasurementConfig.FrequencyResponseMeasurementLimits)
        mMeasurementResults.ResetAvgCounters()
        mMeasurementControl.ResetAveraging()

        ' numberOfMeas is passed on as received. Byte limits it to 0..255, and 0 is not
        ' rejected at this level.
        status = mMeasurementControl.RunMeasurementsNTimes(numberOfMeas)

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
            mCurrentTestSetState = TestSetState.Idle
        ElseIf status = StatusCode.FileDoesNotExist Then
            mCurrentTestSetState = TestSetState.Idle
        End If

        RunMeasurementsNTimes = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Runs the measurement until it is stopped.
    ''' </summary>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= 4000 Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function RunMeasurementsContinuously() As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            RunMeasurementsContinuously = status
            Exit Function
        End If

        If mMeasurementControl.MeasRunning Then
            RunMeasurementsContinuously = StatusCode.NotAllowed
            Exit Function
        End If

        ' Unlike the single and N-times runs, pass-through is not refused here. The link state
        ' rules are the same: ConnectedNoAudio is allowed only with A2dp, otherwise
        ' ConnectedWithAudio is required.
        If mBluetoothConfig.BluetoothConnectionEnabled Then
            If mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedNoAudio Then
                If mBluetoothProfile.ProfileType <> BluetoothProfileType.A2dp Then
                    RunMeasurementsContinuously = StatusCode.NoBluetoothAudioPath
                    Exit Function
                End If
            ElseIf mConnectionControl.ConnectionState <> BluetoothConnectionState.ConnectedWithAudio Then
                RunMeasurementsContinuously = StatusCode.NoBluetoothConnection
                Exit Function
            End If
        End If

        ' In pass-through the continuous run is tracked as PassThroughRunning rather than
        ' Measuring. The choice depends only on the two configuration flags, not on the
        ' connection state.
        If mBluetoothConfig.BluetoothConnectionEnabled AndAlso mBluetoothConfig.PassThroughEnabled Then
            mCurrentTestSetState = TestSetState.PassThroughRunning
        Else
            mCurrentTestSetState = TestSetState.Measuring
        End If
        mMeasurementResults.ConfigureGraphResults()
        mMeasurementResults.ConfigureFreqResponseLimits(mMeasurementConfig.FrequencyResponseMeasurementLimits)
        mMeasurementResults.ResetAvgCounters()
        mMeasurementControl.ResetAveraging()

        status = mMeasurementControl.RunMeasurementsContinuous()

        If status = StatusCode.TestSetCommsFailure Then
            mUsbConnection.HandleCommsFailure()
            mCurrentTestSetState = TestSetState.Idle
        ElseIf status = StatusCode.FileDoesNotExist Then
            mCurrentTestSetState = TestSetState.Idle
        End If

        RunMeasurementsContinuously = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Stops the measurement.
    ''' </summary>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>OutOfRange: The testset output level is out of range (DUT <= 400 Hz, CPCAP <= 4000 Hz).</para>
    ''' <para>InvalidSetting: The setting is out of range.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidDuringMeasurement: The measurement is now running.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultDuringMeasurement: No results will be obtained while the measurement is running.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function StopMeasurements() As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            StopMeasurements = status
            Exit Function
        End If

        ' Stopping when nothing is running returns NotAllowed and leaves mCurrentTestSetState
        ' unchanged.
        If mMeasurementControl.MeasRunning = False Then
            StopMeasurements = StatusCode.NotAllowed
            Exit Function
        End If

        status = mMeasurementControl.StopMeasurements()
        ' A TimeOut from the stop request is handled the same way as a communication failure.
        If status = StatusCode.TestSetCommsFailure OrElse status = StatusCode.TimeOut Then
            mUsbConnection.HandleCommsFailure()
        End If

        ' The state is recomputed whatever status the stop returned. It becomes Connected
        ' while a Bluetooth link exists, with or without audio, and Idle in every other case.
        If mBluetoothConfig.BluetoothConnectionEnabled Then
            If mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedNoAudio OrElse mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedWithAudio Then
                mCurrentTestSetState = TestSetState.Connected
            Else
                mCurrentTestSetState = TestSetState.Idle
            End If
        Else
            mCurrentTestSetState = TestSetState.Idle
        End If
        StopMeasurements = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Runs the any calibration line out to line in, needed before Pass Through is performed.
    ''' This does not apply to cpcap. This is only done one time during pass-through activation.
    ''' </summary>
    ''' <returns>
    ''' Success: Operation succeeded.
    ''' InvalidFunction: Pass-through mode is not enabled.
    ''' ActionInProgress: The test set is not in the CONNECTED state.
    ''' NotAllowed: The measurement is stopped or not measuring.
    ''' </returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function PerformPassThroughCalibration() As StatusCode
        Dim status As StatusCode

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            PerformPassThroughCalibration = status
            Exit Function
        End If

        ' The mode check comes before the running check. With pass-through disabled this
        ' returns InvalidFunction even while a measurement runs.
        If Not PassThroughModeEnabled Then
            PerformPassThroughCalibration = StatusCode.InvalidFunction
            Exit Function
        End If

        If mMeasurementControl.MeasRunning Then
            PerformPassThroughCalibration = StatusCode.NotAllowed
            Exit Function
        End If

        status = mMeasurementControl.CalibratePassThroughOutputLevel()
        ' As with stopping, a TimeOut is treated as a communication failure.
        If status = StatusCode.TestSetCommsFailure OrElse status = StatusCode.TimeOut Then
            mUsbConnection.HandleCommsFailure()
        End If

        ' After calibration the state is derived from the link in the same way as in
        ' StopMeasurements: Connected with a Bluetooth link, otherwise Idle.
        If mBluetoothConfig.BluetoothConnectionEnabled Then
            If mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedNoAudio OrElse
               mConnectionControl.ConnectionState = BluetoothConnectionState.ConnectedWithAudio Then
                mCurrentTestSetState = TestSetState.Connected
            Else
                mCurrentTestSetState = TestSetState.Idle
            End If
        Else
            mCurrentTestSetState = TestSetState.Idle
        End If

        PerformPassThroughCalibration = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Returns the status of Pass Through line out to line in calibration
    ''' </summary>
    ''' <returns>True if calibration has been performed.</returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function PassThroughOutputLevelCalibrated() As Boolean
        ' Outside pass-through mode this always reports False, even when the stored
        ' calibration flag is still True.
        If PassThroughModeEnabled Then
            Return mMeasurementControl.PassThroughIsCalibrated
        Else
            Return False
        End If
    End Function
#End Region

#Region "Pesq Calibration"

    ' ************************************************************************************************
    ''' <summary>
    ''' Performs Pesq autocalibration.
    ''' </summary>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The Test Set is not in the CONNECTED state.</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidSetting: The setting is outside of the legal range.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks>
    ''' If the test is measuring the microphone level, then the DUT, the Line Out and the cellular microphone must be
    ''' connected to the Test SetThe function will run the test to auto calibrate (which is performed before
    ''' actual measurement is performed).
    ''' If the test is measuring the speaker level, then the DUT, the Line In and the cellular speaker must be
    ''' connected to the Test SetThe function will run the test to auto calibrate (which is performed before
    ''' actual measurement is performed).
    ''' To get the calibration process status and result, use the GetPesqCalibrationStatus() function.
    ''' To save the calibration data, use the SavePesqCalibration() function.
    ''' </remarks>
    ' ************************************************************************************************
    Public Function StartPesqAutoCalibration() As StatusCode
        Dim status As StatusCode

        ' Connection is checked before the general gate, so a missing unit reports
        ' NoTestSetConnected rather than whatever OkToTryRequestedFunction would return.
        If mUsbConnection.Connected = False Then
            Return StatusCode.NoTestSetConnected
        End If

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            StartPesqAutoCalibration = status
            Exit Function
        End If

        ' Without the PESQ option, the method returns OptionNotEnabled before any measurement
        ' or link state is examined.
        If mOptionControl.GetOptionState(OptionIdentity.PesqMeasurement) = False Then
            Return StatusCode.OptionNotEnabled
        End If

        If mMeasurementControl.MeasRunning Then
            StartPesqAutoCalibration = StatusCode.NotAllowed
            Exit Function
        End If

        ' Calibration needs all three conditions: a Bluetooth connection enabled, pass-through
        ' off, and a profile other than A2dp. Any other combination gives NotAllowed.
        If Not (mBluetoothConfig.BluetoothConnectionEnabled _
        AndAlso Not mBluetoothConfig.PassThroughEnabled _
        AndAlso mBluetoothProfile.ProfileType <> BluetoothProfileType.A2dp) Then
            StartPesqAutoCalibration = StatusCode.NotAllowed
            Exit Function
        End If

        ' The test set must not be acting in the Device role of the headset or hands-free
        ' link.
        If mBluetoothProfile.TestSetHsHfRole = HsHfTestSetRole.Device Then
            StartPesqAutoCalibration = StatusCode.NotAllowed
            Exit Function
        End If

        ' Unlike the measurement runs, ConnectedNoAudio is never accepted here. An audio link
        ' is required whatever the profile.
        If mConnectionControl.ConnectionState <> BluetoothConnectionState.ConnectedWithAudio Then
            StartPesqAutoCalibration = StatusCode.NoBluetoothConnection
            Exit Function
        End If

        ' A Microphone target calibrates through the analogue output, matching the Line Out
        ' connection described in the remarks. Every other target calibrates through the
        ' analogue input. The chosen side must not be Off.
        If mBluetoothProfile.DutMeasurementTarget = DutMeasurementTarget.Microphone Then
            If mTestSetConfig.AnalogueAudioOutputType = TestSetOutputMode.Off Then
                StartPesqAutoCalibration = StatusCode.NotAllowed
                Exit Function
            End If

            status = mMeasurementControl.StartPesqAutoCalibration(mTestSetConfig.AnalogueAudioOutputType)
        Else
            If mTestSetConfig.AnalogueAudioInputType = TestSetInputSource.Off Then
                StartPesqAutoCalibration = StatusCode.NotAllowed
                Exit Function
            End If

            status = mMeasurementControl.StartPesqAutoCalibration(mTestSetConfig.AnalogueAudioInputType)
        End If

        StartPesqAutoCalibration = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Returns the status of the Pesq calibration process.
    ''' </summary>
    ''' <returns>True the Pesq calibration is running, false otherwise.</returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function PesqCalibrationRunning() As Boolean
        ' With the option disabled this reports False without reading the measurement control.
        If mOptionControl.GetOptionState(OptionIdentity.PesqMeasurement) = False Then
            Return False
        End If

        PesqCalibrationRunning = mMeasurementControl.PesqCalibrationRunning
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Returns the result of the Pesq calibration process.
    ''' Call this function every 2 seconds, with a configurable time out of 3 minutes. Once the status
    ''' is 'Running' and not 'NotAvailable', can 'Failed' and 'Success' be returned.
    ''' </summary>
    ''' <param name="status">Result of the Pesq calibration process</param>
    ''' <param name="levelDifference">levelDifference</param>
    ''' <returns>
    ''' <para>Success: Results are updated successfully.</para>
    ''' <para>OptionNotEnabled: Option is not enabled in the Test Set.</para>
    ''' </returns>
    ''' <remarks>To perform auto calibration function, use StartPesqAutoCalibration().</remarks>
    ' ************************************************************************************************
    Public Function GetPesqAutoCalibrationResult(ByRef status As PesqCalibrationStatus,
                                                 ByRef levelDifference As Single) As StatusCode

        ' With the option disabled, neither ByRef output is written.
        If mOptionControl.GetOptionState(OptionIdentity.PesqMeasurement) = False Then
            Return StatusCode.OptionNotEnabled
        End If

        ' The control holds the level difference in scaled dB, and this converts it to plain
        ' dB for the caller. Both outputs are read from the control whatever the calibration
        ' state is, so status must be checked before levelDifference is trusted.
        Convert.ScaleddBTodB(mMeasurementControl.PesqAutoCalibrationLevelDifference, levelDifference)
        status = mMeasurementControl.PesqCalibrationStatus

        Return StatusCode.Success
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Saves Pesq autcalibration data to a file
    ''' </summary>
    ''' <param name="filename">The filename used to save the calibration.</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>NotAllowed: Calibration has not been performed.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks>To perform auto calibration function, use StartPesqAutoCalibration().</remarks>
    ' ************************************************************************************************
    Public Function SavePesqAutoCalibration(ByVal filename As String) As StatusCode

        ' Only the option is checked here. Whether a calibration has been performed is left to
        ' the measurement control's save.
        If mOptionControl.GetOptionState(OptionIdentity.PesqMeasurement) = False Then
            Return StatusCode.OptionNotEnabled
        End If

        SavePesqAutoCalibration = mMeasurementControl.SavePesqAutoCalibration(filename)
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Performs Pesq manual calibration.
    ''' </summary>
    ''' <param name="fullScaleVoltage">fullScaleVoltage</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>ActionInProgress: The action can not be accepted</para>
    ''' <para>InvalidFunction: The Test Set does not have the option installed.</para>
    ''' <para>InvalidSetting: The setting is outside of the legal range.</para>
    ''' <para>NotAllowed: The measurement is stopped or not measuring.</para>
    ''' <para>NoResultAllMeasurements: No results are obtained for all measurements.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks>
    ''' The 'manual' calibration process comprises of running the measurement, based on your input, based on your
    ''' input and gives you feedback in real-time as to the level (you will need this info to adjust the analogue
    ''' output or input levels).
    ''' To get the process ending and also to show the calibration result, use GetPesqCalibrationResult().
    ''' This command can be used in following case.
    '''   - The measurement is ON.
    '''   - Any other commands which are not inhibited by measurement is ON.
    ''' </remarks>
    ' ************************************************************************************************
    Public Function StartPesqManualCalibration(ByVal fullScaleVoltage As Single) As StatusCode
        Dim status As StatusCode
        Dim fsdVoltage_mV As UShort

        ' The order is the same as in the auto calibration: connection, gate, option, running,
        ' link configuration and role. The voltage is converted and validated only after all
        ' of these pass.
        If mUsbConnection.Connected = False Then
            Return StatusCode.NoTestSetConnected
        End If

        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            StartPesqManualCalibration = status
            Exit Function
        End If

        If mOptionControl.GetOptionState(OptionIdentity.PesqMeasurement) = False Then
            Return StatusCode.OptionNotEnabled
        End If

        If mMeasurementControl.MeasRunning Then
            StartPesqManualCalibration = StatusCode.NotAllowed
            Exit Function
        End If

        If Not (mBluetoothConfig.BluetoothConnectionEnabled _
        AndAlso Not mBluetoothConfig.PassThroughEnabled _
        AndAlso mBluetoothProfile.ProfileType <> BluetoothProfileType.A2dp) Then
            StartPesqManualCalibration = StatusCode.NotAllowed
            Exit Function
        End If

        If mBluetoothProfile.TestSetHsHfRole = HsHfTestSetRole.Device Then
            StartPesqManualCalibration = StatusCode.NotAllowed
            Exit Function
        End If

        ' fullScaleVoltage is given in volts and converted to millivolts at one-millivolt
        ' resolution into a UShort, so the result must fit 0..65535 mV. A failed conversion
        ' returns InvalidSetting before the target side is looked at.
        If Not Convert.VoltsToUnsignedMilliVolts(fullScaleVoltage, fsdVoltage_mV, Convert.MilliVoltsResolution.One) Then
            Return StatusCode.InvalidSetting
        End If

        If mBluetoothProfile.DutMeasurementTarget = DutMeasurementTarget.Microphone Then
            If mTestSetConfig.AnalogueAudioOutputType = TestSetOutputMode.Off Then
                StartPesqManualCalibration = StatusCode.NotAllowed
                Exit Function
            End If
            ' The full-scale value is validated against the same output or input type that is
            ' then handed to the calibration.
            If Not mTestSetConfig.ValidateFullScaleVoltage(mTestSetConfig.AnalogueAudioOutputType, fsdVoltage_mV) Then
                Return StatusCode.InvalidSetting
            End If
            status = mMeasurementControl.StartPesqManualCalibration(mTestSetConfig.AnalogueAudioOutputType, fsdVoltage_mV)
        Else
            If mTestSetConfig.AnalogueAudioInputType = TestSetInputSource.Off Then
                StartPesqManualCalibration = StatusCode.NotAllowed
                Exit Function
            End If
            If Not mTestSetConfig.ValidateFullScaleVoltage(mTestSetConfig.AnalogueAudioInputType, fsdVoltage_mV) Then
                Return StatusCode.InvalidSetting
            End If
            status = mMeasurementControl.StartPesqManualCalibration(mTestSetConfig.AnalogueAudioInputType, fsdVoltage_mV)
        End If

        StartPesqManualCalibration = status
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Returns the result of the Pesq manual calibration process.
    ''' </summary>
    ''' <param name="status">Result of the Pesq manual calibration process</param>
    ''' <returns>
    ''' <para>Success: Results are updated successfully.</para>
    ''' <para>OptionNotEnabled: Option is not enabled in the Test Set.</para>
    ''' </returns>
    ''' <remarks>Use this command after starting Pesq manual calibration process using StartPesqManualCalibration().</remarks>
    ' ************************************************************************************************
    Public Function GetPesqManualCalibrationResult(ByRef status As PesqCalibrationStatus) As StatusCode

        If mOptionControl.GetOptionState(OptionIdentity.PesqMeasurement) = False Then
            Return StatusCode.OptionNotEnabled
        End If

        ' Manual and auto calibration share the same PesqCalibrationStatus source.
        status = mMeasurementControl.PesqCalibrationStatus
        Return StatusCode.Success
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Saves Pesq manual calibration data to a file
    ''' </summary>
    ''' <param name="filename">The filename used to save the calibration.</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>NotAllowed: Calibration has not been performed.</para>
    ''' <para>TestSetCommsFailure: A communication error occured during interaction with the Test Set.</para>
    ''' </returns>
    ''' <remarks>To perform manual calibration, use StartPesqManualCalibration().</remarks>
    ' ************************************************************************************************
    Public Function SavePesqManualCalibration(filename As String) As StatusCode

        ' As with the auto save, only the option is checked before handing the filename on.
        If mOptionControl.GetOptionState(OptionIdentity.PesqMeasurement) = False Then
            Return StatusCode.OptionNotEnabled
        End If

        SavePesqManualCalibration = mMeasurementControl.SavePesqManualCalibration(filename)
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the information from the Pesq calibration file.
    ''' </summary>
    ''' <param name="filename">Name of the calibration file including path</param>
    ''' <param name="inputCal">CalibrationProperty: True if pesq calibration is for input, false if for output.</param>
    ''' <param name="inputSource">CalibrationProperty: name of the input source connector label.</param>
    ''' <param name="outputSource">CalibrationProperty: name of the output source connector label.</param>
    ''' <param name="creationDate">CalibrationProperty: date of creation (in short date format: 10/6/2011)</param>
    ''' <param name="creationTime">CalibrationProperty: time of creation (in short time format: 9:25 PM)</param>
    ''' <returns>
    ''' <para>Success: All commands are successfully completed.</para>
    ''' <para>FileDoesNotExist: The specified file could not be located.</para>
    ''' <para>OutOfRange: Pesq calibration file is too small to be valid.</para>
    ''' <para>FileIoError: Error reading data from the file.</para>
    ''' <para>DirectoryFull: Failed to write pesq calibration file.</para>
    ''' </returns>
    ''' <remarks>To get the information from the Pesq calibration file.</remarks>
    ' ************************************************************************************************
    Public Shared Function GetPesqCalibrationInformation(ByVal filename As String, ByRef inputCal As Boolean,
                                                         ByRef inputSource As TestSetInputSource, ByRef outputSource As TestSetOutputMode,
                                                         ByRef creationDate As String, ByRef creationTime As String) As StatusCode

        Dim pesqCalib As New PesqCalibration
        Dim ret As StatusCode

        ' This is a Shared method that reads only the file. It needs no connected unit and no
        ' instance state.
        ret = pesqCalib.ReadCalibrationFile(filename)
        If ret <> StatusCode.Success Then
            Return ret
        End If
        ' Any calibration type other than analogueInput is reported as an output calibration.
        If pesqCalib.CalType = PesqCalibration.CalibrationType.analogueInput Then
            inputCal = True
        Else
            inputCal = False
        End If
        inputSource = pesqCalib.InputSource
        outputSource = pesqCalib.OutputSource

        ' ToShortDateString and ToShortTimeString follow the current culture, so the returned
        ' text differs between machines with different regional settings.
        creationDate = pesqCalib.CreationDate.ToShortDateString
        creationTime = pesqCalib.CreationDate.ToShortTimeString
    End Function

#End Region

#Region "Some Requests"

    ' ************************************************************************************************
    ''' <summary>
    ''' Get Measurement Status.
    ''' </summary>
    ''' <returns>True if any measurements are running, false if no measurements are running.</returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Function MeasurementsRunning() As Boolean
        ' This reads the measurement control's flag directly, with no gate, so it can be
        ' called in any state.
        MeasurementsRunning = mMeasurementControl.MeasRunning
    End Function

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the FFT measurement result.
    ''' </summary>
    ''' <param name="FFTMeasurementResult">FFT result</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Sub GetFFTMeasurementResult(ByRef FFTMeasurementResult As FftMeasurementResult)
        Dim status As StatusCode

        ' When the gate fails, the caller's value is left as passed in and no status is
        ' returned. The caller cannot tell a refused read from a successful one.
        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            Exit Sub
        End If

        FFTMeasurementResult = mMeasurementResults.FftMeasurementResult
    End Sub

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the Level measurement result.
    ''' </summary>
    ''' <param name="levelMeasurementResult">Level result</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Sub GetLevelMeasurementResult(ByRef levelMeasurementResult As LevelMeasurementResult)
        Dim status As StatusCode

        ' Same rule as the FFT result: a failed gate leaves the caller's value unchanged
        ' without reporting why.
        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            Exit Sub
        End If

        levelMeasurementResult = mMeasurementResults.LevelMeasurementResult
    End Sub

    ' ************************************************************************************************
    ''' <summary>
    ''' Gets the ThdPlusN measurement result.
    ''' </summary>
    ''' <param name="thdPlusNMeasurementResult">ThdPlusN result</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ' ************************************************************************************************
    Public Sub GetThdPlusNMeasurementResult(ByRef thdPlusNMeasurementResult As ThdPlusNMeasurementResult)
        Dim status As StatusCode

        ' Same rule as the FFT result: a failed gate leaves the caller's value unchanged
        ' without reporting why.
        status = OkToTryRequestedFunction()
        If status <> StatusCode.Success Then
            Exit Sub
        End If

        thdPlusNMeasurementResult = mMeasurementResults.ThdPlusNMeasurementResult
    End Sub

#End Region

End Class
