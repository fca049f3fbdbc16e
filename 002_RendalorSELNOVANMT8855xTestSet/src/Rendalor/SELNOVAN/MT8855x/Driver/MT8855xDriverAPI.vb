Option Strict On
Option Explicit On

Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports System.Runtime.InteropServices

Namespace Global.Rendalor.SELNOVAN.MT8855x.Driver


#Region "Definition of the 8855x Driver Data Structures"

    ' ====================================================================================================
    '                               Definitions for the 8855x Driver class
    ' ----------------------------------------------------------------------------------------------------

    Friend NotInheritable Class MT8855xDriverAPI

        ' ----------------------------------------------------------------------------------------------------
        '                                       AUDIO TEST SET API - CONSTANTS
        ' ----------------------------------------------------------------------------------------------------
#Region "CONSTANTS (MT8855x Driver)"

        ' ----------------------------------------------------------------------------------------------------
        '                                   COMMONLY USED STRING SIZES (bytes)
        ' ----------------------------------------------------------------------------------------------------
        ' ----------------------------------------------------------------------------------------------------
        '     NOTE:  These constants can be used when declaring the variable length USB buffers.  In VB6 the
        '            size is also recorded at this time using the "* VariableBufferSize" syntax.  The controls
        '            are named Var_BufferSize_xxxx.  Unfortunately in .NET the buffer size has to be set by a
        '            control holding a hardcoded value.  The Set_BufferSize_xxxx controls are used for setting
        '            the buffer size using these constants in the .NET version of the control.
        ' ----------------------------------------------------------------------------------------------------

        Public Const MAX_DISCOVERED_DEVICES As UInteger = 8        ' number of 8855x devices that can be recorded 
        ''' <summary>
        ''' LookForTestSets sizes its result array by this constant, not by MAX_DISCOVERED_DEVICES,
        ''' so allocate 25 DevIdInfo entries for it. Every testSetIndex argument is a Byte, which
        ''' holds any index in this range.
        ''' </summary>
        Public Const MAX_CONTROLLED_TEST_SETS As UInteger = 25     ' the maximum number of boxes that can be opened

        ''' <summary>
        ''' &amp;H104 is 260, the Windows MAX_PATH limit, which includes the terminating null.
        ''' </summary>
        Public Const MAX_PATH_LEN As UInteger = &H104                ' maximum length of a file path 4 + 256 (bytes)

        ''' <summary>
        ''' Char fields and Char arrays marshal as one-byte ANSI characters, because neither the
        ''' structures nor the DllImport attributes set a CharSet. That is why the lengths in this
        ''' block are also byte counts. PRODUCT_LEN evaluates to 23 and fixes the width of
        ''' DevIdInfo.product, so changing it moves the serialNumber and codeType offsets in every
        ''' DevIdInfo the DLL writes.
        ''' </summary>
        Public Const PRODUCT_LEN As UInteger = 24 - 1                ' product name length is 24 but we always expect the last BYTE to be a terminator null character therefore decrement the length by one
        ''' <summary>
        ''' This gives eight elements: seven characters plus the terminator. DevIdInfo.serialNumber,
        ''' the serialNumber buffer of ReadTestSetId and SetSerialNum all take their width from
        ''' here, so changing it changes all three.
        ''' </summary>
        Public Const SERIAL_NUM_STR_LEN As UInteger = 7 + 1            ' serial number string  7 characters + 1 null character  (bytes)
        ''' <summary>
        ''' This gives eight elements, used for the model buffers of ReadTestSetId and SetModelType.
        ''' </summary>
        Public Const MODEL_STR_LEN As UInteger = 7 + 1              ' serial number string  7 characters + 1 null character  (bytes)
        ''' <summary>
        ''' This gives nineteen elements. The constant is shared by GetDllVersion,
        ''' ReadBootloaderVersion, SetSystemVersion and the three version buffers of ReadTestSetId.
        ''' Allocate each of those Char arrays with at least this many elements, because an array
        ''' parameter is marshalled at the length of the managed array the caller passes.
        ''' </summary>
        Public Const VERS_NUM_STR_LEN As UInteger = 18 + 1            ' version number string 18 characters + 1 null character  (bytes)
        ''' <summary>
        ''' This gives fifteen elements for the text form of the test set's own address from
        ''' ReadTestSetId. Inquiry and DUT addressing use the binary BluetoothAddr instead.
        ''' </summary>
        Public Const BLUETOOTH_ADDR_STR_LEN As UInteger = 14 + 1      ' Bluetooth address string consists of 14 hex digits + 1 null character (bytes)
        ''' <summary>
        ''' This gives twenty-one elements for the friendly name returned by ReadInqName.
        ''' </summary>
        Public Const FRIENDLY_NAME_STR_LEN As UInteger = 20 + 1       ' Bluetooth name string consists of 20 hex digits + 1 null character (bytes)
        ''' <summary>
        ''' This gives seventeen elements, the fixed size of the passkey buffer for
        ''' SetPairingPassKey. The separate length argument of that call says how many of them are
        ''' used.
        ''' </summary>
        Public Const PASSKEY_STR_LEN As UInteger = 16 + 1             ' maximum length of hex pass key string in bytes = 16 + 1 for the null terminator (bytes)
        ''' <summary>
        ''' This gives 101 elements for SendAtCommandToDut. That call takes no length argument, so
        ''' only the terminating null inside this buffer marks where the command ends.
        ''' </summary>
        Public Const AT_CMD_STR_LEN As UInteger = (100 + 1)           ' maximum length of String AT commands is 100 + 1 (bytes)

        ' ====================================================================================================
        '                                    FFT CONSTANTS
        ' ----------------------------------------------------------------------------------------------------

        Public Const MAX_FFT_RESULTS As UInteger = 128                ' maximum number of the FFT bin data is 128 
        ''' <summary>
        ''' This sets the width of the fixed lists in FreqRespMeasCfg, ThdPlusNVsFreqMeasCfg and
        ''' ThdPlusNVsLevelMeasCfg: 201 UInt16 values, or 402 bytes of each marshalled structure.
        ''' Their count fields are Bytes and could express up to 255, so keep the counts at or below
        ''' this value.
        ''' </summary>
        Public Const MAX_GRAPH_MEAS_POINTS As UInteger = 201          ' maximum number of test points for a graph measurement

        ' ====================================================================================================
        '                                EVENT AND COMMS ERROR CONSTANTS
        ' ====================================================================================================

        Public Const MAX_NUM_USB_EVENTS As UInteger = 20             ' maximum number of USB events in a record read

        ' ====================================================================================================
        '                            XML SOUND FILE BLOCK PARAMETER CONSTANTS
        ' ====================================================================================================

        ' XML Channel constants
        Public Const NUM_CHANS As UInteger = 2                       ' number of audio channels
        ''' <summary>
        ''' The per-channel result arrays from ReadMeasurementData and
        ''' ReadCurrentOutputRangeSettings are NUM_CHANS (2) long.
        ''' </summary>
        Public Const LEFT_INDEX As UInteger = 0                       ' array index value for left channel data
        Public Const RIGHT_INDEX As UInteger = 1                       ' array index value for right channel data
        ''' <summary>
        ''' Mono data shares slot 0 with the left channel, so a mono reading sits where a stereo
        ''' left reading would.
        ''' </summary>
        Public Const MONO_INDEX As UInteger = 0                       ' array index value for mono channel data

        ' ====================================================================================================
        '                            ADDITIONAL USB COMMAND CONSTANTS
        ' ====================================================================================================

        ' 8855x Digital Files
        Public Const MAX_FLASH_DATA As Byte = 16                      ' Maximum length of data per record

        ''' <summary>
        ''' SetLcdContrast and GetLcdContrast use the range 1 to 10, with 5 as the middle. These
        ''' Integer literals narrow to Byte under Option Strict only because each constant value
        ''' fits in a Byte.
        ''' </summary>
        Public Const LCD_CONTRAST_MIN As Byte = 1I
        Public Const LCD_CONTRAST_MAX As Byte = 10I
        Public Const LCD_CONTRAST_MID As Byte = 5I
        ''' <summary>
        ''' This equals LCD_CONTRAST_MAX because the scale starts at 1, not 0. A zero-based loop
        ''' over the levels needs an offset of LCD_CONTRAST_MIN.
        ''' </summary>
        Public Const LCD_CONTRAST_NUM_LEVELS As Byte = 10I

        ' output range scaling factors
        Friend Const OUTPUT_DAC_ATTEN_SCALING As Single = 10.0F
        ''' <summary>
        ''' A Single holds whole numbers exactly only up to 16,777,216. A raw UInteger resonator
        ''' gain above that loses its lowest digits once it is converted to Single for use with this
        ''' factor.
        ''' </summary>
        Friend Const RESONATOR_GAIN_SCALING As Single = 1000000.0F

#End Region

        ' ----------------------------------------------------------------------------------------------------
        '                                       AUDIO TEST SET API - STRUCTURES
        ' ----------------------------------------------------------------------------------------------------
#Region "STRUCTURES (MT8855x Driver)"

        ''' <summary>
        ''' This gives fifteen elements for the password buffer of every manufacturing call below:
        ''' 14 characters and the terminator. The constant is Private yet appears in Public
        ''' signatures, which compiles because attribute arguments are fixed at compile time.
        ''' </summary>
        Private Const MANUF_SUPPORT_PWD_LEN As UInteger = 15 ' 14 characters + 1 terminator will cover all the manufacturers passwords (do not include terminator length)

        ''' <summary>
        ''' This is the binary Bluetooth device address. VB structures default to sequential layout,
        ''' so it marshals as 8 bytes: lap at offset 0, uap at 4, one padding byte, and nap at 6.
        ''' SetDutAddress passes all 8 bytes by value, and reordering the fields changes those
        ''' offsets. A 48-bit BD_ADDR splits into NAP (16 bits), UAP (8 bits) and LAP (24 bits). For
        ''' 12:34:56:78:9A:BC, nap is &amp;H1234, uap is &amp;H56 and lap is &amp;H789ABC.
        ''' </summary>
        Public Structure BluetoothAddr
            ''' <summary>
            ''' Only the low 24 bits belong to the address. The top byte of this UInteger has no
            ''' place in a BD_ADDR.
            ''' </summary>
            Dim lap As UInteger                                   ' BD addr LAP
            Dim uap As Byte                                       ' BD Addr UAP
            Dim nap As UInt16                                     ' BD addr NAP
        End Structure


        ' ----------------------------------------------------------------------------------------------------
        '                      STRUCTURES USED TO HOLD THE AUDIO SAMPLE DATA AND MEASUREMENT RESULT DATA
        ' ----------------------------------------------------------------------------------------------------

        ' ----------------------------------------------------------------------------------------------------
        '      NOTE:  Calibration routines use int32, fft data is a 4-byte floating point array (single)
        ' ----------------------------------------------------------------------------------------------------

        ' ----------------------------------------------------------------------------------------------------
        '        DEVICE DISCOVERY INFORMATION STRUCTURE
        ' ----------------------------------------------------------------------------------------------------
        ' Notes on 
        '
        ' 1./ This is a second generation product which will pass over a text string instead of the Scheme 1
        '     pre-conversion of text to binary format by Mid-layer Manager.  i.e.binary number and text number
        '     equivalents will no longer be interchangeable.  The structure without product can still be used
        '     when declaring an array without product if we need an optimum size reduction.
        '
        ' 2./ Avoid introducing a term control into the device vars using a /n character in the name of the
        '     first element
        ' ----------------------------------------------------------------------------------------------------

        Public Enum CodeType As Byte                            ' first.vb data type is always a byte 
            ''' <summary>
            ''' The enum is As Byte, so codeType takes one byte at the end of DevIdInfo. A VB enum
            ''' field does not restrict its value, so any other byte the DLL writes arrives
            ''' unchanged. Use Enum.IsDefined or compare against these members before relying on it.
            ''' </summary>
            BootCode = &H42                                     ' &H42 = ASCII code for "B"
            MainCode = &H4D                                     ' &H4D = ASCII code for "M"
        End Enum

        ''' <summary>
        ''' This is one entry of the LookForTestSets result. As declared it marshals as follows:
        ''' valid is a 4-byte BOOL at offset 0, product takes 23 bytes from offset 4, serialNumber
        ''' takes 8 bytes from offset 27, and codeType is 1 byte at offset 35, for 36 bytes in all.
        ''' The structure holds a Boolean and character arrays, so it is not blittable, and each
        ''' array element is copied back after the call rather than pinned.
        ''' </summary>
        Public Structure DevIdInfo                              ' Device Discovery variable length string with known terminator character for ease of checking!
            ''' <summary>
            ''' UnmanagedType.Bool is the 4-byte Win32 BOOL, and any nonzero value reads back as
            ''' True.
            ''' </summary>
            <MarshalAs(UnmanagedType.Bool)>
            Dim valid As Boolean                                  ' at the moment product control used only to prove code running
            ''' <summary>
            ''' ByValArray embeds the characters in the structure instead of pointing to them. The
            ''' text ends at the first null character, so cut it there before turning the array into
            ''' a String.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=PRODUCT_LEN)>
            Dim product() As Char
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=SERIAL_NUM_STR_LEN)>
            Dim serialNumber() As Char
            Dim codeType As CodeType                              ' code type of serial number (control for first element included because can't use enum in array control)
        End Structure

        ' ----------------------------------------------------------------------------------------------------
        '            SERIES OF DUT AUDIO MEASUREMENT STRUCTURES
        ' ----------------------------------------------------------------------------------------------------
        ' Notes on DUT measurements
        '
        ' 1./ Expect a series of structures, one for each of the expected measurement types.  Elements may be 
        '     optional because they are not required depending on the measurement type.  Apparently the MMI
        '     handles these optional elements by sending them using default values.
        '
        ' 2./ Demonstrate the measurements available using generic comments and then provide more specific
        '     information within the structures as reminders for the input arguments.
        ' ----------------------------------------------------------------------------------------------------

        ' ----------------------------------------------------------------------------------------------------
        '                                MEASUREMENT IDENTITIES
        ' ----------------------------------------------------------------------------------------------------

        Public Enum MeasId
            ''' <summary>
            ''' Values are assigned in order from Level at 0 to Pesq at 10, and SetMeasurementState
            ''' passes them as 4-byte integers. Inserting a member anywhere except the end renumbers
            ''' everything after it.
            ''' </summary>
            Level = &H0                             ' level measurement on left and right channels
            ThdPlusN                                ' Thd plus N measurement on left and right channels
            Thd                                     ' Thd measurement on left and right channels
            Sinad                                   ' Sinad measurement on left and right channels
            StereoSeparation                        ' stereo separation measurement for specified channel
            StereoPhase                             ' stereo phase measurement for specified channel
            FreqResponse                            ' frequency response measurements at numerous test points
            Fft                                     ' fully numerical and/or graphical fft results
            ThdPlusNVsLevel                         ' Thd plus N measurement at nominated frequency vs level over range of levels
            ThdPlusNVsFreq                          ' Thd plus N measurement at nominated level vs frequency over range of frequencies
            Pesq                                    ' Requires a standard sample.Wav file transferred from a comms sample.Wav file set recorded on an 8960 Service Processor 
        End Enum

        ' ----------------------------------------------------------------------------------------------------
        '                                  MEASUREMENT UNITS
        ' ----------------------------------------------------------------------------------------------------

        Public Enum MeasUnits
            ''' <summary>
            ''' dB is 0 and Percent is 1 in the units field of the THD, THD+N and graph
            ''' configuration structures.
            ''' </summary>
            dB = &H0                                ' measurements are in dB
            Percent                                 ' measurements are in percent

        End Enum

        ' ----------------------------------------------------------------------------------------------------
        '                      MEASUREMENT MODES (Single shot and continuous)
        ' ----------------------------------------------------------------------------------------------------

        Public Enum MeasMode

            ''' <summary>
            ''' Continuous is 0 and Singleshot is 1. SetSingleShotMeasCount supplies the count used
            ''' in Singleshot mode.
            ''' </summary>
            Continuous = &H0                        ' Selected measurements are run in a continuous loop
            Singleshot                              ' Selected measurements are run a single time, the number supplied with each command

        End Enum

        ' ----------------------------------------------------------------------------------------------------
        '             AUDIO TEST SET CHANNEL ASSIGNMENTS
        ' ----------------------------------------------------------------------------------------------------

        Public Enum AudioChan

            ''' <summary>
            ''' Left is 0 and Right is 1, the same numbers as LEFT_INDEX and RIGHT_INDEX.
            ''' StereoSeparationMeasCfg.channel takes this value.
            ''' </summary>
            Left = &H0
            Right

        End Enum

        ' ----------------------------------------------------------------------------------------------------
        '             AUDIO INPUT, OUTPUT AND MONITOR SETTINGS
        ' ----------------------------------------------------------------------------------------------------

        Public Enum AnalogueInType
            ''' <summary>
            ''' InputOff, OutputOff and MonitorOff are all 0, so a zero-initialised setting of any
            ''' of these types means off.
            ''' </summary>
            InputOff = &H0
            Microphone
            LineIn
        End Enum

        Public Enum AnalogueOutType
            OutputOff = &H0
            Speaker
            LineOut
        End Enum

        Public Enum AnalogueAudioType
            MonoOneSpeaker = &H0
            MonoTwoSpeakers
            Stereo
        End Enum

        ''' <summary>
        ''' kHz48 is 0 and kHz44_1 is 1. The same enum drives both SetAnalogueAudioSamplingFrequency
        ''' and SetA2dpSamplingFreq.
        ''' </summary>
        Public Enum SamplingFreq
            kHz48 = &H0
            kHz44_1
        End Enum

        Public Enum AudioMonitorSrc
            MonitorOff = &H0
            AudioIn
            AudioOut
            RxBluetooth
            TxBluetooth
        End Enum

        Public Enum AudioTestSetDevFn
            Generator = &H0
            Analyser
        End Enum

        ''' <summary>
        ''' DutMicrophone is 0, DutOneSpeaker 1 and DutTwoSpeaker 2. SetDutInput and ChangeDutVolume
        ''' both take this enum.
        ''' </summary>
        Public Enum DutPart
            DutMicrophone = &H0
            DutOneSpeaker
            DutTwoSpeaker
        End Enum

        Public Enum VolDirection
            Down = &H0
            Up
        End Enum

        ' ----------------------------------------------------------------------------------------------------
        '             SPEAKER AND MICROPHONE CALIBRATION
        ' ----------------------------------------------------------------------------------------------------

        Public Enum CalibrationType
            ''' <summary>
            ''' Speaker is 0 and Microphone is 1, as passed to SetCalData and
            ''' SetSpeakerMicrophoneCalibrationEnabled.
            ''' </summary>
            Speaker = &H0
            Microphone
        End Enum

        ''' <summary>
        ''' This is one point of a calibration table. It marshals as 8 bytes: Frequency at offset 0,
        ''' two padding bytes, then Response at offset 4. SetCalData sends the managed array as it
        ''' is, with NumRecords as a separate count, so NumRecords must not exceed calData.Length.
        ''' The structure is blittable, so the array is pinned rather than copied.
        ''' </summary>
        Public Structure CalibrationData
            Dim Frequency As UInt16                               ' calibration point frequency
            Dim Response As Integer                               ' response at the calibration point
        End Structure

        ' ----------------------------------------------------------------------------------------------------
        '             BLUETOOTH SETTINGS
        ' ----------------------------------------------------------------------------------------------------

        Public Enum BluetoothInquiryFilter
            AllDevices = &H0
            AudioVideo
            Telephony
        End Enum

        ''' <summary>
        ''' The values run from A2dp at 0 to ScoEscoOnly at 3.
        ''' </summary>
        Public Enum BluetoothProfile
            A2dp = &H0
            Headset
            HandsFree
            ScoEscoOnly
        End Enum

        ''' <summary>
        ''' OverAir is 0 and Cable is 1. SetRfAtten and StoreRfAtten also take this enum as their
        ''' level argument.
        ''' </summary>
        Public Enum BluetoothPwrLevel
            OverAir = &H0
            Cable
        End Enum

        Public Enum A2dpProfileRole
            Sink = &H0
            Source
        End Enum

        Public Enum HeadsetHandsFreeProfileRole
            AudioGateway = &H0
            Device
        End Enum

        ''' <summary>
        ''' The values run from Hv1 at 0 to Edr3Ev5 at 9. SetScoType sends a packet type together
        ''' with a ScoVoiceSetting in one call.
        ''' </summary>
        Public Enum ScoPacketType
            Hv1 = &H0
            Hv2
            Hv3
            Ev3
            Ev4
            Ev5
            Edr2Ev3
            Edr3Ev3
            Edr2Ev5
            Edr3Ev5
        End Enum

        Public Enum ScoVoiceSetting
            Cvsd = &H0
            uLaw
            ALaw
        End Enum

        ' ----------------------------------------------------------------------------------------------------
        '             LCD CONTRAST CALIBRATION POINTS
        ' ----------------------------------------------------------------------------------------------------

        Public Enum LcdContrastCalPoint
            ''' <summary>
            ''' Top is 0, Middle 1 and Bottom 2: the three points used by
            ''' StoreLcdContrastDacCalValue and ReadLcdContrastDacCalValue.
            ''' </summary>
            Top = &H0
            Middle
            Bottom
        End Enum

        ' ----------------------------------------------------------------------------------------------------
        '                      USB COMMAND TRANSACTION COMPLETION STATUS
        ' ----------------------------------------------------------------------------------------------------
        '
        ' 0  = successful completion of USB command transaction
        ' >0 = failure identifier
        '
        ' NOTE:  Please don't use the value of 256 for any other fault id as that number is reserved for dealing
        '        with operating system errors as handled in this code.
        ' ----------------------------------------------------------------------------------------------------

        Public Enum UsbCmdStatusCode As UInt16

            ''' <summary>
            ''' The enum is declared As UInt16, so every DLL function that returns it is read as a
            ''' 16-bit value. The members after Success are numbered implicitly from
            ''' TestSetDataInvalid at 1 to Bc05CommsTimedOut at 13. A new code therefore belongs
            ''' after Bc05CommsTimedOut, or every later code shifts.
            ''' </summary>
            Success = &H0                                           ' this is the USB transaction status code representing either the comms processor or the system processor has completed the requested operation successfully

            ' comms processor fault identifiers

            TestSetDataInvalid                                      ' specified device data in the TestSets array is not valid
            TestSetNotConnected                                     ' specified test set has not been connected
            ''' <summary>
            ''' GetStoredSystemError reads the stored operating system error code that goes with
            ''' this status.
            ''' </summary>
            SystemError                                             ' a system call has returned unknown error value
            CommandIdMismatch                                       ' USB packet command identifier field value is not valid
            TransactionIdMismatch                                   ' USB packet transaction identifier field value does not equate with the one anticipated
            TxLengthIncorrect                                       ' USB packet transmission length in field does not match the actual number of bytes sent
            RxLengthIncorrect                                       ' USB packet receive length in field does not match the actual number of bytes returned
            InvalidPassword                                         ' invalid password supplied at manufacturing level
            UsbNotAvailable                                         ' the USB device is not open (tx/rx failure on main USB interface)
            UsbTxTimeout                                            ' the transmission of data to the 8855x device timed out
            UsbRxTimeout                                            ' the reception of data from the 8855x device timed out
            DriverDllMissing                                        ' driver dll userlib.dll missing (20 Mar 2012 - not used)
            Bc05CommsTimedOut                                       ' The event is reported as stopped when the measurement has been stopped because the comms processor has found no data to report

            ' system processor fault identifiers
            ' these fault codes are sent by the 8855x device as part of the GetMeasResult, ReadMeasData, SetAnalogueInputBasedParams and SendAudioSamples commands

            Failure = &HFFFF                                        ' must be an unsigned value fixed to max UInt16 by default - put this after other values because it both fails the command and the transaction
            ' ----------------------------------------------------------------------------------------------------

        End Enum

        ' ----------------------------------------------------------------------------------------------------
        '
        '                        EVENTS, STATUS CODES AND COMMS STATUS VALUES
        '
        ' Comms statuses represent a comms level issue or failure that needs to be resolved by the user
        ' in the control application and then started with a start initialisation operation event when that fault
        ' is cleared
        '
        ' Measurement control events are sent when by the comms processor when a measurement is started or
        ' stopped by the user.  This event type makes sure that the end user is able to recognise that a
        ' measurement has stopped and allows the developer to reset controls in the end user interface
        ' so that it does not exhibit unusual behaviour. It should be noted that the comms processor places a
        ' limit on how long it waits for the system processor to report back that it has stopped a requested
        ' ongoing measurement and will automatically reset the system ready for a new measurement request
        ' if the clean up time expires.
        ' ----------------------------------------------------------------------------------------------------

        Public Enum UsbEventId
            ''' <summary>
            ''' The values are numbered implicitly from 0 (InquiryProgress) to 25
            ''' (PesqManualCalibrationStopped), and these numbers arrive in AudioTestSetEvent.id.
            ''' Inserting a member before PesqManualCalibrationStopped renumbers every later event,
            ''' so add new IDs after it.
            ''' </summary>
            InquiryProgress = &H0                                   ' updated inquiry result available
            PairingComplete                                         ' response to set BC05 connectable mode sent
            UnpairingComplete                                       ' response to unpairing event sent
            ConnectionComplete                                      ' as the response to a DUT initiated connection
            DisconnectionComplete                                   ' response to disconnect from DUT or disconnect caused by inactivity timeout
            BluetoothConnectionFailed                               ' response to connect from DUT sent
            ATCommandComplete                                       ' response to AT command event received from BT RadioCBase
            SpeakerCalibrationComplete                              ' response to speaker vol level event received - NOT_USED
            MeasurementDataAvailable                                ' indicates the audio input measurement data is available for transfer to the control PC
            Bc05ConnectionTimeOut                                   ' indicates timeout of connection BC05 side
            MeasurementsStopped                                     ' indicates the measurements have been requested to stop by the comms processor and are now halted
            ProfileConfigurationComplete                            ' indicates to the user that a Bluetooth profile has been set successfully by the system processor (added on 29 Sep 2010)
            CallAlert                                               ' indicates to the user that an A2DP, HFP or HSP this is a request from the user side
            AnalogueOutputLevellingStatus                           ' status report on whether the automatic leveller either working, complete or failed
            DutConnectionRequestReceived                            ' indicates to the user that a Bluetooth connection request has been received from the DUT (actioned on 1st JUL 2011)
            MeasurementRoundComplete                                ' indicates that a full set of measurements for the current round have been completed
            PassThroughCalibrationComplete                          ' indicates the speaker/microphone calibration has been completed
            MeasurementsStarted                                     ' indicates the measurements have been started by the system processor
            ReadyForAudioSamples                                    ' indicate the driver can now prepare for audio sample transfers (new event added 26 May 2011)
            AudioSamplesAvailable                                   ' indicate the audio sample data is available for transfer to control PC (function changed from MeasurementDataAvailable with added event 26th May 2011)
            StartPesqMeasurement                                    ' indicate the PESQ standard sample set needs to be transfered from the control PC to the 8855x to perform a measurement (added on 26th May 2011)
            AudioStreamCorrupt                                      ' generated by the finish receive data transfer to indicate there is no means of knowing whether the correct data set and number of samples have been successfully transferred (added on 26th May 2011)
            PesqAutoCalibrationComplete                             ' indicates the PESQ automatic calibration process has completed
            PesqAutoCalibrationStopped                              ' indicates the PESQ automatic calibration process has stopped
            PesqManualCalibrationComplete                           ' indicates the PESQ manual calibration process has completed
            PesqManualCalibrationStopped                            ' indicates the PESQ manual calibration process has stopped

            ''' <summary>
            ''' The enum is a 4-byte Integer, so this value is 65535, not -1.
            ''' </summary>
            LastEventId = &HFFFF                                     ' must be an unsigned value fixed to max UInt16 by default - put this at the end of the ID's

        End Enum

        ' ----------------------------------------------------------------------------------------------------
        ' EVENT PARAMETERS
        ' ----------------------------------------------------------------------------------------------------

        ' ----------------------------------------------------------------------------------------------------
        '
        '                                  EVENT STATUS CODES
        '
        ' ----------------------------------------------------------------------------------------------------

        Public Enum UsbEventStatusCode As Integer

            ' success, non-fatal status codes continue to allow the test to continue
            ' event status codes to be ignored apart from unlevel oscillator and low input levels

            EvSuccess = &H0

            ' Inquiry and Pairing response event errors
            EvInqAddrAvailable = &H1
            ''' <summary>
            ''' The inquiry codes run from 1 (EvInqAddrAvailable) to 7 (EvInqCancelled). Each later
            ''' group restarts its numbering, so a number's meaning depends on the event it arrived
            ''' with. Read statusCode only together with AudioTestSetEvent.id.
            ''' </summary>
            EvInqNameAvailable
            EvInqComplete
            EvInqNameStarted
            EvInqNameComplete
            EvInqTimeout
            EvInqCancelled

            ''' <summary>
            ''' This group restarts at 1, so EvPairCmpltTimeout has the same value as
            ''' EvInqAddrAvailable, EvDisconnCmpltTimeout, EvUnlevelled, EvGeneralSampleSet,
            ''' EvTxCorrupt and EvCallAlertAnswerTheCall. Enum.ToString and the debugger show only
            ''' one of the names that share a value, and it may not be the one meant, so decide on
            ''' AudioTestSetEvent.id before naming a status.
            ''' </summary>
            EvPairCmpltTimeout = &H1
            EvPairCmpltAuthenticationFailed

            ' Pairing response event errors
            EvConnCmpltConnectNoAudio = &H0
            ''' <summary>
            ''' The connection group starts at 0 with EvConnCmpltConnectNoAudio, the same value as
            ''' EvSuccess, and runs to EvConnCmpltPageTimeout at 10. A connection without audio and
            ''' a plain success cannot be told apart by statusCode alone.
            ''' </summary>
            EvConnCmpltConnectWithAudio
            EvConnCmpltTimeout
            EvConnCmpltHostTimeout
            EvConnCmpltAuthenticationFailed
            EvConnCmpltUnsupportedProfileFailed
            EvConnCmpltUnsupportedPacketTypeFailed
            EvConnCmpltUnsupportedAirCodeFailed
            EvConnCmpltAirCodeRejectionFailed
            EvConnCmpltRejected
            EvConnCmpltPageTimeout

            ' Disconnection response discriminators
            EvDisconnCmpltTimeout = &H1

            ' BC125 unlevelled 1kHz oscillator response discriminators
            EvUnlevelled = &H1
            EvLoadLow

            ' MT8855A retry after timeout
            EvGeneralSampleSet = &H1
            EvLastSampleSet

            EvTxCorrupt = &H1
            EvRxCorrupt

            ' Call Alert Event status state discriminators
            EvCallAlertAnswerTheCall = &H1
            EvCallAlertCallAnswered

            ''' <summary>
            ''' The enum is As Integer, so &amp;HFFFF here is 65535, not -1. A status that arrives
            ''' as -1 does not match this member.
            ''' </summary>
            EvFailure = &HFFFF
            ' ----------------------------------------------------------------------------------------------------

        End Enum

        ' ----------------------------------------------------------------------------------------------------
        '
        '                                  EVENT STRUCTURES
        '
        ' ----------------------------------------------------------------------------------------------------

        Public Structure AudioTestSetEvent
            ''' <summary>
            ''' Both fields marshal as 4-byte integers, because UsbEventId has no As clause and
            ''' UsbEventStatusCode is As Integer, so each event is 8 bytes. ReadEvents fills up to
            ''' MAX_NUM_USB_EVENTS of them, which is 160 bytes.
            ''' </summary>
            Dim id As UsbEventId                         ' event group identity
            ''' <summary>
            ''' The value has meaning only relative to id, because the status groups overlap
            ''' numerically.
            ''' </summary>
            Dim statusCode As UsbEventStatusCode            ' event status code
        End Structure

        ' ----------------------------------------------------------------------------------------------------
        '                                   MEASUREMENT ENABLED STATES
        ' ----------------------------------------------------------------------------------------------------

        Public Enum BinaryState
            ''' <summary>
            ''' OffState is 0 and OnState is 1. Every configuration structure carries this as a
            ''' 4-byte integer, not as a BOOL.
            ''' </summary>
            OffState = &H0
            OnState

        End Enum

        ' ----------------------------------------------------------------------------------------------------
        '  INDIVIDUAL MEASUREMENT TYPE SETTINGS STRUCTURES
        ' ----------------------------------------------------------------------------------------------------

        ' STEREO SEPARATION MEASUREMENTS
        Public Structure StereoSeparationMeasCfg                                   ' configure the stereo separation measurement
            ''' <summary>
            ''' The layout is channel at offset 0, avgState at 4 and avgNum at 8, padded to 12
            ''' bytes.
            ''' </summary>
            Dim channel As AudioChan                                ' channel for which stereo separation ratio is to be measured. 
            Dim avgState As BinaryState                             ' averaging state of the measurement
            ''' <summary>
            ''' This is a Byte, so 0 to 255. The value is sent whatever avgState holds.
            ''' </summary>
            Dim avgNum As Byte                                     ' number of averages
        End Structure

        Public Structure StereoSeparationMeasResult                                      ' structure of Stereo Separation measurement result
            ''' <summary>
            ''' The value is in hundredths of a dB, so 1234 is 12.34 dB and -650 is -6.50 dB. Divide
            ''' by 100 in floating point, because integer division drops the fraction.
            ''' </summary>
            Dim value As Integer                                  ' holds measurement result in 0.01dB
            'NOTE:channel for which results availabe in which array location is dependent on the channel parameter value
        End Structure

        ' STEREO PHASE MEASUREMENTS
        Public Structure StereoPhaseMeasCfg                                   ' configure the Stereo phase measurement
            Dim avgState As BinaryState                             ' averaging state of the measurement
            Dim avgNum As Byte                                     ' number of averages
        End Structure

        Public Structure StereoPhaseMeasResult                                      ' structure of Stereo phase measurement result
            Dim value As Integer                                  ' holds measurement result in 0.01dB
            'NOTE:channel for which results availabe in which array location is dependent on the channel parameter value
        End Structure

        ' THD MEASUREMENTS
        ' THD - harmonic componenets storage array
        Public Structure ThdMeasCfg                                   ' configure the Thd measurement parameters
            ''' <summary>
            ''' The layout is harmonicSelection at offset 0, numHarmonics at 4, units at 8, avgState
            ''' at 12 and avgNum at 16, for 20 bytes.
            ''' </summary>
            Dim harmonicSelection As ParamSelection                 ' harmonic selected automatically or 2,3,4,5,6,7 for harmonic selected manually (corresponds to LE command to measure selected harmonic)
            Dim numHarmonics As Byte                               ' number of harmonics (corresponds to MTHA nn command to measure number (2,3,...,7).harmonics
            Dim units As MeasUnits                                  ' units of the measurement in dB or percent (Sinad is always in dB) (0 or 1 respectively)
            Dim avgState As BinaryState                             ' averaging state of the measurement (Disabled/enabled) 
            Dim avgNum As Byte                                     ' number of averages (1-99) 
        End Structure

        Public Structure ThdMeasResult                                      ' structure of Thd measurement result
            Dim value As Integer                                  ' holds measurement result in 0.01dB
            'NOTE:channel for which results availabe in which array location is dependent on the channel parameter value
        End Structure

        ' THD plus N MEASUREMENTS
        ' THD + N  - noise storage array
        Public Structure ThdPlusNMeasCfg                             ' configure the Thd measurement parameters
            ''' <summary>
            ''' units and avgState take 4 bytes each and avgNum sits at offset 8, for 12 bytes.
            ''' </summary>
            Dim units As MeasUnits                                  ' units of the measurement in dB or percent (Sinad is always in dB) (0 or 1 respectively)
            Dim avgState As BinaryState                             ' averaging state of the measurement (Disabled/enabled) 
            Dim avgNum As Byte                                     ' number of averages (1-99) 
        End Structure

        Public Structure ThdPlusNMeasResult                                 ' structure of Thd + Noise measurement result
            Dim value As Integer                                  ' holds measurement result in 0.01dB
            'NOTE:channel for which results availabe in which array location is dependent on the channel parameter value
        End Structure

        ' THD plus N VERSUS LEVEL MEASUREMENTS
        Public Structure ThdPlusNVsLevelMeasCfg                      ' configure the Thd plus N vs level measurement
            ''' <summary>
            ''' The marshalled layout is freq at offset 0, units at 4, avgState at 8, avgNum at 12,
            ''' numLevels at 13 and levelList from 14 to 415, for 416 bytes.
            ''' ConfigureThdPlusNVsLevelMeas receives the whole structure by value.
            ''' </summary>
            Dim freq As UInt16                                     ' frequency at which the levels are measured
            Dim units As MeasUnits                                  ' units of the measurement in dB or percent
            Dim avgState As BinaryState                             ' averaging state of the measurement
            Dim avgNum As Byte                                     ' number of averages
            ''' <summary>
            ''' Only the first numLevels entries of levelList count. Keep this at or below 201,
            ''' although a Byte allows 255.
            ''' </summary>
            Dim numLevels As Byte                                  ' number of levels in the level list array
            ''' <summary>
            ''' Allocate levelList with exactly MAX_GRAPH_MEAS_POINTS elements before passing the
            ''' structure. The field is copied at its fixed width whatever numLevels says.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_GRAPH_MEAS_POINTS)>
            Dim levelList() As UInt16                              ' array of test levels
        End Structure

        ''' <summary>
        ''' The layout is pointNum at offset 0, two padding bytes, then the two Integer values at 4
        ''' and 8, for 12 bytes.
        ''' </summary>
        Public Structure ThdPlusNVsLevelMeasResult                   ' one result structure for each level point
            Dim pointNum As UInt16                               ' the point that the results correspond to in the levelList array
            Dim leftValue As Integer                             ' left  channel measurement value
            Dim rightValue As Integer                            ' right channel measurement value
        End Structure

        ' THD plus N VERSUS FREQUENCY MEASUREMENTS
        Public Structure ThdPlusNVsFreqMeasCfg                       ' configure the Thd plus N vs frequency measurement
            ''' <summary>
            ''' This has the same 416-byte layout as ThdPlusNVsLevelMeasCfg, with level in place of
            ''' freq and freqList in place of levelList.
            ''' </summary>
            Dim level As UInt16                                    ' level at which the frequencies are measured
            Dim units As MeasUnits                                  ' units of the measurement in dB or percent
            Dim avgState As BinaryState                             ' averaging state of the measurement
            Dim avgNum As Byte                                     ' number of averages
            ''' <summary>
            ''' Keep this at or below 201, although a Byte allows 255.
            ''' </summary>
            Dim numFreqs As Byte                                   ' number of frequencies in the frequency list array
            ''' <summary>
            ''' As with levelList, allocate MAX_GRAPH_MEAS_POINTS elements whatever numFreqs is.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_GRAPH_MEAS_POINTS)>
            Dim freqList() As UInt16                               ' array of test frequencies
        End Structure

        ''' <summary>
        ''' This has the same 12-byte layout as ThdPlusNVsLevelMeasResult.
        ''' </summary>
        Public Structure ThdPlusNVsFreqMeasResult                    ' one result structure for each frequency point
            Dim pointNum As UInt16                               ' the point that the results correspond to in the freqList array
            Dim leftValue As Integer                             ' left  channel measurement value
            Dim rightValue As Integer                            ' right channel measurement value
        End Structure

        ' SINAD MEASUREMENTS
        Public Structure SinadMeasCfg                                ' configure the Sinad measurement
            ''' <summary>
            ''' avgState is at offset 0 and avgNum at offset 4, for 8 bytes.
            ''' </summary>
            Dim avgState As BinaryState                             ' averaging state of the measurement
            Dim avgNum As Byte                                     ' number of averages
        End Structure

        Public Structure SinadMeasResult                                    ' structure of Sinad measurement result
            Dim value As Integer                                  ' holds measurement result in 0.01dB
            'NOTE:channel for which results availabe in which array location is dependent on the channel parameter value
        End Structure

        ' FREQUENCY RESPONSE MEASUREMENTS AND COMBINED SUBSIDIARY MEASUREMENT RESULTS
        Public Structure FreqRespMeasCfg                                  ' configuration preamble structure for the variable length frequency response message (data length = (17 + 1) + MAX_GRAPH_MEAS_POINTS = 218)
            ''' <summary>
            ''' As declared, measType and avgState are 4-byte integers. The marshalled structure is
            ''' therefore measType at offset 0, refFreq at 4, avgState at 8, avgNum at 12, numFreqs
            ''' at 13 and freqList from 14, for 416 bytes in all. Reordering or retyping any field
            ''' changes what ConfigureFreqResponseMeas receives.
            ''' </summary>
            Dim measType As FreqRespMeasType                        ' type of frequency response measurement (types of measurement = Absolute = 0 or Relative = 1)
            Dim refFreq As UInt16                                  ' Reference frequency for relative measurements in Hz
            Dim avgState As BinaryState                             ' state of averaging feature for frequency response measurement (disabled = 0 or enabled = 1)
            Dim avgNum As Byte                                     ' number of averages for all measurement frequencies (range = 1 - 99)
            ''' <summary>
            ''' Keep this at or below MAX_GRAPH_MEAS_POINTS, although a Byte allows up to 255. Only
            ''' the first numFreqs entries of freqList count.
            ''' </summary>
            Dim numFreqs As Byte                                   ' number of frequencies in the frequency list array
            ''' <summary>
            ''' Allocate freqList with exactly MAX_GRAPH_MEAS_POINTS elements before passing the
            ''' structure. A ByValArray field is copied at its declared width, so a shorter array
            ''' cannot be marshalled and the unused trailing entries are still sent.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_GRAPH_MEAS_POINTS)>
            Dim freqList() As UInt16                               ' array of test frequencies (range 20Hz to 20kHz) - Turning off Option for this
        End Structure

        ' one measurement data result structure for each frequency point
        Public Structure FreqRespMeasResult                                 ' combined structure because only have 4 elements.  Relevant channel data determined by the channel selection
            ''' <summary>
            ''' The layout is pointNum, two padding bytes, then the two Integer values, for 12
            ''' bytes.
            ''' </summary>
            Dim pointNum As UInt16                               ' the point that the results correspond to in the ascending order freqList array
            Dim leftValue As Integer                             ' left  channel measurement value in dB*10e-2
            Dim rightValue As Integer                            ' right channel measurement value in dB*10e-2
        End Structure

        ''' <summary>
        ''' Absolute is 0 and Relative is 1. VB does not require this to be declared before the
        ''' structure that uses it.
        ''' </summary>
        Public Enum FreqRespMeasType                      ' frequency response measurement type
            Absolute = &H0                          ' measurement type = absolute value of the set at the specified measurement frequency selection
            Relative                                ' measurement type = relative to some reference value or set measurement parameter
        End Enum

        ' GENERAL LEVEL MEASUREMENT SUBSIDIARY CONFIGURATION AND RESULT STRUCTURES
        Public Enum LevelMeasMode
            Sequential = &H0           ' Default state
            Multitone                  ' Multiple tones at the same time
        End Enum

        ''' <summary>
        ''' measMode and the four state fields take 4 bytes each (offsets 0 to 19). freq1 to freq4
        ''' are UInt16 values at 20, 22, 24 and 26, avgState is at 28 and avgNum at 32, padded to 36
        ''' bytes.
        ''' </summary>
        Public Structure LevelMeasCfg
            Dim measMode As LevelMeasMode
            ''' <summary>
            ''' Each freqNState goes with freqN, and all four frequencies are sent whatever their
            ''' state.
            ''' </summary>
            Dim freq1State As BinaryState
            Dim freq2State As BinaryState
            Dim freq3State As BinaryState
            Dim freq4State As BinaryState
            Dim freq1 As UInt16
            Dim freq2 As UInt16
            Dim freq3 As UInt16
            Dim freq4 As UInt16
            Dim avgState As BinaryState
            Dim avgNum As Byte
        End Structure


        ''' <summary>
        ''' Five Integers make 20 bytes. ReadMeasurementData fills one of these per channel.
        ''' </summary>
        Public Structure LevelMeasResult                        ' Measured analyser level data for a single defined audio channel
            ''' <summary>
            ''' A refValue of -1500 is -15.00 dB, and the relN values use the same hundredths of a
            ''' dB.
            ''' </summary>
            Dim refValue As Integer                               ' reference measurement in 0.01dB
            Dim rel1Value As Integer
            Dim rel2Value As Integer                              ' relative measurements in 0.01dB
            Dim rel3Value As Integer
            Dim rel4Value As Integer                              ' relative measurements in 0.01dB
        End Structure

        ' FFT MEASUREMENT SUBSIDIARY CONFIGURATION AND RESULT STRUCTURES
        Public Enum FftUpdateMode
            ''' <summary>
            ''' The implicit values 0, 1 and 2 match the numbers quoted on FftMeasCfg.updateMode.
            ''' </summary>
            NumericalMeasurements                   ' 0 = numerical measurements at user determined frequencies at measurement completion (set from setup page)
            GraphMeasPoints                         ' 1 = graphical measurement run at ever graph point for the specified frequency range
            NumericalAndGraphical                   ' 2 = both numerical and graphical measurements
        End Enum

        ''' <summary>
        ''' Normal is 0 and High is 1, as sent by SetMeasurementResolution.
        ''' </summary>
        Public Enum FftResolution
            Normal                                  ' 0 = base level measurement resolution
            High                                    ' 1 = high resolution
        End Enum

        ' numerical measurement reference frequency and resolution
        Public Structure NumericMeasCfg
            ''' <summary>
            ''' refFreq is at offset 0 and resolution at offset 4, for 8 bytes.
            ''' </summary>
            Dim refFreq As UInt16                                  ' reference frequency in Hz
            Dim resolution As FftResolution                        ' measurement resolution
        End Structure

        ' freq response equivalent structure parts required for Numerical and Graphical measurements
        ' numerical result read done directly with the level measurement group
        ' graphical values read with the freq response measurement group
        Public Structure FftMeasCfg                                        ' set the fft measurement up for updates from graph points (no update) 
            ''' <summary>
            ''' ConfigureFftMeas receives the whole structure as a single 4-byte integer.
            ''' </summary>
            Dim updateMode As FftUpdateMode                         ' numerical results = 0, every graph point = 1, both numerical results on graph points = 2
        End Structure

        ' additional information for graph results from samples and fullScalemV preceding the FftFreqRespMeasResult message
        Public Structure FftMeasInfo                                       ' this is a bulk download of setup state default values for the control screen setup page what can be changed in a group within a control application 
            ''' <summary>
            ''' sampleRate and size sit at offsets 0 and 2 and fullScalemV at 4, for 8 bytes. It
            ''' comes back through the last argument of ReadMeasurementData.
            ''' </summary>
            Dim sampleRate As UInt16                             ' number of measured bins to be downloaded in the frequency response type message
            Dim size As UInt16                                   ' number of samples - FFT capable of performing up to 1024x2 but will deliver only 128x2 max from audio test set
            ''' <summary>
            ''' Because this is a UInt32, full scale can exceed 65535 mV, unlike the UInt16
            ''' millivolt settings.
            ''' </summary>
            Dim fullScalemV As UInt32                            ' record the absolute full scale reading in mV prior to making each measurement.  All leves are measured relative to this one value
            ' this information is needed by the 8960 to calculate the absolute values of all FFT levels and to provide information on which samples are clipped (i.e. level >= measurement full scale) 
        End Structure

        ' ** Structure enhancement to contain redundant elements for maneuring an array or merging two structures
        ' leftData array also includes the digital sample information on the left channel, rightData is only required for manipulating numerical result
        Public Structure FftMeasResult                                      ' preceded by FFT graph information in absolute coordinates to be converted by the calling application 
            ''' <summary>
            ''' The marshalled layout is lastDataSet as a 4-byte BOOL at offset 0, then four padding
            ''' bytes so the UInt64 arrays start on an 8-byte boundary. leftData runs from offset 8
            ''' and rightData from offset 1032, for 2056 bytes in all.
            ''' </summary>
            <MarshalAs(UnmanagedType.Bool)>
            Dim lastDataSet As Boolean                           ' Boolean control: TRUE if the data set is complete (not used didn't like elements of one structure inside the other)
            ''' <summary>
            ''' There are MAX_FFT_RESULTS (128) UInt64 values per channel, which is 1024 bytes each.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_FFT_RESULTS)>
            Dim leftData() As UInt64                              ' left absolute  results in dB*10e-2
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_FFT_RESULTS)>
            Dim rightData() As UInt64                             ' right absolute results in dB*10e-2
        End Structure

        ' PESQ MEASUREMENT CONFIGURATION AND CALIBRATION RESULT STRUCTURES
        Public Structure PesqMeasCfg
            ''' <summary>
            ''' The layout is inputRange at offset 0, one padding byte, outputDacAtten at 2,
            ''' outputRange at 4, avgState at 8 and avgNum at 12, for 16 bytes.
            ''' </summary>
            Dim inputRange As Byte                                 ' analogue input range
            Dim outputDacAtten As UInt16                           ' output DAC attenuation
            Dim outputRange As Byte                                ' analogue output range
            Dim avgState As BinaryState                             ' averaging state of the measurement
            Dim avgNum As Byte                                     ' number of averages
        End Structure

        ''' <summary>
        ''' The layout is levelDifference at offset 0, inputRange at 4, outputDacAtten at 6 and
        ''' outputRange at 8, padded to 12 bytes. The three range fields have the same types as in
        ''' PesqMeasCfg.
        ''' </summary>
        Public Structure PesqAutoCalResult
            Dim levelDifference As Integer                         ' level difference found by the automatic calibration
            Dim inputRange As Byte                                 ' analogue input range
            Dim outputDacAtten As UInt16                           ' output DAC attenuation
            Dim outputRange As Byte                                ' analogue output range
        End Structure

        ''' <summary>
        ''' The layout is inputRange at offset 0, outputDacAtten at 2 and outputRange at 4, for 6
        ''' bytes.
        ''' </summary>
        Public Structure PesqManualCalResult
            Dim inputRange As Byte                                 ' analogue input range
            Dim outputDacAtten As UInt16                           ' output DAC attenuation
            Dim outputRange As Byte                                ' analogue output range
        End Structure

        ' AUDIO SAMPLE SET TYPES
        Public Enum SampleSetType
            ''' <summary>
            ''' First is 0, General 1, Last 2 and Only 3, passed as the type argument of
            ''' SendAudioSamples.
            ''' </summary>
            First = &H0
            General
            Last
            Only
        End Enum

        ' measurement data structures rewritten to allow up to 8 measurements to be run concurrently. This
        ' makes the command/response system more compact only requiring one function for all measurements
        ' with references in the measurement structures to which measurement has timed out or been cancelled inside
        ' measurement result structure are used to transfer the measurement result back to the control application

        Public Enum ParamSelection
            ''' <summary>
            ''' Manual is 0 and Automatic is 1. SetAnalogueInputRange and ThdMeasCfg both take this
            ''' enum.
            ''' </summary>
            Manual
            Automatic
        End Enum

        ' NEW MT8855x DRIVER API STRUCUTRES
        ' ----------------------------------------------------------------------------------------------------
        ' BOOTLOADING STRUCTRES
        ' ----------------------------------------------------------------------------------------------------
        Public Enum BootLoadRecordType
            ' ARM Flash control
            ArmErase
            ''' <summary>
            ''' The values run straight through both groups: ArmErase is 0 to ArmEnd 3, and
            ''' BC05ProgInit is 4 to BC05End 7. A member added to the ARM group renumbers every BC05
            ''' record type.
            ''' </summary>
            ArmEraseStatus
            ArmData
            ArmEnd
            ' BC05 flash programming
            BC05ProgInit
            BC05Data
            BC05DataComplete
            BC05End
        End Enum

        'New command structure used to pass the bootloading information
        Public Structure BootLoadInfo
            ''' <summary>
            ''' The record type is a 4-byte integer at offset 0 and dataSize is at offset 4, for 8
            ''' bytes. Bootload receives the structure by value.
            ''' </summary>
            Dim flashProgRecordType As BootLoadRecordType
            Dim dataSize As UInt16
        End Structure

        'New command structure used to pass the bootloading data
        Public Structure BootLoadData
            ''' <summary>
            ''' At most MAX_FLASH_DATA (16) bytes of Data are meaningful in one record.
            ''' </summary>
            Dim Length As Byte
            ''' <summary>
            ''' With sequential layout, Address starts at offset 4 after three padding bytes and
            ''' Data starts at offset 8, so the record marshals as 24 bytes.
            ''' </summary>
            Dim Address As UInt32
            ''' <summary>
            ''' Allocate Data with exactly 16 elements for every record, even a short one, because
            ''' the field is copied at its declared width.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_FLASH_DATA)>
            Dim Data() As Byte
        End Structure

        ' ----------------------------------------------------------------------------------------------------
        '                   OPTIONS CONSTANTS AND STRUCTURES
        ' ----------------------------------------------------------------------------------------------------

        Public Enum OptionIdentity                   ' All Options Identities

            ''' <summary>
            ''' &amp;H20 is 32, and AstsFiles follows implicitly as 33.
            ''' </summary>
            PesqMeasurement = &H20                                      ' PESQ Measurement (adoption of 8855x PESQ Measurement option cost £1500)
            AstsFiles                                                   ' Standard AES17 files used in the ASTS measurement (default option)

            ''' <summary>
            ''' This is 65535, not -1, because the enum is a 4-byte Integer.
            ''' </summary>
            NoOption = &HFFFF                                           ' Default option if read an option that hasn't been set (custom result)
        End Enum

        ''' <summary>
        ''' OperationSuccessful is the only zero value. The others are numbered implicitly from
        ''' InvalidOptionId at 1 to OperationFailed at 7.
        ''' </summary>
        Public Enum OptionOperationStatus

            ' NOTE: The operation status codes listed below
            '       can be returned from a SetOptionCode Command
            '       (The Option Id and Option Code arguments are checked
            '       and the new status set).
            '       Status codes 0 to 3 are for the successful operations
            '       which may require a pause to allow the option to complete
            '       the required operation

            OperationSuccessful = &H0               ' the option is enabled or disabled according to the command completed successfully
            InvalidOptionId                         ' the option has not been recognised
            InvalidOptionEnableCode                 ' the option enable code is incorrect
            OptionAlreadyEnabled                    ' the option was already enabled
            OptionAlreadyDisabled                   ' the option was already disabled
            OptionStorageFull                       ' the option data storage area is full (or has become corrupted)
            OptionStorageEmpty                      ' the option data storage area is empty
            OperationFailed                         ' something has gone wrong during the operation

        End Enum
