Imports Xunit

''' <summary>
''' Each test gets a hub started by the HubTest constructor. Dispose shuts that hub, closes the apps
''' and waits until port 3639 can be bound again.
''' </summary>
Public Class HubTests
    Inherits HubTest

    <Fact>
    Public Sub LocalAppsRegisterByHeartbeatAndGetEachOthersMessages()
        ' A heartbeat reaches every app, its sender too.
        Dim a As LocalApp = Nothing, b As LocalApp = Nothing
        ' RegisterTwo has already read each app's own heartbeat echo and b's heartbeat at a, so
        ' the next Receive sees only what this test sends.
        RegisterTwo(a, b)

        ' An empty target makes MessageText leave out the target line.
        a.Send(a.MessageText("", "n=1"))
        Assert.Equal(a.MessageText("", "n=1"), b.Receive())
        ' Unlike a heartbeat, an ordinary message is not sent back to its own sender.
        a.AssertNothing()
    End Sub

    <Fact>
    Public Sub HeartbeatFromAnotherAddressRegistersNothing()
        Dim a As LocalApp = Register("acme.a.host")
        Using c As New LocalApp("acme.c.host")
            oXAP.ReadMessage(c.HeartbeatText(60), "127.0.0.2")
            Assert.Equal(c.HeartbeatText(60), a.Receive())
            a.Send(a.MessageText("", "n=1"))
            ' The test expects no forwarding to c's port, although its heartbeat named that port.
            c.AssertNothing()
        End Using
    End Sub

    <Fact>
    Public Sub SameMessageTwiceAtOnceIsForwardedOnce()
        Dim a As LocalApp = Nothing, b As LocalApp = Nothing
        RegisterTwo(a, b)
        ' iDuplicates is shared by every test in the process, so only the rise from this snapshot
        ' is checked.
        Dim iDuplicatesBefore As Integer = iDuplicates

        a.Send(a.MessageText("", "n=1"))
        ' Both sends are the same text, uid and body included.
        a.Send(a.MessageText("", "n=1"))
        Assert.Equal(a.MessageText("", "n=1"), b.Receive())
        b.AssertNothing()
        Assert.Equal(iDuplicatesBefore + 1, iDuplicates)
    End Sub

    ''' <summary>
    ''' The first message has no source line; the second has a source without a dot.
    ''' </summary>
    <Theory>
    <InlineData("xap-header" & vbLf & "{" & vbLf & "class=test.message" & vbLf & "}" & vbLf)>
    <InlineData("xap-header" & vbLf & "{" & vbLf & "class=test.message" & vbLf & "source=nodot" & vbLf & "}" & vbLf)>
    Public Sub MessageWithoutGoodSourceIsCountedAndDropped(sMessage As String)
        Dim a As LocalApp = Nothing, b As LocalApp = Nothing
        RegisterTwo(a, b)
        Dim iBadFormatBefore As Integer = iBadFormat

        a.Send(sMessage)
        a.AssertNothing()
        b.AssertNothing()
        Assert.Equal(iBadFormatBefore + 1, iBadFormat)
    End Sub

    <Theory>
    <InlineData("branelor.hub.*", True)>
    <InlineData("branelor.hub.{host}", True)>
    <InlineData("*.hub.>", True)>
    <InlineData("acme.lamp.kitchen", False)>
    Public Sub StatisticsAnswerRequestsTargetedAtTheHub(sTarget As String, bAnswered As Boolean)
        Dim a As LocalApp = Nothing, b As LocalApp = Nothing
        RegisterTwo(a, b)
        ' {host} becomes gThisComputer, so for example branelor.hub.{host} targets this computer's
        ' hub by name.
        Dim sRequest As String = a.MessageText(Replace(sTarget, "{host}", gThisComputer), "query=1")

        a.Send(sRequest)
        ' The request itself is forwarded to b before any reply.
        Assert.Equal(sRequest, b.Receive())
        If Not bAnswered Then
            b.AssertNothing()
            Exit Sub
        End If
        Dim oMsg As New XapMessage
        oMsg.FromXap(b.Receive())
        Assert.True(oMsg.CompareClass("hub.statistics"))
        ' The Received count in the reply is one below the live counter read after the reply
        ' arrived.
        Assert.Equal(CStr(iReceived - 1), oMsg.GetItem("Hub.Counts", "Received"))
        Assert.Equal(CStr(iBadFormat), oMsg.GetItem("Hub.Counts", "BadFormat"))
        Assert.Equal(CStr(iDuplicates), oMsg.GetItem("Hub.Counts", "Duplicates"))
        Assert.True(IsNumeric(oMsg.GetItem("Hub.Counts", "Forwarded")))
        Dim i As Integer = 1
        For Each app In {a, b}
            ' Node sections follow registration order, a as node 1. The node name is the source up
            ' to any colon, so acme.b.host:kitchen is reported as acme.b.host.
            Assert.Equal(Split(app.Source, ":")(0), oMsg.GetItem("Hub.Node." & i, "Node"))
            Assert.Equal("2", oMsg.GetItem("Hub.Node." & i, "Count"))
            Assert.Equal(CStr(app.Port), oMsg.GetItem("Hub.Node." & i, "Port"))
            i += 1
        Next
    End Sub

    <Fact>
    Public Sub StatisticsGoToABroadcastAddressWithoutAHostName()
        ' The hub from the constructor must release port 3639 before a second hub can start with
        ' other settings.
        Dispose()
        WithSettings("[Interface]" & vbLf & "InterfaceAddress=127.0.0.1" & vbLf & "BroadcastAddress=127.255.255.255", AddressOf Hub.Startup)
        Dim a As LocalApp = Register("acme.a.host")
        a.Send(a.MessageText("branelor.hub.*", "query=1"))
        ' The class arrives as Hub.Statistics here; the earlier test's CompareClass matched it as
        ' hub.statistics.
        Assert.Contains("class=Hub.Statistics", a.Receive())
    End Sub

    <Fact>
    Public Sub StopMessageEndsTheHub()
        Dim a As LocalApp = Nothing, b As LocalApp = Nothing
        RegisterTwo(a, b)

        ' A request whose text only holds the word stop is answered and the hub goes on.
        a.Send(a.MessageText("branelor.hub.*", "text=nonstop"))
        Assert.Equal(a.MessageText("branelor.hub.*", "text=nonstop"), b.Receive())
        Assert.Contains("class=Hub.Statistics", b.Receive())
        ' The stop request is still forwarded to b before the hub ends.
        a.Send(a.MessageText("branelor.hub.*", "command=stop"))
        Assert.Equal(a.MessageText("branelor.hub.*", "command=stop"), b.Receive())
        a.Send(a.MessageText("", "n=1"))
        b.AssertNothing()
    End Sub

    <Fact>
    Public Sub AppWhoseHeartbeatsStopIsDropped()
        ' A 1-second interval lets a go stale within about two seconds.
        Dim a As LocalApp = Register("acme.a.host", 1)
        Dim b As LocalApp = Register("acme.b.host", 1)
        ' b keeps beating for longer than twice a's interval.
        For i As Integer = 1 To 5
            Threading.Thread.Sleep(500)
            b.Send(b.HeartbeatText(1))
        Next
        ' The stale check is called directly instead of waiting for the hub's own timing.
        oXAP.CheckStaleConnections()
        ' This drains b's heartbeats that reached a and b, so later Receive calls see only the
        ' test messages.
        While a.Receive(100) IsNot Nothing
        End While
        While b.Receive(100) IsNot Nothing
        End While

        b.Send(b.MessageText("", "n=1"))
        a.AssertNothing()
        a.Send(a.MessageText("", "n=2"))
        ' b is still registered because it kept beating.
        Assert.Equal(a.MessageText("", "n=2"), b.Receive())
    End Sub

    <Fact>
    Public Sub PauseUnPauseAndShutdownControlTheHub()
        Dim a As LocalApp = Nothing, b As LocalApp = Nothing
        RegisterTwo(a, b)

        ' While paused, the hub forwards nothing.
        Hub.Pause()
        a.Send(a.MessageText("", "n=1"))
        b.AssertNothing()
        Hub.UnPause()
        a.Send(a.MessageText("", "n=2"))
        Assert.Equal(a.MessageText("", "n=2"), b.Receive())
        Assert.True(Hub.Alive)
        Hub.Shutdown()
        Assert.False(Hub.Alive)
    End Sub

    <Fact>
    Public Sub LogMessagesQueuedBeforeReadyGoOutFirstInOrder()
        Dim a As LocalApp = Register("acme.a.host")
        ' With gXAPReady False, log lines are held back instead of sent.
        gXAPReady = False
        hsWritelog("test", "first")
        hsWritelog("test", "second")
        gXAPReady = True
        hsWritelog("test", "third")

        ' The two held lines arrive before the one written after gXAPReady was set again, in the
        ' order they were written.
        For Each sData In {"first", "second", "third"}
            Dim oMsg As New XapMessage
            oMsg.FromXap(a.Receive())
            Assert.Equal(sData, oMsg.GetItem("Event.Log", "Data"))
        Next
    End Sub

    <Fact>
    Public Sub SendXapBuildsSectionsAndTheChecksumOfACommand()
        Dim a As LocalApp = Register("acme.a.host")
        ' cMsgSep and cSection inside the item string start a second section, output.state.2,
        ' after the first one's id item.
        oXAP.SendXap("acme.lamp.kitchen", "xapbsc.cmd", "output.state.1",
                     "id" & cValueSep & "*" & cMsgSep & cSection & "output.state.2" & cMsgSep & "state" & cValueSep & "on")

        Dim sXap As String = a.Receive()
        Dim oMsg As New XapMessage
        oMsg.FromXap(sXap)
        Assert.True(oMsg.CompareTarget("acme.lamp.kitchen"))
        Assert.Equal("*", oMsg.GetItem("output.state.1", "id"))
        Assert.Equal("on", oMsg.GetItem("output.state.2", "state"))
        ' The Length item is the length of the whole received text in four digits; a 230-character
        ' message gives 0230.
        Assert.Equal(Format(Len(sXap), "0000"), oMsg.GetItem("Checksum", "Length"))
    End Sub
End Class
