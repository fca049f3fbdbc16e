' An exception for a Test Set setting value that is not valid. Each of the single-argument and
' parameterless constructors passes to the two-argument constructor, with either the default
' message or a message naming the setting.
Namespace Exceptions
    Public Class InvalidSettingValueException
        Inherits ApplicationException
        Private Const DEFAULT_MESSAGE As String = "Invalid Test Set setting value."
        Public Sub New()
            Me.New(DEFAULT_MESSAGE, Nothing)
        End Sub
        Public Sub New(ByVal setting As String)
            Me.New(String.Format("Invalid '{0}' value.", setting), Nothing)
        End Sub
        Public Sub New(ByVal innerException As Exception)
            Me.New(DEFAULT_MESSAGE, innerException)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
