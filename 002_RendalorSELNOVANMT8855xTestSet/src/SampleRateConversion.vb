''' <summary>
''' Converts 16-bit audio sets between the rates and channel layouts that AudioStreamer streams.
''' Stereo is interleaved left, right. Every type runs through one polyphase resampler: up by L,
''' low-pass with a Blackman-windowed sinc cut off at the Nyquist frequency of the lower rate,
''' down by M. One object serves one stream: the filter history and the resampling phase carry
''' over from each Convert call to the next, so consecutive sets join without a seam. The filter
''' delays the audio by about 3 ms for the 8 kHz/48 kHz types and 0.6 ms between 48 kHz and 44.1 kHz.
''' </summary>
Friend Class SampleRateConversion

    ''' <summary>
    ''' The 48 kHz side is always stereo. Where mono meets stereo, mono goes out on both
    ''' channels, and stereo comes in as its left channel (the slot the test set uses for mono).
    ''' </summary>
    Public Enum SampleConversionType
        Convert8kHzTo48kHz              ' 8 kHz mono to 48 kHz stereo, 1 in to 12 out
        Convert8kHzMonoTo8kHzStereo     ' each sample twice
        Convert48kHzTo8kHzStereo        ' 12 in to 2 out
        Convert48kHzTo8kHzMono          ' 12 in to 1 out, left channel
        Convert48kHzTo44P1kHz           ' stereo to stereo, 160 frames in to 147 out
        Convert44P1kHzTo48kHz           ' stereo to stereo, 147 frames in to 160 out
        Convert8kHzStereoTo8kHzMono     ' left sample of each pair
    End Enum

    ''' <summary>
    ''' Half the filter length, in periods of the lower rate. 24 gives 8 kHz conversions a
    ''' transition band of about 3.55 to 4.45 kHz and 74 dB of stop-band rejection.
    ''' </summary>
    Private Const FILTER_HALF_LENGTH As Integer = 24

    Private mUpFactor As Integer            ' L
    Private mDownFactor As Integer          ' M
    Private mInChannels As Integer
    Private mOutChannels As Integer
    Private mTapsPerPhase As Integer
    ''' <summary>
    ''' (phase, tap). Phase p of the prototype filter h is h(tap * L + p).
    ''' </summary>
    Private mCoefficients As Double(,)
    ''' <summary>
    ''' Last mTapsPerPhase - 1 input frames of each filtered channel, oldest first.
    ''' </summary>
    Private mHistory As Double()()
    ''' <summary>
    ''' Position of the next output frame, in 1/L input frames from the start of the next input.
    ''' </summary>
    Private mPhase As Long


    Public Sub New(ByVal conversionType As SampleConversionType)
        Select Case conversionType
            Case SampleConversionType.Convert8kHzTo48kHz
                Setup(6, 1, 1, 2)
            Case SampleConversionType.Convert8kHzMonoTo8kHzStereo
                Setup(1, 1, 1, 2)
            Case SampleConversionType.Convert48kHzTo8kHzStereo
                Setup(1, 6, 2, 2)
            Case SampleConversionType.Convert48kHzTo8kHzMono
                Setup(1, 6, 2, 1)
            Case SampleConversionType.Convert48kHzTo44P1kHz
                Setup(147, 160, 2, 2)
            Case SampleConversionType.Convert44P1kHzTo48kHz
                Setup(160, 147, 2, 2)
            Case SampleConversionType.Convert8kHzStereoTo8kHzMono
                Setup(1, 1, 2, 1)
        End Select
    End Sub


    Private Sub Setup(ByVal upFactor As Integer, ByVal downFactor As Integer, ByVal inChannels As Integer, ByVal outChannels As Integer)
        mUpFactor = upFactor
        mDownFactor = downFactor
        mInChannels = inChannels
        mOutChannels = outChannels
        mPhase = 0

        If (upFactor = 1) AndAlso (downFactor = 1) Then
            ' Channel conversion only: one unit tap copies the samples through exactly.
            mTapsPerPhase = 1
            mCoefficients = New Double(0, 0) {{1.0}}
        Else
            Dim ratio As Integer = Math.Max(upFactor, downFactor)
            mTapsPerPhase = CInt(Math.Ceiling(2.0 * FILTER_HALF_LENGTH * ratio / upFactor))
            Dim length As Integer = mTapsPerPhase * upFactor
            Dim centre As Double = (length - 1) / 2.0
            ' Cut-off in cycles per sample at the up-sampled rate: the lower rate's Nyquist.
            Dim cutoff As Double = 0.5 / ratio
            mCoefficients = New Double(upFactor - 1, mTapsPerPhase - 1) {}
            For phase As Integer = 0 To upFactor - 1
                Dim sum As Double = 0.0
                For tap As Integer = 0 To mTapsPerPhase - 1
                    Dim k As Integer = tap * upFactor + phase
                    Dim x As Double = 2.0 * cutoff * (k - centre)
                    Dim sinc As Double = If(x = 0.0, 1.0, Math.Sin(Math.PI * x) / (Math.PI * x))
                    Dim window As Double = 0.42 - 0.5 * Math.Cos(2.0 * Math.PI * k / (length - 1)) + 0.08 * Math.Cos(4.0 * Math.PI * k / (length - 1))
                    mCoefficients(phase, tap) = sinc * window
                    sum += mCoefficients(phase, tap)
                Next
                ' Each phase passes DC at unity gain, so no phase is louder than another.
                For tap As Integer = 0 To mTapsPerPhase - 1
                    mCoefficients(phase, tap) /= sum
                Next
            Next
        End If

        mHistory = New Double(Math.Min(inChannels, outChannels) - 1)() {}
        For ch As Integer = 0 To mHistory.Length - 1
            mHistory(ch) = New Double(mTapsPerPhase - 2) {}
        Next
    End Sub


    ''' <summary>
    ''' Converts one set into the caller's pre-sized output. With the sizes AudioStreamer uses the
    ''' output is exactly filled; output beyond what the input yields is zeroed, and input beyond
    ''' what the output holds is dropped (the stream then restarts its phase at the next set).
    ''' </summary>
    Public Sub Convert(ByVal input As Short(), ByVal output As Short())
        Dim historyLength As Integer = mTapsPerPhase - 1
        Dim numInFrames As Integer = input.Length \ mInChannels
        Dim numOutFrames As Integer = output.Length \ mOutChannels
        Dim numChannels As Integer = mHistory.Length

        ' Per filtered channel: history followed by this set's frames.
        Dim work(numChannels - 1)() As Double
        For ch As Integer = 0 To numChannels - 1
            work(ch) = New Double(historyLength + numInFrames - 1) {}
            Array.Copy(mHistory(ch), work(ch), historyLength)
            For i As Integer = 0 To numInFrames - 1
                work(ch)(historyLength + i) = input(i * mInChannels + ch)
            Next
        Next

        Dim values(numChannels - 1) As Short
        Dim endPosition As Long = CLng(numInFrames) * mUpFactor
        Dim position As Long = mPhase
        Dim frame As Integer = 0
        Do While (frame < numOutFrames) AndAlso (position < endPosition)
            Dim newest As Integer = CInt(position \ mUpFactor) + historyLength
            Dim phase As Integer = CInt(position Mod mUpFactor)
            For ch As Integer = 0 To numChannels - 1
                Dim samples As Double() = work(ch)
                Dim acc As Double = 0.0
                For tap As Integer = 0 To mTapsPerPhase - 1
                    acc += mCoefficients(phase, tap) * samples(newest - tap)
                Next
                values(ch) = CShort(Math.Max(Short.MinValue, Math.Min(Short.MaxValue, Math.Round(acc))))
            Next
            For outCh As Integer = 0 To mOutChannels - 1
                output(frame * mOutChannels + outCh) = values(Math.Min(outCh, numChannels - 1))
            Next
            frame += 1
            position += mDownFactor
        Loop
        Array.Clear(output, frame * mOutChannels, output.Length - frame * mOutChannels)

        mPhase = Math.Max(0L, position - endPosition)
        For ch As Integer = 0 To numChannels - 1
            Array.Copy(work(ch), numInFrames, mHistory(ch), 0, historyLength)
        Next
    End Sub
End Class
