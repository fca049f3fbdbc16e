' Holds the Bluetooth settings for the test set, checks proposed settings against their limits,
' and pushes accepted settings to the instrument over the USB connection. Preset fills every field
' with its default and builds the range-checked numeric settings, and the constructor runs it
' before anything else reads them. SetConfiguration checks a whole BluetoothConfiguration and adds
' every failure to the caller's list. Only when all checks pass does it store the values through
' the private setters and, if the instrument is connected, call SendCurrentConfigurationToTestSet.
' Timeouts arrive as seconds but are stored as counts of instrument units: ConvertTimeoutToUnits
' converts them on the way in, and GetConfiguration uses ConvertUnitsToTimeout on the way out. The
' single-setting Set methods change local state first and then send one command.
Option Strict On
Option Explicit On
Option Infer Off

Imports Rendalor.SELNOVAN.MT8855x.Driver
Imports Rendalor.SELNOVAN.MT8855x.TestSet.MT8855
Imports Rendalor.SELNOVAN.MT8855x.TestSet.Exceptions
Imports Rendalor.SELNOVAN.MT8855x.TestSet.Internal.Comms

Friend Class InstrBluetoothConfiguration
#Region "Constant Defaults"

    ''' <summary>
    ''' Defaults applied by Preset. Timeout defaults and limits here are in seconds and are turned
    ''' into stored units there.
    ''' </summary>
    Private Const BT_CONN_ENABLED_DEFAULT As Boolean = True
    Private Const PASS_THROUGH_ENABLED_DEFAULT As Boolean = False
    Private Const BT_POWER_LEVEL_DEFAULT As MT8855xDriverAPI.BluetoothPwrLevel = MT8855xDriverAPI.BluetoothPwrLevel.OverAir
    Private Const DUT_ADDRESS_SOURCE_DEFAULT As BluetoothDutAddressSource = BluetoothDutAddressSource.Inquiry
    Private Const DUT_ADDRESS_LAP_DEFAULT As UInt32 = 0
    Private Const DUT_ADDRESS_UAP_DEFAULT As Byte = 0
    Private Const DUT_ADDRESS_NAP_DEFAULT As UInt16 = 0
    Private Const MAX_INQUIRY_RESPONSES_DEFAULT As Byte = 1
    Private Const MAX_INQUIRY_RESPONSES_LOWER_LIM_DEFAULT As Byte = 1
    Private Const MAX_INQUIRY_RESPONSES_UPPER_LIM_DEFAULT As Byte = 8

    ''' <summary>
    ''' Seconds per stored inquiry-timeout unit. With the values below, Preset stores 20/1.28 =
    ''' 15.625, rounded to 16 units, with limits 5/1.28 = 3.906 → 4 and 60/1.28 = 46.875 → 47.
    ''' </summary>
    Private Const INQUIRY_TIMEOUT_UNIT As Single = 1.28F
    Private Const INQUIRY_TIMEOUT_DEFAULT_SECONDS As Single = 20.0F
    Private Const INQUIRY_TIMEOUT_LOWER_LIM_DEFAULT_SECONDS As Single = 5.0F
    Private Const INQUIRY_TIMEOUT_UPPER_LIM_DEFAULT_SECONDS As Single = 60.0F
    Private Const INQUIRY_FILTER_DEFAULT As MT8855xDriverAPI.BluetoothInquiryFilter = MT8855xDriverAPI.BluetoothInquiryFilter.AllDevices
    Private Const PAIRING_ENABLED_DEFAULT As Boolean = False
    Private Const PASSCODE_LENGTH_DEFAULT As Byte = 4
    Private Const PASSCODE_LENGTH_LOWER_LIM_DEFAULT As Byte = 1
    Private Const PASSCODE_LENGTH_UPPER_LIM_DEFAULT As Byte = 16
    ''' <summary>
    ''' Seconds per connection-timeout unit: the default 20/0.625 = 32 units, with limits 2/0.625 =
    ''' 3.2 → 3 and 30/0.625 = 48.
    ''' </summary>
    Private Const CONNECTION_TIMEOUT_UNIT As Single = 0.625F
    Private Const CONNECTION_TIMEOUT_DEFAULT_SECONDS As Single = 20.0F
    Private Const CONNECTION_TIMEOUT_LOWER_LIM_DEFAULT_SECONDS As Single = 2.0F
    Private Const CONNECTION_TIMEOUT_UPPER_LIM_DEFAULT_SECONDS As Single = 30.0F
    ''' <summary>
    ''' Paging uses the same unit size as connection: the default 5/0.625 = 8 units, with limits 3
    ''' and 48.
    ''' </summary>
    Private Const PAGING_TIMEOUT_UNIT As Single = 0.625F
    Private Const PAGING_TIMEOUT_DEFAULT_SECONDS As Single = 5.0F
    Private Const PAGING_TIMEOUT_LOWER_LIM_DEFAULT_SECONDS As Single = 2.0F
    Private Const PAGING_TIMEOUT_UPPER_LIM_DEFAULT_SECONDS As Single = 30.0F
    Private Const ALLOW_DUT_INITIATED_CONNECTION_DEFAULT As Boolean = False

#End Region
#Region "Setting Names"

    ''' <summary>
    ''' These names are passed to UnhandledSettingsConversionException when a stored driver value
    ''' has no matching public enum value.
    ''' </summary>
    Private Const BT_CONN_ENABLED_NAME As String = "Bluetooth Connection Enabled"
    Private Const BLUETOOTH_POWER_LEVEL_NAME As String = "Bluetooth Power Level"
    Private Const DUT_ADDRESS_SOURCE_NAME As String = "DUT Address Source"
    Private Const DUT_ADDRESS_NAME As String = "DUT Address"
    Private Const MAX_INQUIRY_RESPONSES_NAME As String = "Max Inquiry Responses"
    Private Const INQUIRY_TIMEOUT_NAME As String = "Inquiry Timeout"
    Private Const INQUIRY_FILTER_NAME As String = "Inquiry Filter"
    Private Const PASSCODE_LENGTH_NAME As String = "Passcode Length"
    Private Const PASSCODE_NAME As String = "Passcode"
    Private Const CONNECTION_TIMEOUT_NAME As String = "Connection Timeout"
    Private Const PAGING_TIMEOUT_NAME As String = "Paging Timeout"

