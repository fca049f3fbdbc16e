''' <summary>
''' Gives generic numeric code one object that can convert, add, subtract, multiply, divide, compare
''' and widen to Double for eight numeric types, by implementing INumericSettingHelpers(Of T) once
''' per type. The class holds no fields, so one instance serves every type and calls need no order.
''' For Byte the public methods are themselves the interface members. For each other type, public
''' methods with type-suffixed names do the conversion and arithmetic, and private Implements
''' members forward to them; comparison exists only as a private interface member. Integer types use
''' VB's overflow-checked arithmetic and truncating division, while Single and Double follow
''' floating-point rules.
''' </summary>
Friend Class NumericSettingHelpers
    Implements INumericSettingHelpers(Of Byte)
    Implements INumericSettingHelpers(Of UInt16)
    Implements INumericSettingHelpers(Of UInt32)
    Implements INumericSettingHelpers(Of UInt64)

    Implements INumericSettingHelpers(Of Int16)
    Implements INumericSettingHelpers(Of Int32)

    Implements INumericSettingHelpers(Of Single)
    Implements INumericSettingHelpers(Of Double)


#Region "Byte type CoverMe functions"
    Function ConvertTo(ByVal n As Object) As Byte Implements INumericSettingHelpers(Of Byte).ConvertTo
        ' CByte uses VB's runtime conversion, so a numeric string such as "12" parses. A
        ' fractional value rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4. Anything
        ' outside 0 to 255 raises OverflowException.
        Return CByte(n)
    End Function

    'Multiply 2 Cover Me friendly numbers together
    Function Multiply(ByVal n1 As Byte, ByVal n2 As Byte) As Byte Implements INumericSettingHelpers(Of Byte).Multiply
        ' Byte times Byte is computed as a Byte under VB's default overflow checking, so 20 * 20 =
        ' 400 raises OverflowException rather than wrapping.
        Return CByte(n1 * n2)
    End Function

    'Divide 2 Cover Me friendly numbers together
    Function Divide(ByVal n1 As Byte, ByVal n2 As Byte) As Byte Implements INumericSettingHelpers(Of Byte).Divide
        ' The backslash operator is integer division and drops the remainder, so 7 \ 2 gives 3; a
        ' zero divisor raises DivideByZeroException.
        Return CByte(n1 \ n2)
    End Function

    'Add 2 Cover Me friendly numbers together
    Function Add(ByVal n1 As Byte, ByVal n2 As Byte) As Byte Implements INumericSettingHelpers(Of Byte).Add
        ' Overflow is checked, so 200 + 100 raises OverflowException instead of wrapping to 44.
        Return CByte(n1 + n2)
    End Function

    'Subtract 2 Cover Me friendly numbers together
    Function Subtract(ByVal n1 As Byte, ByVal n2 As Byte) As Byte Implements INumericSettingHelpers(Of Byte).Subtract
        ' Byte is unsigned, so any n2 larger than n1, such as 3 - 5, raises OverflowException
        ' rather than giving a negative or wrapped value.
        Return CByte(n1 - n2)
    End Function

    'Convert CoverMe object to double (for sorting etc)
    Function ToDouble(ByVal n As Byte) As Double Implements INumericSettingHelpers(Of Byte).ToDouble
        ' Every Byte fits exactly in a Double, so the result orders the same way the bytes do.
        Return CDbl(n)
    End Function

    'Compare 2 Cover Me friendly numbers
    Function CompareValues(ByVal valueVal1 As Byte, ByVal valueVal2 As Byte) As Integer Implements INumericSettingHelpers(Of Byte).CompareValues
        ' Callers should test only the sign: negative, zero or positive as valueVal1 is below,
        ' equal to or above valueVal2.
        Return valueVal1.CompareTo(valueVal2)
    End Function
#End Region

