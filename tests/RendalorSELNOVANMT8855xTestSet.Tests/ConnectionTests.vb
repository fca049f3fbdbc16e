Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports Xunit

''' <summary>
''' Finding, connecting to and closing the test set through MT8855, as BlueStart does.
''' </summary>
Public Class ConnectionTests

    <Fact>
    Public Sub ConnectReportsTheTestSetAndCloseEndsTheEventWorker()
        Dim instrument As MT8855 = TestSet.Connect()
        Try
            Dim model As String = Nothing, serial As String = Nothing
            ' This shared call takes an index, 0 here, and returns model and serial by reference.
            ' The connected instance must report the same pair in its properties.
            MT8855.GetTestSetInformation(0, model, serial)
            Assert.Equal({"MT8855A", "0000001"}, {model, serial})
            Assert.Equal({model, serial, "V1.29.19_R", "A1.29.19", "R22.1"},
                         {instrument.Model, instrument.Serial, instrument.SystemVersion, instrument.ArmVersion, instrument.BTVersion})
            ' Compatibility, state and connection state are read straight after connecting, before
            ' any job has run.
            Assert.Equal(MT8855.TestSetCompatibilityStatus.Compatible, instrument.TestSetCompatibility)
            Assert.Equal(MT8855.TestSetState.Idle, instrument.CurrentTestSetState)
            Assert.Equal(MT8855.BluetoothConnectionState.Disconnected, instrument.ConnectionState)
        Finally
            instrument.Close()
        End Try
        ' Only the event worker, as it ends, marks the connection closed.
        Assert.True(TestSet.WaitFor(Function() Not instrument.TestSetConnected, 1000))
    End Sub

    <Fact>
    Public Sub ConnectBySerialNumberAndUnknownSerialThrows()
        TestSet.Connect().Close()
        ' The constructor that takes a serial connects directly. An unknown serial throws instead
        ' of returning a status.
        Dim instrument As New MT8855("0000001")
        Try
            Assert.True(instrument.TestSetConnected)
            Assert.Equal("0000001", instrument.Serial)
        Finally
            instrument.Close()
        End Try
        ' Assert.Throws(Of Exception) matches the exact type, so the constructor must throw
        ' System.Exception itself, with the serial in the message.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New MT8855("9999999"))
        Assert.Equal("Test Set 9999999 not found.", ex.Message)
    End Sub

End Class
