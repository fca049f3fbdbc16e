' Streams audio to and from a test set over a USB connection in fixed 400 ms sample sets,
' optionally sending samples from a WAV file and recording what comes back. Start checks the
' source file against the chosen rate, works out set lengths and sample-rate conversions for each
' transport, and tells the test set to begin. The caller then calls SendSamples and RecoverSamples
' repeatedly, each moving one set. Transmission starts with a zero set, continues with file data,
' a zero-padded partial set and lag silence, and ends on a Last or Only set. On the final read,
' received samples are optionally split into left and right channels and saved to WAV files.
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

Friend Class AudioStreamer


    ''' <summary>
    ''' Each sample set spans NUM_TIME_FRAMES frames of TIME_FRAME_MSEC, so 400 ms; Start uses that
    ''' product to turn the lag time into a count of silent sets.
    ''' </summary>
    Private Const TIME_FRAME_MSEC As Integer = 100
    Private Const NUM_TIME_FRAMES As Integer = 4
    Private Const NUM_SETS_IN_1_SEC As Integer = 2
    Private Const NUM_SAMPLES_1_TIME_FRAME_8kHZ_MONO As Integer = 800
    Private Const NUM_SAMPLES_1_TIME_FRAME_8kHZ_STEREO As Integer = 1600
    Private Const NUM_SAMPLES_1_TIME_FRAME_48kHZ_MONO As Integer = 9600
    Private Const NUM_SAMPLES_1_TIME_FRAME_44_1kHZ_STEREO As Integer = 8820
    Private Const NUM_SAMPLES_1_TIME_FRAME_48kHZ_STEREO As Integer = 9600
    ''' <summary>
    ''' Set lengths for 400 ms: 8000 samples/s mono gives 3200, two channels give 6400, 44100 Hz
    ''' stereo gives 35280 and 48000 Hz stereo gives 38400; these four are the ones Start selects
    ''' from.
    ''' </summary>
    Private Const NUM_SAMPLES_8kHZ_MONO As Integer = 3200
    Private Const NUM_SAMPLES_8kHZ_STEREO As Integer = 6400
    Private Const NUM_SAMPLES_48kHZ_MONO As Integer = 38400
    Private Const NUM_SAMPLES_44_1kHZ_STEREO As Integer = 35280
    Private Const NUM_SAMPLES_48kHZ_STEREO As Integer = 38400

    Public Enum Status
        Success
        InvalidSrcFileName
        InvalidDestFileName
        FilePathTooLong
        FileDoesNotExist
        FileIOError
        NotEnoughMemory
        TooManySamples
        InvalidWavFile
        TestSetCommsFailure
        Failure
    End Enum

    Public Enum AudioStreamDirection
        TxOnly
        RxOnly
        TxAndRx
    End Enum

    Public Enum AudioTransport
        Analogue
        Bluetooth
    End Enum

    Public Enum AudioSampleRate
        Mono_8kHz
        Stereo_44_1kHz
        Stereo_48kHz
    End Enum


    Private mUsbConnection As UsbConnection
    ''' <summary>
    ''' Set by Start from the direction; the Tx flag clears after a Last or Only set is sent, the Rx
    ''' flag clears on the final read, and either being True makes IsStreaming True.
    ''' </summary>
    Private mTxStreaming As Boolean
    Private mRxStreaming As Boolean
    Private mTxDataSource As WavFileReader
    Private mTxSampleBuffer As Short()
    ''' <summary>
    ''' Collects every received sample across the whole stream as boxed Short values; Start presizes
    ''' it and RecoverSamples appends one converted set per call.
    ''' </summary>
    Private mRxSampleBuffer As ArrayList
    ''' <summary>
    ''' Filled only on the final read when dual-channel analogue mono is selected, by
    ''' de-interleaving mRxSampleBuffer; otherwise reset to Nothing.
    ''' </summary>
    Private mRxMonoLeftSamples As Short()
    Private mRxMonoRightSamples As Short()
    ''' <summary>
    ''' Raw set read from the test set, mRxSampleSetActualLength samples long and reused on every
    ''' read.
    ''' </summary>
    Private mRxTempSampleBuffer As Short()
    ''' <summary>
    ''' Destination of down-sampling; when no conversion is needed RecoverSamples points it at
    ''' mRxTempSampleBuffer instead.
    ''' </summary>
    Private mRxSampleSet As Short()

    Private mAudioDirection As AudioStreamDirection
    Private mTxTransport As AudioTransport
    Private mRxTransport As AudioTransport
    Private mSampleRate As AudioSampleRate
    Private mLagTime_ms As UInt32
    Private mRxMonoDualChannelAnalogue As Boolean
    Private mSrcFileName As String
    Private mDestFileName As String

    ''' <summary>
    ''' Index in the WAV data where the next full data set begins; advanced by mSampleSetSrcLength
    ''' per data set.
    ''' </summary>
    Private mTxSampleSetStart As Integer
    Private mSampleSetSrcLength As Integer          'Number of samples in 1 time frame
    Private mTxSampleSetActualLength As Integer     'Actual Number of samples transmitted - could undergo up-sampling
    Private mRxSampleSetActualLength As Integer     'Actual Number of samples received - could undergo down-sampling
    Private mTxUpsampleRequired As Boolean
    Private mTxUpsampleType As SampleRateConversion.SampleConversionType
    Private mTxUpsampler As SampleRateConversion
    Private mRxDownsampleRequired As Boolean
    Private mRxDownsampleType As SampleRateConversion.SampleConversionType
    Private mRxDownsampler As SampleRateConversion
    Private mTxSampleSetType As SampleSetType
    ''' <summary>
    ''' mNumWholeSetsToTx and mTxRemainingSamples are the quotient and remainder of the file's
    ''' sample count divided by mSampleSetSrcLength.
    ''' </summary>
    Private mNumWholeSetsToTx As Integer
    Private mTxRemainingSamples As Integer
    Private mTxNumSetsOfSilence As Integer
    ''' <summary>
    ''' Number of sets SendSamples must send: the leading zero set, whole data sets, an optional
    ''' partial set and lag silence. mNumSetsTx counts sets sent successfully and is compared
    ''' against it to pick each set type.
    ''' </summary>
    Private mTxTotalNumSets As Integer
    Private mNumSetsTx As Integer
    ''' <summary>
    ''' Raised by Cancel only while transmitting; makes the next SendSamples send a zero set that
    ''' ends transmission.
    ''' </summary>
    Private mCancel As Boolean


    Public ReadOnly Property IsStreaming() As Boolean
        Get
            Return (mTxStreaming Or mRxStreaming)
        End Get
    End Property


    Public ReadOnly Property TransmittedSamples() As Short()
        Get
            ' Returns every sample of the source file, not just those sent so far; Nothing when no
            ' file is loaded or it is empty.
            If (mTxDataSource Is Nothing) OrElse (mTxDataSource.NumSamples = 0) Then
                Return Nothing
            Else
                Return mTxDataSource.SampleRange(0, mTxDataSource.NumSamples)
            End If
        End Get
    End Property


    Public ReadOnly Property ReceivedSamples() As Short()
        Get
            ' Withheld while receiving so callers never see a half-filled buffer; the copy gives
            ' the caller an array separate from the ArrayList.
            If (mRxStreaming = True) OrElse (mRxSampleBuffer Is Nothing) OrElse (mRxSampleBuffer.Count = 0) Then
                Return Nothing
            Else
                Dim tempSampleBuffer(mRxSampleBuffer.Count - 1) As Short
                ' ArrayList.CopyTo unboxes each element into the Short array, which works because
                ' only Short arrays are ever added to the list.
                mRxSampleBuffer.CopyTo(tempSampleBuffer)

                Return tempSampleBuffer
            End If
        End Get
    End Property


    Public ReadOnly Property ReceivedMonoLeftSamples() As Short()
        Get
            ' Only set after a final read with dual-channel analogue mono; a copy is returned so
            ' the caller cannot alter the stored channel.
            If (mRxStreaming = True) OrElse (mRxMonoLeftSamples Is Nothing) OrElse (mRxMonoLeftSamples.Length = 0) Then
                Return Nothing
            Else
                Dim tempSampleBuffer(mRxMonoLeftSamples.Length - 1) As Short
                mRxMonoLeftSamples.CopyTo(tempSampleBuffer, 0)

                Return tempSampleBuffer
            End If
        End Get
    End Property


    Public ReadOnly Property ReceivedMonoRightSamples() As Short()
        Get
            If (mRxStreaming = True) OrElse (mRxMonoRightSamples Is Nothing) OrElse (mRxMonoRightSamples.Length = 0) Then
                Return Nothing
            Else
                Dim tempSampleBuffer(mRxMonoRightSamples.Length - 1) As Short
                mRxMonoRightSamples.CopyTo(tempSampleBuffer, 0)

                Return tempSampleBuffer
            End If
        End Get
    End Property


    ''' <summary>
    ''' Defaults are TxOnly, analogue both ways, 48 kHz stereo and no lag, and a successful Start
    ''' overwrites them. The connection's TestSetId is used for every command sent to the test set.
    ''' </summary>
    Public Sub New(ByRef usb As UsbConnection)
        mUsbConnection = usb
        mTxStreaming = False
        mRxStreaming = False
        mCancel = False
        mTxDataSource = Nothing
        mAudioDirection = AudioStreamDirection.TxOnly
        mTxTransport = AudioTransport.Analogue
        mRxTransport = AudioTransport.Analogue
        mSampleRate = AudioSampleRate.Stereo_48kHz
        mLagTime_ms = 0
        mTxUpsampleRequired = False
        mRxDownsampleRequired = False
        mSrcFileName = Nothing
        mDestFileName = Nothing
    End Sub


    Public Function Start(ByVal direction As AudioStreamDirection, ByVal txTransport As AudioTransport, ByVal rxTransport As AudioTransport, ByVal sampleRate As AudioSampleRate, ByVal lagTime_ms As UInt32, ByVal rxMonoDualChannelAnalogue As Boolean, ByVal srcFileName As String, ByVal destFileName As String) As Status
        'Check if file exists and if the properties match
        If (direction <> AudioStreamDirection.RxOnly) Then
            ' A source file is needed only when transmitting; RxOnly skips all file checks and
            ' leaves mTxDataSource as it was.
            If (srcFileName = Nothing) Then
                Return Status.InvalidSrcFileName
            End If
            mTxDataSource = New WavFileReader(srcFileName)
            If Not (mTxDataSource.IsValid) Then
                ' Reader errors map onto this class's Status; UnauthorizedAccess and any unlisted
                ' code become the generic Failure.
                Select Case mTxDataSource.StatusCode
                    Case WavFileBase.Status.NullFileName, WavFileBase.Status.InvalidFileName, WavFileBase.Status.InvalidFileNameFormat
                        Return Status.InvalidSrcFileName
                    Case WavFileBase.Status.DirectoryNotFound, WavFileBase.Status.FileDoesNotExist
                        Return Status.FileDoesNotExist
                    Case WavFileBase.Status.FilePathTooLong
                        Return Status.FilePathTooLong
                    Case WavFileBase.Status.InvalidWavFile
                        Return Status.InvalidWavFile
                    Case WavFileBase.Status.IOError
                        Return Status.FileIOError
                    Case WavFileBase.Status.NotEnoughMemory
                        Return Status.NotEnoughMemory
                    Case WavFileBase.Status.TooManySamples
                        Return Status.TooManySamples
                    Case WavFileBase.Status.UnauthorizedAccess
                        Return Status.Failure
                    Case Else
                        Return Status.Failure
                End Select
            Else
                'Compare properties
                Select Case sampleRate

                    ' The file must match the requested format exactly: 8000 Hz mono, 44100 Hz
                    ' stereo or 48000 Hz stereo. A mismatch clears the reader and returns
                    ' InvalidWavFile before any streaming settings are stored.
                    Case AudioSampleRate.Mono_8kHz
                        If (mTxDataSource.SampleRate <> 8000) OrElse (mTxDataSource.IsStereo) Then
                            mTxDataSource.Clear()
                            Return Status.InvalidWavFile
                        End If

                    Case AudioSampleRate.Stereo_44_1kHz
                        If (mTxDataSource.SampleRate <> 44100) OrElse (mTxDataSource.IsStereo = False) Then
                            mTxDataSource.Clear()
                            Return Status.InvalidWavFile
                        End If

                    Case AudioSampleRate.Stereo_48kHz
                        If (mTxDataSource.SampleRate <> 48000) OrElse (mTxDataSource.IsStereo = False) Then
                            mTxDataSource.Clear()
                            Return Status.InvalidWavFile
                        End If

                End Select

            End If
        End If

        'Assign properties and perform calculations that will be used in SendSamples and RecoverSamples
        mAudioDirection = direction
        mTxTransport = txTransport
        mRxTransport = rxTransport
        mSampleRate = sampleRate
        mLagTime_ms = lagTime_ms
        mRxMonoDualChannelAnalogue = rxMonoDualChannelAnalogue
        mSrcFileName = srcFileName
        mDestFileName = destFileName
        ' Counters restart on each Start so SendSamples begins with set 0, the zero set, and reads
        ' the file from its first sample.
        mNumSetsTx = 0
        mTxSampleSetStart = 0

        'Check if any Sample Rate Conversion is required for the Transmit audio samples
        'Only Analogue type of transport requires up-sampling of the transmit audio samples
        Select Case mSampleRate
            Case AudioSampleRate.Mono_8kHz
                mSampleSetSrcLength = NUM_SAMPLES_8kHZ_MONO
            Case AudioSampleRate.Stereo_44_1kHz
                mSampleSetSrcLength = NUM_SAMPLES_44_1kHZ_STEREO
            Case AudioSampleRate.Stereo_48kHz
                mSampleSetSrcLength = NUM_SAMPLES_48kHZ_STEREO
        End Select

        ' Analogue transmit always runs at 48 kHz stereo, 38400 samples per set, so 8 kHz and 44.1
        ' kHz sources are up-sampled. Bluetooth keeps the source rate and only converts 8 kHz mono
        ' to 8 kHz stereo (6400). Wherever no conversion is chosen, the source and transmitted set
        ' lengths are equal, which SendSamples relies on when it sends file data as read.
        If (mTxTransport = AudioTransport.Analogue) Then
            If (mSampleRate = AudioSampleRate.Mono_8kHz) Then
                mTxUpsampleRequired = True
                mTxUpsampleType = SampleRateConversion.SampleConversionType.Convert8kHzTo48kHz
                mTxSampleSetActualLength = NUM_SAMPLES_48kHZ_STEREO
            ElseIf (mSampleRate = AudioSampleRate.Stereo_44_1kHz) Then
                mTxUpsampleRequired = True
                mTxUpsampleType = SampleRateConversion.SampleConversionType.Convert44P1kHzTo48kHz
                mTxSampleSetActualLength = NUM_SAMPLES_48kHZ_STEREO
            Else
                mTxUpsampleRequired = False
                mTxSampleSetActualLength = NUM_SAMPLES_48kHZ_STEREO
            End If
        Else
            Select Case mSampleRate
                Case AudioSampleRate.Mono_8kHz
                    mTxSampleSetActualLength = NUM_SAMPLES_8kHZ_STEREO
                    mTxUpsampleType = SampleRateConversion.SampleConversionType.Convert8kHzMonoTo8kHzStereo
                    mTxUpsampleRequired = True

                Case AudioSampleRate.Stereo_44_1kHz
                    mTxSampleSetActualLength = NUM_SAMPLES_44_1kHZ_STEREO
                    mTxUpsampleRequired = False

                Case AudioSampleRate.Stereo_48kHz
                    mTxSampleSetActualLength = NUM_SAMPLES_48kHZ_STEREO
                    mTxUpsampleRequired = False
            End Select
        End If

        'Calculate Tx frames - aren't needed for Rx-only
        If (direction <> AudioStreamDirection.RxOnly) Then
            ' Worked example for 100000 samples at 48 kHz stereo (set length 38400): 2 whole sets
            ' with 23200 samples left over.
            mNumWholeSetsToTx = mTxDataSource.NumSamples \ mSampleSetSrcLength
            mTxRemainingSamples = mTxDataSource.NumSamples Mod mSampleSetSrcLength

            'Sets of samples of silance for the lag time
            'If the remaining samples is not zero, then adjust the lag time and allow for partial sets
            Dim lagTimeRemainder As Integer = 0
            If mTxRemainingSamples > 0 Then
                ' The partial set is padded to a full 400 ms, so its padding already supplies part
                ' of the lag; in the example (38400 - 23200) * 400 \ 38400 = 158 ms.
                lagTimeRemainder = ((mSampleSetSrcLength - mTxRemainingSamples) * (TIME_FRAME_MSEC * NUM_TIME_FRAMES)) \ mSampleSetSrcLength
            End If
            ' Silent sets round up: a 1000 ms lag gives 1000 - 158 = 842, and 842 \ 400 = 2 with
            ' 42 over, so 3 sets. If the padding exceeds the lag the difference is negative;
            ' integer division truncates toward zero and Mod is not positive, so no silent sets
            ' are added.
            mTxNumSetsOfSilence = (CInt(mLagTime_ms) - lagTimeRemainder) \ (TIME_FRAME_MSEC * NUM_TIME_FRAMES)
            If (CInt(mLagTime_ms) - lagTimeRemainder) Mod (TIME_FRAME_MSEC * NUM_TIME_FRAMES) > 0 Then
                mTxNumSetsOfSilence += 1
            End If

            ' Total = whole sets + silence + 1 for a partial set + 1 for the leading zero set
            ' SendSamples always sends first; the example gives 2 + 3 + 1 + 1 = 7.
            mTxTotalNumSets = mNumWholeSetsToTx + mTxNumSetsOfSilence
            If mTxRemainingSamples > 0 Then
                mTxTotalNumSets += 1
            End If
            mTxTotalNumSets += 1
        Else
            ' With no transmit, this value only sizes the receive buffer below.
            mTxTotalNumSets = 240
        End If

        'Create temporary buffers, variables and SRC-based types/objects needed for this streaming process
        'Decide rx sample set actual length
        If (mRxTransport = AudioTransport.Analogue) Then
            ' Analogue receive always arrives as 48 kHz stereo sets. For 8 kHz it is down-sampled
            ' to stereo when dual-channel is wanted and to mono otherwise, 44.1 kHz is converted,
            ' and 48 kHz is kept as received.
            mRxSampleSetActualLength = NUM_SAMPLES_48kHZ_STEREO
            If (mSampleRate = AudioSampleRate.Mono_8kHz) Then
                mRxDownsampleRequired = True
                If (mRxMonoDualChannelAnalogue = True) Then
                    mRxDownsampleType = SampleRateConversion.SampleConversionType.Convert48kHzTo8kHzStereo
                Else
                    mRxDownsampleType = SampleRateConversion.SampleConversionType.Convert48kHzTo8kHzMono
                End If
            ElseIf (mSampleRate = AudioSampleRate.Stereo_44_1kHz) Then
                mRxDownsampleRequired = True
                mRxDownsampleType = SampleRateConversion.SampleConversionType.Convert48kHzTo44P1kHz
            Else
                mRxDownsampleRequired = False
            End If
        Else
            Select Case mSampleRate

                ' Bluetooth 8 kHz arrives as 6400-sample stereo sets and is reduced to mono; other
                ' rates are taken as received.
                Case AudioSampleRate.Mono_8kHz
                    mRxDownsampleRequired = True
                    mRxDownsampleType = SampleRateConversion.SampleConversionType.Convert8kHzStereoTo8kHzMono
                    mRxSampleSetActualLength = NUM_SAMPLES_8kHZ_STEREO
                Case AudioSampleRate.Stereo_44_1kHz
                    mRxDownsampleRequired = False
                    mRxSampleSetActualLength = NUM_SAMPLES_44_1kHZ_STEREO
                Case AudioSampleRate.Stereo_48kHz
                    mRxDownsampleRequired = False
                    mRxSampleSetActualLength = NUM_SAMPLES_48kHZ_STEREO

            End Select

        End If

        If (direction <> AudioStreamDirection.TxOnly) Then
            'Create the temp buffer to hold samples as they are read from the Test Set
            mRxTempSampleBuffer = New Short(mRxSampleSetActualLength - 1) {}
            If (mRxMonoDualChannelAnalogue = False) Then
                'Create the rx sample set buffer to hold samples after down-sampling. 
                'This is always a dual-channel timeframe buffer.
                mRxSampleSet = New Short(mSampleSetSrcLength - 1) {}
            Else
                'Create twice the sample set buffer to hold samples after down-sampling. 
                'This is always a dual-channel timeframe buffer.
                mRxSampleSet = New Short(mSampleSetSrcLength * 2 - 1) {}
            End If

            ' Capacity is five sets beyond the expected transmit length; for RxOnly at 48 kHz
            ' stereo that is 245 * 38400 = 9408000 elements, and the ArrayList still grows if more
            ' sets arrive.
            Dim arraySize As Integer = (mTxTotalNumSets + 5) * mRxSampleSetActualLength
            mRxSampleBuffer = New ArrayList(arraySize)
        End If

        ' Converters are built only when needed; a converter left over from an earlier Start stays
        ' in its field but is never called, because these flags gate every Convert call.
        If (mTxUpsampleRequired = True) Then
            mTxUpsampler = New SampleRateConversion(mTxUpsampleType)
        End If
        If (mRxDownsampleRequired = True) Then
            mRxDownsampler = New SampleRateConversion(mRxDownsampleType)
        End If

        'Send command to Test Set to start streaming
        Dim cmdReply As UsbCmdStatusCode
        ' The streaming flags are only raised after the test set accepts the start command, so a
        ' failed start leaves them as they were.
        cmdReply = StartAudioStreaming(mUsbConnection.TestSetId)
        If (cmdReply <> UsbCmdStatusCode.Success) Then
            If mTxDataSource IsNot Nothing Then mTxDataSource.Clear()
            Return Status.TestSetCommsFailure
        Else
            'Success. Everything is init
            If (direction = AudioStreamDirection.TxAndRx) Then
                mTxStreaming = True
                mRxStreaming = True
            ElseIf (direction = AudioStreamDirection.TxOnly) Then
                mTxStreaming = True
                mRxStreaming = False
            Else
                mTxStreaming = False
                mRxStreaming = True
            End If
            ' A cancel requested during an earlier stream is discarded here.
            mCancel = False
            Return Status.Success
        End If
    End Function

    Public Sub Cancel()
        ' Cancelling affects only transmission; receiving continues until the caller makes a final
        ' read.
        If mTxStreaming Then
            mCancel = True
        End If
    End Sub

    Public Function SendSamples() As Status

        ' Calls after transmission has ended, or in RxOnly mode, succeed without sending anything.
        If Not mTxStreaming Then Return Status.Success

        ' A cancel turns the next set into the final one: Only if nothing has been sent yet,
        ' otherwise Last, and the buffer chosen below is all zeros.
        If mCancel Then
            'The last set is always sent regardless of remaining samples. The remaining samples have zeros padded
            'at the end.
            If mNumSetsTx = 0 Then
                mTxSampleSetType = SampleSetType.Only 'Will only use this option for two-way calls
            Else
                mTxSampleSetType = SampleSetType.Last
            End If
        Else
            ' Normal order with the example total of 7: set 0 is First, sets 1 to 5 are General
            ' and set 6 is Last; a total of 1 makes set 0 Only.
            If mNumSetsTx = 0 Then
                If mTxTotalNumSets = 1 Then
                    mTxSampleSetType = SampleSetType.Only
                Else
                    mTxSampleSetType = SampleSetType.First
                End If
            ElseIf mNumSetsTx = mTxTotalNumSets - 1 Then
                mTxSampleSetType = SampleSetType.Last
            Else
                mTxSampleSetType = SampleSetType.General
            End If
        End If

        ' Set 0 and a cancel set are fresh zero-filled arrays of the transmitted length, so no
        ' file data is consumed by them.
        If mCancel OrElse mNumSetsTx = 0 Then
            mTxSampleBuffer = New Short(mTxSampleSetActualLength - 1) {}
        Else
            ' Sets 1 through mNumWholeSetsToTx carry file data in order; with 2 whole sets these
            ' are sets 1 and 2, read from sample 0 and sample 38400.
            If (mNumSetsTx < mNumWholeSetsToTx + 1) Then
                If mTxUpsampleRequired = False Then
                    ' Without conversion the source length equals the transmitted length, so the
                    ' range is sent exactly as read.
                    mTxSampleBuffer = mTxDataSource.SampleRange(mTxSampleSetStart, mSampleSetSrcLength)
                    If mTxSampleBuffer Is Nothing Then Return Status.Failure
                Else
                    Dim sourceSamples() As Short = mTxDataSource.SampleRange(mTxSampleSetStart, mSampleSetSrcLength)
                    If sourceSamples Is Nothing Then Return Status.Failure
                    ReDim mTxSampleBuffer(mTxSampleSetActualLength - 1)
                    mTxUpsampler.Convert(sourceSamples, mTxSampleBuffer)
                End If
                mTxSampleSetStart += mSampleSetSrcLength
            ElseIf (mNumSetsTx = mNumWholeSetsToTx + 1) AndAlso (mTxRemainingSamples <> 0) Then
                Dim sourceSamples() As Short = mTxDataSource.SampleRange(mTxSampleSetStart, mTxRemainingSamples)
                If sourceSamples Is Nothing Then Return Status.Failure
                'Need to Pad zeros to the length of sampleSetSrcLength first before up-sampling
                ReDim Preserve sourceSamples(mSampleSetSrcLength - 1)
                ' ReDim Preserve keeps the samples read and fills the new tail with zeros, so both
                ' paths below send a full-length set.
                If mTxUpsampleRequired = False Then
                    mTxSampleBuffer = sourceSamples
                Else
                    ReDim mTxSampleBuffer(mTxSampleSetActualLength - 1)
                    mTxUpsampler.Convert(sourceSamples, mTxSampleBuffer)
                End If
            Else
                ' Every set after the file data, lag silence included, is sent as zeros until the
                ' Last set.
                ReDim mTxSampleBuffer(mTxSampleSetActualLength - 1)
            End If
        End If

        ' mNumSetsTx advances only after the test set accepts the set, so a failed send keeps the
        ' same set type on the next call.
        Dim txReply As UsbCmdStatusCode = SendAudioSamples(mUsbConnection.TestSetId, mTxSampleSetType, mTxSampleSetActualLength, mTxSampleBuffer)
        If (txReply <> UsbCmdStatusCode.Success) Then Return Status.TestSetCommsFailure
        mNumSetsTx += 1

        If (mTxSampleSetType = SampleSetType.Last) OrElse (mTxSampleSetType = SampleSetType.Only) Then mTxStreaming = False

        Return Status.Success
    End Function

    Public Function RecoverSamples(ByVal lastRead As Boolean) As Status
        If Not mRxStreaming Then Return Status.Success 'Call may have already ended so this call is ignored.

        Dim cmdReply As UsbCmdStatusCode
        ' Each call reads exactly one set of the receive length; the caller decides when reception
        ' ends by passing lastRead.
        cmdReply = ReadAudioSamples(mUsbConnection.TestSetId, mRxSampleSetActualLength, mRxTempSampleBuffer)
        If (cmdReply <> UsbCmdStatusCode.Success) Then
            ' A read failure also clears the transmit source but leaves the receive flag set.
            If mTxDataSource IsNot Nothing Then mTxDataSource.Clear()
            Return Status.TestSetCommsFailure
        Else

            If (mRxDownsampleRequired = True) Then
                mRxDownsampler.Convert(mRxTempSampleBuffer, mRxSampleSet)
            Else
                ' Without conversion the raw buffer is appended directly; AddRange boxes and
                ' stores each value, so reusing the buffer on the next read does not change what
                ' was already stored.
                mRxSampleSet = mRxTempSampleBuffer
            End If

            mRxSampleBuffer.AddRange(mRxSampleSet)

            If lastRead Then
                ' Clearing the flag first makes the received-sample properties return data from
                ' here on.
                mRxStreaming = False
                mRxSampleBuffer.TrimToSize()

                If (mRxMonoDualChannelAnalogue = True) Then
                    'Create the Mono Left and Right audio sample buffers
                    Dim monoSampleBufferSize As Integer = (mRxSampleBuffer.Count \ 2)
                    ReDim mRxMonoLeftSamples(monoSampleBufferSize - 1)
                    ReDim mRxMonoRightSamples(monoSampleBufferSize - 1)

                    'Fill up the Mono Left and Right audio sample buffers
                    Dim bIsLeftSample As Boolean = True
                    ' Samples are interleaved left then right: [a, b, c, d] gives left [a, c] and
                    ' right [b, d]; cnt advances only after a right sample.
                    Dim cnt As Integer = 0
                    For Each s As Short In mRxSampleBuffer
                        If bIsLeftSample = True Then
                            mRxMonoLeftSamples(cnt) = s
                            bIsLeftSample = False
                        Else
                            mRxMonoRightSamples(cnt) = s
                            bIsLeftSample = True
                            cnt += 1
                        End If
                    Next
                Else
                    ' Without dual-channel, results from an earlier stream are dropped so the mono
                    ' properties return Nothing.
                    mRxMonoLeftSamples = Nothing
                    mRxMonoRightSamples = Nothing
                End If

                ' Saving happens only on the final read and only with a destination name; the save
                ' status replaces Success as the return value.
                If (mDestFileName <> Nothing) Then
                    Dim fileStatus As Status
                    If (mRxMonoDualChannelAnalogue = False) Then
                        ' A single-file save writes the whole buffer in the format of the
                        ' requested rate.
                        Dim savedSamples(mRxSampleBuffer.Count - 1) As Short
                        mRxSampleBuffer.CopyTo(savedSamples)
                        fileStatus = SaveToWavFile(mDestFileName, savedSamples, mSampleRate)
                    Else
                        'Form new destination filename for the left and rigth audio samples
                        Dim directoryName As String = System.IO.Path.GetDirectoryName(mDestFileName)
                        Dim fileNameWithoutExt As String = System.IO.Path.GetFileNameWithoutExtension(mDestFileName)
                        Dim fileExt As String = System.IO.Path.GetExtension(mDestFileName)
                        ' For example, call.wav becomes call_L.wav and call_R.wav in the same
                        ' directory.
                        Dim destFilenameL As String = System.IO.Path.Combine(directoryName, fileNameWithoutExt & "_L" & fileExt)
                        Dim destFilenameR As String = System.IO.Path.Combine(directoryName, fileNameWithoutExt & "_R" & fileExt)

                        'Save dual rx audio samples to 2 separate mono channel files
                        'This is different to analogue mono single channel and analogue mono cross-connect single channel
                        'Analogue dual mono is same format as 2-way SACCH audio
                        fileStatus = SaveToWavFile(destFilenameL, mRxMonoLeftSamples, mSampleRate)
                        ' The right file is written only if the left one succeeded, so the first
                        ' failure is the one returned.
                        If (fileStatus = Status.Success) Then
                            fileStatus = SaveToWavFile(destFilenameR, mRxMonoRightSamples, mSampleRate)
                        End If
                    End If
                    Return fileStatus
                End If
            End If

            Return Status.Success
        End If
    End Function

    ''' <summary>
    ''' Builds a WAV from the samples with channel count and rate taken from the requested rate,
    ''' writes it, and maps writer errors the same way Start maps reader errors, except that name
    ''' errors become InvalidDestFileName.
    ''' </summary>
    Private Function SaveToWavFile(ByVal filename As String, ByVal audioSamples As Short(), ByVal sampleRate As AudioSampleRate) As Status
        Dim writer As New WavFileWriter
        writer.Filename = filename
        writer.NumSamples = audioSamples.Length

        Select Case sampleRate
            Case AudioSampleRate.Mono_8kHz
                writer.IsStereo = False
                writer.SampleRate = 8000
            Case AudioSampleRate.Stereo_44_1kHz
                writer.IsStereo = True
                writer.SampleRate = 44100
            Case AudioSampleRate.Stereo_48kHz
                writer.IsStereo = True
                writer.SampleRate = 48000
        End Select

        writer.SampleRange(0, audioSamples.Length) = audioSamples
        writer.WriteFile()
        If writer.IsValid = False Then
            Select Case writer.StatusCode
                Case WavFileBase.Status.NullFileName, WavFileBase.Status.InvalidFileName, WavFileBase.Status.InvalidFileNameFormat
                    Return Status.InvalidDestFileName
                Case WavFileBase.Status.DirectoryNotFound, WavFileBase.Status.FileDoesNotExist
                    Return Status.FileDoesNotExist
                Case WavFileBase.Status.FilePathTooLong
                    Return Status.FilePathTooLong
                Case WavFileBase.Status.InvalidWavFile
                    Return Status.InvalidWavFile
                Case WavFileBase.Status.IOError
                    Return Status.FileIOError
                Case WavFileBase.Status.NotEnoughMemory
                    Return Status.NotEnoughMemory
                Case WavFileBase.Status.TooManySamples
                    Return Status.TooManySamples
                Case WavFileBase.Status.UnauthorizedAccess
                    Return Status.Failure
                Case Else
                    Return Status.Failure
            End Select
        End If
        Return Status.Success
    End Function
End Class
