Imports System

'''
''' <summary>
'''   Class representing .wav files used to create new .wav files.
'''   Derived from WavFileBase class and added locally exposed WavFileBase
'''   members, such as the returned status of writing a file.
''' </summary>
Friend Class WavFileWriter : Inherits WavFileBase

  '### SECTION: Initialization ################################################

  Public Sub New()
    ' Until WriteFile or Clear runs, StatusCode holds Success (value 0) while IsValid is False, so
    ' test IsValid.
    MyBase.New()
    mValid = False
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

  '### SECTION: Public Properties ##############################################

  ' Filename to be used to write the .wav file.
  Public Property Filename() As String
    Get
      Return (mFilename)
    End Get
    Set(ByVal value As String)
      mFilename = value
    End Set
  End Property

  ' Set the audio channel configuration; if stereo, the number of samples
  ' must be an even number as well.
  Public WriteOnly Property IsStereo() As Boolean
    Set(ByVal stereo As Boolean)
      ' True stores 2 channels, False stores 1.
      MyBase.IsStereo = stereo
    End Set
  End Property

  ' Set audio sample rate - Must match number of samples.
  ' (see also IsStereo above).
  Public WriteOnly Property SampleRate() As UInteger
    Set(ByVal rate As UInteger)
      MyBase.SampleRate = rate
    End Set
  End Property

  ' Set number of audio samples to be used. This reallocates the array of
  ' samples, so all sample values are reset to 0.
  Public WriteOnly Property NumSamples() As UInteger
    Set(ByVal numSamps As UInteger)
      ' Call this before assigning samples; any later call wipes the assigned values.
      MyBase.NumSamples = numSamps
    End Set
  End Property

  ''' <summary>
  ''' Copies length values into the sample array starting at start. The whole assignment is ignored
  ''' if the range extends past NumSamples.
  ''' </summary>
  Default Public WriteOnly Property SampleRange(ByVal start As Integer, ByVal length As Integer) As Short()
    Set(ByVal vals() As Short)
      MyBase.SampleRange(start, length) = vals
    End Set
  End Property

  '### SECTION: Public Methods #################################################

  ' Write obejct as .wav file.
  Public Overloads Sub WriteFile()
    ' A missing filename is reported without touching the disk.
    If (mFilename Is Nothing) Then
      mStatus = Status.InvalidFileNameFormat
      mValid = False
      Exit Sub
    End If

    ' Calls the base WriteFile(String) overload, which validates channels, rate and count before
    ' creating the file.
    mStatus = WriteFile(mFilename)
    If (mStatus = Status.Success) Then
      mValid = True
    Else
      mValid = False
    End If
  End Sub

  Public Overloads Sub Clear()
    MyBase.Clear()
    mValid = False
    mStatus = Status.InvalidWavFile
  End Sub

  '### SECTION: Private Member Data ############################################

  Private mValid As Boolean

  Private mFilename As String
  Private mStatus As WavFileBase.Status

End Class
