Option Strict On
Option Explicit On

''' <summary>
'''   This class is used to handle commonly used data structures  
''' </summary>
''' <remarks></remarks>

Friend Interface INumericSettingHelpers(Of T As IComparable(Of T))

  'data validation functions
  Function CompareValues(ByVal valueVal1 As T, ByVal valueVal2 As T) As Integer

End Interface