#Region "UInt16 Type CoverMe functions"
    ''' <summary>
    ''' It needs its own name because every ConvertTo takes a single Object and differs only in
    ''' return type, which VB cannot overload.
    ''' </summary>
    Function ConvertToUInt16(ByVal n As Object) As UInt16
        ' Follows the same conversion rules as the Byte version over 0 to 65535: "70000" or -1
        ' raises OverflowException, and 1.5 rounds to 2.
        Return CUShort(n)
    End Function

    ''' <summary>
    ''' The private forwarder also needs a distinct name, because the other ConvertTo forwarders
    ''' share its single Object parameter.
    ''' </summary>
    Private Function INumericSettingHelpers_ConvertToUInt16(ByVal n As Object) As UInt16 Implements INumericSettingHelpers(Of UInt16).ConvertTo
        Return ConvertToUInt16(n)
    End Function

    'Multiply 2 Cover Me friendly numbers together
    Function MultiplyUInt16(ByVal n1 As UInt16, ByVal n2 As UInt16) As UInt16
        ' UInt16 arithmetic stays UInt16 and is checked, so 300 * 300 = 90000 raises
        ' OverflowException.
        Return CUShort(n1 * n2)
    End Function

    Private Function INumericSettingHelpers_Multiply(ByVal n1 As UInt16, ByVal n2 As UInt16) As UInt16 Implements INumericSettingHelpers(Of UInt16).Multiply
        Return MultiplyUInt16(n1, n2)
    End Function

    'Divide 2 Cover Me friendly numbers together
    Function DivideUInt16(ByVal n1 As UInt16, ByVal n2 As UInt16) As UInt16
        ' The division truncates, and a zero divisor raises DivideByZeroException.
        Return CUShort(n1 \ n2)
    End Function

    Private Function INumericSettingHelpers_Divide(ByVal n1 As UInt16, ByVal n2 As UInt16) As UInt16 Implements INumericSettingHelpers(Of UInt16).Divide
        Return DivideUInt16(n1, n2)
    End Function

    'Add 2 Cover Me friendly numbers together
    Function AddUInt16(ByVal n1 As UInt16, ByVal n2 As UInt16) As UInt16
        ' 65535 + 1 raises OverflowException rather than wrapping to 0.
        Return CUShort(n1 + n2)
    End Function

    Private Function INumericSettingHelpers_Add(ByVal n1 As UInt16, ByVal n2 As UInt16) As UInt16 Implements INumericSettingHelpers(Of UInt16).Add
        Return AddUInt16(n1, n2)
    End Function

    'Subtract 2 Cover Me friendly numbers together
    Function SubtractUInt16(ByVal n1 As UInt16, ByVal n2 As UInt16) As UInt16
        ' A negative difference, such as 0 - 1, raises OverflowException.
        Return CUShort(n1 - n2)
    End Function

    Private Function INumericSettingHelpers_Subtract(ByVal n1 As UInt16, ByVal n2 As UInt16) As UInt16 Implements INumericSettingHelpers(Of UInt16).Subtract
        Return SubtractUInt16(n1, n2)
    End Function

    'Convert CoverMe object to double (for sorting etc)
    Function ToDoubleUInt16(ByVal n As UInt16) As Double
        Return CDbl(n)
    End Function

    Private Function INumericSettingHelpers_ToDouble(ByVal n As UInt16) As Double Implements INumericSettingHelpers(Of UInt16).ToDouble
        Return ToDoubleUInt16(n)
    End Function

    'Compare 2 Cover Me friendly numbers
    Private Function INumericSettingHelpers_CompareValues(ByVal valueVal1 As UInt16, ByVal valueVal2 As UInt16) As Integer Implements INumericSettingHelpers(Of UInt16).CompareValues
        ' UInt16 comparison has no public counterpart, so it is reachable only through
        ' INumericSettingHelpers(Of UInt16).
        Return valueVal1.CompareTo(valueVal2)
    End Function

#End Region

