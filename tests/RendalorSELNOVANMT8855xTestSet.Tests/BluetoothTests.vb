Imports System.Collections.Concurrent
Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports Xunit

Namespace BluetoothTests

    ''' <summary>
    ''' The Bluetooth jobs of MT8855 as a program runs them on the stand-in test set: inquiry,
    ''' connection to and from the DUT, and pass-through calibration.
    ''' </summary>
    Public Class BluetoothTests

        ''' <summary>
        ''' Lets the test set answer up to eight DUTs per inquiry and look up their names.
        ''' </summary>
        Private Shared Sub InquireForEightWithNames(ByVal instrument As MT8855)
            ' The configuration is read first and only the two inquiry fields are changed, so
            ' every other Bluetooth setting is written back as the test set reported it. The
            ' InvalidSettingInfo list is never inspected; only the returned status is checked.
            Dim config As New MT8855.BluetoothConfiguration
            instrument.GetBluetoothConfiguration(config)
            config.maxInquiryResponses = 8
            config.dutAddressSource = MT8855.BluetoothDutAddressSource.InquiryPlusName
            Assert.Equal(MT8855.StatusCode.Success, instrument.SetBluetoothConfiguration(config, New List(Of MT8855.InvalidSettingInfo)))
        End Sub

        <Fact>
        Public Sub InquiryFindsBothDutsWithTheirNames()
            ' Each test opens its own connection and closes it in Finally, so a failed assertion
            ' still releases the test set for the next test.
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                ' Updates are gathered in a ConcurrentQueue, which is safe to fill from the
                ' handler while the test thread reads it and keeps arrival order for the sequence
                ' check at the end.
                Dim updates As New ConcurrentQueue(Of MT8855.BluetoothInquiryStatus)
                ' The handler is attached before the inquiry starts, so the first InquiryUpdated
                ' cannot be missed.
                AddHandler instrument.BluetoothInquiryUpdate, Sub(s, e) updates.Enqueue(e.InquiryStatus)
                InquireForEightWithNames(instrument)

                ' PerformInquiry returns while the inquiry is still running, so the state is
                ' Inquiring right after the call. Because InquiryPlusName was configured, the test
                ' waits for NameDiscoveryComplete rather than for the inquiry alone.
                Assert.Equal(MT8855.StatusCode.Success, instrument.PerformInquiry())
                Assert.Equal(MT8855.TestSetState.Inquiring, instrument.CurrentTestSetState)
                Assert.True(TestSet.WaitFor(Function() updates.Contains(MT8855.BluetoothInquiryStatus.NameDiscoveryComplete)))

                ' Once names are complete the test set is back to Idle, and the results list the
                ' headset, then the speaker, each with its friendly name.
                Assert.Equal(MT8855.TestSetState.Idle, instrument.CurrentTestSetState)
                Dim found = instrument.InquiryResults.Select(Function(d) d.address.ToString() & "=" & d.friendlyName)
                Assert.Equal({TestSet.HEADSET & "=Headset", TestSet.SPEAKER & "=Speaker"}, found)
                ' Six events in order: one InquiryUpdated per DUT found (two), then
                ' NameDiscoveryStarted, then one NameDiscoveryUpdated per name (two), then a
                ' single NameDiscoveryComplete.
                Assert.Equal({MT8855.BluetoothInquiryStatus.InquiryUpdated, MT8855.BluetoothInquiryStatus.InquiryUpdated,
                              MT8855.BluetoothInquiryStatus.NameDiscoveryStarted, MT8855.BluetoothInquiryStatus.NameDiscoveryUpdated,
                              MT8855.BluetoothInquiryStatus.NameDiscoveryUpdated, MT8855.BluetoothInquiryStatus.NameDiscoveryComplete}, updates.ToArray())
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub CancelDuringAnInquiryEndsIt()
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                Dim updates As New ConcurrentQueue(Of MT8855.BluetoothInquiryStatus)
                AddHandler instrument.BluetoothInquiryUpdate, Sub(s, e) updates.Enqueue(e.InquiryStatus)
                InquireForEightWithNames(instrument)

                Assert.Equal(MT8855.StatusCode.Success, instrument.PerformInquiry())
                ' Cancel is issued right after the start, before any DUT is reported, so Cancelled
                ' is expected as the only update.
                Assert.Equal(MT8855.StatusCode.Success, instrument.CancelInquiry())
                Assert.True(TestSet.WaitFor(Function() updates.Contains(MT8855.BluetoothInquiryStatus.Cancelled)))

                Assert.Equal(MT8855.TestSetState.Idle, instrument.CurrentTestSetState)
                ' The pause gives any late result or event time to arrive. The empty-result and
                ' single-event checks below therefore show that the cancel stopped the inquiry,
                ' not merely that nothing had arrived yet.
                Threading.Thread.Sleep(1500)
                Assert.Empty(instrument.InquiryResults)
                Assert.Equal({MT8855.BluetoothInquiryStatus.Cancelled}, updates.ToArray())
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub ConnectAndDisconnectFollowTheDut()
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                Dim states As New ConcurrentQueue(Of MT8855.BluetoothConnectionState)
                Dim infos As New ConcurrentQueue(Of MT8855.DutBluetoothInfo)
                AddHandler instrument.BluetoothConnectionUpdate, Sub(s, e) states.Enqueue(e.ConnectionState)
                AddHandler instrument.DutBluetoothInfoUpdate, Sub(s, e) infos.Enqueue(e.DutBluetoothInformation)

                ' ConnectDut returns with the link already ConnectedWithAudio. The DUT information
                ' event can come later, so the test waits until exactly one has been queued before
                ' reading it.
                TestSet.ConnectDut(instrument, TestSet.SPEAKER)
                Assert.Equal(MT8855.BluetoothConnectionState.ConnectedWithAudio, instrument.ConnectionState)
                Assert.True(TestSet.WaitFor(Function() infos.Count = 1))
                Assert.True(instrument.DutBluetoothInformation.IsValid)
                Assert.Equal(TestSet.SPEAKER, infos.First().address.ToString())
                Assert.Equal("Speaker", infos.First().friendlyName)
                ' Single fails unless the first connection added exactly one history entry, and
                ' that entry must carry the DUT's address and name.
                Dim history = instrument.ConnectionHistory.Single()
                Assert.Equal(TestSet.SPEAKER & "=Speaker", history.address.ToString() & "=" & history.friendlyName)

                ' DisconnectFromDut returns at once in the Disconnecting state. Idle and the
                ' Disconnected connection state follow afterwards, hence the wait.
                Assert.Equal(MT8855.StatusCode.Success, instrument.DisconnectFromDut())
                Assert.Equal(MT8855.TestSetState.Disconnecting, instrument.CurrentTestSetState)
                Assert.True(TestSet.WaitFor(Function() instrument.CurrentTestSetState = MT8855.TestSetState.Idle))
                Assert.Equal(MT8855.BluetoothConnectionState.Disconnected, instrument.ConnectionState)
                ' Two connection states in all: ConnectedWithAudio from the connect and
                ' Disconnected from the disconnect. The history keeps the DUT after it leaves,
                ' while DutBluetoothInformation becomes invalid.
                Assert.True(TestSet.WaitFor(Function() states.Count = 2))
                Assert.Equal({MT8855.BluetoothConnectionState.ConnectedWithAudio, MT8855.BluetoothConnectionState.Disconnected}, states.ToArray())
                Assert.Single(instrument.ConnectionHistory)
                Assert.False(instrument.DutBluetoothInformation.IsValid)

                ' The newest DUT comes first in the history.
                TestSet.ConnectDut(instrument, TestSet.HEADSET)
                ' The wait is on the history count because the second entry may appear after
                ' ConnectDut returns. The order check then shows the headset ahead of the earlier
                ' speaker.
                Assert.True(TestSet.WaitFor(Function() instrument.ConnectionHistory.Count = 2))
                Assert.Equal({TestSet.HEADSET, TestSet.SPEAKER}, instrument.ConnectionHistory.Select(Function(d) d.address.ToString()))
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub ConnectToAnAddressNotInRangeTimesOut()
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                Dim states As New ConcurrentQueue(Of MT8855.BluetoothConnectionState)
                AddHandler instrument.BluetoothConnectionUpdate, Sub(s, e) states.Enqueue(e.ConnectionState)

                ' No DUT answers this address. ConnectToDut still returns Success and the state
                ' Connecting, because the page runs on; the failure shows only later, as Idle with
                ' PageTimeout.
                Assert.Equal(MT8855.StatusCode.Success, instrument.ConnectToDut(New MT8855.BluetoothAddress("0002EE999999"), "Gone"))
                Assert.Equal(MT8855.TestSetState.Connecting, instrument.CurrentTestSetState)
                Assert.True(TestSet.WaitFor(Function() instrument.CurrentTestSetState <> MT8855.TestSetState.Connecting))

                Assert.Equal(MT8855.TestSetState.Idle, instrument.CurrentTestSetState)
                Assert.Equal(MT8855.BluetoothConnectionState.PageTimeout, instrument.ConnectionState)
                Assert.True(TestSet.WaitFor(Function() states.Count = 1))
                Assert.Equal(MT8855.BluetoothConnectionState.PageTimeout, states.First())
                ' A timed-out page adds nothing to the connection history and leaves no valid DUT
                ' information.
                Assert.Empty(instrument.ConnectionHistory)
                Assert.False(instrument.DutBluetoothInformation.IsValid)
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub SwitchingBluetoothOffDropsTheDut()
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                TestSet.ConnectDut(instrument)
                ' Disabling Bluetooth connections while linked ends the link without a
                ' DisconnectFromDut call, and the test set settles in Idle.
                Assert.Equal(MT8855.StatusCode.Success, instrument.SetBluetoothConnectionEnable(False))
                Assert.True(TestSet.WaitFor(Function() instrument.ConnectionState = MT8855.BluetoothConnectionState.Disconnected))
                Assert.Equal(MT8855.TestSetState.Idle, instrument.CurrentTestSetState)
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub PassThroughCalibrationRunsOnlyInPassThroughMode()
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                ' With no DUT connected and pass-through off, calibration is refused with
                ' InvalidFunction rather than attempted.
                Assert.Equal(MT8855.StatusCode.InvalidFunction, instrument.PerformPassThroughCalibration())

                TestSet.ConnectDut(instrument)
                Assert.Equal(MT8855.StatusCode.Success, instrument.SetPassThroughEnable(True))
                ' The calibrated flag starts false when pass-through is turned on. It is cleared
                ' again when pass-through is turned off, as checked below.
                Assert.False(instrument.PassThroughOutputLevelCalibrated())
                Assert.Equal(MT8855.StatusCode.Success, instrument.PerformPassThroughCalibration())
                Assert.True(instrument.PassThroughOutputLevelCalibrated())
                ' Calibration completes within the call: the flag is set as soon as it returns,
                ' and the test set stays Connected.
                Assert.Equal(MT8855.TestSetState.Connected, instrument.CurrentTestSetState)

                Assert.Equal(MT8855.StatusCode.Success, instrument.SetPassThroughEnable(False))
                Assert.False(instrument.PassThroughOutputLevelCalibrated())
            Finally
                instrument.Close()
            End Try
        End Sub

        <Fact>
        Public Sub AcceptingADutRequestConnectsIt()
            ' The variable holds the headset address, which the test later expects in the
            ' connection request. It is set before Connect and cleared in Finally, so later tests
            ' start without it.
            Environment.SetEnvironmentVariable("MT8855_STUB_DUT_REQUEST", TestSet.HEADSET)
            Dim instrument As MT8855 = TestSet.Connect()
            Try
                Dim requests As New ConcurrentQueue(Of String)
                AddHandler instrument.DutInitiatedConnectionRequest, Sub(s, e) requests.Enqueue(e.DutBluetoothAddress.ToString())
                ' Before DUT-initiated connections are allowed, no request has arrived, so
                ' accepting one returns NoDutConnectionRequestReceived.
                Assert.Equal(MT8855.StatusCode.NoDutConnectionRequestReceived, instrument.AcceptConnectionFromDut(True))

                Dim config As New MT8855.BluetoothConfiguration
                instrument.GetBluetoothConfiguration(config)
                ' Enabling allowDutInitiatedConnection lets the request through.
                ' DutInitiatedConnectionRequest then fires once, carrying the headset's address.
                config.allowDutInitiatedConnection = True
                Assert.Equal(MT8855.StatusCode.Success, instrument.SetBluetoothConfiguration(config, New List(Of MT8855.InvalidSettingInfo)))
                Assert.True(TestSet.WaitFor(Function() requests.Count = 1))
                Assert.Equal(TestSet.HEADSET, requests.First())

                Assert.Equal(MT8855.StatusCode.Success, instrument.AcceptConnectionFromDut(True))
                Assert.True(TestSet.WaitFor(Function() instrument.ConnectionHistory.Any(Function(d) d.friendlyName = "Headset")))
                Assert.Equal(MT8855.TestSetState.Connected, instrument.CurrentTestSetState)
                Assert.Equal(MT8855.BluetoothConnectionState.ConnectedWithAudio, instrument.ConnectionState)
                Assert.Equal(TestSet.HEADSET, instrument.DutBluetoothInformation.address.ToString())
                ' Accepting consumes the request, so a second accept finds none and returns
                ' NoDutConnectionRequestReceived.
                Assert.Equal(MT8855.StatusCode.NoDutConnectionRequestReceived, instrument.AcceptConnectionFromDut(True))
            Finally
                Environment.SetEnvironmentVariable("MT8855_STUB_DUT_REQUEST", Nothing)
                instrument.Close()
            End Try
        End Sub

    End Class

End Namespace
