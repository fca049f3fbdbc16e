Namespace Exceptions
    ''' <summary>
    ''' Class used to indicate there was a problem with conversion of an enum/numeric/string literal etc to
    ''' something used by the core of the program.
    ''' </summary>
    Public Class UnhandledSettingsConversionException
        Inherits ApplicationException
        ''' <summary>
        ''' Thrown by FftMeasConfiguration.UpdateMode when a stored mode has no public equivalent.
        ''' </summary>
        Private Const DEFAULT_MESSAGE As String = "Unable to convert the Test Set setting value."
        Public Sub New()
            ' Every overload chains to the message-plus-inner constructor.
            Me.New(DEFAULT_MESSAGE, Nothing)
        End Sub
        Public Sub New(ByVal setting As String)
            ' setting is a readable name, e.g. "FFT Update Mode", quoted in the message.
            Me.New(String.Format("Unable to convert the '{0}' value.", setting), Nothing)
        End Sub
        Public Sub New(ByVal innerException As Exception)
            Me.New(DEFAULT_MESSAGE, innerException)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
