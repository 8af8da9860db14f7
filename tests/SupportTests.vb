Imports System.IO
Imports Xunit

Public Class SupportTests
    ''' <summary>
    ''' The cases cover CRLF line ends, LF with no final newline, and a file with no
    ''' BroadcastAddress, which leaves gBroadcastAddress as Default.
    ''' </summary>
    <Theory>
    <InlineData("[Interface]" & vbCrLf & "InterfaceAddress=127.0.0.1" & vbCrLf & "BroadcastAddress=127.255.255.255" & vbCrLf, "127.255.255.255")>
    <InlineData("[Interface]" & vbLf & "InterfaceAddress=127.0.0.1" & vbLf & "BroadcastAddress=127.255.255.255", "127.255.255.255")>
    <InlineData("[Interface]" & vbLf & "InterfaceAddress=127.0.0.1" & vbLf, "Default")>
    Public Sub InitXapReadsTheSettingsFile(sSettings As String, sBroadcast As String)
        Dim hub As New xAPHubMain
        WithSettings(sSettings, AddressOf InitXap)
        ' InitXap sets globals, so the asserts read gInterfaceAddress and gBroadcastAddress
        ' instead of a return value.
        Assert.Equal("127.0.0.1", gInterfaceAddress)
        Assert.Equal(sBroadcast, gBroadcastAddress)
    End Sub

    <Fact>
    Public Sub TraceFileAddsLinesReadsThemBackAndClears()
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllText(sFile, "zero" & vbCrLf)
        Dim oTrace As New tsoNet(sFile)
        Try
            oTrace.Writeline("one")
            oTrace.Writeline("two")
            ' tsoNet keeps the file's existing zero line and appends after it.
            Assert.Equal("zero" & vbCrLf & "one" & vbCrLf & "two" & vbCrLf, oTrace.ReadAll())
            oTrace.Clear()
            Assert.Equal("", oTrace.ReadAll())
        Finally
            oTrace.Close()
            File.Delete(sFile)
        End Try
    End Sub

    ''' <summary>
    ''' Values outside 0 to 255 give an empty string, not a wrapped or longer hex value.
    ''' </summary>
    <Theory>
    <InlineData(0, "00")>
    <InlineData(255, "FF")>
    <InlineData(256, "")>
    <InlineData(-1, "")>
    Public Sub ToHexGivesTwoDigitsFrom0To255(iDec As Integer, sHex As String)
        ' Every value is cast to Short first, and -1 and 256 both fit.
        Assert.Equal(sHex, ToHex(CShort(iDec)))
    End Sub
End Class
