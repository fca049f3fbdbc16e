' Declares the managed entry points into the native PesqMeasurements library, along with the
' numeric result codes used with them. The class holds only constants and shared P/Invoke
' declarations. A caller passes reference and degraded sample buffers with their counts, the
' sampling rate and a model to PesqCoreRun or PesqToolRun, then reads the error flag and scores
' back through the ByRef arguments.
Imports System.Runtime.InteropServices

Friend NotInheritable Class PesqApi
    ' Output defines
    Public Const NO_ERROR As Integer = 0
    Public Const PESQ_ERR As Integer = 16843008
    Public Const PE_OUT_OF_MEMORY As Integer = 129
    Public Const PE_FILE_OPEN_READ_ERROR As Integer = 145
    Public Const PE_FILE_OPEN_WRITE_ERROR As Integer = 146
    Public Const PE_FILE_OPEN_APPEND_ERROR As Integer = 147
    Public Const PE_FILE_READ_ERROR As Integer = 148
    Public Const PE_FILE_WRITE_ERROR As Integer = 149
    Public Const PE_PATHNAME_TOO_LONG As Integer = 150
    Public Const PE_FILENAME_TOO_LONG As Integer = 151
    Public Const PE_INSUFFICIENT_DATA As Integer = 1
    Public Const PE_INVALID_SAMPLE_RATE As Integer = 17
    Public Const PE_INVALID_MODEL As Integer = 18

    ''' <summary>
    ''' Composite codes add a PE_ value to the PESQ_ERR base, so PESQ_ERR_INSUFFICIENT_DATA is
    ''' 16843008 + 1 = 16843009.
    ''' </summary>
    Public Const PESQ_ERR_OUT_OF_MEMORY As Integer = PESQ_ERR + PE_OUT_OF_MEMORY
    Public Const PESQ_ERR_FILE_OPEN_READ As Integer = PESQ_ERR + PE_FILE_OPEN_READ_ERROR
    Public Const PESQ_ERR_FILE_READ As Integer = PESQ_ERR + PE_FILE_READ_ERROR
    Public Const PESQ_ERR_INSUFFICIENT_DATA As Integer = PESQ_ERR + PE_INSUFFICIENT_DATA
    Public Const PESQ_ERR_INVALID_SAMPLE_RATE As Integer = PESQ_ERR + PE_INVALID_SAMPLE_RATE
    Public Const PESQ_ERR_INVALID_MODEL As Integer = PESQ_ERR + PE_INVALID_MODEL

    ''' <summary>
    ''' This is the length of the character buffer that GetDllVersion fills. The caller must
    ''' allocate at least this many elements, because SizeConst fixes the marshaled length.
    ''' </summary>
    Public Const VERS_NUM_STR_LEN As UInt32 = 19

    ' Main PESQ processing calls
    <DllImport("PesqMeasurements.dll", EntryPoint:="GetDllVersion")>
    Public Shared Sub GetDllVersion(<Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=VERS_NUM_STR_LEN)> version As Char())
    End Sub

    <DllImport("PesqMeasurements.dll")>
    Public Shared Function pesqVersion(ByVal lockNumber As Integer) As Integer
    End Function

    ''' <summary>
    ''' The sample arrays are declared ByRef Single, so a caller passes the first element and the
    ''' native code receives its address. The separate count arguments give the buffer lengths, and
    ''' params is passed through as a raw pointer.
    ''' </summary>
    <DllImport("PesqMeasurements.dll")>
    Public Shared Sub PesqCoreRun(ByRef refData As Single, ByVal refNumSamples As Integer,
                                   ByRef degData As Single, ByVal degNumSamples As Integer,
                                   ByVal freqSampling As Integer, ByVal model As Integer,
                                   ByRef errorFlag As Integer,
                                   ByRef pesqScore As Single, ByRef pesqLQ As Single, ByRef pesqIe As Single,
                                   ByVal params As IntPtr,
                                   ByRef pesqP862_2 As Single, ByRef pesqP862_1 As Single, ByVal lockNumber As Integer)
    End Sub

    ''' <summary>
    ''' Uses the same argument layout as PesqCoreRun, with an extra ByRef NumUtterances placed
    ''' before the lock number. The argument order must match the native signature exactly.
    ''' </summary>
    <DllImport("PesqMeasurements.dll")>
    Public Shared Sub PesqToolRun(ByRef refData As Single, ByVal refNumSamples As Integer,
                                   ByRef degData As Single, ByVal degNumSamples As Integer,
                                   ByVal freqSampling As Integer, ByVal model As Integer,
                                   ByRef errorFlag As Integer,
                                   ByRef pesqScore As Single, ByRef pesqLQ As Single, ByRef pesqIe As Single,
                                   ByVal params As IntPtr,
                                   ByRef pesqP862_2 As Single, ByRef pesqP862_1 As Single, ByRef NumUtterances As Integer, ByVal lockNumber As Integer)
    End Sub

    Private Sub New()
        ' Prevents creating instances of the static class.
    End Sub

End Class
