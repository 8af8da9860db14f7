Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' A local xAP app for the tests: a UDP socket on 127.0.0.1 that sends to the hub on port 3639
''' and receives what the hub forwards to the port that its heartbeat names.
''' </summary>
Public Class LocalApp
    Implements IDisposable
    Public Shared ReadOnly HubEndPoint As New IPEndPoint(IPAddress.Loopback, 3639)
    Public ReadOnly Client As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    Public ReadOnly Source As String

    Public Sub New(sSource As String)
        Source = sSource
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(Client.Client.LocalEndPoint, IPEndPoint).Port
        End Get
    End Property

    Public Function HeartbeatText(iInterval As Integer) As String
        Return "xap-hbeat" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF123400" & vbLf &
            "class=xap-hbeat.alive" & vbLf & "source=" & Source & vbLf & "interval=" & iInterval & vbLf &
            "port=" & Port & vbLf & "}" & vbLf
    End Function

    Public Function MessageText(sTarget As String, sBody As String) As String
        Return "xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF123400" & vbLf &
            "class=test.message" & vbLf & "source=" & Source & vbLf &
            If(sTarget = "", "", "target=" & sTarget & vbLf) & "}" & vbLf & "body" & vbLf & "{" & vbLf & sBody & vbLf & "}" & vbLf
    End Function

    Public Sub Send(sMessage As String)
        Dim byt() As Byte = Encoding.ASCII.GetBytes(sMessage)
        Client.Send(byt, byt.Length, HubEndPoint)
    End Sub

    ''' <summary>The next message forwarded to this app, or Nothing when none comes in time.</summary>
    Public Function Receive(Optional iTimeout As Integer = 2000) As String
        Client.Client.ReceiveTimeout = iTimeout
        Try
            Dim ep As New IPEndPoint(IPAddress.Any, 0)
            Return Encoding.ASCII.GetString(Client.Receive(ep))
        Catch ex As SocketException
            Return Nothing
        End Try
    End Function

    ''' <summary>Asserts that nothing is forwarded to this app within half a second.</summary>
    Public Sub AssertNothing()
        Assert.Null(Receive(500))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub
End Class

''' <summary>
''' Starts the hub as Sub Main does, with the shipped settings file, and stops it after the test,
''' so that the next test's hub can take port 3639.
''' </summary>
<Collection("hub")>
Public MustInherit Class HubTest
    Implements IDisposable
    Protected ReadOnly Hub As New xAPHubMain
    Private ReadOnly Apps As New List(Of LocalApp)

    Protected Sub New()
        Hub.Startup()
    End Sub

    ''' <summary>Registers an app by its heartbeat, which the hub forwards back to it.</summary>
    Protected Function Register(sSource As String, Optional iInterval As Integer = 60) As LocalApp
        Dim app As New LocalApp(sSource)
        Apps.Add(app)
        app.Send(app.HeartbeatText(iInterval))
        Assert.Equal(app.HeartbeatText(iInterval), app.Receive())
        Return app
    End Function

    ''' <summary>Registers two apps; the second's heartbeat reaches the first as well.</summary>
    Protected Sub RegisterTwo(ByRef a As LocalApp, ByRef b As LocalApp)
        a = Register("acme.a.host")
        b = Register("acme.b.host:kitchen")
        Assert.Equal(b.HeartbeatText(60), a.Receive())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Hub.Alive Then Hub.Shutdown()
        For Each app In Apps
            app.Dispose()
        Next
        ' An empty datagram wakes the receive loop, which then sees the shutdown and closes its
        ' sockets; the port is free again once a socket without ReuseAddress can bind it.
        Using waker As New UdpClient()
            waker.Send(New Byte() {}, 0, LocalApp.HubEndPoint)
        End Using
        For i As Integer = 1 To 200
            Try
                Using probe As New UdpClient(New IPEndPoint(IPAddress.Any, 3639))
                End Using
                Exit Sub
            Catch ex As SocketException
                Threading.Thread.Sleep(10)
            End Try
        Next
    End Sub
End Class

Public Module ShippedSettings
    ''' <summary>Runs run with sSettings in the settings file beside the hub, then puts the shipped file back.</summary>
    Public Sub WithSettings(sSettings As String, run As Action)
        Dim sFile As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "Config", XAP_INI_MASTER_FILE)
        Dim sShipped As String = IO.File.ReadAllText(sFile)
        Try
            IO.File.WriteAllText(sFile, sSettings)
            run()
        Finally
            IO.File.WriteAllText(sFile, sShipped)
        End Try
    End Sub
End Module
