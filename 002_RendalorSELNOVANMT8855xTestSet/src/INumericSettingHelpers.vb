Option Strict On
Option Explicit On

''' <summary>
'''   This class is used to handle commonly used data structures  
''' Supplies arithmetic for T, because VB generics cannot apply operators to a type parameter.
''' </summary>
''' <remarks></remarks>

Friend Interface INumericSettingHelpers(Of T As IComparable(Of T))

  'data validation functions
  Function CompareValues(ByVal valueVal1 As T, ByVal valueVal2 As T) As Integer
  Function Add(ByVal n1 As T, ByVal n2 As T) As T
  Function Subtract(ByVal n1 As T, ByVal n2 As T) As T
  Function Multiply(ByVal n1 As T, ByVal n2 As T) As T
  Function Divide(ByVal n1 As T, ByVal n2 As T) As T
  Function ConvertTo(ByVal n As Object) As T
  Function ToDouble(ByVal n As T) As Double

End Interface
