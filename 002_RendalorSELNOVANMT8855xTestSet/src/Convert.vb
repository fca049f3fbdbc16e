' Shared helpers that turn engineering values (volts, seconds, dB, dBFS, percent) into the
' unsigned or scaled integers the Test Set stores, and turn them back. They also format values as
' display strings. Methods that go to integers return False when the scaled value would not fit,
' and leave the output untouched. Many helpers reuse each other: MilliVoltsToString goes through
' MilliVoltsToVolts and VoltsToString, and the percent conversions work through dB with 20·log10.
Imports Rendalor.SELNOVAN.MT8855x.Driver

''' <summary>
''' Class containing method that convert values from BITS software integer values into engineering units
''' and vice versa.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class Convert
    ''' <summary>
    ''' The private constructor means the class cannot be instantiated, so callers use only the
    ''' Shared members.
    ''' </summary>
    Private Sub New()
    End Sub
    '''<summary>
    '''  The resolution value for values in mV.  
    '''</summary>
    Public Enum MilliVoltsResolution As Byte
        One
        Ten
        OneHundred
    End Enum
    'Convert an integer value in engineering units to BITS software type integer values.
    'The input will be checked to ensure it will not exceed acceptable limits.  If the
    'input value would otherwise cause the integer acceptable range to be exceeded, false
    'is returned.
    Public Shared Function VoltsToUnsignedMilliVolts(ByVal voltage As Single, _
                                              ByRef milliVolts As UShort, _
                                              Optional ByVal resolution As MilliVoltsResolution = MilliVoltsResolution.One) _
                                              As Boolean
        ' A negative voltage cannot be held in a UShort, so it is rejected before scaling.
        If voltage < 0.0 Then
            Return False
        End If
        voltage = voltage * 1000
        ' The limit is about 65.535 V; for example, 65.6 V becomes 65600, which is above 65535, so
        ' the result is False.
        If voltage > UShort.MaxValue Then
            Return False
        End If
        ' CUShort rounds to the nearest integer, with ties going to the even value.
        milliVolts = CUShort(voltage)
        Select Case resolution
            Case MilliVoltsResolution.One

            Case MilliVoltsResolution.Ten
                ' Integer division drops the last digit, so the value rounds down to a multiple of
                ' ten, e.g. 1234 becomes 1230.
                milliVolts = CUShort((milliVolts \ 10) * 10)
            Case MilliVoltsResolution.OneHundred
                ' In the same way, 1234 becomes 1200.
                milliVolts = CUShort((milliVolts \ 100) * 100)
        End Select
        Return True
    End Function
    Public Shared Sub MilliVoltsToVolts(ByVal milliVolts As UShort, _
                                 ByRef voltage As Single)
        ' For example, 1500 mV becomes 1.5 V.
        voltage = milliVolts / 1000.0F
    End Sub
    Public Shared Function VoltsToString(ByVal voltage As Single) As String
        Return String.Format("{0:F3} V", voltage)
    End Function
    Public Shared Function MilliVoltsToString(ByVal milliVolts As UShort) As String
        ' Zero is shown as "0 V", not "0 mV".
        If milliVolts = 0 Then
            Return "0 V"
        End If
        ' Values below one volt stay as whole millivolts, e.g. "950 mV"; from 1000 up they are
        ' shown in volts with three decimals, e.g. 1500 gives "1.500 V".
        If milliVolts < 1000 Then
            Return String.Format("{0} mV", milliVolts)
        End If
        Dim voltage As Single
        MilliVoltsToVolts(milliVolts, voltage)
        Return VoltsToString(voltage)
    End Function
    'Conversion routines for timer values.
    Public Shared Function SecondsToMilliseconds(ByVal seconds As Single, ByRef milliseconds As UShort) As Boolean
        ' Negative times and anything above 65.535 s are rejected, because the result must fit a
        ' UShort of milliseconds.
        If seconds < 0.0 Then
            Return False
        End If
        seconds = seconds * 1000.0F
        If seconds > UShort.MaxValue Then
            Return False
        End If
        ' Rounding half away from zero before CUShort stops ties from going to the even value.
        seconds = CSng(Math.Round(seconds, MidpointRounding.AwayFromZero))
        milliseconds = CUShort(seconds)
        Return True
    End Function
    Public Shared Sub MillisecondsToSeconds(ByVal milliseconds As UShort, ByRef seconds As Single)
        ' For example, 2500 ms becomes 2.5 s.
        seconds = milliseconds / 1000.0F
    End Sub
    Public Shared Function SecondsToString(ByVal secs As Byte) As String
        Return String.Format("{0} s", secs)
    End Function
    Public Shared Function SecondsToString(ByVal secs As Single) As String
        Dim units As String
        ' Non-negative inputs are shown in seconds with three decimals; a negative input is
        ' multiplied by 1000 and labelled ms, so -0.5 gives "-500.000 ms".
        If secs >= 0 Then
            units = "s"
        Else
            units = "ms"
            secs = secs * 1000.0F
        End If
        Return String.Format("{0:F3} {1}", secs, units)
    End Function
    Public Shared Function FrequencyToString(ByVal freqHz As UShort) As String
        ' Below 1000 the value is shown as whole hertz; otherwise it is shown in kHz with two
        ' decimals, so 1500 gives "1.50 kHz".
        If freqHz < 1000 Then
            Return String.Format("{0} Hz", freqHz)
        End If
        Dim freqKHz As Single = freqHz / 1000.0F
        Return String.Format("{0:F2} kHz", freqKHz)
    End Function
    ' gain values are stored in the Test Set as dBFS in 100ths.
    Public Shared Function dBFSToScaleddBFS(ByVal value As Single, ByRef scaledValue As Integer) As Boolean
        ' Scaling to hundredths turns -3.25 dBFS into -325.
        value = value * 100.0F
        If value > Integer.MaxValue Then
            Return False
        End If
        ' Rounding away from zero turns 0.125 dBFS (12.5 after scaling) into 13, where CInt alone
        ' would give 12.
        value = CSng(Math.Round(value, MidpointRounding.AwayFromZero))
        scaledValue = CInt(value)
        Return True
    End Function
    ' Power values are stored in the Test Set as dBm in tenths.
    Public Shared Function dBToScaleddB(ByVal value As Single, ByRef scaledValue As Integer) As Boolean
        ' Tenths scaling; 0.25 dB becomes 2.5, which then rounds to 3.
        value = value * 10.0F
        If value > Integer.MaxValue Then
            Return False
        End If
        value = CSng(Math.Round(value, MidpointRounding.AwayFromZero))
        scaledValue = CInt(value)
        Return True
    End Function
    Public Shared Function PctToScaleddB(ByVal value As Single, ByRef scaledValue As Integer) As Boolean
        ' Zero or negative percentages have no logarithm, so False is returned and scaledValue is
        ' left unchanged.
        If value <= 0 Then
            Return False
        End If
        ' 10% gives 20·log10(0.1) = -20 dB, which becomes -200 once scaled.
        value = CSng(20 * Math.Log10(value / 100.0F))
        Return dBToScaleddB(value, scaledValue)
    End Function
    Public Shared Function PctTodB(ByVal value As Single, ByRef dBValue As Double) As Boolean
        ' On failure dBValue is set to 0 as well as returning False.
        If value <= 0 Then
            dBValue = 0.0
            Return False
        End If
        dBValue = CSng(20 * Math.Log10(value / 100.0F))
        Return True
    End Function

    Public Shared Sub ScaleddBFSTodBFS(ByVal scaledValue As Integer, ByRef value As Single)
        ' Reverses the hundredths scaling, so -325 becomes -3.25.
        value = scaledValue / 100.0F
    End Sub
    Public Shared Sub ScaleddBTodB(ByVal scaledValue As Integer, ByRef value As Single)
        ' Reverses the tenths scaling, so -200 becomes -20.0.
        value = scaledValue / 10.0F
    End Sub
    Public Shared Sub ScaleddBToPct(ByVal scaledValue As Integer, ByRef value As Single)
        ' Reverses PctToScaleddB: -200 becomes -20 dB, then 10^(-1)·100 gives 10%, rounded to
        ' three decimals.
        ScaleddBTodB(scaledValue, value)
        value = CSng(Math.Round(Math.Pow(10.0, (value / 20.0F)) * 100.0, 3))
    End Sub
    Public Shared Sub dBToPct(ByVal dBValue As Double, ByRef value As Single)
        value = CSng(Math.Round(Math.Pow(10.0, (dBValue / 20.0)) * 100.0, 3))
    End Sub
    ' The following methods supply string representations for given Test Set supported values (which 
    ' are stored as integers) in measurement domain values (e.g. dBFS, dB, power readings, etc).
    Public Shared Function dBFSToString(ByVal scaledValue As Integer) As String
        ' The integer overload reads its input as hundredths of dBFS; the Single overload below
        ' formats the value as it is.
        Dim value As Single
        ScaleddBFSTodBFS(scaledValue, value)
        Return String.Format("{0:F2} dBFS", value)
    End Function
    Public Shared Function dBFSToString(ByVal value As Single) As String
        Return String.Format("{0:F2} dBFS", value)
    End Function
    Public Shared Function dBToString(ByVal scaledValue As Integer) As String
        ' The integer overload reads its input as tenths of dB.
        Dim value As Single
        ScaleddBTodB(scaledValue, value)
        Return String.Format("{0:F1} dB", value)
    End Function
    Public Shared Function dBToString(ByVal dBValue As Double) As String
        Return String.Format("{0:F1} dB", dBValue)
    End Function
    Public Shared Function ScaleddBToPctString(ByVal scaledValue As Integer) As String
        Dim value As Single
        ' For example, -200 gives "10.000 %".
        ScaleddBToPct(scaledValue, value)
        Return String.Format("{0:F3} %", value)
    End Function
    Public Shared Function dBToPctString(ByVal dBValue As Double) As String
        Dim value As Single
        dBToPct(dBValue, value)
        Return String.Format("{0:F3} %", value)
    End Function
    Public Shared Function dBToString(ByVal Value As Single) As String
        Return String.Format("{0:F1} dB", Value)
    End Function
    ''' <summary>
    ''' When scaled is set, power is read as hundredths, unlike the tenths used by the Integer
    ''' overload. The doubled braces build a format such as "{0:F2} dB" for numDp = 2, so 1234 gives
    ''' "12.34 dB". When scaled is not set, the value is printed as a whole number.
    ''' </summary>
    Public Shared Function dBToString(ByVal power As UShort, ByVal scaled As Boolean, ByVal numDp As Byte) As String
        If scaled Then
            Dim value As Single = power / 100.0F
            Dim format As String = String.Format("{{0:F{0}}} dB", numDp)
            Return String.Format(format, value)
        Else
            Return String.Format("{0} dB", power)
        End If
    End Function
    Public Shared Function dBrToString(ByVal Value As Single) As String
        Return String.Format("{0:F1} dBr", Value)
    End Function
    Public Shared Function CharsToString(ByVal chars As Char()) As String
        Dim s As New String(chars)
        ' The text stops at the first NUL character, which removes zero padding from a fixed-size
        ' buffer; with no NUL the string is returned whole.
        Dim offset As Integer = s.IndexOf(ChrW(0))
        If offset >= 0 Then
            s = s.Remove(offset, s.Length - offset)
        End If
        Return s
    End Function
    Public Shared Function pctToString(ByVal percentage As UShort) As String
        Return String.Format("{0} %", percentage)
    End Function
    Public Shared Function degreesToString(ByVal degreesValue As Integer) As String
        Dim degreeSign As Byte() = New Byte() {176} ' degree symbol code in CP 1252
        Dim srcEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        ' The single code-page byte is re-encoded into UTF-16 and decoded, so 45 gives "45°".
        Dim converted As Byte() = System.Text.Encoding.Convert(srcEncoding, System.Text.Encoding.Unicode, degreeSign)
        Return String.Format("{0}{1}", degreesValue, System.Text.Encoding.Unicode.GetString(converted))
    End Function
End Class