#Region "UInt32 Type CoverMe Functions"
    Function ConvertToUInt32(ByVal n As Object) As UInt32
        ' Covers 0 to 4294967295. Out-of-range input raises OverflowException, and fractions round
        ' half to even.
        Return CUInt(n)
    End Function

    Private Function INumericSettingHelpers_ConvertToUInt32(ByVal n As Object) As UInt32 Implements INumericSettingHelpers(Of UInt32).ConvertTo
        Return ConvertToUInt32(n)
    End Function

    'Multiply 2 Cover Me friendly numbers together
    Function MultiplyUInt32(ByVal n1 As UInt32, ByVal n2 As UInt32) As UInt32
        ' Checked: 70000 * 70000 exceeds 4294967295 and raises OverflowException.
        Return CUInt(n1 * n2)
    End Function

    Private Function INumericSettingHelpers_Multiply(ByVal n1 As UInt32, ByVal n2 As UInt32) As UInt32 Implements INumericSettingHelpers(Of UInt32).Multiply
        Return MultiplyUInt32(n1, n2)
    End Function

    'Divide 2 Cover Me friendly numbers together
    Function DivideUInt32(ByVal n1 As UInt32, ByVal n2 As UInt32) As UInt32
        ' The division truncates, so 10 \ 3 gives 3; dividing by zero throws.
        Return CUInt(n1 \ n2)
    End Function

    Private Function INumericSettingHelpers_Divide(ByVal n1 As UInt32, ByVal n2 As UInt32) As UInt32 Implements INumericSettingHelpers(Of UInt32).Divide
        Return DivideUInt32(n1, n2)
    End Function

    'Add 2 Cover Me friendly numbers together
    Function AddUInt32(ByVal n1 As UInt32, ByVal n2 As UInt32) As UInt32
        ' A sum past 4294967295 throws instead of wrapping.
        Return CUInt(n1 + n2)
    End Function

    Private Function INumericSettingHelpers_Add(ByVal n1 As UInt32, ByVal n2 As UInt32) As UInt32 Implements INumericSettingHelpers(Of UInt32).Add
        Return AddUInt32(n1, n2)
    End Function

    'Subtract 2 Cover Me friendly numbers together
    Function SubtractUInt32(ByVal n1 As UInt32, ByVal n2 As UInt32) As UInt32
        ' UInt32 has no negatives, so 5 - 6 raises OverflowException.
        Return CUInt(n1 - n2)
    End Function

    Private Function INumericSettingHelpers_Subtract(ByVal n1 As UInt32, ByVal n2 As UInt32) As UInt32 Implements INumericSettingHelpers(Of UInt32).Subtract
        Return SubtractUInt32(n1, n2)
    End Function

    'Convert CoverMe object to double (for sorting etc)
    Function ToDoubleUInt32(ByVal n As UInt32) As Double
        ' Every UInt32 is below 2^53, so the Double is exact.
        Return CDbl(n)
    End Function

    Private Function INumericSettingHelpers_ToDouble(ByVal n As UInt32) As Double Implements INumericSettingHelpers(Of UInt32).ToDouble
        Return ToDoubleUInt32(n)
    End Function

    'Compare 2 Cover Me friendly numbers
    Private Function INumericSettingHelpers_CompareValues(ByVal valueVal1 As UInt32, ByVal valueVal2 As UInt32) As Integer Implements INumericSettingHelpers(Of UInt32).CompareValues
        ' Reachable only through INumericSettingHelpers(Of UInt32).
        Return valueVal1.CompareTo(valueVal2)
    End Function

#End Region


