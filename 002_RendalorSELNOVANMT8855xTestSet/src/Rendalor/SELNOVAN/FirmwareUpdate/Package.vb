Imports System.Collections.Generic

Namespace Global.Rendalor.SELNOVAN.FirmwareUpdate

    ''' <summary>
    ''' The content of an .AFU update file: its version and its code files by name. Names are
    ''' compared without regard to case.
    ''' </summary>
    Public Class Package

        Private mVersion As String
        Private mCodeFiles As Dictionary(Of String, CodeFile)

        Friend Sub New(ByVal version As String, ByVal codeFiles As Dictionary(Of String, CodeFile))
            mVersion = version
            mCodeFiles = codeFiles
        End Sub

        ''' <summary>
        ''' The system version of the package, as stored in the test set after an update.
        ''' </summary>
        Public ReadOnly Property Version() As String
            Get
                Return mVersion
            End Get
        End Property

        Public ReadOnly Property CodeFiles() As Dictionary(Of String, CodeFile)
            Get
                Return mCodeFiles
            End Get
        End Property

        Public Function ContainsFile(ByVal name As String) As Boolean
            Return mCodeFiles.ContainsKey(name)
        End Function

        ''' <summary>
        ''' Throws KeyNotFoundException when the package has no file of that name.
        ''' </summary>
        Public Function CodeFile(ByVal name As String) As CodeFile
            Return mCodeFiles(name)
        End Function

    End Class

End Namespace