#End Region

    ''' <summary>
    ''' The largest value that fits in 24 bits. ValidateDutAddress rejects any larger LAP, while the
    ''' UAP and NAP are bounded only by their field types.
    ''' </summary>
    Private Const MAX_BLUETOOTH_LAP_VALUE As UInteger = 16777215

    ''' <summary>
    ''' Held from the constructor. Every send first checks Connected on it and then addresses the
    ''' instrument through its TestSetId.
    ''' </summary>
    Dim mUsbConnection As UsbConnection

    Dim mBluetoothConnectionEnabled As Boolean
    Dim mPassThroughEnabled As Boolean

    Dim mBTPowerLevel As MT8855xDriverAPI.BluetoothPwrLevel

    Dim mDutAddressSource As BluetoothDutAddressSource
    ''' <summary>
    ''' Kept in the driver's address type so the send steps can pass it as is. DutAddress converts
    ''' between this and the public BluetoothAddress.
    ''' </summary>
    Dim mDutAddress As MT8855xDriverAPI.BluetoothAddr

    ''' <summary>
    ''' Each NumericSetting pairs a current value with lower and upper limits. Preset creates new
    ''' ones, replacing any earlier instances.
    ''' </summary>
    Dim mMaxInquiryResponses As NumericSetting(Of Byte, NumericSettingHelpers)
    Dim mInquiryTimeout As NumericSetting(Of Byte, NumericSettingHelpers) ' Timeout units are in 1.28 second increments
    Dim mInquiryFilter As MT8855xDriverAPI.BluetoothInquiryFilter

    Dim mPasscodeLength As NumericSetting(Of Byte, NumericSettingHelpers)
    ''' <summary>
    ''' Bounds 0 to 17 give 18 characters, while passcode lengths are limited to 1..16.
    ''' GetConfiguration reads back only the first PasscodeLength characters.
    ''' </summary>
    Dim mPasscode(17) As Char

    ''' <summary>
    ''' Connection and paging timeouts are held in 0.625 second units, not seconds.
    ''' </summary>
    Dim mConnectionTimeout As NumericSetting(Of Byte, NumericSettingHelpers)
    Dim mPagingTimeout As NumericSetting(Of Byte, NumericSettingHelpers)

    Dim mPairingEnabled As Boolean

    Dim mAllowDutInitiatedConnection As Boolean

    Friend Property BluetoothConnectionEnabled() As Boolean
        Get
            Return mBluetoothConnectionEnabled
        End Get
        Set(ByVal value As Boolean)
            mBluetoothConnectionEnabled = value
        End Set
    End Property

    Friend Property PassThroughEnabled() As Boolean
        Get
            Return mPassThroughEnabled
        End Get
        Set(ByVal value As Boolean)
            mPassThroughEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Properties ending in Inst give the driver-typed form of a setting. Only the send methods use
    ''' them, since the driver takes its own enum and address types.
    ''' </summary>
    Private ReadOnly Property PassThroughStateInst() As MT8855xDriverAPI.BinaryState
        Get
            If mPassThroughEnabled = True Then
                Return MT8855xDriverAPI.BinaryState.OnState
            Else
                Return MT8855xDriverAPI.BinaryState.OffState
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter throws for any driver value other than Cable or OverAir. The setter and Preset
    ''' only ever write those two, because an unrecognised public value falls back to OverAir.
    ''' </summary>
    Friend Property BTPowerLevel() As BluetoothPowerLevel
        Get
            If mBTPowerLevel = MT8855xDriverAPI.BluetoothPwrLevel.Cable Then
                Return BluetoothPowerLevel.CableConnection
            ElseIf mBTPowerLevel = MT8855xDriverAPI.BluetoothPwrLevel.OverAir Then
                Return BluetoothPowerLevel.AirConnection
            Else
                Throw New UnhandledSettingsConversionException(BLUETOOTH_POWER_LEVEL_NAME)
            End If
        End Get
        Private Set(ByVal value As BluetoothPowerLevel)
            If value = BluetoothPowerLevel.AirConnection Then
                mBTPowerLevel = MT8855xDriverAPI.BluetoothPwrLevel.OverAir
            ElseIf value = BluetoothPowerLevel.CableConnection Then
                mBTPowerLevel = MT8855xDriverAPI.BluetoothPwrLevel.Cable
            Else
                mBTPowerLevel = MT8855xDriverAPI.BluetoothPwrLevel.OverAir
            End If
        End Set
    End Property

    Private ReadOnly Property BTPowerLevelInst() As MT8855xDriverAPI.BluetoothPwrLevel
        Get
            Return mBTPowerLevel
        End Get
    End Property

    Friend Property DutAddressSource() As BluetoothDutAddressSource
        Get
            Return mDutAddressSource
        End Get
        Private Set(ByVal value As BluetoothDutAddressSource)
            mDutAddressSource = value
        End Set
    End Property

    ''' <summary>
    ''' Built field by field from the driver address, and the private setter copies the three parts
    ''' back. Callers therefore work with the public type only.
    ''' </summary>
    Friend Property DutAddress() As BluetoothAddress
        Get
            Dim inst As BluetoothAddress
            inst.lap = mDutAddress.lap
            inst.uap = mDutAddress.uap
            inst.nap = mDutAddress.nap
            Return inst
        End Get
        Private Set(ByVal value As BluetoothAddress)
            mDutAddress.lap = value.lap
            mDutAddress.uap = value.uap
            mDutAddress.nap = value.nap
        End Set
    End Property

    Private ReadOnly Property DutAddressInst() As MT8855xDriverAPI.BluetoothAddr
        Get
            Return mDutAddress
        End Get
    End Property

    ''' <summary>
    ''' Private setter, used only on commit. If SetValueTo reports failure, the default of 1 is
    ''' stored instead.
    ''' </summary>
    Friend Property MaxInquiryResponses() As Byte
        Get
            Return mMaxInquiryResponses.Value
        End Get
        Private Set(ByVal value As Byte)
            If mMaxInquiryResponses.SetValueTo(value) = False Then
                mMaxInquiryResponses.SetValueTo(MAX_INQUIRY_RESPONSES_DEFAULT)
            End If
        End Set
    End Property

    Friend ReadOnly Property MaxInquiryResponsesLowerLim() As Byte
        Get
            Return mMaxInquiryResponses.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property MaxInquiryResponsesUpperLim() As Byte
        Get
            Return mMaxInquiryResponses.UpperLimit
        End Get
    End Property

    Friend Property InquiryTimeout() As Byte
        Get
            Return mInquiryTimeout.Value
        End Get
        Private Set(ByVal value As Byte)
            ' The value is already in 1.28 s units. If SetValueTo reports failure, the 20 second
            ' default is converted to 16 units and stored instead.
            Dim timeoutUnits As Byte

            If mInquiryTimeout.SetValueTo(value) = False Then
                ConvertTimeoutToUnits(INQUIRY_TIMEOUT_DEFAULT_SECONDS, INQUIRY_TIMEOUT_UNIT, timeoutUnits)
                mInquiryTimeout.SetValueTo(timeoutUnits)
            End If
        End Set
    End Property

    Friend ReadOnly Property InquiryTimeoutLowerLim() As Byte
        Get
            Return mInquiryTimeout.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property InquiryTimeoutUpperLim() As Byte
        Get
            Return mInquiryTimeout.UpperLimit
        End Get
    End Property

    ''' <summary>
    ''' Exactly three filters map each way. The setter turns any other public value into AllDevices,
    ''' and the getter throws if the field holds any other driver value.
    ''' </summary>
    Friend Property InquiryFilter() As BluetoothInquiryFilter
        Get
            Select Case mInquiryFilter
                Case MT8855xDriverAPI.BluetoothInquiryFilter.AllDevices
                    Return BluetoothInquiryFilter.AllDevices

                Case MT8855xDriverAPI.BluetoothInquiryFilter.AudioVideo
                    Return BluetoothInquiryFilter.AudioVideo

                Case MT8855xDriverAPI.BluetoothInquiryFilter.Telephony
                    Return BluetoothInquiryFilter.Telephony

                Case Else
                    Throw New UnhandledSettingsConversionException(INQUIRY_FILTER_NAME)
            End Select
        End Get
        Private Set(ByVal value As BluetoothInquiryFilter)
            Select Case value
                Case BluetoothInquiryFilter.AllDevices
                    mInquiryFilter = MT8855xDriverAPI.BluetoothInquiryFilter.AllDevices
                Case BluetoothInquiryFilter.AudioVideo
                    mInquiryFilter = MT8855xDriverAPI.BluetoothInquiryFilter.AudioVideo
                Case BluetoothInquiryFilter.Telephony
                    mInquiryFilter = MT8855xDriverAPI.BluetoothInquiryFilter.Telephony
                Case Else
                    mInquiryFilter = INQUIRY_FILTER_DEFAULT
            End Select
        End Set
    End Property

    Private ReadOnly Property InquiryFilterInst() As MT8855xDriverAPI.BluetoothInquiryFilter
        Get
            Return mInquiryFilter
        End Get
    End Property

    Friend Property PasscodeLength() As Byte
        Get
            Return mPasscodeLength.Value
        End Get
        Private Set(ByVal value As Byte)
            If mPasscodeLength.SetValueTo(value) = False Then
                mPasscodeLength.SetValueTo(PASSCODE_LENGTH_DEFAULT)
            End If
        End Set
    End Property

    Friend ReadOnly Property PasscodeLengthLowerLim() As Byte
        Get
            Return mPasscodeLength.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property PasscodeLengthUpperLim() As Byte
        Get
            Return mPasscodeLength.UpperLimit
        End Get
    End Property

    Friend Property Passcode() As Char()
        Get
            ' Hands out a copy, so a caller changing the returned array does not alter the stored
            ' buffer.
            Return CType(mPasscode.Clone, Char())
        End Get
        Private Set(ByVal value As Char())
            Dim passCodeLen As Int32

            ' Input of 18 or more characters is cut to 18 elements, the size of mPasscode, so the
            ' copy loop stays within the buffer.
            If value.Length > 17 Then
                ReDim Preserve value(17)
            End If

            ' Only the first value.Length slots are overwritten, and later slots keep their
            ' earlier characters. That is why GetConfiguration limits the string to
            ' PasscodeLength.
            For passCodeLen = 0 To value.Length - 1
                mPasscode(passCodeLen) = value(passCodeLen)
            Next passCodeLen
        End Set
    End Property

    Friend Property ConnectionTimeout() As Byte
        Get
            Return mConnectionTimeout.Value
        End Get
        Private Set(ByVal value As Byte)
            Dim timeoutUnits As Byte

            ' The value is in 0.625 s units. On failure, the 20 second default is converted to 32
            ' units and stored instead.
            If mConnectionTimeout.SetValueTo(value) = False Then
                ConvertTimeoutToUnits(CONNECTION_TIMEOUT_DEFAULT_SECONDS, CONNECTION_TIMEOUT_UNIT, timeoutUnits)
                mConnectionTimeout.SetValueTo(timeoutUnits)
            End If
        End Set
    End Property

    Friend ReadOnly Property ConnectionTimeoutLowerLim() As Byte
        Get
            Return mConnectionTimeout.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property ConnectionTimeoutUpperLim() As Byte
        Get
            Return mConnectionTimeout.UpperLimit
        End Get
    End Property

    Friend Property PagingTimeout() As Byte
        Get
            Return mPagingTimeout.Value
        End Get
        Private Set(ByVal value As Byte)
            Dim timeoutUnits As Byte

            ' The value is in 0.625 s units. On failure, the 5 second default is converted to 8
            ' units and stored instead.
            If mPagingTimeout.SetValueTo(value) = False Then
                ConvertTimeoutToUnits(PAGING_TIMEOUT_DEFAULT_SECONDS, PAGING_TIMEOUT_UNIT, timeoutUnits)
                mPagingTimeout.SetValueTo(timeoutUnits)
            End If
        End Set
    End Property

    Friend ReadOnly Property PagingTimeoutLowerLim() As Byte
        Get
            Return mPagingTimeout.LowerLimit
        End Get
    End Property

    Friend ReadOnly Property PagingTimeoutUpperLim() As Byte
        Get
            Return mPagingTimeout.UpperLimit
        End Get
    End Property

    Friend Property PairingEnabled() As Boolean
        Get
            Return mPairingEnabled
        End Get
        Set(ByVal value As Boolean)
            mPairingEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Converts the pairing flag to the driver's on/off state for send step 8.
    ''' </summary>
    Private ReadOnly Property PairingEnabledInst() As MT8855xDriverAPI.BinaryState
        Get
            If mPairingEnabled = True Then
                Return MT8855xDriverAPI.BinaryState.OnState
            Else
                Return MT8855xDriverAPI.BinaryState.OffState
            End If
        End Get
    End Property

    Friend Property AllowDutInitiatedConnection() As Boolean
        Get
            Return mAllowDutInitiatedConnection
        End Get
        Set(ByVal value As Boolean)
            mAllowDutInitiatedConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Converts the flag to the driver's on/off state for send step 12.
    ''' </summary>
    Private ReadOnly Property AllowDutInitiatedConnectionInst() As MT8855xDriverAPI.BinaryState
        Get
            If mAllowDutInitiatedConnection = True Then
                Return MT8855xDriverAPI.BinaryState.OnState
            Else
                Return MT8855xDriverAPI.BinaryState.OffState
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stores the connection and then runs Preset, so a new object starts at defaults. Nothing
    ''' reaches the instrument until a send method runs.
    ''' </summary>
    Public Sub New(ByRef usb As UsbConnection)

        mUsbConnection = usb
        Preset()
    End Sub

    ''' <summary>
    ''' Divides seconds by the unit size and rounds to the nearest whole unit. For example, 10 s of
    ''' inquiry timeout gives 10/1.28 = 7.8125 → 8 units. It returns False and leaves timeoutUnits
    ''' unchanged when the quotient is above 255. A quotient between 255 and 255.5 still passes and
    ''' rounds to 255.
    ''' </summary>
    Private Shared Function ConvertTimeoutToUnits(ByVal timeoutInSeconds As Single, _
                                                  ByVal timeoutUnitInSeconds As Single, _
                                                  ByRef timeoutUnits As Byte) As Boolean
        Dim rawValue As Single

        rawValue = timeoutInSeconds / timeoutUnitInSeconds

        If rawValue > 255 Then
            Return False
        End If

        timeoutUnits = CType(rawValue, Byte)
        Return True
    End Function

    ''' <summary>
    ''' Multiplies units by the unit size and rounds to whole seconds, so a round trip can shift a
    ''' value. For example, 8 inquiry units give 10.24 → 10 s, 16 give 20.48 → 20 s, and 3
    ''' connection units give 1.875 → 2 s. It returns False, leaving timeout unchanged, above 255 s.
    ''' </summary>
    Private Shared Function ConvertUnitsToTimeout(ByVal timeoutUnits As Byte, _
                                                  ByVal timeoutUnitInSeconds As Single, _
                                                  ByRef timeout As Byte) As Boolean
        Dim rawValue As Single

        rawValue = timeoutUnits * timeoutUnitInSeconds

        If rawValue > 255 Then
            Return False
        End If

        timeout = CType(rawValue, Byte)
        Return True
    End Function

    ''' <summary>
    ''' Checks only the LAP against the 24-bit maximum, because the UAP and NAP types cannot hold
    ''' larger values.
    ''' </summary>
    Private Function ValidateDutAddress(ByVal newVal As BluetoothAddress) As Boolean
        If newVal.lap > MAX_BLUETOOTH_LAP_VALUE Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' These range checks take values in the setting's own units, so timeout callers convert
    ''' seconds to units first.
    ''' </summary>
    Private Function ValidateMaxInquiryResponses(ByVal newVal As Byte) As Boolean
        Return mMaxInquiryResponses.IsInRange(newVal)
    End Function

    Private Function ValidateInquiryTimeout(ByVal newVal As Byte) As Boolean
        Return mInquiryTimeout.IsInRange(newVal)
    End Function

    Private Function ValidatePasscodeLength(ByVal newVal As Byte) As Boolean
        Return mPasscodeLength.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Compares the character count with the declared length and does not look at the characters.
    ''' For example, "1234" with length 4 passes, and "123" with length 4 fails.
    ''' </summary>
    Private Function ValidatePasscode(ByVal newPasscode As Char(), ByVal newPasscodeLength As Byte) As Boolean
        If newPasscode.Length <> newPasscodeLength Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function ValidateConnectionTimeout(ByVal newVal As Byte) As Boolean
        Return mConnectionTimeout.IsInRange(newVal)
    End Function

    Private Function ValidatePagingTimeout(ByVal newVal As Byte) As Boolean
        Return mPagingTimeout.IsInRange(newVal)
    End Function

    ''' <summary>
    ''' Resets every setting to its default and replaces the NumericSetting instances. Only local
    ''' state changes, so the instrument keeps its old values until
    ''' SendCurrentConfigurationToTestSet runs. The throws guard only the constant defaults, which
    ''' currently convert to 16/4/47, 32/3/48 and 8/3/48 units and pass.
    ''' </summary>
    Friend Sub Preset()

        mBluetoothConnectionEnabled = BT_CONN_ENABLED_DEFAULT
        mPassThroughEnabled = PASS_THROUGH_ENABLED_DEFAULT

        mBTPowerLevel = BT_POWER_LEVEL_DEFAULT

        mDutAddressSource = DUT_ADDRESS_SOURCE_DEFAULT

        mDutAddress.lap = DUT_ADDRESS_LAP_DEFAULT
        mDutAddress.uap = DUT_ADDRESS_UAP_DEFAULT
        mDutAddress.nap = DUT_ADDRESS_NAP_DEFAULT

        mMaxInquiryResponses = New NumericSetting(Of Byte, NumericSettingHelpers)(MAX_INQUIRY_RESPONSES_DEFAULT, MAX_INQUIRY_RESPONSES_LOWER_LIM_DEFAULT, MAX_INQUIRY_RESPONSES_UPPER_LIM_DEFAULT)

        Dim inquiryTimeoutUnits As Byte
        Dim inquiryTimeoutLowerLimUnits As Byte
        Dim inquiryTimeoutUpperLimUnits As Byte

        If ConvertTimeoutToUnits(INQUIRY_TIMEOUT_DEFAULT_SECONDS, INQUIRY_TIMEOUT_UNIT, inquiryTimeoutUnits) = False Then
            Throw New Exception("Default Inquiry Timeout out of range.")
        End If
        If ConvertTimeoutToUnits(INQUIRY_TIMEOUT_LOWER_LIM_DEFAULT_SECONDS, INQUIRY_TIMEOUT_UNIT, inquiryTimeoutLowerLimUnits) = False Then
            Throw New Exception("Default Inquiry Timeout lower limit out of range.")
        End If
        If ConvertTimeoutToUnits(INQUIRY_TIMEOUT_UPPER_LIM_DEFAULT_SECONDS, INQUIRY_TIMEOUT_UNIT, inquiryTimeoutUpperLimUnits) = False Then
            Throw New Exception("Default Inquiry Timeout upper limit out of range.")
        End If
        mInquiryTimeout = New NumericSetting(Of Byte, NumericSettingHelpers)(inquiryTimeoutUnits, inquiryTimeoutLowerLimUnits, inquiryTimeoutUpperLimUnits)

        mInquiryFilter = INQUIRY_FILTER_DEFAULT

        mPairingEnabled = PAIRING_ENABLED_DEFAULT

        mPasscodeLength = New NumericSetting(Of Byte, NumericSettingHelpers)(PASSCODE_LENGTH_DEFAULT, PASSCODE_LENGTH_LOWER_LIM_DEFAULT, PASSCODE_LENGTH_UPPER_LIM_DEFAULT)

        Dim passCodeLen As Int32

        ' Clears all 18 slots to Chr(0), then writes "0000" to match the default length of 4.
        For passCodeLen = 0 To mPasscode.Length - 1
            mPasscode(passCodeLen) = Chr(0)
        Next passCodeLen

        mPasscode(0) = "0"c
        mPasscode(1) = "0"c
        mPasscode(2) = "0"c
        mPasscode(3) = "0"c

        Dim connectionTimeoutUnits As Byte
        Dim connectionTimeoutLowerLimUnits As Byte
        Dim connectionTimeoutUpperLimUnits As Byte

        If ConvertTimeoutToUnits(CONNECTION_TIMEOUT_DEFAULT_SECONDS, CONNECTION_TIMEOUT_UNIT, connectionTimeoutUnits) = False Then
            Throw New Exception("Default Connection Timeout out of range.")
        End If
        If ConvertTimeoutToUnits(CONNECTION_TIMEOUT_LOWER_LIM_DEFAULT_SECONDS, CONNECTION_TIMEOUT_UNIT, connectionTimeoutLowerLimUnits) = False Then
            Throw New Exception("Default Connection Timeout lower limit out of range.")
        End If
        If ConvertTimeoutToUnits(CONNECTION_TIMEOUT_UPPER_LIM_DEFAULT_SECONDS, CONNECTION_TIMEOUT_UNIT, connectionTimeoutUpperLimUnits) = False Then
            Throw New Exception("Default Connection Timeout upper limit out of range.")
        End If
        mConnectionTimeout = New NumericSetting(Of Byte, NumericSettingHelpers)(connectionTimeoutUnits, connectionTimeoutLowerLimUnits, connectionTimeoutUpperLimUnits)

        Dim pagingTimeoutUnits As Byte
        Dim pagingTimeoutLowerLimUnits As Byte
        Dim pagingTimeoutUpperLimUnits As Byte

        If ConvertTimeoutToUnits(PAGING_TIMEOUT_DEFAULT_SECONDS, PAGING_TIMEOUT_UNIT, pagingTimeoutUnits) = False Then
            Throw New Exception("Default Paging Timeout out of range.")
        End If
        If ConvertTimeoutToUnits(PAGING_TIMEOUT_LOWER_LIM_DEFAULT_SECONDS, PAGING_TIMEOUT_UNIT, pagingTimeoutLowerLimUnits) = False Then
            Throw New Exception("Default Paging Timeout lower limit out of range.")
        End If
        If ConvertTimeoutToUnits(PAGING_TIMEOUT_UPPER_LIM_DEFAULT_SECONDS, PAGING_TIMEOUT_UNIT, pagingTimeoutUpperLimUnits) = False Then
            Throw New Exception("Default Paging Timeout upper limit out of range.")
        End If
        mPagingTimeout = New NumericSetting(Of Byte, NumericSettingHelpers)(pagingTimeoutUnits, pagingTimeoutLowerLimUnits, pagingTimeoutUpperLimUnits)

        mAllowDutInitiatedConnection = ALLOW_DUT_INITIATED_CONNECTION_DEFAULT

    End Sub

    ''' <summary>
    ''' Checks every field of newCfg and appends one InvalidSettingInfo per failure to invalidList,
    ''' which must already exist and is not cleared here. On any failure nothing is stored and
    ''' InvalidSetting is returned. Otherwise all values are committed, then sent if an instrument
    ''' is connected, and the send result is returned.
    ''' </summary>
    Public Function SetConfiguration(ByVal newCfg As BluetoothConfiguration, ByRef invalidList As List(Of InvalidSettingInfo)) As StatusCode

        Dim status As StatusCode
        status = StatusCode.Success

        Dim inquiryTimeoutUnits As Byte
        Dim connectionTimeoutUnits As Byte
        Dim pagingTimeoutUnits As Byte

        Dim inquiryTimeoutLowerLimSeconds As Byte
        Dim inquiryTimeoutUpperLimSeconds As Byte
        Dim connectionTimeoutLowerLimSeconds As Byte
        Dim connectionTimeoutUpperLimSeconds As Byte
        Dim pagingTimeoutLowerLimSeconds As Byte
        Dim pagingTimeoutUpperLimSeconds As Byte

        ' The address is checked only when its source is Manual, but it is stored at commit
        ' whatever the source.
        If newCfg.dutAddressSource = BluetoothDutAddressSource.Manual Then
            If ValidateDutAddress(newCfg.dutAddress) = False Then
                invalidList.Add(New InvalidSettingInfo(SettingsId.DutAddress, SettingsStatusCode.OutOfRange, "000000000000", "FFFFFFFFFFFF"))
                status = StatusCode.InvalidSetting
            End If
        End If

        If ValidateMaxInquiryResponses(newCfg.maxInquiryResponses) = False Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.MaxInquiryResponses, SettingsStatusCode.OutOfRange, MaxInquiryResponsesLowerLim.ToString(), MaxInquiryResponsesUpperLim.ToString()))
            status = StatusCode.InvalidSetting
        End If

        ' OrElse skips the range check when conversion fails. A value over 255 units, such as 400
        ' s → 312.5, is therefore reported the same way as one outside 4..47 units, such as 61 s →
        ' 47.66 → 48. For the report, the limits are converted back to seconds, 5 and 60.
        If (ConvertTimeoutToUnits(newCfg.maxInquiryTimeout, INQUIRY_TIMEOUT_UNIT, inquiryTimeoutUnits) = False) OrElse _
           (ValidateInquiryTimeout(inquiryTimeoutUnits) = False) Then

            ' These throws happen only if a stored limit converts to more than 255 seconds, which
            ' the Preset limits do not.
            If ConvertUnitsToTimeout(InquiryTimeoutLowerLim, INQUIRY_TIMEOUT_UNIT, inquiryTimeoutLowerLimSeconds) = False Then
                Throw New Exception("Inquiry Timeout lower limit too large.")
            End If
            If ConvertUnitsToTimeout(InquiryTimeoutUpperLim, INQUIRY_TIMEOUT_UNIT, inquiryTimeoutUpperLimSeconds) = False Then
                Throw New Exception("Inquiry Timeout upper limit too large.")
            End If

            invalidList.Add(New InvalidSettingInfo(SettingsId.MaxInquiryTimeout, SettingsStatusCode.OutOfRange, Convert.SecondsToString(inquiryTimeoutLowerLimSeconds), Convert.SecondsToString(inquiryTimeoutUpperLimSeconds)))
            status = StatusCode.InvalidSetting
        End If

        ' The passcode is compared only once its length setting is in range, so one input produces
        ' at most one of the two passcode errors.
        If ValidatePasscodeLength(newCfg.passcodeLength) = False Then
            invalidList.Add(New InvalidSettingInfo(SettingsId.PasscodeLength, SettingsStatusCode.OutOfRange, PasscodeLengthLowerLim.ToString(), PasscodeLengthUpperLim.ToString()))
            status = StatusCode.InvalidSetting
        Else
            If (ValidatePasscode(newCfg.passcode.ToCharArray(), newCfg.passcodeLength) = False) Then
                ' A mismatch reports the expected length as the first value, with no second value.
                invalidList.Add(New InvalidSettingInfo(SettingsId.Passcode, SettingsStatusCode.LengthMismatch, newCfg.passcodeLength.ToString(), Nothing))
                status = StatusCode.InvalidSetting
            End If
        End If

        If (ConvertTimeoutToUnits(newCfg.connectionTimeout, CONNECTION_TIMEOUT_UNIT, connectionTimeoutUnits) = False) OrElse _
           (ValidateConnectionTimeout(connectionTimeoutUnits) = False) Then

            If ConvertUnitsToTimeout(ConnectionTimeoutLowerLim, CONNECTION_TIMEOUT_UNIT, connectionTimeoutLowerLimSeconds) = False Then
                Throw New Exception("Connection Timeout lower limit too large.")
            End If
            If ConvertUnitsToTimeout(ConnectionTimeoutUpperLim, CONNECTION_TIMEOUT_UNIT, connectionTimeoutUpperLimSeconds) = False Then
                Throw New Exception("Connection Timeout upper limit too large.")
            End If

            invalidList.Add(New InvalidSettingInfo(SettingsId.ConnectionTimeout, SettingsStatusCode.OutOfRange, Convert.SecondsToString(connectionTimeoutLowerLimSeconds), Convert.SecondsToString(connectionTimeoutUpperLimSeconds)))
            status = StatusCode.InvalidSetting
        End If

        If (ConvertTimeoutToUnits(newCfg.pagingTimeout, PAGING_TIMEOUT_UNIT, pagingTimeoutUnits) = False) OrElse _
           (ValidatePagingTimeout(pagingTimeoutUnits) = False) Then

            If ConvertUnitsToTimeout(PagingTimeoutLowerLim, PAGING_TIMEOUT_UNIT, pagingTimeoutLowerLimSeconds) = False Then
                Throw New Exception("Paging Timeout lower limit too large.")
            End If
            If ConvertUnitsToTimeout(PagingTimeoutUpperLim, PAGING_TIMEOUT_UNIT, pagingTimeoutUpperLimSeconds) = False Then
                Throw New Exception("Paging Timeout upper limit too large.")
            End If

            invalidList.Add(New InvalidSettingInfo(SettingsId.PagingTimeout, SettingsStatusCode.OutOfRange, Convert.SecondsToString(pagingTimeoutLowerLimSeconds), Convert.SecondsToString(pagingTimeoutUpperLimSeconds)))
            status = StatusCode.InvalidSetting
        End If

        ' The timeouts are committed from the unit values worked out during validation, not from
        ' newCfg's seconds.
        If status = StatusCode.Success Then
            BluetoothConnectionEnabled = newCfg.bluetoothConnectionEnabled
            PassThroughEnabled = newCfg.passThroughEnabled

            DutAddressSource = newCfg.dutAddressSource
            DutAddress = newCfg.dutAddress

            MaxInquiryResponses = newCfg.maxInquiryResponses
            InquiryTimeout = inquiryTimeoutUnits
            InquiryFilter = newCfg.inquiryFilter

            PasscodeLength = newCfg.passcodeLength
            Passcode = newCfg.passcode.ToCharArray()

            ConnectionTimeout = connectionTimeoutUnits
            PagingTimeout = pagingTimeoutUnits
            PairingEnabled = newCfg.pairingEnabled

            ' The power level and filter setters never fail: an unknown enum value falls back to
            ' OverAir or AllDevices.
            BTPowerLevel = newCfg.bluetoothPowerLevel

            AllowDutInitiatedConnection = newCfg.allowDutInitiatedConnection

            ' The settings are sent only when the connection reports Connected and CodeType
            ' returns 77. Otherwise Success is returned and the settings stay local until a later
            ' SendCurrentConfigurationToTestSet.
            If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
                status = SendCurrentConfigurationToTestSet()
            End If
        End If

        SetConfiguration = status
    End Function

    ''' <summary>
    ''' Steps a counter through one driver command per setting, in the fixed order 0 to 12. It stops
    ''' at the first command that does not return Success and returns TestSetCommsFailure, without
    ''' undoing earlier commands, so the instrument can end up holding a mix of old and new values.
    ''' It returns NoTestSetConnected when the connection check fails.
    ''' </summary>
    Public Function SendCurrentConfigurationToTestSet() As StatusCode
        Dim status As StatusCode
        Dim retVal As MT8855xDriverAPI.UsbCmdStatusCode
        Dim statusBOOL As Boolean
        Dim intLoopCount As Integer

        status = StatusCode.Success

        If mUsbConnection.Connected And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            statusBOOL = True
            intLoopCount = 0

            While statusBOOL = True
                ' A new step needs its own Case before Case Else, numbered next in sequence, or
                ' the loop ends before reaching it.
                Select Case intLoopCount

                    Case 0
                        If BluetoothConnectionEnabled = True Then
                            retVal = MT8855xDriverAPI.UseBluetoothConnection(mUsbConnection.TestSetId)
                        Else
                            retVal = MT8855xDriverAPI.UseAnalogueAudioOnly(mUsbConnection.TestSetId)
                        End If


                    Case 1
                        retVal = MT8855xDriverAPI.SetPassThroughState(mUsbConnection.TestSetId, PassThroughStateInst)


                    Case 2
                        retVal = MT8855xDriverAPI.SetBluetoothPowerLevel(mUsbConnection.TestSetId, BTPowerLevelInst)

                    Case 3
                        ' The stored address is sent whatever the address source is.
                        retVal = MT8855xDriverAPI.SetDutAddress(mUsbConnection.TestSetId, DutAddressInst)

                    Case 4
                        retVal = MT8855xDriverAPI.SetMaxInqResp(mUsbConnection.TestSetId, MaxInquiryResponses)

                    Case 5
                        retVal = MT8855xDriverAPI.SetInqTimeout(mUsbConnection.TestSetId, InquiryTimeout)

                    Case 6
                        retVal = MT8855xDriverAPI.SetInqFilter(mUsbConnection.TestSetId, InquiryFilterInst)

                    Case 7
                        ' The friendly-name state is on only for InquiryPlusName. Every other
                        ' address source turns it off.
                        If DutAddressSource = BluetoothDutAddressSource.InquiryPlusName Then
                            retVal = MT8855xDriverAPI.SetInqFriendlyNameState(mUsbConnection.TestSetId, True)
                        Else
                            retVal = MT8855xDriverAPI.SetInqFriendlyNameState(mUsbConnection.TestSetId, False)
                        End If

                    Case 8
                        retVal = MT8855xDriverAPI.SetPairingState(mUsbConnection.TestSetId, PairingEnabledInst)

                    Case 9
                        ' Passes the declared length together with a copy of the whole
                        ' 18-character buffer.
                        retVal = MT8855xDriverAPI.SetPairingPassKey(mUsbConnection.TestSetId, PasscodeLength, Passcode)

                    Case 10
                        retVal = MT8855xDriverAPI.SetConnectionTimeout(mUsbConnection.TestSetId, ConnectionTimeout)

                    Case 11
                        retVal = MT8855xDriverAPI.SetPagingTimeout(mUsbConnection.TestSetId, PagingTimeout)

                    Case 12
                        retVal = MT8855xDriverAPI.SetAllowDutInitiatedConnectionState(mUsbConnection.TestSetId, AllowDutInitiatedConnectionInst)

                    ' Case Else sends nothing, and retVal still holds step 12's Success. The
                    ' counter therefore advances once more, and the loop exits on statusBOOL.
                    Case Else
                        statusBOOL = False

                End Select

                ' Any non-Success result ends the loop at once, so later settings are not sent.
                If retVal = MT8855xDriverAPI.UsbCmdStatusCode.Success Then
                    intLoopCount = intLoopCount + 1
                Else
                    statusBOOL = False
                    status = StatusCode.TestSetCommsFailure
                End If
            End While

        Else
            status = StatusCode.NoTestSetConnected
        End If

        SendCurrentConfigurationToTestSet = status
    End Function

    ''' <summary>
    ''' Checks only the LAP, stores the address locally, then sends it if an instrument is
    ''' connected. A failed send returns TestSetCommsFailure, but the local value stays changed. The
    ''' address source is not touched, and Success is returned when no instrument is connected.
    ''' </summary>
    Public Function SetDutAddress(ByVal address As BluetoothAddress) As StatusCode
        Dim status As StatusCode
        Dim driverAddress As MT8855xDriverAPI.BluetoothAddr

        status = StatusCode.Success

        ' The driver copy is built before validation and is used only for the send.
        driverAddress = New MT8855xDriverAPI.BluetoothAddr
        driverAddress.nap = address.nap
        driverAddress.uap = address.uap
        driverAddress.lap = address.lap

        If ValidateDutAddress(address) = False Then
            status = StatusCode.InvalidSetting
        End If

        If status = StatusCode.Success Then
            DutAddress = address

            If mUsbConnection.Connected = True And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
                If MT8855xDriverAPI.SetDutAddress(mUsbConnection.TestSetId, driverAddress) <> MT8855xDriverAPI.UsbCmdStatusCode.Success Then
                    SetDutAddress = StatusCode.TestSetCommsFailure
                    Exit Function
                End If
            End If
        End If

        SetDutAddress = status
    End Function

    ''' <summary>
    ''' Stores the flag before sending, so it stays changed even if the send fails. True selects the
    ''' Bluetooth link, and False selects analogue audio only, the same choice as send step 0.
    ''' </summary>
    Public Function SetBluetoothConnectionEnable(ByVal enable As Boolean) As StatusCode
        Dim status As StatusCode
        Dim retVal As MT8855xDriverAPI.UsbCmdStatusCode

        status = StatusCode.Success

        BluetoothConnectionEnabled = enable

        If mUsbConnection.Connected = True And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then
            If BluetoothConnectionEnabled = True Then
                retVal = MT8855xDriverAPI.UseBluetoothConnection(mUsbConnection.TestSetId)
            Else
                retVal = MT8855xDriverAPI.UseAnalogueAudioOnly(mUsbConnection.TestSetId)
            End If

            If retVal <> MT8855xDriverAPI.UsbCmdStatusCode.Success Then
                SetBluetoothConnectionEnable = StatusCode.TestSetCommsFailure
                Exit Function
            End If

        End If
        SetBluetoothConnectionEnable = status

    End Function

    ''' <summary>
    ''' Stores the flag before sending, so it stays changed on a failed send. With no instrument
    ''' connected, it returns Success after storing.
    ''' </summary>
    Public Function SetPassThroughEnable(ByVal enable As Boolean) As StatusCode
        Dim status As StatusCode
        Dim retVal As MT8855xDriverAPI.UsbCmdStatusCode

        status = StatusCode.Success

        PassThroughEnabled = enable

        If mUsbConnection.Connected = True And MT8855.CodeType(mUsbConnection.TestSetId) = 77 Then

            retVal = MT8855xDriverAPI.SetPassThroughState(mUsbConnection.TestSetId, PassThroughStateInst)

            If retVal <> MT8855xDriverAPI.UsbCmdStatusCode.Success Then
                SetPassThroughEnable = StatusCode.TestSetCommsFailure
                Exit Function
            End If

        End If

        SetPassThroughEnable = status

    End Function


    ''' <summary>
    ''' Reports the stored flag only, without querying the instrument.
    ''' </summary>
    Public Sub GetBluetoothConnectionEnable(ByRef enable As Boolean)
        enable = BluetoothConnectionEnabled
    End Sub

    ''' <summary>
    ''' Fills cfg from the stored values and turns unit counts back into whole seconds. For example,
    ''' 32 stored connection units become 20 s. All three timeouts are converted before any field is
    ''' written, so a throw leaves cfg unchanged.
    ''' </summary>
    Public Sub GetConfiguration(ByRef cfg As BluetoothConfiguration)
        Dim inquiryTimeoutSeconds As Byte
        Dim connectionTimeoutSeconds As Byte
        Dim pagingTimeoutSeconds As Byte

        If ConvertUnitsToTimeout(InquiryTimeout, INQUIRY_TIMEOUT_UNIT, inquiryTimeoutSeconds) = False Then
            Throw New Exception("Stored Inquiry Timeout too large.")
        End If

        If ConvertUnitsToTimeout(ConnectionTimeout, CONNECTION_TIMEOUT_UNIT, connectionTimeoutSeconds) = False Then
            Throw New Exception("Stored Connection Timeout too large.")
        End If
        If ConvertUnitsToTimeout(PagingTimeout, PAGING_TIMEOUT_UNIT, pagingTimeoutSeconds) = False Then
            Throw New Exception("Stored Paging Timeout too large.")
        End If
        cfg.bluetoothConnectionEnabled = BluetoothConnectionEnabled
        cfg.passThroughEnabled = PassThroughEnabled

        ' Throws UnhandledSettingsConversionException if the stored power level has no public
        ' match. The inquiry filter getter below behaves the same way.
        cfg.bluetoothPowerLevel = BTPowerLevel

        cfg.dutAddressSource = DutAddressSource
        cfg.dutAddress = DutAddress

        cfg.maxInquiryResponses = MaxInquiryResponses
        cfg.maxInquiryTimeout = inquiryTimeoutSeconds
        cfg.inquiryFilter = InquiryFilter

        cfg.passcodeLength = PasscodeLength
        ' Only the first PasscodeLength characters form the string, leaving out the zero padding
        ' and any leftover characters in the buffer.
        cfg.passcode = New String(Passcode, 0, PasscodeLength)

        cfg.connectionTimeout = connectionTimeoutSeconds
        cfg.pagingTimeout = pagingTimeoutSeconds
        cfg.pairingEnabled = PairingEnabled

        cfg.allowDutInitiatedConnection = AllowDutInitiatedConnection
    End Sub

End Class