#Region "UInt64 Type CoverMe Functions"
    Function ConvertToUInt64(ByVal n As Object) As UInt64
        ' Accepts values up to 18446744073709551615; larger or negative values raise
        ' OverflowException.
        Return CULng(n)
    End Function

    Private Function INumericSettingHelpers_ConvertToUInt64(ByVal n As Object) As UInt64 Implements INumericSettingHelpers(Of UInt64).ConvertTo
        Return ConvertToUInt64(n)
    End Function

    'Multiply 2 Cover Me friendly numbers together
    Function MultiplyUInt64(ByVal n1 As UInt64, ByVal n2 As UInt64) As UInt64
        ' This is a checked 64-bit multiply, so a product such as 2^32 * 2^32 exceeds
        ' UInt64.MaxValue and raises OverflowException.
        Return CULng(n1 * n2)
    End Function

    Private Function INumericSettingHelpers_Multiply(ByVal n1 As UInt64, ByVal n2 As UInt64) As UInt64 Implements INumericSettingHelpers(Of UInt64).Multiply
        Return MultiplyUInt64(n1, n2)
    End Function

    'Divide 2 Cover Me friendly numbers together
    Function DivideUInt64(ByVal n1 As UInt64, ByVal n2 As UInt64) As UInt64
        ' The division truncates, and a zero divisor raises DivideByZeroException.
        Return CULng(n1 \ n2)
    End Function

    Private Function INumericSettingHelpers_Divide(ByVal n1 As UInt64, ByVal n2 As UInt64) As UInt64 Implements INumericSettingHelpers(Of UInt64).Divide
        Return DivideUInt64(n1, n2)
    End Function

    'Add 2 Cover Me friendly numbers together
    Function AddUInt64(ByVal n1 As UInt64, ByVal n2 As UInt64) As UInt64
        ' UInt64.MaxValue + 1 throws rather than wrapping to 0.
        Return CULng(n1 + n2)
    End Function

    Private Function INumericSettingHelpers_Add(ByVal n1 As UInt64, ByVal n2 As UInt64) As UInt64 Implements INumericSettingHelpers(Of UInt64).Add
        Return AddUInt64(n1, n2)
    End Function

    'Subtract 2 Cover Me friendly numbers together
    Function SubtractUInt64(ByVal n1 As UInt64, ByVal n2 As UInt64) As UInt64
        ' A negative difference raises OverflowException.
        Return CULng(n1 - n2)
    End Function

    Private Function INumericSettingHelpers_Subtract(ByVal n1 As UInt64, ByVal n2 As UInt64) As UInt64 Implements INumericSettingHelpers(Of UInt64).Subtract
        Return SubtractUInt64(n1, n2)
    End Function

    'Convert CoverMe object to double (for sorting etc)
    Function ToDoubleUInt64(ByVal n As UInt64) As Double
        ' Double has a 53-bit mantissa, so values above 2^53 may round: 9007199254740993 becomes
        ' 9007199254740992. Two distinct UInt64 values can therefore give equal Doubles.
        Return CDbl(n)
    End Function

    Private Function INumericSettingHelpers_ToDouble(ByVal n As UInt64) As Double Implements INumericSettingHelpers(Of UInt64).ToDouble
        Return ToDoubleUInt64(n)
    End Function

    'Compare 2 Cover Me friendly numbers
    Private Function INumericSettingHelpers_CompareValues(ByVal valueVal1 As UInt64, ByVal valueVal2 As UInt64) As Integer Implements INumericSettingHelpers(Of UInt64).CompareValues
        Return valueVal1.CompareTo(valueVal2)
    End Function

#End Region

