' Exposes a shared byte array through a read-only property. The getter hands out the array
' reference itself, so any caller writing into the result changes the bytes that every later
' caller sees.
Imports System.Runtime.InteropServices

Friend Class ScramblingArray
    'placeholder scrambling key
    Private Shared mScramblingArray() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                                 &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                                 &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                                 &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                                 &H0}
    Public Sub New()
    End Sub

    Public Shared ReadOnly Property Data As Byte()
        Get
            Return mScramblingArray
        End Get
    End Property
End Class
