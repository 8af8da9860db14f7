Imports Xunit

Public Class XapMessageTests
    <Fact>
    Public Sub BuiltMessageReadsBack()
        ' The header's first lines come from the hub's UID setting, as when the hub starts.
        Dim oListen As New UDPListen
        ' The header is built from XapUID, so it must be set before AddHeader runs.
        oListen.XapUID = PLUGIN_XAP_UID
        Dim oMsg As New XapMessage
        oMsg.MsgClass = "xAPBSC.event"
        oMsg.MsgSource = "acme.lamp.kitchen:1"
        oMsg.MsgTarget = "acme.hub.*"
        oMsg.AddHeader()
        oMsg.AddSection("output.state")
        oMsg.AddItem("output.state", "state", "on")
        oMsg.AddSection("Extra")
        oMsg.AddItem("Extra", "level", "5")

        Dim oRead As New XapMessage
        oRead.FromXap(oMsg.ToXap())
        ' Section and key lookups ignore case.
        Assert.Equal("on", oRead.GetItem("Output.State", "STATE"))
        ' Section names read back in lower case and in the order they were added. Only the first
        ' two are checked.
        Assert.Equal({"output.state", "extra"}, oRead.MsgSection.Take(2))
        ' Items are keyed by name but hold the whole key=value line; index 1 is the second
        ' section, Extra.
        Assert.Equal("level=5", oRead.msgCollection(1)("level"))
        Assert.True(oRead.CompareClass("xapbsc.EVENT"))
        Assert.True(oRead.CompareSource("acme.lamp.*"))
        Assert.True(oRead.CompareTarget("acme.hub.pc"))
        ' A missing section or a missing key both give Unknown.
        Assert.Equal("Unknown", oRead.GetItem("nosuch", "state"))
        Assert.Equal("Unknown", oRead.GetItem("output.state", "nosuch"))
    End Sub

    ''' <summary>
    ''' Matching ignores case. An asterisk stands for one part and &gt; for all the rest. A colon
    ''' subaddress is ignored, and a shorter or empty address does not match.
    ''' </summary>
    <Theory>
    <InlineData("acme.*.kitchen", "ACME.lamp.Kitchen", True)>
    <InlineData("acme.>", "acme.lamp.kitchen", True)>
    <InlineData("acme.lamp.kitchen:1", "acme.lamp.kitchen:2", True)>
    <InlineData("acme.lamp.hall", "acme.lamp.kitchen", False)>
    <InlineData("acme.lamp", "acme.lamp.kitchen", False)>
    <InlineData("", "acme.lamp.kitchen", False)>
    Public Sub CompareAddressRules(sItem1 As String, sItem2 As String, bMatch As Boolean)
        Assert.Equal(bMatch, New XapMessage().CompareAddress(sItem1, sItem2))
    End Sub
End Class