#Region "Int16 type CoverMe functions"
    Function ConvertToInt16(ByVal n As Object) As Int16
        ' Covers -32768 to 32767. -2.5 rounds to -2, and 40000 raises OverflowException.
        Return CShort(n)
    End Function

    Private Function INumericSettingHelpers_ConvertToInt16(ByVal n As Object) As Int16 Implements INumericSettingHelpers(Of Int16).ConvertTo
        Return ConvertToInt16(n)
    End Function

    'Multiply 2 Cover Me friendly numbers together
    Function MultiplyInt16(ByVal n1 As Int16, ByVal n2 As Int16) As Int16
        ' Checked at 16 bits: 200 * 200 = 40000 exceeds 32767 and raises OverflowException.
        Return CShort(n1 * n2)
    End Function

    Private Function INumericSettingHelpers_Multiply(ByVal n1 As Int16, ByVal n2 As Int16) As Int16 Implements INumericSettingHelpers(Of Int16).Multiply
        Return MultiplyInt16(n1, n2)
    End Function

    'Divide 2 Cover Me friendly numbers together
    Function DivideInt16(ByVal n1 As Int16, ByVal n2 As Int16) As Int16
        ' The division truncates toward zero, so -7 \ 2 gives -3, not -4. -32768 \ -1 overflows
        ' because 32768 is out of range, and a zero divisor throws.
        Return CShort(n1 \ n2)
    End Function

    Private Function INumericSettingHelpers_Divide(ByVal n1 As Int16, ByVal n2 As Int16) As Int16 Implements INumericSettingHelpers(Of Int16).Divide
        Return DivideInt16(n1, n2)
    End Function

    'Add 2 Cover Me friendly numbers together
    Function AddInt16(ByVal n1 As Int16, ByVal n2 As Int16) As Int16
        ' 32767 + 1 throws rather than wrapping to -32768.
        Return CShort(n1 + n2)
    End Function

    Private Function INumericSettingHelpers_Add(ByVal n1 As Int16, ByVal n2 As Int16) As Int16 Implements INumericSettingHelpers(Of Int16).Add
        Return AddInt16(n1, n2)
    End Function

    'Subtract 2 Cover Me friendly numbers together
    Function SubtractInt16(ByVal n1 As Int16, ByVal n2 As Int16) As Int16
        ' -32768 - 1 raises OverflowException.
        Return CShort(n1 - n2)
    End Function

    Private Function INumericSettingHelpers_Subtract(ByVal n1 As Int16, ByVal n2 As Int16) As Int16 Implements INumericSettingHelpers(Of Int16).Subtract
        Return SubtractInt16(n1, n2)
    End Function

    'Convert CoverMe object to double (for sorting etc)
    Function ToDoubleInt16(ByVal n As Int16) As Double
        Return CDbl(n)
    End Function

    Private Function INumericSettingHelpers_ToDouble(ByVal n As Int16) As Double Implements INumericSettingHelpers(Of Int16).ToDouble
        Return ToDoubleInt16(n)
    End Function

    'Compare 2 Cover Me friendly numbers
    Private Function INumericSettingHelpers_CompareValues(ByVal valueVal1 As Int16, ByVal valueVal2 As Int16) As Integer Implements INumericSettingHelpers(Of Int16).CompareValues
        ' Reachable only through INumericSettingHelpers(Of Int16).
        Return valueVal1.CompareTo(valueVal2)
    End Function
#End Region


