''' <summary>
''' Supplies arithmetic for T, because VB generics cannot apply operators to a type parameter.
''' </summary>
Friend Interface INumericSettingHelpers(Of T)
  Function Add(ByVal n1 As T, ByVal n2 As T) As T
  Function Subtract(ByVal n1 As T, ByVal n2 As T) As T
  Function Multiply(ByVal n1 As T, ByVal n2 As T) As T
  Function Divide(ByVal n1 As T, ByVal n2 As T) As T
  Function ConvertTo(ByVal n As Object) As T
  Function ToDouble(ByVal n As T) As Double
End Interface
