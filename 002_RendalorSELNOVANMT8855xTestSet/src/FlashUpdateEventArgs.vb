''' <summary>
''' Event data holding a fixed snapshot of a flash update on one test set: the set's serial, the
''' update type, and block and file counters, plus a percentage worked out from the block counters.
''' Every value is set once by the constructor and exposed only through read-only properties.
''' </summary>
Public Class FlashUpdateEventArgs
    Inherits EventArgs

    Private mTestSetSerial As String
    Private mType As FlashUpdateType
    Private mCurrentBlock As Integer
    Private mNumBlocks As Integer
    Private mCurrentFile As Integer
    Private mNumFiles As Integer

#Region "Public Properties"
    Public ReadOnly Property Type() As FlashUpdateType
        Get
            Return mType
        End Get
    End Property

    Public ReadOnly Property TestSetSerial() As String
        Get
            Return mTestSetSerial
        End Get
    End Property

    Public ReadOnly Property CurrentBlock() As Integer
        Get
            Return mCurrentBlock
        End Get
    End Property

    Public ReadOnly Property NumBlocks() As Integer
        Get
            Return mNumBlocks
        End Get
    End Property

    Public ReadOnly Property CurrentFile() As Integer
        Get
            Return mCurrentFile
        End Get
    End Property
    Public ReadOnly Property NumFiles() As Integer
        Get
            Return mNumFiles
        End Get
    End Property

    ''' <summary>
    ''' Percentage of blocks done, from 0 upward; the file counters play no part in it.
    ''' </summary>
    Public ReadOnly Property Progress() As Single
        Get
            Dim percent As Single

            ' The integer is tested as a Boolean, so any nonzero block count counts as true, while
            ' zero gives 0 rather than dividing by zero.
            If mNumBlocks Then
                ' For example, block 25 of 200 gives 100 × 25 / 200 = 12.5.
                percent = 100.0 * mCurrentBlock / mNumBlocks
            Else
                percent = 0
            End If

            Return percent
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Stores each argument as given, with no range checks.
    ''' </summary>
    Public Sub New(ByVal testSetSerial As String, ByVal type As FlashUpdateType, ByVal currentBlock As Integer, ByVal numBlocks As Integer, ByVal currentFile As Integer, ByVal numFiles As Integer)
        mTestSetSerial = testSetSerial
        mCurrentBlock = currentBlock
        mNumBlocks = numBlocks
        mType = type
        mCurrentFile = currentFile
        mNumFiles = numFiles
    End Sub

End Class