#Region "Int32 type CoverMe functions"
    Function ConvertToInt32(ByVal n As Object) As Int32
        ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4; values outside the Int32
        ' range throw.
        Return CInt(n)
    End Function

    Private Function INumericSettingHelpers_ConvertToInt32(ByVal n As Object) As Int32 Implements INumericSettingHelpers(Of Int32).ConvertTo
        Return ConvertToInt32(n)
    End Function

    'Multiply 2 Cover Me friendly numbers together
    Function MultiplyInt32(ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        ' Checked: 50000 * 50000 = 2.5 billion exceeds Int32.MaxValue and raises
        ' OverflowException.
        Return CInt(n1 * n2)
    End Function

    Private Function INumericSettingHelpers_Multiply(ByVal n1 As Int32, ByVal n2 As Int32) As Int32 Implements INumericSettingHelpers(Of Int32).Multiply
        Return MultiplyInt32(n1, n2)
    End Function

    'Divide 2 Cover Me friendly numbers together
    Function DivideInt32(ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        ' The division truncates toward zero. Int32.MinValue \ -1 overflows, and a zero divisor
        ' throws.
        Return CInt(n1 \ n2)
    End Function

    Private Function INumericSettingHelpers_Divide(ByVal n1 As Int32, ByVal n2 As Int32) As Int32 Implements INumericSettingHelpers(Of Int32).Divide
        Return DivideInt32(n1, n2)
    End Function

    'Add 2 Cover Me friendly numbers together
    Function AddInt32(ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        ' Int32.MaxValue + 1 throws instead of wrapping.
        Return CInt(n1 + n2)
    End Function

    Private Function INumericSettingHelpers_Add(ByVal n1 As Int32, ByVal n2 As Int32) As Int32 Implements INumericSettingHelpers(Of Int32).Add
        Return AddInt32(n1, n2)
    End Function

    'Subtract 2 Cover Me friendly numbers together
    Function SubtractInt32(ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        Return CInt(n1 - n2)
    End Function

    Private Function INumericSettingHelpers_Subtract(ByVal n1 As Int32, ByVal n2 As Int32) As Int32 Implements INumericSettingHelpers(Of Int32).Subtract
        Return SubtractInt32(n1, n2)
    End Function

    'Convert CoverMe object to double (for sorting etc)
    Function ToDoubleInt32(ByVal n As Int32) As Double
        ' Exact, since every Int32 fits in a Double's 53-bit mantissa.
        Return CDbl(n)
    End Function

    Private Function INumericSettingHelpers_ToDouble(ByVal n As Int32) As Double Implements INumericSettingHelpers(Of Int32).ToDouble
        Return ToDoubleInt32(n)
    End Function

    'Compare 2 Cover Me friendly numbers
    Private Function INumericSettingHelpers_CompareValues(ByVal valueVal1 As Int32, ByVal valueVal2 As Int32) As Integer Implements INumericSettingHelpers(Of Int32).CompareValues
        ' Reachable only through INumericSettingHelpers(Of Int32).
        Return valueVal1.CompareTo(valueVal2)
    End Function
#End Region

#Region "Single Class Cover Me Functions"
    Function ConvertToSingle(ByVal n As Object) As Single
        ' Single keeps about seven significant digits, so "16777217" converts to 16777216.
        Return CSng(n)
    End Function

    Private Function INumericSettingHelpers_ConvertToSingle(ByVal n As Object) As Single Implements INumericSettingHelpers(Of Single).ConvertTo
        Return ConvertToSingle(n)
    End Function

    'Multiply 2 Cover Me friendly numbers together
    Function MultiplySingle(ByVal n1 As Single, ByVal n2 As Single) As Single
        ' Floating-point multiplication does not throw: a product past Single.MaxValue, such as
        ' 1e20 * 1e20, becomes Infinity.
        Return CSng(n1 * n2)
    End Function

    Private Function INumericSettingHelpers_Multiply(ByVal n1 As Single, ByVal n2 As Single) As Single Implements INumericSettingHelpers(Of Single).Multiply
        Return MultiplySingle(n1, n2)
    End Function

    'Divide 2 Cover Me friendly numbers together
    Function DivideSingle(ByVal n1 As Single, ByVal n2 As Single) As Single
        ' Uses / rather than \, so fractions survive and 7 / 2 gives 3.5. A zero divisor gives
        ' Infinity, or NaN for 0 / 0, instead of an exception.
        Return CSng(n1 / n2)
    End Function

    Private Function INumericSettingHelpers_Divide(ByVal n1 As Single, ByVal n2 As Single) As Single Implements INumericSettingHelpers(Of Single).Divide
        Return DivideSingle(n1, n2)
    End Function

    'Add 2 Cover Me friendly numbers together
    Function AddSingle(ByVal n1 As Single, ByVal n2 As Single) As Single
        ' Because of Single's precision, 16777216 + 1 stays 16777216.
        Return CSng(n1 + n2)
    End Function

    Private Function INumericSettingHelpers_Add(ByVal n1 As Single, ByVal n2 As Single) As Single Implements INumericSettingHelpers(Of Single).Add
        Return AddSingle(n1, n2)
    End Function

    'Subtract 2 Cover Me friendly numbers together
    Function SubtractSingle(ByVal n1 As Single, ByVal n2 As Single) As Single
        Return CSng(n1 - n2)
    End Function

    Private Function INumericSettingHelpers_Subtract(ByVal n1 As Single, ByVal n2 As Single) As Single Implements INumericSettingHelpers(Of Single).Subtract
        Return SubtractSingle(n1, n2)
    End Function

    'Convert CoverMe object to double (for sorting etc)
    Function ToDoubleSingle(ByVal n As Single) As Double
        ' Widening is exact but keeps Single's rounding, so 0.1F becomes 0.100000001490116.
        Return CDbl(n)
    End Function

    Private Function INumericSettingHelpers_ToDouble(ByVal n As Single) As Double Implements INumericSettingHelpers(Of Single).ToDouble
        Return ToDoubleSingle(n)
    End Function

    'Compare 2 Cover Me friendly numbers
    Private Function INumericSettingHelpers_CompareValues(ByVal valueVal1 As Single, ByVal valueVal2 As Single) As Integer Implements INumericSettingHelpers(Of Single).CompareValues
        ' Single.CompareTo ranks NaN below every other value and equal to itself, so sorting stays
        ' consistent when NaN is present, which the < operator would not give.
        Return valueVal1.CompareTo(valueVal2)
    End Function
#End Region

#Region "Double class Cover Me functions"
    Function ConvertToDouble(ByVal n As Object) As Double
        ' A numeric string is parsed too, so the Double ConvertTo accepts text as well as any
        ' boxed number.
        Return CDbl(n)
    End Function


    Private Function INumericSettingHelpers_ConvertToDouble(ByVal n As Object) As Double Implements INumericSettingHelpers(Of Double).ConvertTo
        Return ConvertToDouble(n)
    End Function

    'Multiply 2 Cover Me friendly numbers together
    Function MultiplyDouble(ByVal n1 As Double, ByVal n2 As Double) As Double
        ' Overflow gives Infinity rather than an exception.
        Return CDbl(n1 * n2)
    End Function
    ''' <summary>
    ''' This only forwards, so a change to MultiplyDouble also changes what interface callers get;
    ''' the same holds for every forwarder in the class.
    ''' </summary>
    Private Function INumericSettingHelpers_Multiply(ByVal n1 As Double, ByVal n2 As Double) As Double Implements INumericSettingHelpers(Of Double).Multiply
        Return MultiplyDouble(n1, n2)
    End Function
    'Divide 2 Cover Me friendly numbers together
    Function DivideDouble(ByVal n1 As Double, ByVal n2 As Double) As Double
        ' Real division: 1 / 3 gives 0.333…, x / 0 gives positive or negative Infinity, and 0 / 0
        ' gives NaN. Callers must inspect results, since nothing is thrown.
        Return CDbl(n1 / n2)
    End Function
    Private Function INumericSettingHelpers_Divide(ByVal n1 As Double, ByVal n2 As Double) As Double Implements INumericSettingHelpers(Of Double).Divide
        Return DivideDouble(n1, n2)
    End Function

    'Add 2 Cover Me friendly numbers together
    Function AddDouble(ByVal n1 As Double, ByVal n2 As Double) As Double
        ' No input throws; Infinity plus negative Infinity gives NaN.
        Return CDbl(n1 + n2)
    End Function

    Private Function INumericSettingHelpers_Add(ByVal n1 As Double, ByVal n2 As Double) As Double Implements INumericSettingHelpers(Of Double).Add
        Return AddDouble(n1, n2)
    End Function

    'Subtract 2 Cover Me friendly numbers together
    Function SubtractDouble(ByVal n1 As Double, ByVal n2 As Double) As Double
        ' Binary rounding means 0.3 - 0.1 gives 0.19999999999999998, so exact equality tests on
        ' results are unreliable.
        Return CDbl(n1 - n2)
    End Function

    Private Function INumericSettingHelpers_Subtract(ByVal n1 As Double, ByVal n2 As Double) As Double Implements INumericSettingHelpers(Of Double).Subtract
        Return SubtractDouble(n1, n2)
    End Function


    'Convert CoverMe object to double (for sorting etc)
    Function ToDoubleDouble(ByVal n As Double) As Double
        Return CDbl(n)
    End Function

    Private Function INumericSettingHelpers_ToDouble(ByVal n As Double) As Double Implements INumericSettingHelpers(Of Double).ToDouble
        Return ToDoubleDouble(n)
    End Function

    'Compare 2 Cover Me friendly numbers
    Private Function INumericSettingHelpers_CompareValues(ByVal valueVal1 As Double, ByVal valueVal2 As Double) As Integer Implements INumericSettingHelpers(Of Double).CompareValues
        ' Double.CompareTo ranks NaN below every number, including NegativeInfinity, and treats
        ' two NaNs as equal, giving a total order that sorting can rely on.
        Return valueVal1.CompareTo(valueVal2)
    End Function
#End Region

End Class
