Imports System.Linq
Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports Xunit

Namespace SampleRateConversionTests

    Public Class SampleRateConversionTests

        Private Const AMPLITUDE As Double = 10000.0

        ''' <summary>
        ''' Interleaved sine frames; channel c has frequency freqs(c) and level AMPLITUDE / (c + 1).
        ''' </summary>
        Private Shared Function Sine(ByVal numFrames As Integer, ByVal sampleRate As Integer, ParamArray freqs As Double()) As Short()
            Dim samples(numFrames * freqs.Length - 1) As Short
            For i As Integer = 0 To numFrames - 1
                For c As Integer = 0 To freqs.Length - 1
                    samples(i * freqs.Length + c) = CShort(Math.Round(AMPLITUDE / (c + 1) * Math.Sin(2 * Math.PI * freqs(c) * i / sampleRate)))
                Next
            Next
            Return samples
        End Function

        ''' <summary>
        ''' Runs consecutive sets through one converter, as AudioStreamer does, and joins the outputs.
        ''' </summary>
        Private Shared Function ConvertInSets(ByVal type As SampleRateConversion.SampleConversionType, ByVal input As Short(), ByVal inSetLength As Integer, ByVal outSetLength As Integer) As Short()
            Dim converter As New SampleRateConversion(type)
            Dim numSets As Integer = input.Length \ inSetLength
            Dim output(numSets * outSetLength - 1) As Short
            For s As Integer = 0 To numSets - 1
                Dim inSet(inSetLength - 1) As Short
                Dim outSet(outSetLength - 1) As Short
                Array.Copy(input, s * inSetLength, inSet, 0, inSetLength)
                converter.Convert(inSet, outSet)
                Array.Copy(outSet, 0, output, s * outSetLength, outSetLength)
            Next
            Return output
        End Function

        ''' <summary>
        ''' One channel of interleaved samples, skipping the first 20 ms of filter settling.
        ''' </summary>
        Private Shared Function Channel(ByVal samples As Short(), ByVal numChannels As Integer, ByVal index As Integer, ByVal sampleRate As Integer) As Double()
            Dim skip As Integer = sampleRate \ 50
            Dim result(samples.Length \ numChannels - skip - 1) As Double
            For i As Integer = 0 To result.Length - 1
                result(i) = samples((i + skip) * numChannels + index)
            Next
            Return result
        End Function

        Private Shared Function Rms(ByVal x As Double()) As Double
            Return Math.Sqrt(x.Sum(Function(v) v * v) / x.Length)
        End Function

        ''' <summary>
        ''' Frequency from the first and last rising zero crossings, interpolated between samples.
        ''' </summary>
        Private Shared Function Frequency(ByVal x As Double(), ByVal sampleRate As Integer) As Double
            Dim first As Double = -1
            Dim last As Double = -1
            Dim count As Integer = 0
            For i As Integer = 1 To x.Length - 1
                If (x(i - 1) < 0) AndAlso (x(i) >= 0) Then
                    last = i - 1 + x(i - 1) / (x(i - 1) - x(i))
                    If first < 0 Then first = last
                    count += 1
                End If
            Next
            Return (count - 1) * sampleRate / (last - first)
        End Function

        Private Shared Sub AssertTone(ByVal x As Double(), ByVal sampleRate As Integer, ByVal freq As Double, ByVal amplitude As Double)
            Assert.InRange(Frequency(x, sampleRate), freq * 0.999, freq * 1.001)
            ' Within 0.1 dB.
            Assert.InRange(Rms(x), amplitude / Math.Sqrt(2) * 0.989, amplitude / Math.Sqrt(2) * 1.012)
        End Sub

        <Fact>
        Public Sub Upsampling8kTo48kKeepsFrequencyAndLevelOnBothChannels()
            Const freq As Double = 1000.0
            ' Three 400 ms sets: 3200 mono samples in, 38400 stereo samples out each.
            Dim output As Short() = ConvertInSets(SampleRateConversion.SampleConversionType.Convert8kHzTo48kHz, Sine(9600, 8000, freq), 3200, 38400)

            Dim left As Double() = Channel(output, 2, 0, 48000)
            AssertTone(left, 48000, freq, AMPLITUDE)
            Assert.Equal(left, Channel(output, 2, 1, 48000))
        End Sub

        <Fact>
        Public Sub Downsampling48kTo8kKeepsFrequencyAndLevel()
            Const freq As Double = 1000.0
            ' Left carries freq, right 700 Hz at half level; three sets of 38400 stereo samples.
            Dim input As Short() = Sine(57600, 48000, freq, 700.0)

            Dim stereo As Short() = ConvertInSets(SampleRateConversion.SampleConversionType.Convert48kHzTo8kHzStereo, input, 38400, 6400)
            AssertTone(Channel(stereo, 2, 0, 8000), 8000, freq, AMPLITUDE)
            AssertTone(Channel(stereo, 2, 1, 8000), 8000, 700.0, AMPLITUDE / 2)

            ' Mono takes the left channel.
            Dim mono As Short() = ConvertInSets(SampleRateConversion.SampleConversionType.Convert48kHzTo8kHzMono, input, 38400, 3200)
            AssertTone(Channel(mono, 1, 0, 8000), 8000, freq, AMPLITUDE)
        End Sub

        <Fact>
        Public Sub ChannelConversionsMapSamples()
            Dim toStereo As New SampleRateConversion(SampleRateConversion.SampleConversionType.Convert8kHzMonoTo8kHzStereo)
            Dim stereo(5) As Short
            toStereo.Convert(New Short() {1, -2, 32767}, stereo)
            Assert.Equal(New Short() {1, 1, -2, -2, 32767, 32767}, stereo)

            ' Mono takes the left sample of each pair.
            Dim toMono As New SampleRateConversion(SampleRateConversion.SampleConversionType.Convert8kHzStereoTo8kHzMono)
            Dim mono(2) As Short
            toMono.Convert(New Short() {1, 10, -2, 20, -32768, 30}, mono)
            Assert.Equal(New Short() {1, -2, -32768}, mono)
        End Sub

        <Fact>
        Public Sub Downsampling48kTo44P1kFillsCallersOutputWithTone()
            ' Two sets of 38400 samples in, 35280 out each (17640 stereo frames per 400 ms).
            Dim output As Short() = ConvertInSets(SampleRateConversion.SampleConversionType.Convert48kHzTo44P1kHz, Sine(38400, 48000, 1000.0, 1000.0), 38400, 35280)

            AssertTone(Channel(output, 2, 0, 44100), 44100, 1000.0, AMPLITUDE)
            ' The last 10 ms (441 frames) of the final set is tone, not padding.
            Dim right As Double() = Channel(output, 2, 1, 44100)
            Dim tail As Double() = right.Skip(right.Length - 441).ToArray()
            Assert.InRange(Rms(tail), AMPLITUDE / 2 / Math.Sqrt(2) * 0.98, AMPLITUDE / 2 / Math.Sqrt(2) * 1.02)
        End Sub

        <Fact>
        Public Sub Upsampling44P1kTo48kKeepsFrequencyAndLevel()
            ' Two sets of 35280 stereo samples in, 38400 out each, as analogue transmit sends them.
            Dim output As Short() = ConvertInSets(SampleRateConversion.SampleConversionType.Convert44P1kHzTo48kHz, Sine(35280, 44100, 1000.0, 700.0), 35280, 38400)

            AssertTone(Channel(output, 2, 0, 48000), 48000, 1000.0, AMPLITUDE)
            AssertTone(Channel(output, 2, 1, 48000), 48000, 700.0, AMPLITUDE / 2)
        End Sub
    End Class

End Namespace
