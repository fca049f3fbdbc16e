Imports System

'''
''' <summary>
'''   Class representing .wav files propertly read from file.
'''   Derived from WavFileBase class and added locally exposed WavFileBase
'''   members, such as the returned status of reading a file.
''' </summary>
Friend Class WavFileReader : Inherits WavFileBase

  ''' <summary>
  ''' The file is read during construction and failures never throw; check IsValid or StatusCode
  ''' afterwards.
  ''' </summary>
  Public Sub New(ByVal filename As String)
    mStatus = ReadFile(filename)
    If (mStatus = WavFileBase.Status.Success) Then
      mValid = True
    Else
      mValid = False
    End If
  End Sub

  '### SECTION: Read-only Public Properties ####################################

  Public ReadOnly Property StatusCode() As WavFileBase.Status
    Get
      Return (mStatus)
    End Get
  End Property

  Public ReadOnly Property IsValid() As Boolean
    Get
      Return (mValid)
    End Get
  End Property

  ''' <summary>
  ''' These read-only members hide the base setters when accessed through a WavFileReader reference.
  ''' </summary>
  Public Overloads ReadOnly Property IsStereo() As Boolean
    Get
      Return (MyBase.IsStereo)
    End Get
  End Property

  Public Overloads ReadOnly Property SampleRate() As UInteger
    Get
      Return (MyBase.SampleRate)
    End Get
  End Property

  Public Overloads ReadOnly Property NumSamples() As UInteger
    Get
      Return (MyBase.NumSamples)
    End Get
  End Property

  Default Public Overloads ReadOnly Property Sample(ByVal index As Integer) As Short
    Get
      Return (MyBase.Sample(index))
    End Get
  End Property

  Public Overloads ReadOnly Property SampleRange(ByVal start As Integer, ByVal length As Integer) As Short()
    Get
      Return (MyBase.SampleRange(start, length))
    End Get
  End Property

  ''' <summary>
  ''' After Clear the reader reports invalid with InvalidWavFile as its status.
  ''' </summary>
  Public Overloads Sub Clear()
    MyBase.Clear()
    mValid = False
    mStatus = Status.InvalidWavFile
  End Sub

  Private mValid As Boolean
  Private mStatus As WavFileBase.Status

End Class
