' An exception for a setting string that could not be parsed. Each shorter constructor passes to
' the two-argument constructor, supplying the default message, a message naming the setting, and
' an optional inner exception.
Namespace Exceptions
    Public Class SettingValueParseException
        Inherits ApplicationException
        Private Const DEFAULT_MESSAGE As String = "Failed to parse the string representing the setting."
        Public Sub New()
            Me.New(DEFAULT_MESSAGE, Nothing)
        End Sub
        Public Sub New(ByVal setting As String)
            Me.New(String.Format("Failed to parse the string representing the '{0}'.", setting), Nothing)
        End Sub
        Public Sub New(ByVal innerException As Exception)
            Me.New(DEFAULT_MESSAGE, innerException)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
