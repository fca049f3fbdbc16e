Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports Xunit

' One simulated test set serves every test, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Connects to the stand-in test set as BlueStart does, with the DUTs it holds in range.
''' </summary>
Friend Module TestSet

    Friend Const HEADSET As String = "0002EE112233"
    Friend Const SPEAKER As String = "0002EE445566"

    Friend Function Connect(Optional ByVal duts As String = HEADSET & "=Headset;" & SPEAKER & "=Speaker") As MT8855
        Environment.SetEnvironmentVariable("MT8855_STUB_DUTS", duts)
        Dim found As UInteger, errCode As UShort, sysErr As UInteger, msg As String = Nothing
        Assert.True(MT8855.FindTestSets(found, errCode, sysErr, msg), msg)
        Assert.Equal(1UI, found)
        Dim instrument As New MT8855(CByte(0))
        Assert.True(instrument.TestSetConnected)
        Return instrument
    End Function

    ''' <summary>
    ''' Connects the test set to the DUT at the address, as BlueStart does, and waits for the link.
    ''' </summary>
    Friend Sub ConnectDut(ByVal instrument As MT8855, Optional ByVal address As String = HEADSET)
        Assert.Equal(MT8855.StatusCode.Success, instrument.ConnectToDut(New MT8855.BluetoothAddress(address), "DUT"))
        Assert.True(WaitFor(Function() instrument.CurrentTestSetState <> MT8855.TestSetState.Connecting))
        Assert.Equal(MT8855.TestSetState.Connected, instrument.CurrentTestSetState)
    End Sub

    Friend Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMs As Integer = 10000) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            If watch.ElapsedMilliseconds > timeoutMs Then Return False
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

End Module
