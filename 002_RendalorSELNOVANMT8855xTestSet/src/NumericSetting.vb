Option Strict On
Option Explicit On

Imports System.Activator

' a generic class which stores a number type, a value which is a number which enforces bounds on the value, when a new value is assigned.
' Has a value and a upper and lower limit which are all the same type.  The class stores them numeric values and prevents the upper limit from becoming lower then the lower limit etc.
' The class only accepts numeric types when instantiated. Calling this with a string type will throw an error.
Friend Class NumericSetting(Of T As {IComparable(Of T), IEquatable(Of T)}, H As {INumericSettingHelpers(Of T), New})

  'Module level variables
  Private mValue, mLowerLim, mUpperLim As T
      Private mHelpers As H

      ReadOnly Property Value() As T
          Get
              Return mValue
          End Get
      End Property

      'Upper Limit
      ReadOnly Property UpperLimit() As T
          Get
              Return mUpperLim
          End Get
      End Property

      'Lower Limit
      ReadOnly Property LowerLimit() As T
          Get
              Return mLowerLim
          End Get
      End Property

      '==================
      ' METHODS
      '==================

      'Constructor
      Sub New(ByVal initVal As T, ByVal initLowerLim As T, ByVal initUpperLim As T)

          mHelpers = Activator.CreateInstance(Of H)()

          'Cannot create an instance of this class if the type is not numeric
          If GetType(T) IsNot GetType(Byte) AndAlso GetType(T) IsNot GetType(UShort) AndAlso _
             GetType(T) IsNot GetType(UInteger) AndAlso GetType(T) IsNot GetType(ULong) AndAlso _
             GetType(T) IsNot GetType(Short) AndAlso GetType(T) IsNot GetType(Integer) AndAlso _
             GetType(T) IsNot GetType(Single) AndAlso GetType(T) IsNot GetType(Double) Then
              ' The type list is fixed. Long, SByte and Decimal meet the generic constraints but
              ' still throw here.
              Throw New ArgumentException("Not a valid integer type for a numeric setting.")
          End If

          'must verify limits before setting value
          If Not LimitsValid(initLowerLim, initUpperLim) Then
              ' The upper limit must be strictly greater than the lower one. For example, limits
              ' of 5 and 5 are rejected, so a setting can never be fixed to a single value.
              Throw New ArgumentException("The upper limit must be greater than the lower limit.")
          End If
          ' The limits are stored before the value is checked, because IsInRange reads these
          ' fields.
          mLowerLim = initLowerLim
          mUpperLim = initUpperLim

          'initial value must lie within the limit range
          If Not Me.IsInRange(initVal) Then Throw New ArgumentException("The initial value must lie within the limit range.")
          mValue = initVal

      End Sub

      ''' <summary>
      ''' Verify limits before setting them
      ''' </summary>
      ''' <returns>True if upper is greater than lower</returns>
      ''' <remarks></remarks>
      ''' 
      Private Function LimitsValid(ByVal lowerLim As T, ByVal upperLim As T) As Boolean

          ' Equal limits give a CompareTo result of 0, which fails this test.
          Return upperLim.CompareTo(lowerLim) > 0

      End Function

      Function SetLimits(ByVal newLowerLim As T, ByVal newUpperLim As T) As Boolean

          'Verify limits
          If Not LimitsValid(newLowerLim, newUpperLim) Then Return False

          'OK, lets use them
          mLowerLim = newLowerLim
          mUpperLim = newUpperLim

          Return True

      End Function

      'Verify if its in range
      Function IsInRange(ByVal thisValue As T) As Boolean

          ' Both ends are inclusive. For example, with limits 0 and 10, both 0 and 10 pass and
          ' 11 fails.
          Return mLowerLim.CompareTo(thisValue) <= 0 And thisValue.CompareTo(mUpperLim) <= 0

      End Function

      'Check Value is within limits then set it.
      Function SetValueTo(ByVal newValue As T) As Boolean

          ' A value out of range is not clamped. The stored value stays as it was and the caller
          ' gets False.
          If Me.IsInRange(newValue) Then
              mValue = newValue
              Return True
          End If

          Return False

      End Function

      '================
      ' Operators
      '================

      'compare to value
      Public Overloads Shared Operator =(ByVal v1 As NumericSetting(Of T, H), ByVal v2 As T) As Boolean
          ' Equality compares only the stored value against a raw T; the limits play no part.
          Return v1.mValue.CompareTo(v2) = 0
      End Operator

      Public Overloads Shared Operator <>(ByVal v1 As NumericSetting(Of T, H), ByVal v2 As T) As Boolean
          Return Not (v1.mValue.CompareTo(v2) = 0)
      End Operator

      Public Overrides Function ToString() As String
          Return mValue.ToString()
      End Function

End Class