#End Region

        ' ====================================================================================================
        '               FUNCTIONS AVAILABLE IN THE MT8855x DRIVER PRODUCT
        ' ====================================================================================================
#Region "API prototypes and structures"

#Region "Discovery, Identity and Measurements Results"

        ' ----------------------------------------------------------------------------------------------------
        '                                  WINDOWS OPERATING SYSTEM ERROR VALUES
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="GetStoredSystemError")>
        Public Shared Function GetStoredSystemError() As UInt32               ' read stored operating system error code
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="GetStoredCommsError")>
        Public Shared Function GetStoredCommsError() As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                                    DLL VERSION NUMBER
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="GetDllVersion")>
        Public Shared Sub GetDllVersion(<Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=VERS_NUM_STR_LEN)> ByVal version As Char())
        End Sub

        ' ====================================================================================================
        '                               TEST SET DISCOVERY AND IDENTITY
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="LookForTestSets")>
        Public Shared Function LookForTestSets(ByRef numberOfTestSets As UInt32, <Out(), MarshalAs(UnmanagedType.LPArray)> ByVal testSetInfo() As DevIdInfo) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                           TEST SET CONNECTION AND NUMBER CONTROL
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="ConnectToAudioTestSet")>
        Public Shared Function ConnectToAudioTestSet(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' This takes the same testSetIndex that was given to ConnectToAudioTestSet.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="DisconnectFromAudioTestSet")>
        Public Shared Function DisconnectFromAudioTestSet(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                           TEST SET ID AND POWER ON TEST RESULTS
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="ReadTestSetId")>
        Public Shared Function ReadTestSetId(ByVal testSetIndex As Byte,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=MODEL_STR_LEN)> ByVal model() As Char,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=SERIAL_NUM_STR_LEN)> ByVal serialNumber() As Char,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=VERS_NUM_STR_LEN)> ByVal systemVersionNumber() As Char,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=VERS_NUM_STR_LEN)> ByVal armVersionNumber() As Char,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=VERS_NUM_STR_LEN)> ByVal BTRadioVersionNumber() As Char,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=BLUETOOTH_ADDR_STR_LEN)> ByVal bluetoothAddress() As Char) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' All four results are 4-byte BOOLs written by the DLL. Check the returned status before
        ''' relying on them.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadPowerOnTestResults")>
        Public Shared Function ReadPowerOnTestResults(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.Bool)> ByRef bluetoothAddressMatch As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef armRamTest As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef armToBluetoothRadioComms As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef analogueAudioSystem As Boolean) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                                CLASS LIBRARY COMPATIBILITY CHECKER
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="CheckClassLibCompatibility")>
        Public Shared Function CheckClassLibCompatibility(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.Bool)> ByRef compatible As Boolean,
            ByRef verMajor As UInt16,
            ByRef verMinor As UInt16,
            ByRef verRelease As UInt16) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                                       OPTIONS CONTROL
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="EnableOption")>
        Public Shared Function EnableOption(ByVal testSetIndex As Byte,
            ByVal optionId As OptionIdentity,
            ByVal enableCode As UInt32,
            ByRef opStatus As OptionOperationStatus) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' opStatus reports the option outcome separately from the USB status this call returns, so
        ''' both need checking.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="DisableOption")>
        Public Shared Function DisableOption(ByVal testSetIndex As Byte,
            ByVal optionId As OptionIdentity,
            ByRef opStatus As OptionOperationStatus) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="DisableAllOptions")>
        Public Shared Function DisableAllOptions(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' optionEnabled comes back as a 4-byte BOOL, apart from opStatus.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadOptionState")>
        Public Shared Function ReadOptionState(ByVal testSetIndex As Byte,
            ByVal optionId As OptionIdentity,
            ByRef opStatus As OptionOperationStatus,
            <MarshalAs(UnmanagedType.Bool)> ByRef optionEnabled As Boolean) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                        AUDIO OUTPUT SELECTION, SAMPLING FREQUENCY AND INPUT REFERENCING
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="UseAnalogueAudioOnly")>
        Public Shared Function UseAnalogueAudioOnly(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="UseBluetoothConnection")>
        Public Shared Function UseBluetoothConnection(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetAnalogueAudioInput")>
        Public Shared Function SetAnalogueAudioInput(ByVal testSetIndex As Byte, ByVal inputType As AnalogueInType) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetAnalogueAudioSamplingFrequency")>
        Public Shared Function SetAnalogueAudioSamplingFrequency(ByVal testSetIndex As Byte, ByVal audioSamplingFreq As SamplingFreq) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetAnalogueAudioType")>
        Public Shared Function SetAnalogueAudioType(ByVal testSetIndex As Byte, ByVal audioType As AnalogueAudioType) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' This takes BinaryState rather than Boolean, so on is 1 sent as a 4-byte integer.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetPhantomPowerSupplyState")>
        Public Shared Function SetPhantomPowerSupplyState(ByVal testSetIndex As Byte, ByVal state As BinaryState) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' range is sent with either ParamSelection value.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetAnalogueInputRange")>
        Public Shared Function SetAnalogueInputRange(ByVal testSetIndex As Byte, ByVal rangingType As ParamSelection, ByVal range As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' The level is in millivolts as a UInt16, so at most 65535 mV.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetDigitalFullScaleLineInLevel")>
        Public Shared Function SetDigitalFullScaleLineInLevel(ByVal testSetIndex As Byte, ByVal levelmV As UInt16) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                        AUDIO OUTPUT CONTROL
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetAnalogueAudioOutput")>
        Public Shared Function SetAnalogueAudioOutput(ByVal testSetIndex As Byte, ByVal outputType As AnalogueOutType) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetSpeakerOutputVolume")>
        Public Shared Function SetSpeakerOutputVolume(ByVal testSetIndex As Byte, ByVal volumeLevelmV As UInt16) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' This is a Short because levels in dBFS are at or below 0 for signals within full scale,
        ''' so negative values are normal.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetBluetoothDigitalOutputPeakLevel")>
        Public Shared Function SetBluetoothDigitalOutputPeakLevel(ByVal testSetIndex As Byte, ByVal leveldBFS As Short) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' enabled has no MarshalAs, yet a Boolean parameter still marshals as a 4-byte BOOL by
        ''' default, the same as the parameters marked UnmanagedType.Bool.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetSpeakerMicrophoneCalibrationEnabled")>
        Public Shared Function SetSpeakerMicrophoneCalibrationEnabled(ByVal testSetIndex As Byte, ByVal calType As CalibrationType, ByVal enabled As Boolean) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetLineOutLevel")>
        Public Shared Function SetLineOutLevel(ByVal testSetIndex As Byte, ByVal levelmV As UInt16) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetBluetoothPowerLevel")>
        Public Shared Function SetBluetoothPowerLevel(ByVal testSetIndex As Byte, ByVal level As BluetoothPwrLevel) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                               MONITOR SPEAKER SELECTION, AND VOLUME CONTROL
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetMonitorSpkrSrc")>
        Public Shared Function SetMonitorSpkrSrc(ByVal testSetIndex As Byte, ByVal audioSrc As AudioMonitorSrc) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetMonitorSpkrVolume")>
        Public Shared Function SetMonitorSpkrVolume(ByVal testSetIndex As Byte, ByVal volume As Byte) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                               LCD CONTRAST CONTROL
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetLcdContrast")>
        Public Shared Function SetLcdContrast(ByVal testSetIndex As Byte, ByVal contrast As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' U1 makes contrast a single byte. The contrast constants give its range as 1 to 10.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="GetLcdContrast")>
        Public Shared Function GetLcdContrast(ByVal testSetIndex As Byte, <MarshalAs(UnmanagedType.U1)> ByRef contrast As Byte) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                   ASTS reference frequency parameter (added 1JAN2010)
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetSampleFileRefFreq")>
        Public Shared Function SetSampleFileRefFreq(ByVal testSetIndex As Byte, ByVal freq As UInt16) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                               SPEAKER AND MICROPHONE CALIBRATION
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetCalData")>
        Public Shared Function SetCalData(ByVal testSetIndex As Byte, ByVal calType As CalibrationType, ByVal NumRecords As Integer, ByVal calData() As CalibrationData) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                          CONTROL, RATE AND FREQUENCY OF THE INQUIRY COMMAND
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetInqFriendlyNameState")>
        Public Shared Function SetInqFriendlyNameState(ByVal testSetIndex As Byte, <MarshalAs(UnmanagedType.Bool)> ByVal state As Boolean) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' maxInq is a Byte, so at most 255 responses can be requested.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetMaxInqResp")>
        Public Shared Function SetMaxInqResp(ByVal testSetIndex As Byte, ByVal maxInq As Byte) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetInqTimeout")>
        Public Shared Function SetInqTimeout(ByVal testSetIndex As Byte, ByVal timeoutVal As Byte) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetInqFilter")>
        Public Shared Function SetInqFilter(ByVal testSetIndex As Byte, ByVal filter As BluetoothInquiryFilter) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                  CONTROL, RATE AND FREQUENCY OF THE INQUIRY COMMAND
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetDutAddress")>
        Public Shared Function SetDutAddress(ByVal testSetIndex As Byte, ByVal address As BluetoothAddr) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                         PASS ADDRESS OF CONNECTION/PAIR
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetBluetoothProfile")>
        Public Shared Function SetBluetoothProfile(ByVal testSetIndex As Byte, ByVal profile As BluetoothProfile) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetA2dpRole")>
        Public Shared Function SetA2dpRole(ByVal testSetIndex As Byte, ByVal role As A2dpProfileRole) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetA2dpSamplingFreq")>
        Public Shared Function SetA2dpSamplingFreq(ByVal testSetIndex As Byte, ByVal SamplingFrequency As SamplingFreq) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetHspHfpRole")>
        Public Shared Function SetHspHfpRole(ByVal testSetIndex As Byte, ByVal role As HeadsetHandsFreeProfileRole) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetRingRequiredState")>
        Public Shared Function SetRingRequiredState(ByVal testSetIndex As Byte, ByVal state As BinaryState) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetScoType")>
        Public Shared Function SetScoType(ByVal testSetIndex As Byte, ByVal pktType As ScoPacketType, ByVal voiceSetting As ScoVoiceSetting) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                       PASS pARTY INPUT AND AUDIO TEST SET GENERATOR/ANALYSER FUNCTION
        ' NOTE:
        ' --- The function call will only be used by the comms processor to configure the yellow screen active mode
        '     the actual audio source and output microphone sinks are configured by the option setup group
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetDutInput")>
        Public Shared Function SetDutInput(ByVal testSetIndex As Byte, ByVal part As DutPart) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetAudioTestSetFn")>
        Public Shared Function SetAudioTestSetFn(ByVal testSetIndex As Byte, ByVal atsFunction As AudioTestSetDevFn) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                       AUTHENTICATION, PAIRING, TIMEOUTS FOR BT PAIR AND INBOUND CONNECTION REQUEST
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetPairingState")>
        Public Shared Function SetPairingState(ByVal testSetIndex As Byte, ByVal state As BinaryState) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' Allocate passkey with PASSKEY_STR_LEN (17) elements, because the array is marshalled at
        ''' its own length. length is a separate Byte telling the DLL how many characters to use.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetPairingPassKey")>
        Public Shared Function SetPairingPassKey(ByVal testSetIndex As Byte, ByVal length As Byte, <MarshalAs(UnmanagedType.LPArray, SizeConst:=PASSKEY_STR_LEN)> ByVal passkey() As Char) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' The timeout is given as a Byte, so 0 to 255.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetPagingTimeout")>
        Public Shared Function SetPagingTimeout(ByVal testSetIndex As Byte, ByVal timeoutS As Byte) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetConnectionTimeout")>
        Public Shared Function SetConnectionTimeout(ByVal testSetIndex As Byte, ByVal timeoutS As Byte) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetAllowDutInitiatedConnectionState")>
        Public Shared Function SetAllowDutInitiatedConnectionState(ByVal testSetIndex As Byte, ByVal state As BinaryState) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                                 INQUIRY AND PAIRING
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="PerformInquiry")>
        Public Shared Function PerformInquiry(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' address is ByRef, so the DLL writes the 8-byte BluetoothAddr in place.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadInqAddr")>
        Public Shared Function ReadInqAddr(ByVal testSetIndex As Byte, ByRef address As BluetoothAddr) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' friendlyName needs FRIENDLY_NAME_STR_LEN (21) elements, and its text ends at the first
        ''' null.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadInqName")>
        Public Shared Function ReadInqName(ByVal testSetIndex As Byte,
            ByRef address As BluetoothAddr,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=FRIENDLY_NAME_STR_LEN)> ByVal friendlyName As Char()) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="CancelInquiry")>
        Public Shared Function CancelInquiry(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' This takes no address, so the DUT is the one already held by the set, as given through
        ''' SetDutAddress.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="PairWithDut")>
        Public Shared Function PairWithDut(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="UnpairFromDut")>
        Public Shared Function UnpairFromDut(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                      CONNECTION CONTROL, DISCONNECTION, VOLUME AND AT CMD CONTROL
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="ConnectToDut")>
        Public Shared Function ConnectToDut(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="DisconnectFromDut")>
        Public Shared Function DisconnectFromDut(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' part and direction are both 4-byte enums passed by value.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ChangeDutVolume")>
        Public Shared Function ChangeDutVolume(ByVal testSetIndex As Byte, ByVal part As DutPart, ByVal direction As VolDirection) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SendAtCommandToDut")>
        Public Shared Function SendAtCommandToDut(ByVal testSetIndex As Byte, <MarshalAs(UnmanagedType.LPArray, SizeConst:=AT_CMD_STR_LEN)> ByVal cmdString() As Char) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' state is a 4-byte BOOL. It goes with the DutConnectionRequestReceived event.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="AcceptDutInitiatedConnection")>
        Public Shared Function AcceptDutInitiatedConnection(ByVal testSetIndex As Byte, <MarshalAs(UnmanagedType.Bool)> ByVal state As Boolean) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                                       PASS THROUGH STATE CONTROL
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetPassThroughState")>
        Public Shared Function SetPassThroughState(ByVal testSetIndex As Byte, ByVal state As BinaryState) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                              MEASUREMENT STATE, COUNT AND STATE CONTROL
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetMeasurementMode")>
        Public Shared Function SetMeasurementMode(ByVal testSetIndex As Byte, ByVal mode As MeasMode) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetSingleShotMeasCount")>
        Public Shared Function SetSingleShotMeasCount(ByVal testSetIndex As Byte, ByVal count As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' MeasId and BinaryState both marshal as 4-byte integers, and each call switches one
        ''' measurement.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetMeasurementState")>
        Public Shared Function SetMeasurementState(ByVal testSetIndex As Byte, ByVal measurementId As MeasId, ByVal state As BinaryState) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' refFreq is a UInt16 in Hz, so at most 65535.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetReferenceFrequency")>
        Public Shared Function SetReferenceFrequency(ByVal testSetIndex As Byte, ByVal refFreq As UInt16) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetMeasurementResolution")>
        Public Shared Function SetMeasurementResolution(ByVal testSetIndex As Byte, ByVal resolution As FftResolution) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                         MULTIPLE FREQUENCY LEVEL MEASUREMENT PARAMETERS SETTING
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="ConfigureMultipleFreqLevelMeas")>
        Public Shared Function ConfigureMultipleFreqLevelMeas(ByVal testSetIndex As Byte, ByVal measCfg As LevelMeasCfg) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                               MEASUREMENT PARAMETERS SETTING
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="ConfigureThdPlusNMeas")>
        Public Shared Function ConfigureThdPlusNMeas(ByVal testSetIndex As Byte, ByVal measCfg As ThdPlusNMeasCfg) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' Configuration structures go by value, so the DLL gets a marshalled copy and cannot
        ''' change the caller's structure.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ConfigureThdMeas")>
        Public Shared Function ConfigureThdMeas(ByVal testSetIndex As Byte, ByVal measCfg As ThdMeasCfg) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="ConfigureSinadMeas")>
        Public Shared Function ConfigureSinadMeas(ByVal testSetIndex As Byte, ByVal measCfg As SinadMeasCfg) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="ConfigureStereoSeparationMeas")>
        Public Shared Function ConfigureStereoSeparationMeas(ByVal testSetIndex As Byte, ByVal measCfg As StereoSeparationMeasCfg) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="ConfigureStereoPhaseMeas")>
        Public Shared Function ConfigureStereoPhaseMeas(ByVal testSetIndex As Byte, ByVal measCfg As StereoPhaseMeasCfg) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                              FFT GRAPHING CONFIGURATION PARAMETERS
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="ConfigureFftMeas")>
        Public Shared Function ConfigureFftMeas(ByVal testSetIndex As Byte, ByVal measCfg As FftMeasCfg) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' The 416-byte FreqRespMeasCfg is copied in full for each call.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ConfigureFreqResponseMeas")>
        Public Shared Function ConfigureFreqResponseMeas(ByVal testSetIndex As Byte, ByVal measCfg As FreqRespMeasCfg) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="ConfigureThdPlusNVsLevelMeas")>
        Public Shared Function ConfigureThdPlusNVsLevelMeas(ByVal testSetIndex As Byte, ByVal measCfg As ThdPlusNVsLevelMeasCfg) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="ConfigureThdPlusNVsFreqMeas")>
        Public Shared Function ConfigureThdPlusNVsFreqMeas(ByVal testSetIndex As Byte, ByVal measCfg As ThdPlusNVsFreqMeasCfg) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="ConfigurePesqMeas")>
        Public Shared Function ConfigurePesqMeas(ByVal testSetIndex As Byte, ByVal measCfg As PesqMeasCfg) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                                    MEASUREMENT CORRECTIONS STATE
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="SetMeasCorrectionState")>
        Public Shared Function SetMeasCorrectionState(ByVal testSetIndex As Byte, ByVal state As BinaryState) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                                      MEASUREMENT CONTROL
        '
        ' NOTES:
        '
        ' 1./ StartMeasurements and StopMeasurements functions only set the required states within the control
        '     boards.  NO actual measurement activity takes place until the control board recognises that
        '     one or more measurements has been enabled, exits the idle state and enters the measurement
        '     generation state.
        '
        ' 2./ The ReadMeasurementData function is potentially a source for a large amount of data being sent
        '     back to the control application.  The previous model of a waiting state on receipt of an event
        '     signal in the background failed to recognise the commands and event signal coming from the
        '     8855x device when ready.  Foreground operation can be within the control application or this
        '     driver and it has been proved preferable to implement it here rather than the application itself.
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="StartMeasurements")>
        Public Shared Function StartMeasurements(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' A MeasurementsStopped event, read through ReadEvents, reports when the measurements have
        ''' halted.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="StopMeasurements")>
        Public Shared Function StopMeasurements(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' Allocate every per-channel array with NUM_CHANS (2) entries and index it with LEFT_INDEX
        ''' and RIGHT_INDEX. Each result group comes with its own valid flag and average-complete
        ''' flag, all 4-byte BOOLs, so check the flag before using the group. The graph results
        ''' (frequency response and THD+N against level or frequency) arrive as a single ByRef point
        ''' per call. FFT data is only announced here through fftMeasAvailable and fftMeasData; the
        ''' bins themselves come from ReadFftMeasurementData.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadMeasurementData")>
        Public Shared Function ReadMeasurementData(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.Bool)> ByRef levelMeasValid As Boolean,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=NUM_CHANS)> ByVal levelMeas() As LevelMeasResult,
            <MarshalAs(UnmanagedType.Bool)> ByRef levelMeasAvgComplete As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef thdPlusNMeasValid As Boolean,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=NUM_CHANS)> ByVal thdPlusNMeas() As ThdPlusNMeasResult,
            <MarshalAs(UnmanagedType.Bool)> ByRef thdPlusNMeasAvgComplete As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef thdMeasValid As Boolean,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=NUM_CHANS)> ByVal thdMeas() As ThdMeasResult,
            <MarshalAs(UnmanagedType.Bool)> ByRef thdMeasAvgComplete As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef sinadMeasValid As Boolean,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=NUM_CHANS)> ByVal SinadMeas() As SinadMeasResult,
            <MarshalAs(UnmanagedType.Bool)> ByRef sinadMeasAvgComplete As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef stereoSeparationMeasValid As Boolean,
            ByRef stereoSeparationMeas As StereoSeparationMeasResult,
            <MarshalAs(UnmanagedType.Bool)> ByRef stereoSeparationMeasAvgComplete As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef stereoPhaseMeasValid As Boolean,
            ByRef stereoPhaseMeas As StereoPhaseMeasResult,
            <MarshalAs(UnmanagedType.Bool)> ByRef stereoPhaseMeasAvgComplete As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef freqRespMeasValid As Boolean,
            ByRef freqRespMeas As FreqRespMeasResult,
            <MarshalAs(UnmanagedType.Bool)> ByRef freqRespMeasAvgComplete As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef thdPlusNVsLevelMeasValid As Boolean,
            ByRef thdPlusNVsLevelMeas As ThdPlusNVsLevelMeasResult,
            <MarshalAs(UnmanagedType.Bool)> ByRef thdPlusNVsLevelMeasAvgComplete As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef thdPlusNVsFreqMeasValid As Boolean,
            ByRef thdPlusNVsFreqMeas As ThdPlusNVsFreqMeasResult,
            <MarshalAs(UnmanagedType.Bool)> ByRef thdPlusNVsFreqMeasAvgComplete As Boolean,
            <MarshalAs(UnmanagedType.Bool)> ByRef fftMeasAvailable As Boolean,
            ByRef fftMeasData As FftMeasInfo) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' This fills a 2056-byte FftMeasResult in place through ByRef.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadFftMeasurementData")>
        Public Shared Function ReadFftMeasurementData(ByVal testSetIndex As Byte, ByRef fftMeas As FftMeasResult) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                       DUT MICROPHONE AND SPEAKER CALIBRATION THROUGH PASS ROUTINE
        ' ----------------------------------------------------------------------------------------------------

        <DllImport("UsbDriver.dll", EntryPoint:="PerformPassThroughCalibration")>
        Public Shared Function PerformPassThroughCalibration(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                                   PESQ MEASUREMENT CONTROL FUNCTIONS
        ' ---------------------------------------------------------------------------------------------------- 

        <DllImport("UsbDriver.dll", EntryPoint:="SendPesqMeasurementComplete")>
        Public Shared Function SendPesqMeasurementComplete(ByVal testSetIndex As Byte) As UsbCmdStatusCode   ' New command added 7JAN2009
        End Function

        ''' <summary>
        ''' A PesqAutoCalibrationComplete or PesqAutoCalibrationStopped event reports how this run
        ''' ended.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="StartPesqAutoCalibration")>
        Public Shared Function StartPesqAutoCalibration(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="ReadPesqAutoCalibrationResults")>
        Public Shared Function ReadPesqAutoCalibrationResults(ByVal testSetIndex As Byte, ByRef calResult As PesqAutoCalResult) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="StopPesqAutoCalibration")>
        Public Shared Function StopPesqAutoCalibration(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' fullScaleVoltage is a UInt16.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="StartPesqManualCalibration")>
        Public Shared Function StartPesqManualCalibration(ByVal testSetIndex As Byte, ByVal fullScaleVoltage As UInt16) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="ReadPesqManualCalibrationResults")>
        Public Shared Function ReadPesqManualCalibrationResults(ByVal testSetIndex As Byte, ByRef calResult As PesqManualCalResult) As UsbCmdStatusCode
        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="StopPesqManualCalibration")>
        Public Shared Function StopPesqManualCalibration(ByVal testSetIndex As Byte) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                                   PESQ LOCK CODE
        ' ---------------------------------------------------------------------------------------------------- 
        <DllImport("UsbDriver.dll", EntryPoint:="ReadPesqLockCode")>
        Public Shared Function ReadPesqLockCode(ByVal testSetIndex As Byte, ByRef lockCode As UInt32) As UsbCmdStatusCode
        End Function

        ' ====================================================================================================
        '                              Bootload Routine
        ' ----------------------------------------------------------------------------------------------------
        ' PRE-WORK
        ' ----------------------------------- 

        <DllImport("UsbDriver.dll", EntryPoint:="ReadBootloaderVersion")>
        Public Shared Function ReadBootloaderVersion(ByVal testSetIndex As Byte, <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=VERS_NUM_STR_LEN)> ByVal bootloaderVersionNumber() As Char) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' numRecords travels separately from bootdata, so it must not exceed bootdata.Length. Each
        ''' element marshals as a 24-byte BootLoadData.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="Bootload")>
        Public Shared Function Bootload(ByVal testSetIndex As Byte, ByVal bootinfo As BootLoadInfo, ByVal numRecords As UInt16, ByVal bootdata() As BootLoadData) As UsbCmdStatusCode
        End Function

        ' ARM Flash Erase
        <DllImport("UsbDriver.dll", EntryPoint:="EraseArmFlash")>
        Public Shared Function EraseArmFlash(ByVal testSetIndex As Byte, ByVal progArmType As Byte, <MarshalAs(UnmanagedType.U1)> ByRef numErasedSectors As Byte) As UsbCmdStatusCode
        End Function

        ' BC05 Firmware Programming
        <DllImport("UsbDriver.dll", EntryPoint:="Bc05DataComplete")>
        Public Shared Function Bc05DataComplete(ByVal testSetIndex As Byte, <MarshalAs(UnmanagedType.U1)> ByRef timeRemaining As Byte) As UsbCmdStatusCode
        End Function


        ' ====================================================================================================
        '                                 NEW SCORPIO DRIVER API FUNCTION CALLS
        ' ----------------------------------------------------------------------------------------------------

#Region "NEW Scorpio driver calls"

        ''' <summary>
        ''' Every call in this region except CheckPassword takes testSetIndex and then a password
        ''' buffer of MANUF_SUPPORT_PWD_LEN (15) elements. Allocate that many, because the array is
        ''' marshalled at its own length.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetSerialNum")>
        Public Shared Function SetSerialNum(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=SERIAL_NUM_STR_LEN)> ByVal serialNumber() As Char) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetSystemVersion")>
        Public Shared Function SetSystemVersion(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=VERS_NUM_STR_LEN)> ByVal systemVersion() As Char) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetModelType")>
        Public Shared Function SetModelType(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MODEL_STR_LEN)> ByVal model() As Char) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetRfAtten")>
        Public Shared Function SetRfAtten(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            ByVal rfAttenDac As UInt16, ByVal level As BluetoothPwrLevel) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="StoreRfAtten")>
        Public Shared Function StoreRfAtten(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            ByVal rfAttenDac As UInt16, ByVal level As BluetoothPwrLevel) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="EnterBluetoothRadioTestMode")>
        Public Shared Function EnterBluetoothRadioTestMode(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="LeaveBluetoothRadioTestMode")>
        Public Shared Function LeaveBluetoothRadioTestMode(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char) As UsbCmdStatusCode

        End Function

        ''' <summary>
        ''' state is a 4-byte BOOL.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SetManualOutputRangingState")>
        Public Shared Function SetManualOutputRangingState(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            <MarshalAs(UnmanagedType.Bool)> ByVal state As Boolean) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetManualOutputRange")>
        Public Shared Function SetManualOutputRange(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            ByVal range As Byte) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetManualOutputDacAttenuation")>
        Public Shared Function SetManualOutputDacAttenuation(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            ByVal attenuation As UInt16) As UsbCmdStatusCode

        End Function

        ''' <summary>
        ''' This returns three per-channel arrays of NUM_CHANS entries: outputRange as bytes,
        ''' dacAttenuation as UInt16 and resonatorGain as UInteger.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadCurrentOutputRangeSettings")>
        Public Shared Function ReadCurrentOutputRangeSettings(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=NUM_CHANS)> ByVal outputRange() As Byte,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=NUM_CHANS)> ByVal dacAttenuation() As UInt16,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=NUM_CHANS)> ByVal resonatorGain() As UInteger) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="SetLcdContrastDac")>
        Public Shared Function SetLcdContrastDac(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            ByVal dacValue As UInt16) As UsbCmdStatusCode

        End Function

        ''' <summary>
        ''' calPoint selects Top, Middle or Bottom.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="StoreLcdContrastDacCalValue")>
        Public Shared Function StoreLcdContrastDacCalValue(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            ByVal calPoint As LcdContrastCalPoint, ByVal dacValue As UInt16) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="ReadLcdContrastDacCalValue")>
        Public Shared Function ReadLcdContrastDacCalValue(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char,
            ByVal calPoint As LcdContrastCalPoint, ByRef dacValue As UInt16) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="TurnAllLcdPixelsOn")>
        Public Shared Function TurnAllLcdPixelsOn(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="TurnAllLcdPixelsOff")>
        Public Shared Function TurnAllLcdPixelsOff(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char) As UsbCmdStatusCode

        End Function

        <DllImport("UsbDriver.dll", EntryPoint:="RestoreLcd")>
        Public Shared Function RestoreLcd(ByVal testSetIndex As Byte,
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char) As UsbCmdStatusCode

        End Function

        ''' <summary>
        ''' This takes no testSetIndex, so the check is not tied to a connected test set.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="CheckPassword")>
        Public Shared Function CheckPassword(
            <MarshalAs(UnmanagedType.LPArray, SizeConst:=MANUF_SUPPORT_PWD_LEN)> ByVal password() As Char) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' Returns a Boolean indicating if the debug log is turned on.  
        ''' </summary>
        ''' <param name="testSetIndex">Index of the controlled test set.</param>
        ''' <returns>True if enabled, false otherwise</returns>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadDebugStatusState")>
        Public Shared Function ReadDebugStatusState(ByVal testSetIndex As Byte) As Boolean
        End Function

        ''' <summary>
        ''' Returns the current debug status filter.
        ''' </summary>
        ''' <param name="testSetIndex">Index of the controlled test set.</param>
        ''' <returns>The filter flags of the data logger.</returns>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadDebugStatusFilter")>
        Public Shared Function ReadDebugStatusFilter(ByVal testSetIndex As Byte) As UInt16
        End Function

        ''' <summary>
        ''' Clears the contents of the debug log.
        ''' </summary>
        ''' <param name="testSetIndex">Index of the controlled test set.</param>
        <DllImport("UsbDriver.dll", EntryPoint:="ClearDebugLog")>
        Public Shared Function ClearDebugLog(ByVal testSetIndex As Byte) As UInt16
        End Function

        ''' <summary>
        ''' Returns the length of the debug log.  
        ''' </summary>
        ''' <param name="testSetIndex">Index of the controlled test set.</param>
        ''' <returns>The length of the debug log in bytes.</returns>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadDebugLogSize")>
        Public Shared Function ReadDebugLogSize(ByVal testSetIndex As Byte) As UInt16
        End Function

        ''' <summary>
        ''' Controls the active state of the data logger.
        ''' </summary>
        ''' <param name="testSetIndex">Index of the controlled test set.</param>
        ''' <param name="state">The state of the datalogger where enabled is true.</param>
        ''' <returns>The status code of the data logger state change 
        ''' request.</returns>
        <DllImport("UsbDriver.dll", EntryPoint:="SetDebugStatusState")>
        Public Shared Function SetDebugStatusState(ByVal testSetIndex As Byte, ByVal State As Boolean) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' Controls the filter of the data logger.
        ''' </summary>
        ''' <param name="testSetIndex">Index of the controlled test set.</param>
        ''' <param name="Filter">Value containing seven boolean flags, effectively 
        ''' forming a filter for the datalogger where the bit is true, logging for the filtered code 
        ''' is taking place.</param>
        ''' <returns>The status code of the data logger filter change 
        ''' request.</returns>
        ''' <remarks>
        ''' The bit flags correspond to the detector outputs as follows:<br/>
        ''' Bit 0 (LSB) - System Error<br/>
        ''' Bit 1       - Unknown USB Packet<br/>
        ''' Bit 2       - USB Tx Timeout<br/>
        ''' Bit 3       - USB Rx Timeout<br/>
        ''' Bit 4       - Framing Error<br/>
        ''' Bit 5       - Overrun Error<br/>
        ''' Bit 6       - Parity Error<br/>
        ''' Bit 7       - Not used<br/>
        ''' </remarks>
        <DllImport("UsbDriver.dll", EntryPoint:="SetDebugStatusFilter")>
        Public Shared Function SetDebugStatusFilter(ByVal testSetIndex As Byte, ByVal Filter As UInt16) As UsbCmdStatusCode
        End Function

        ''' <summary>
        ''' Reads a block of debug data from the log buffer
        ''' </summary>
        ''' <param name="testSetIndex">Index of the controlled test set</param>
        ''' <param name="BlockStart">Offset from the start of the log</param>
        ''' <param name="Length">Number of bytes to be read</param>
        ''' <param name="DataBuffer">Destination buffer for the bytes read</param>
        ''' <returns>The number of bytes read</returns>
        ''' <remarks>
        ''' This method is recommended to be called only when a datalogger status changed event 
        ''' is raised to maximise the chance of all detected events being logged.  The firmware 
        ''' will only request a new block to be sent to the buffer when the number of stored entries 
        ''' exceeds the datalogger block size in the buffer.
        ''' </remarks>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadDebugLogBlock")>
        Public Shared Function ReadDebugLogBlock(ByVal testSetIndex As Byte, ByVal BlockStart As UInt16, ByVal Length As UInt16, ByRef DataBuffer As Byte) As UInt16
        End Function

