' Holds a shared helper that tests a byte's bit pattern; the private constructor prevents creating
' instances from outside.
Imports System.Collections

Friend NotInheritable Class Validate

#Region "Private Constructor"

  Private Sub New()

  End Sub

#End Region

#Region "Public Methods"

''' <summary>
''' Returns True only when bit 0 is clear and at most one bit is set: 8 gives True, while 12 and 1
''' give False.
''' </summary>
Public Shared Function IsPowerOf2(ByVal value As Byte) As Boolean
    Dim byteArray(0) As Byte
    byteArray(0) = value
    Dim leftShift As New BitArray(byteArray)
    If leftShift.Get(0) = True Then
      Return False
    End If

    Dim numBitsOn As Integer = 0
    For Each bit As Boolean In leftShift
      If bit = True Then
        numBitsOn += 1
      End If
    Next

    If numBitsOn > 1 Then
      Return False
    Else
      Return True
    End If
  End Function

#End Region

End Class
