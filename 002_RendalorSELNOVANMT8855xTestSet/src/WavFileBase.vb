' Reads and writes 16-bit PCM WAV audio with a fixed 44-byte header, keeping every sample in one
' Short array interleaved by channel. ReadFile checks each header field at its fixed offset and
' accepts only mono at 8 kHz or stereo at 44.1 or 48 kHz. It commits samples, count, channel count
' and rate together, and only after the whole file is read. WriteFile validates that same state
' before creating the file, then writes the header and the samples. Both report expected failures
' as Status values rather than exceptions, and subclasses set state through the properties before
' writing.
Imports System
Imports System.IO

'''
''' <summary>
'''      Class representing .wav files without any source/destination.
'''      Used as the base class for the WavFileReader and WavFileWriter classes
'''      utilizing sample arrays to store the sample data.
'''      Also added a consumer to access the samples directly. Note that when
'''      assigning a sample value there is no bounds checking.
''' </summary>
Friend MustInherit Class WavFileBase

  '### SECTION: Initialization ###############################################

  Public Sub New()
    ' Do nothing.
  End Sub

  '### SECTION: Constants #####################################################

  Private Const SCRAMBLED_FILE_EXTENSION As String = ".asts"  ' Lower case

  Private Const CHUNK_ID_LENGTH As Integer = 4

  Private Const RIFF_CHUNK_ID As String = "RIFF"

  Private Const FORMAT_CHUNK_ID As String = "fmt "

  Private Const DATA_CHUNK_ID As String = "data"

  ''' <summary>
  ''' These offsets follow the canonical header, with fmt at byte 12 and data at byte 36; a file
  ''' with any other chunk between them fails the fixed-position ID checks.
  ''' </summary>
  Private Const RIFF_CHUNK_ID_POS As Integer = 0
  Private Const RIFF_CHUNK_SIZE_POS As Integer = 4
  Private Const RIFF_CHUNK_FORMAT_POS As Integer = 8

  Private Const FORMAT_CHUNK_ID_POS As Integer = 12
  Private Const FORMAT_CHUNK_SIZE_POS As Integer = 16
  Private Const FORMAT_CHUNK_AUDIO_FORMAT_POS As Integer = 20
  Private Const FORMAT_CHUNK_NUM_CHANS_POS As Integer = 22
  Private Const FORMAT_CHUNK_SAMPLE_RATE_POS As Integer = 24
  Private Const FORMAT_CHUNK_BYTE_RATE_POS As Integer = 28
  Private Const FORMAT_CHUNK_BLOCK_ALIGN_POS As Integer = 32
  Private Const FORMAT_CHUNK_BITS_PER_SAMPLE_POS As Integer = 34

  Private Const DATA_CHUNK_ID_POS As Integer = 36
  Private Const DATA_CHUNK_SIZE_POS As Integer = 40
  Private Const DATA_CHUNK_AUDIO_DATA_POS As Integer = 44

  Private Const RIFF_FORMAT_ID_LENGTH As Integer = 4
  Private Const WAVE_FORMAT_ID As String = "WAVE"
  Private Const PCM_FORMAT_CHUNK_SIZE As UInteger = 16
  Private Const PCM_AUDIO_FORMAT_CODE As UShort = 1

  Private Const SAMPLE_RATE_8kHz As UInteger = 8000
  Private Const SAMPLE_RATE_44_1kHz As UInteger = 44100
  Private Const SAMPLE_RATE_48kHz As UInteger = 48000
  Private Const BITS_PER_SAMPLE_16 As UShort = 16
  Private Const BYTES_PER_SAMPLE As UInteger = 2
  ''' <summary>
  ''' The cap counts Shorts, not frames, so stereo at 48 kHz (96000 per second) is limited to 300
  ''' seconds.
  ''' </summary>
  Private Const MAX_NUM_SAMPLES As UInteger = 28800000UL ' 10 min * 60 sec * 48000 samps/sec

  '### SECTION: Public Types ##################################################

  Public Enum Status As Integer
    ''' <summary>
    ''' ReadFile and WriteFile return these codes. Values from 4 up correspond to exceptions raised
    ''' when opening the file.
    ''' </summary>
    Success = 0
    TooManySamples = 1
    NotEnoughMemory = 2
    InvalidWavFile = 3
    ' Derived class member file errors:
    NullFileName = 4
    InvalidFileName = 5
    DirectoryNotFound = 6
    UnauthorizedAccess = 7
    InvalidFileNameFormat = 8
    FilePathTooLong = 9
    FileDoesNotExist = 10
    IOError = 11
  End Enum

  '### SECTION: Public Properties ##############################################

  Public Property IsStereo() As Boolean
    Get
      ' Any count other than 2 reads as mono, including 0 after Clear.
      Return (mNumChannels = 2)
    End Get
    Set(ByVal stereo As Boolean)
      If (stereo) Then
        ' PCM_AUDIO_FORMAT_CODE is 1, so it doubles as the mono channel count and stereo becomes
        ' 2.
        mNumChannels = WavFileBase.PCM_AUDIO_FORMAT_CODE * 2
      Else
        mNumChannels = WavFileBase.PCM_AUDIO_FORMAT_CODE
      End If
    End Set
  End Property

  Public Property SampleRate() As UInteger
    Get
      Return (mSampleRate)
    End Get
    Set(ByVal rate As UInteger)
      mSampleRate = rate
    End Set
  End Property

  Public Property NumSamples() As UInteger
    Get
      Return (mNumSamples)
    End Get
    Set(ByVal value As UInteger)
      mNumSamples = value
      ' ReDim discards the old samples and leaves value zero-filled entries; with 0 the upper
      ' bound becomes -1 and the array is empty.
      ReDim mSamples(mNumSamples - 1)
    End Set
  End Property

  Default Public Property Sample(ByVal index As Integer) As Short
    Get
      ' Only the upper end is checked: an index past the end reads as 0, and a write there is
      ' silently dropped.
      If (index < mSamples.Length) Then
        Return (mSamples(index))
      Else
        Return (0)
      End If
    End Get
    Set(ByVal value As Short)
      If (index < mSamples.Length) Then
        mSamples(index) = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Returns a new copy of length samples from start, or Nothing if the range runs past the end;
  ''' with 10 samples, start 8 and length 2 succeeds but length 3 returns Nothing. The setter
  ''' ignores out-of-range requests the same way and copies the first length values of the given
  ''' array.
  ''' </summary>
  Public Property SampleRange(ByVal start As Integer, ByVal length As Integer) As Short()
    Get
      ' Check if entire range is valid.
      If (start >= mSamples.Length) Then
        Return Nothing
      ElseIf ((start + length) > mSamples.Length) Then
        Return Nothing
      Else
        Dim range(length - 1) As Short
        Array.Copy(mSamples, start, range, 0, length)
        Return (range)
      End If
    End Get
    Set(ByVal value() As Short)
      ' Check if entire range is valid.
      If (start >= mSamples.Length) Then
        Exit Property
      ElseIf ((start + length) > mSamples.Length) Then
        Exit Property
      Else
        Array.Copy(value, 0, mSamples, start, length)
      End If
    End Set
  End Property

  '### SECTION: Public Methods ################################################

  Public Function ReadFile(ByVal filename As String) As Status
    Dim chunkID As String
    Dim chunkSize1 As UInteger
    Dim audioFormat As UShort
    Dim numChannels As UShort
    Dim fileSampleRate As UInteger
    Dim bitsPerSample As UShort
    Dim assumedNumSamples As UInteger

    ' Open the binary file.
    Dim fstr As System.IO.Stream
    Try
      ' Opening errors map one-to-one onto Status codes. The Catch order matters because
      ' FileNotFoundException, DirectoryNotFoundException and PathTooLongException derive from
      ' IOException, and ArgumentNullException derives from ArgumentException.
      fstr = System.IO.File.Open(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
    Catch ex As ArgumentNullException
      Return (Status.NullFileName)
    Catch ex As ArgumentException
      Return (Status.InvalidFileName)
    Catch ex As DirectoryNotFoundException
      Return (Status.DirectoryNotFound)
    Catch ex As UnauthorizedAccessException
      Return (Status.UnauthorizedAccess)
    Catch ex As NotSupportedException
      Return (Status.InvalidFileNameFormat)
    Catch ex As PathTooLongException
      Return (Status.FilePathTooLong)
    Catch ex As FileNotFoundException
      Return (Status.FileDoesNotExist)
    Catch ex As IOException
      Return (Status.IOError)
    Catch ex As Exception
      Throw
    End Try

    ' Look at file extension for scrambling feature
    Dim osr As BinaryReader   ' Object stream reader.
    ' Both sides are lowered so the extension match ignores case, and files ending in the
    ' scrambled extension are read through the scrambling table.
    If (System.IO.Path.GetExtension(filename).ToLower() = SCRAMBLED_FILE_EXTENSION.ToLower()) Then
      osr = New RendalorBinaryReader(fstr, ScramblingArray.Data)
    Else
      osr = New RendalorBinaryReader(fstr)
    End If

    Try

      ' Rewind stream to be sure (again) that we're at the beginning.
      osr.BaseStream.Seek(0, SeekOrigin.Begin)

      chunkID = New String(osr.ReadChars(CHUNK_ID_LENGTH))
      If (chunkID <> RIFF_CHUNK_ID) Then
        osr.Close()
        Return (Status.InvalidWavFile)
      End If

      osr.BaseStream.Seek(RIFF_CHUNK_FORMAT_POS, SeekOrigin.Begin)
      Dim formatID = New String(osr.ReadChars(RIFF_FORMAT_ID_LENGTH))
      If (formatID <> WAVE_FORMAT_ID) Then
        osr.Close()
        Return (Status.InvalidWavFile)
      End If

      osr.BaseStream.Seek(FORMAT_CHUNK_ID_POS, SeekOrigin.Begin)
      chunkID = New String(osr.ReadChars(CHUNK_ID_LENGTH))
      If (chunkID <> FORMAT_CHUNK_ID) Then
        osr.Close()
        Return (Status.InvalidWavFile)
      End If

      osr.BaseStream.Seek(FORMAT_CHUNK_SIZE_POS, SeekOrigin.Begin)
      ' Only a 16-byte fmt chunk is accepted, so extended fmt chunks are rejected.
      chunkSize1 = osr.ReadUInt32()
      If (chunkSize1 <> PCM_FORMAT_CHUNK_SIZE) Then
        osr.Close()
        Return (Status.InvalidWavFile)
      End If

      osr.BaseStream.Seek(FORMAT_CHUNK_AUDIO_FORMAT_POS, SeekOrigin.Begin)
      audioFormat = osr.ReadUInt16()
      If (audioFormat <> PCM_AUDIO_FORMAT_CODE) Then
        osr.Close()
        Return (Status.InvalidWavFile)
      End If

      osr.BaseStream.Seek(FORMAT_CHUNK_NUM_CHANS_POS, SeekOrigin.Begin)
      numChannels = osr.ReadUInt16()
      If ((numChannels <> PCM_AUDIO_FORMAT_CODE) And (numChannels <> (PCM_AUDIO_FORMAT_CODE * 2))) Then
        osr.Close()
        Return (Status.InvalidWavFile)
      End If

      osr.BaseStream.Seek(FORMAT_CHUNK_SAMPLE_RATE_POS, SeekOrigin.Begin)
      fileSampleRate = osr.ReadUInt32()
      Select Case (fileSampleRate)
        ' Rate and channel count must pair up: 8 kHz must be mono, and 44.1 and 48 kHz must be
        ' stereo.
        Case SAMPLE_RATE_8kHz, SAMPLE_RATE_44_1kHz, SAMPLE_RATE_48kHz
          If (fileSampleRate = SAMPLE_RATE_8kHz) Then
            If (numChannels <> PCM_AUDIO_FORMAT_CODE) Then
              osr.Close()
              Return (Status.InvalidWavFile)
            End If
          End If
          If ((fileSampleRate = SAMPLE_RATE_44_1kHz) Or (fileSampleRate = SAMPLE_RATE_48kHz)) Then
            If (numChannels <> (PCM_AUDIO_FORMAT_CODE * 2)) Then
              osr.Close()
              Return (Status.InvalidWavFile)
            End If
          End If
        Case Else
          osr.Close()
          Return (Status.InvalidWavFile)
      End Select

      ' The byte rate and block align fields at offsets 28 and 32 are skipped, not checked.
      osr.BaseStream.Seek(FORMAT_CHUNK_BITS_PER_SAMPLE_POS, SeekOrigin.Begin)
      bitsPerSample = osr.ReadUInt16()
      If (bitsPerSample <> (BYTES_PER_SAMPLE * 8)) Then
        osr.Close()
        Return (Status.InvalidWavFile)
      End If

      osr.BaseStream.Seek(DATA_CHUNK_ID_POS, SeekOrigin.Begin)
      chunkID = New String(osr.ReadChars(CHUNK_ID_LENGTH))
      If (chunkID <> DATA_CHUNK_ID) Then
        osr.Close()
        Return (Status.InvalidWavFile)
      End If

      osr.BaseStream.Seek(DATA_CHUNK_SIZE_POS, SeekOrigin.Begin)
      chunkSize1 = osr.ReadUInt32()
      ' Integer division drops a trailing odd byte, so a size of 192001 gives 96000 samples.
      assumedNumSamples = (chunkSize1 \ BYTES_PER_SAMPLE)
      If (assumedNumSamples > MAX_NUM_SAMPLES) Then
        osr.Close()
        Return (Status.TooManySamples)
      End If
      ' The declared size drives the allocation before any data is read. A 0 size gives an empty
      ' array and the loop below does not run, and a failed allocation reaches the
      ' OutOfMemoryException handler.
      Dim newSamples(assumedNumSamples - 1) As Short

      osr.BaseStream.Seek(DATA_CHUNK_AUDIO_DATA_POS, SeekOrigin.Begin)
      Dim i As Integer
      ' A data size larger than the file raises EndOfStreamException partway through, which maps
      ' to InvalidWavFile.
      For i = 0 To (assumedNumSamples - 1)
        newSamples(i) = osr.ReadInt16()
      Next i

      osr.Close()

      ' State is replaced only here, after every read has succeeded, so a failed ReadFile leaves
      ' the previous samples and settings untouched.
      mSamples = newSamples
      mNumSamples = assumedNumSamples
      mNumChannels = numChannels
      mSampleRate = fileSampleRate

    Catch ex As ObjectDisposedException
      osr.Close()
      Return (Status.InvalidWavFile)
    Catch ex As EndOfStreamException
      osr.Close()
      Return (Status.InvalidWavFile)
    Catch ex As IOException
      osr.Close()
      Return (Status.InvalidWavFile)
    Catch ex As OutOfMemoryException
      osr.Close()
      Return (Status.NotEnoughMemory)
    End Try

    Return (Status.Success)
  End Function

  Public Function WriteFile(ByVal filename As String) As Status

    ' All checks run before the file is opened, so invalid state never creates or truncates a
    ' file.
    If (mSamples Is Nothing) Then
      Return (Status.InvalidWavFile)
    ElseIf (mSamples.Length <= 0UL) Then
      Return (Status.InvalidWavFile)
    ElseIf (mSamples.Length <> mNumSamples) Then
      Return (Status.InvalidWavFile)
    ElseIf ((mNumChannels < PCM_AUDIO_FORMAT_CODE) Or (mNumChannels > (PCM_AUDIO_FORMAT_CODE * 2))) Then
      Return (Status.InvalidWavFile)   ' WAV file is either mono or stereo.
    ElseIf ((mNumChannels = (PCM_AUDIO_FORMAT_CODE * 2)) And (mNumSamples Mod 2UL <> 0UL)) Then
      Return (Status.InvalidWavFile)
    ElseIf ((mSampleRate <> SAMPLE_RATE_8kHz) And (mSampleRate <> SAMPLE_RATE_44_1kHz) _
        And (mSampleRate <> SAMPLE_RATE_48kHz)) Then
      Return (Status.InvalidWavFile)
    End If
    Dim fstr As System.IO.Stream
    Try
      ' FileMode.Create overwrites an existing file of the same name.
      fstr = System.IO.File.Open(filename, System.IO.FileMode.Create, System.IO.FileAccess.Write)
    Catch ex As ArgumentNullException
      Return (Status.NullFileName)
    Catch ex As ArgumentException
      Return (Status.InvalidFileName)
    Catch ex As DirectoryNotFoundException
      Return (Status.DirectoryNotFound)
    Catch ex As UnauthorizedAccessException
      Return (Status.UnauthorizedAccess)
    Catch ex As NotSupportedException
      Return (Status.InvalidFileNameFormat)
    Catch ex As PathTooLongException
      Return (Status.FilePathTooLong)
    Catch ex As FileNotFoundException
      Return (Status.FileDoesNotExist)
    Catch ex As IOException
      Return (Status.IOError)
    Catch ex As Exception
      Throw
    End Try
    'wav can't be scrambled.  Don't need to look at file extension.
    Dim osw As BinaryWriter   ' Object stream writer.
    osw = New BinaryWriter(fstr)
    Try
      ' For 96000 stereo samples at 48 kHz, dataSize is 192000, byteRate is 48000*2*2 = 192000 and
      ' blockAlign is 4. chunkSize is then 36 + 192000 = 192036, which is the file length less the
      ' 8-byte RIFF header.
      Dim dataSize As UInteger = (mNumSamples * BYTES_PER_SAMPLE)
      Dim byteRate As UInteger = (mSampleRate * mNumChannels * BYTES_PER_SAMPLE)
      Dim blockAlign As UShort = (mNumChannels * BYTES_PER_SAMPLE)
      Dim chunkSize As UInteger = (28 + (8 + dataSize))
      Const bitsPerSample As UShort = BITS_PER_SAMPLE_16
      Const audioFormat As UShort = PCM_AUDIO_FORMAT_CODE

      ' Each ID is written as four single-byte ASCII characters under BinaryWriter's default UTF-8
      ' encoding. The field types below set the byte widths, since a UShort is written as 2 bytes
      ' and a UInteger as 4, matching the layout ReadFile expects.
      osw.Write(RIFF_CHUNK_ID.ToCharArray(), 0, CHUNK_ID_LENGTH)
      osw.Write(chunkSize)
      osw.Write(WAVE_FORMAT_ID.ToCharArray(), 0, RIFF_FORMAT_ID_LENGTH)

      osw.Write(FORMAT_CHUNK_ID.ToCharArray(), 0, CHUNK_ID_LENGTH)
      osw.Write(PCM_FORMAT_CHUNK_SIZE)
      osw.Write(audioFormat)
      osw.Write(mNumChannels)
      osw.Write(mSampleRate)
      osw.Write(byteRate)
      osw.Write(blockAlign)
      osw.Write(bitsPerSample)

      osw.Write(DATA_CHUNK_ID.ToCharArray(), 0, CHUNK_ID_LENGTH)
      osw.Write(dataSize)

      Dim sampleValue As Short
      ' Samples go out in stored order, so the channel interleaving must already be present in
      ' mSamples.
      For Each sampleValue In mSamples
        osw.Write(sampleValue)
      Next

      ' Closing flushes buffered data and closes the underlying file stream.
      osw.Close()
    Catch ex As ObjectDisposedException
      osw.Close()
      Return (Status.InvalidWavFile)
    Catch ex As EndOfStreamException
      osw.Close()
      Return (Status.InvalidWavFile)
    Catch ex As IOException
      Try
        osw.Close()
      Catch closeEx As IOException
        ' The file handle is still released when the final flush fails.
      End Try
      Return (Status.InvalidWavFile)
    Catch ex As OutOfMemoryException
      osw.Close()
      Return (Status.NotEnoughMemory)
    End Try

    Return (Status.Success)
  End Function

  Public Sub Clear()
    ' After this, WriteFile rejects the object until samples are set again, because mSamples is
    ' Nothing and the channel count and rate are zero.
    If (mSamples IsNot Nothing) Then
      mSamples = Nothing
    End If

    mNumSamples = 0UL
    mNumChannels = 0US
    mSampleRate = 0UL
  End Sub

  '### SECTION: Private Member Data ############################################

  ' Array of all samples.
  Private mSamples() As Short = Nothing

  ' Number of samples (length of mSamples).
  Private mNumSamples As UInteger = 0UL

  ' Number of audio channels: mono 1, stereo 2.
  Private mNumChannels As UShort = 0US

  ' Audio sample rate in Hz.
  Private mSampleRate As UInteger = 0UL

End Class