#End Region

        ' ====================================================================================================
        '                                  DATA TRANSFER FUNCTION CALLS
        ' ---------------------------------------------------------------------------------------------------- 
#Region "NEW PESQ data transfer calls"

        <DllImport("UsbDriver.dll", EntryPoint:="StartAudioStreaming")>
        Public Shared Function StartAudioStreaming(ByVal testSetIndex As Byte) As UsbCmdStatusCode    ' NEW - Start the audio data transfer sequence
        End Function

        ''' <summary>
        ''' Short arrays are blittable, so dataBuffer is pinned and the DLL reads the caller's
        ''' samples directly. No array length travels with the call, so numSamples must not exceed
        ''' dataBuffer.Length.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="SendAudioSamples")>
        Public Shared Function SendAudioSamples(ByVal testSetIndex As Byte, ByVal type As SampleSetType, ByVal numSamples As UInt32, <Out(), MarshalAs(UnmanagedType.LPArray)> ByVal dataBuffer() As Short) As UsbCmdStatusCode        ' NEW - Send audio samples to the 8855x
        End Function

        ''' <summary>
        ''' dataBuffer must hold at least numSamples elements, because the DLL writes straight into
        ''' the pinned array and gets no separate length.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadAudioSamples")>
        Public Shared Function ReadAudioSamples(ByVal testSetIndex As Byte, ByVal numSamples As UInt32, <Out(), MarshalAs(UnmanagedType.LPArray)> ByVal dataBuffer() As Short) As UsbCmdStatusCode  ' NEW - Receive audio samples from the 8855x
        End Function


        ''' <summary>
        ''' AudioTestSetEvent is blittable, so events is pinned and written in place, and entries
        ''' past numEvents keep whatever they held before the call. Allocate MAX_NUM_USB_EVENTS (20)
        ''' entries and read only the first numEvents.
        ''' </summary>
        <DllImport("UsbDriver.dll", EntryPoint:="ReadEvents")>
        Public Shared Function ReadEvents(ByVal testSetIndex As Byte,
            ByRef numEvents As Byte,
            <Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=MAX_NUM_USB_EVENTS)> ByVal events() As AudioTestSetEvent) As UsbCmdStatusCode
        End Function

#End Region


#Region "KERNEL32.DLL INCLUSION"


        ''' <summary>
        ''' Loading UsbDriver.dll by full path before the first driver call makes the later
        ''' DllImport lookups resolve to the module already in the process, because Windows matches
        ''' a loaded module by its name. The call returns IntPtr.Zero when loading fails.
        ''' SetLastError is not set on this import, so Marshal.GetLastWin32Error does not carry the
        ''' reason. Under the default ANSI character set this binds LoadLibraryA, so the path is
        ''' converted to the ANSI code page.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="LoadLibrary")>
        Public Shared Function LoadLibrary(ByVal lpLibFileName As String) As IntPtr
        End Function

#End Region

#End Region

#End Region

        ''' <summary>
        ''' The private constructor, together with NotInheritable, means the class cannot be
        ''' instantiated or derived from. Only its Shared declarations are usable.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

#End Region

End Namespace
