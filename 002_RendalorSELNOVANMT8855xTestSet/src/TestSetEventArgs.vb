' Event arguments that carry up to twenty AudioTestSetEvent values, copied into a fixed internal
' array. The indexer only allows indexes below the stored count.
Imports Rendalor.SELNOVAN.MT8855x.Driver.MT8855xDriverAPI

Friend Class TestSetEventArgs
    Inherits EventArgs

    Private mEvents(19) As AudioTestSetEvent
    Private mNumEvents As Byte

    Default Public ReadOnly Property TestSetEvent(ByVal index As Integer) As AudioTestSetEvent
        Get
            If index >= 0 And index < mNumEvents Then
                Return Me.mEvents(index)
            Else
                Throw New System.IndexOutOfRangeException("Event index out of range.")
            End If
        End Get
    End Property

    Public ReadOnly Property NumEvents() As Byte
        Get
            Return Me.mNumEvents
        End Get
    End Property

    Public Sub New(ByVal numEvents As Byte, ByVal events() As AudioTestSetEvent)
        Me.mNumEvents = numEvents
        ' Array.Copy throws if numEvents is larger than 20 or larger than the length of events.
        Array.Copy(events, Me.mEvents, Me.mNumEvents)
    End Sub

End Class
