Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Diagnostics

Public Class UDPListen
    ''' <summary>
    ''' The receive buffer is dimensioned with upper bound 8192, so it holds 8193 bytes.
    ''' ProcessIncoming drops any datagram longer than 8192 bytes, so one that fills the whole
    ''' buffer is never processed.
    ''' </summary>
    Private Const incBufferSize As Integer = 8192
    Private Local3639 As IPEndPoint
    Private Remote3639 As IPEndPoint
    ''' <summary>
    ''' ReceiveFrom fills this in with each sender's address. Init sets it to Any:0 before the
    ''' receive thread starts, because ReceiveFrom needs a non-null endpoint to overwrite.
    ''' </summary>
    Private RemoteEndPoint3639 As EndPoint
    Private byteBuffer3639() As Byte
    Private WithEvents Winsock3639 As Socket
    Private WithEvents Winsock127 As Socket
    ''' <summary>
    ''' The receive loop reads this only between datagrams. Setting it therefore stops the loop
    ''' after the next datagram arrives, not at once.
    ''' </summary>
    Private bShutdown As Boolean = False
    Private SendingSocket127 As IPEndPoint
    Private ReceivingEndpoint127 As IPEndPoint
    Private sHost As String
    Private iPort127 As Integer
    Private sBroadcastAddress As String
    Private sInterfaceAddress As String
    ''' <summary>
    ''' A heartbeat is sHBeat1, then the interval digits, then sHBeat2. The XapSource, XapTarget and
    ''' XapUID setters rebuild sHBeat1, and Setup127 fills sHBeat2 once the loopback port is known.
    ''' </summary>
    Private sHBeat1 As String
    Private sHBeat2 As String
    Private gIPAddress As IPAddress
    Private ipAddr127 As IPAddress = Nothing
    ' The heartbeat timer's CheckStaleConnections runs on a pool thread beside the receive loop,
    ' so each use of RouterCollection holds its lock.
    Private RouterCollection As New Dictionary(Of String, Router)(StringComparer.CurrentCultureIgnoreCase)
    Private iReceiveMesssagesCount As Long
    Private iProcessedMesssagesCount As Long
    ''' <summary>
    ''' Holds the tick count of the last message passed to ReadMessage; duplicates are judged
    ''' against it within a 100 ms window.
    ''' </summary>
    Private iLastTime As Integer
    Private sLastMessage As String

    Public Function Init() As Integer
        Try
            ReDim byteBuffer3639(incBufferSize)

            iReceiveMesssagesCount = 0
            iProcessedMesssagesCount = 0
            ' Starting at -200 puts the first message outside the 100 ms duplicate window, since
            ' the masked tick count is never negative.
            iLastTime = -200

            With HeartbeatTimer
                .Stop()
                ' With a 60-second interval, each tick comes about 60 seconds after the last
                ' heartbeat, so the 30-second test in HeartbeatTimer_Tick passes on each tick.
                .Interval = 60000 ' 1 minutes 
            End With

            ' Order matters here. SetupIPAddress fills gIPAddress and sHost, which the 3639 bind
            ' and the sends use. Setup127 must finish before StartHeartbeat, because the heartbeat
            ' carries the loopback port in sHBeat2. Setup127 and Setup3639 log and swallow their
            ' own errors, so only a failure outside them makes Init return -1.
            SetupIPAddress()

            'Loopback setup for local data
            Setup127()

            '3639 setup for bi-direction data
            Setup3639()

            'Heartbeat, etc 
            StartHeartbeat()

            RemoteEndPoint3639 = New IPEndPoint(IPAddress.Any, 0)
            ' The receive loop runs on a thread of its own, which keeps the program running
            ' until a stop message or ShutdownXAP ends it.
            Dim ReceiveThread As New Thread(AddressOf ReceiveLoop)
            ReceiveThread.Start()
            ' 3639 signals success; callers get -1 when setup throws.
            Return 3639
        Catch ex As Exception
            hsWritelogFile("xapmcsHub", "UDPListen Init " & ex.Message)
            Return -1
        End Try

    End Function
    Private Sub ReceiveLoop()
        Try
            Dim iSize As Integer
            Dim source_ip As String
            Dim pos As Integer
            Do Until bShutdown = True
                ' ReceiveFrom blocks until a datagram arrives and overwrites RemoteEndPoint3639
                ' with its sender.
                iSize = Winsock3639.ReceiveFrom(byteBuffer3639, RemoteEndPoint3639)
                If iSize > 0 And gPause = False Then
                    source_ip = RemoteEndPoint3639.ToString()
                    pos = InStrRev(source_ip, ":")
                    If pos > 0 Then
                        ProcessIncoming(byteBuffer3639, iSize, Left(source_ip, pos - 1))
                    End If
                End If
            Loop

            ' Both sockets are closed here, on the receive thread, only after the loop ends. An
            ' exception inside the loop skips this and goes to the log.
            Winsock127.Close()
            Winsock127 = Nothing
            Winsock3639.Close()
            Winsock3639 = Nothing
        Catch ex As Exception
            hsWritelogFile("xapmcsHub", "UDPListen ReceiveLoop " & ex.Message)
        End Try
    End Sub
    Public Sub ShutdownXAP()
        bShutdown = True
    End Sub

    Private Sub SetupIPAddress()
        Dim sAddress As String
        Dim sAddresses() As String
        Dim sDefaultIPAddress As String = ""
        Dim sLookForThisIP As String = ""
        Dim sLastIP As String = ""

        sAddresses = LocalIP()
        sAddress = ""
        ' Uses the configured interface address if the host owns it. Otherwise it falls back to
        ' the first address that contains no colon, which passes over IPv6 forms.
        For i As Int16 = 0 To UBound(sAddresses)
            If sInterfaceAddress = sAddresses(i) Then
                sDefaultIPAddress = sInterfaceAddress
                Exit For
            Else
                If sLastIP = "" Then
                    If InStr(sAddresses(i), ":") = 0 Then
                        sLastIP = sAddresses(i)
                    End If
                End If

            End If
        Next

        ' With no match and no colon-free address, the string stays empty, TryParse fails, and the
        ' throw makes Init return -1.
        If sDefaultIPAddress = "" Then
            sDefaultIPAddress = sLastIP
        End If

        ' The value default, in any case, means the limited broadcast address; anything else is
        ' used as given and resolved by SendToSocket.
        If LCase(sBroadcastAddress) = "default" Then
            sHost = "255.255.255.255"
        Else
            sHost = sBroadcastAddress
        End If
        If Not IPAddress.TryParse(sDefaultIPAddress, gIPAddress) Then
            Throw New ArgumentException(sDefaultIPAddress + " address specified is not a valid IP address.", "ip")
        End If
    End Sub
    Private Sub Setup3639()
        Try
            Winsock3639 = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Winsock3639.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
            Winsock3639.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)

            Dim ep As IPEndPoint
            ' On Linux the socket binds to all interfaces; elsewhere it binds only to the chosen
            ' interface address. ReuseAddress lets it share port 3639 with other listeners on the
            ' host.
            If Linux = True Then
                ep = New IPEndPoint(IPAddress.Any, 3639)
            Else
                ep = New IPEndPoint(gIPAddress, 3639)
            End If

            Winsock3639.Bind(ep)
        Catch ex As Exception
            hsWritelogFile("xapmcsHub", "Setup3639 " & ex.Message)
        End Try
    End Sub

    Private Sub Setup127()
        Try
            Winsock127 = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Winsock127.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
            Winsock127.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)

            ' Port 0 lets the system pick a free loopback port, which is read back just below so
            ' heartbeats can advertise it.
            SendingSocket127 = New IPEndPoint(IPAddress.Loopback, 0)
            Winsock127.Bind(SendingSocket127)

            iPort127 = DirectCast(Winsock127.LocalEndPoint, IPEndPoint).Port

            ' For port 54770 this gives LF port=54770 LF } LF, which closes the heartbeat block
            ' after the interval digits.
            sHBeat2 = vbLf & "port=" & iPort127 & vbLf & "}" & vbLf
        Catch ex As Exception
            hsWritelogFile("xapmcsHub", "SetupSender")
        End Try


    End Sub
    Private Function LocalIP() As String()
        'Return all available ip address
        Dim local As IPHostEntry, asLocal() As String
        Dim i As Integer

        local = Dns.GetHostEntry(Dns.GetHostName())
        ' An empty address list gives ReDim(-1), an empty array, so the loop in SetupIPAddress
        ' does not run.
        ReDim asLocal(local.AddressList.Length - 1)
        For i = 0 To local.AddressList.Length - 1
            asLocal(i) = local.AddressList(i).ToString
        Next

        LocalIP = asLocal
    End Function

    Private Sub ProcessIncoming(ByVal byt() As Byte, ByVal iSize As Integer, ByVal source_ip As String)
        'If false drop the message - this is the ip filter
        If (iSize - 1) < byt.GetUpperBound(0) Then
            ReDim Preserve byt(iSize - 1)
            Dim sMessage As String = System.Text.Encoding.ASCII.GetString(byt)
            ProcessReceivedMessage(sMessage, source_ip)
        Else
            Debug.Print("Max buffer size exceeded")
        End If

    End Sub

    Private Sub ProcessReceivedMessage(ByRef sMessage As String, ByRef sIP As String)
        Try
            ' Masking with Integer.MaxValue clears the sign bit, so the tick count stays
            ' non-negative after it wraps.
            Dim iNow As Integer = Environment.TickCount And Integer.MaxValue
            iProcessedMesssagesCount = iProcessedMesssagesCount + 1
            ' A message identical to the last one that arrives within 100 ms of the last handled
            ' message is counted as a duplicate and dropped. For example, if the last message was
            ' handled at 5000, the same text at 5050 is dropped, but at 5100 it is handled.
            ' iLastTime moves only when a message is handled, so repeated copies are measured from
            ' the first.
            If iNow < iLastTime + 100 Then
                If sMessage = sLastMessage Then
                    xapGlobal.iDuplicates = xapGlobal.iDuplicates + 1
                    Exit Sub
                End If
                sLastMessage = sMessage
            Else
                sLastMessage = sMessage
            End If
            ReadMessage(sMessage, sIP)
            iLastTime = iNow
        Catch ex As Exception
            hsWritelogFile("xapmcsHub", "ProcessReceivedMessage")
        End Try
    End Sub

    Public Sub ReadMessage(ByRef sMessage As String, ByVal sIP As String)
        Try
            Dim posSource, posEOL, posClass, posEP As Integer
            Dim posTarget As Short
            Dim sClass, sSource, sSendingEndpoint As String
            Dim bHeartbeat As Boolean

            xapGlobal.iReceived = xapGlobal.iReceived + 1

            ' A text compare finds source= in any case. The source value runs from just after the
            ' 7 characters of source= to the next LF.
            posSource = InStr(1, sMessage, "source=", CompareMethod.Text)
            If posSource = 0 Then
                xapGlobal.iBadFormat = xapGlobal.iBadFormat + 1
                Exit Sub
            End If
            posEOL = InStr((posSource + 7), sMessage, vbLf, CompareMethod.Binary)
            If posEOL = 0 Then
                xapGlobal.iBadFormat = xapGlobal.iBadFormat + 1
                Exit Sub
            End If

            sSource = Mid(sMessage, posSource + 7, posEOL - (posSource + 7))


            ' For source acme.b105d:sub, the last colon is at 11, so posEP is 10 and the last dot
            ' at or before it is at 5. The class is then B105D and the sending endpoint is
            ' acme.b105d. With no colon, posEP is the whole length and the result is the same. A
            ' source with no dot is counted as bad format.
            posEP = InStrRev(sSource, ":")
            If posEP = 0 Then
                posEP = Len(sSource)
            Else
                posEP = posEP - 1
            End If

            posClass = InStrRev(sSource, ".", posEP)
            If posClass = 0 Then
                xapGlobal.iBadFormat = xapGlobal.iBadFormat + 1
                Exit Sub
            End If

            sClass = UCase(Mid(sSource, posClass + 1, posEP - posClass))
            sSendingEndpoint = Left(sSource, posEP)

            ' The search starts at the end of the source line, so only a target= after that line
            ' is seen. The position is an offset into the whole message.
            posTarget = CShort(InStr(posEOL, sMessage, "target=", CompareMethod.Text))
            ' A heartbeat is recognised only by its first eight characters, in any case.
            bHeartbeat = LCase(Left(sMessage, 8)) = "xap-hbea"
            ' Routes are learnt only from heartbeats whose datagram came from gInterfaceAddress
            ' and whose source differs from oXAP.XapSource.
            If UCase(gInterfaceAddress) = sIP AndAlso (bHeartbeat And sSource <> oXAP.XapSource) Then
                Dim sTargetEndPoint As String
                'xap-hbeat|{|v=13|hop=1|
                'uid=FF90E223| << this is source instance id, for the UDP port we 
                'class=xap-hbeat.alive|
                'source=acme.b105d|
                'interval=60| << note
                'port=54770| << for the UPD port we need this << note
                '}
                'Note that the UID is the hex representation of the CRC32 checksum of the entire header with the UID set to FFFFFFFF (as it is unknown beforehand).
                Dim sInterval As String
                Dim posInterval, posPort As Integer
                posInterval = InStr(1, sMessage, "interval=", CompareMethod.Text)
                If posInterval = 0 Then
                    xapGlobal.iBadFormat = xapGlobal.iBadFormat + 1
                    Exit Sub
                End If
                posEOL = InStr((posInterval + 9), sMessage, vbLf, CompareMethod.Binary)
                If posEOL = 0 Then
                    xapGlobal.iBadFormat = xapGlobal.iBadFormat + 1
                    Exit Sub
                End If
                sInterval = Mid(sMessage, posInterval + 9, posEOL - (posInterval + 9))

                ' A text compare makes Port= match the port= line. The search starts at the
                ' beginning of the message, so the first such text anywhere is used.
                posPort = InStr(1, sMessage, "Port=", CompareMethod.Text)
                If posPort = 0 Then
                    xapGlobal.iBadFormat = xapGlobal.iBadFormat + 1
                    Exit Sub
                End If
                posEOL = InStr((posPort + 5), sMessage, vbLf, CompareMethod.Binary)
                If posEOL = 0 Then
                    xapGlobal.iBadFormat = xapGlobal.iBadFormat + 1
                    Exit Sub
                End If
                sTargetEndPoint = Mid(sMessage, posPort + 5, posEOL - (posPort + 5))
                ' A route is keyed by its sending endpoint, matched without regard to case.
                ' IntervalMax is twice the advertised interval, so interval=60 gives 120. For a
                ' known endpoint, only the port, limit and heartbeat are refreshed.
                SyncLock RouterCollection
                    If RouterCollection.ContainsKey(sSendingEndpoint) Then
                        With RouterCollection(sSendingEndpoint)
                            .Port = sTargetEndPoint
                            .IntervalMax = Val(sInterval) * 2.0F
                            .Heartbeat()
                        End With
                    Else
                        Dim RouterEndPoint As New Router
                        RouterEndPoint.Port = sTargetEndPoint
                        RouterEndPoint.IntervalMax = Val(sInterval) * 2.0F
                        RouterEndPoint.Heartbeat()
                        RouterEndPoint.Key = sSendingEndpoint
                        RouterCollection.Add(sSendingEndpoint, RouterEndPoint)
                    End If
                End SyncLock
            End If

            Dim byt() As Byte
            ' The bytes are re-encoded with Encoding.Default, not the ASCII used on receipt.
            byt = System.Text.Encoding.Default.GetBytes(sMessage)
            'Forward
            SyncLock RouterCollection
                For Each routes As KeyValuePair(Of String, Router) In RouterCollection
                    With routes.Value
                        ' Heartbeats go to every route, including the sender's own. Other messages
                        ' skip the route whose key equals the sending endpoint, so they are not
                        ' echoed back to it.
                        If bHeartbeat OrElse .Key <> sSendingEndpoint Then
                            .CountMessage()
                            xapGlobal.oXAP.Forward(.Port, byt)
                            xapGlobal.iForwarded = xapGlobal.iForwarded + 1
                        End If
                    End With
                Next
            End SyncLock

            Dim sMsgs() As String
            If posTarget > 0 Then
                ' The target text is everything after target=, lowercased and split on dots. ReDim
                ' Preserve forces exactly three parts, so index 2 exists even for a short target,
                ' and any further parts are dropped. For *.hub.*, parts 0 and 1 are * and hub, and
                ' part 2 starts with *.
                sMsgs = Split(LCase(Mid(sMessage, posTarget + 7)), ".")
                ReDim Preserve sMsgs(2)

                ' Statistics are reported when the first part is * or branelor, the second is hub,
                ' and the third is *, begins with this computer's name, or begins with >. In each
                ' of these cases, an =stop followed by LF anywhere in the message, in any case,
                ' also ends the hub.
                If sMsgs(1) = "hub" AndAlso (sMsgs(0) = "*" Or sMsgs(0) = "branelor") Then
                    If Left(sMsgs(2), 1) = "*" Then
                        ReportStatistics()
                        If InStr(sMessage, "=stop" & vbLf, CompareMethod.Text) Then
                            Console.WriteLine("xAP Hub exiting")
                            ShutdownXAP()
                        End If
                    Else
                        ' Compares the leading characters of the third part, as many as
                        ' gThisComputer has, with its lowercased form.
                        If Left(sMsgs(2), gThisComputer.Length) = gThisComputer.ToLower Then
                            ReportStatistics()
                            If InStr(sMessage, "=stop" & vbLf, CompareMethod.Text) Then
                                Console.WriteLine("xAP Hub exiting")
                                ShutdownXAP()
                            End If
                        ElseIf Left(sMsgs(2), 1) = ">" Then
                            ReportStatistics()
                            If InStr(sMessage, "=stop" & vbLf, CompareMethod.Text) Then
                                Console.WriteLine("xAP Hub exiting")
                                ShutdownXAP()
                            End If
                        End If
                    End If
                End If
            End If


        Catch ex As Exception
            hsWritelogFile("xapmcsHub", "Readmessage " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds items as name, cValueSep, value, joined by cMsgSep. Each route adds a
    ''' cSection-prefixed Hub.Node.n entry, numbered from 1, which SendXap turns into a section of
    ''' its own.
    ''' </summary>
    Private Sub ReportStatistics()
        Dim Strs As String = ""
        Dim sStat As String = ""
        Dim i As Short = 1

        sStat = "Received" & cValueSep & CStr(iReceived) & cMsgSep & "Forwarded" & cValueSep & CStr(iForwarded) & _
            cMsgSep & "BadFormat" & cValueSep & CStr(iBadFormat) & cMsgSep & "Duplicates" & cValueSep & CStr(iDuplicates)

        SyncLock RouterCollection
            For Each routes As KeyValuePair(Of String, Router) In RouterCollection
                Strs = Strs & cMsgSep & cSection & "Hub.Node." & i & cMsgSep & "Node" & cValueSep & routes.Key & cMsgSep & "Count" & cValueSep & CStr(routes.Value.Count) & cMsgSep & "Port" & cValueSep & routes.Value.Port
                i = i + 1
            Next
        End SyncLock

        ' An empty first argument makes SendXap set an empty target.
        SendXap("", "Hub.Statistics", "Hub.Counts", sStat & Strs)

    End Sub

    Private Function IsOnThisLAN(ByRef sLANIP As String, ByRef sIP As String) As Boolean
        Dim asSplit() As String
        Dim asSplit1() As String


        asSplit = Split(sLANIP, ".")
        asSplit1 = Split(sIP, ".")
        If UBound(asSplit) <> 3 Or UBound(asSplit1) <> 3 Then
            Return False
        Else
            For n As Int16 = 0 To 3
                If (Val(asSplit(n)) And Val(asSplit1(n))) <> Val(asSplit1(n)) Then
                    Return False
                End If
            Next
            Return True
        End If

    End Function

#Region "Heartbeat"

    Private WithEvents HeartbeatTimer As New System.Timers.Timer
    Private dHeartbeatTime As Date

    Private Sub HeartbeatTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles HeartbeatTimer.Elapsed
        ' The timer is stopped while the handler runs, so a slow send or scan cannot overlap the
        ' next Elapsed, which comes on a pool thread.
        HeartbeatTimer.Stop()
        ' 30-second heartbeats
        If DateDiff("s", dHeartbeatTime, Now) >= 30 Then
            dHeartbeatTime = Now
            SendHeartbeat(HeartbeatTimer.Interval / 1000)
            ' Stale routes are pruned right after each heartbeat.
            CheckStaleConnections()
        End If
        HeartbeatTimer.Start()
    End Sub
    Public Sub StartHeartbeat()
        ' Sends a first heartbeat at once rather than after the first minute. dHeartbeatTime
        ' starts now, so the first tick a minute later passes the 30-second test.
        dHeartbeatTime = Now
        HeartbeatTimer.Start()
        SendHeartbeat(60) 'Default value
    End Sub

#End Region

    Public Sub Forward(ByRef sPort As String, ByRef byt() As Byte)
        If byt.Length = 0 Then Exit Sub
        Dim ep As IPEndPoint
        Try
            With Winsock127
                ' The port arrives as text from a heartbeat's port= line. A value CInt cannot
                ' convert throws and is only logged, so that route just misses this message.
                ep = New IPEndPoint(IPAddress.Loopback, CInt(sPort))
                .SendTo(byt, 0, byt.Length, SocketFlags.None, ep)
            End With
        Catch ex As Exception
            hsWritelogFile("xapmcsHub", "Forward")
        End Try
    End Sub

#Region "Properties"

    Public Property XapClass() As String
        Get
            Return sXapClass
        End Get
        Set(ByVal value As String)
            sXapClass = value
        End Set
    End Property
    Public Property BroadcastAddress() As String
        Get
            Return sBroadcastAddress
        End Get
        Set(ByVal value As String)
            sBroadcastAddress = value
        End Set
    End Property
    Public Property InterfaceAddress() As String
        Get
            Return sInterfaceAddress
        End Get
        Set(ByVal value As String)
            sInterfaceAddress = value
        End Set
    End Property
    Public Property XapSource() As String
        Get
            Return sXapSource
        End Get
        Set(ByVal value As String)
            sXapSource = value
            ' Pipes become LF, giving the header lines up to interval=. Each of these setters
            ' rebuilds the text from the current UID and source, so the order in which they are
            ' set does not matter, as long as both are set before Init.
            sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
        End Set
    End Property
    Public Property XapTarget() As String
        Get
            Return sXapTarget
        End Get
        Set(ByVal value As String)
            sXapTarget = value
            sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
        End Set
    End Property
    Public Property XapUID() As String
        Get
            Return sXapUID
        End Get
        Set(ByVal value As String)
            sXapUID = value
            sHead1 = Replace("xap-header|{|v=13|hop=1|uid=", "|", vbLf)
            sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
        End Set
    End Property

#End Region


    Public Sub SendHeartbeat(ByRef LongInterval As Integer)
        Try
            If gPause = False Then
                ' The interval field is the literal 60, which matches the timer's 60-second
                ' interval.
                SendToSocket(sHBeat1 & "60" & sHBeat2)
            End If


        Catch ex As Exception
            hsWritelogFile("xapmcsHub", "SendHeartbeat " & ex.Message)
        End Try

    End Sub

    Private Sub SendToSocket(ByVal sFormattedMessage As String)
        If sFormattedMessage.Length = 0 Then Exit Sub
        Dim byt() As Byte
        Dim hostAddresses() As IPAddress
        Dim ep As IPEndPoint
        Try
            With Winsock3639
                ' The text is ASCII-encoded and sent to the first address Dns returns for sHost,
                ' on port 3639.
                byt = System.Text.Encoding.ASCII.GetBytes(sFormattedMessage)
                ep = Nothing
                ' An address is taken as it is, with no reverse lookup that a broadcast address would fail.
                hostAddresses = Dns.GetHostAddresses(sHost)
                ep = New IPEndPoint(hostAddresses(0), 3639)
                .SendTo(byt, 0, byt.Length, SocketFlags.None, ep)
            End With
        Catch ex As Exception
            hsWritelogFile("xapmcsHub", "SendToSocket")
        End Try
    End Sub

    Public Function SendXap(ByRef sTarget As String, ByRef sClass As String, ByRef sSection As String, ByRef sData As String) As String
        Dim sItems() As String
        Dim i As Short
        Dim iPos As Short
        Dim sXap, sResult, sLength As String
        Try
            sItems = Split(sData, cMsgSep)
            Dim oMsg As New XapMessage
            oMsg.MsgClass = sClass
            oMsg.MsgSource = sXapSource
            If sTarget <> "" Then
                oMsg.MsgTarget = sTarget
            Else
                oMsg.MsgTarget = ""
            End If
            oMsg.MsgUID = sXapUID
            oMsg.AddHeader()
            oMsg.AddSection(sSection)
            For i = 0 To UBound(sItems)
                If Left(sItems(i), 1) = cSection Then
                    oMsg.AddSection(Mid(sItems(i), 2))
                Else
                    iPos = CShort(InStr(sItems(i), cValueSep))
                    If iPos > 0 Then
                        oMsg.AddItem(sSection, Left(sItems(i), iPos - 1), Mid(sItems(i), iPos + 1))
                    End If
                End If
            Next
            ' For xapbsc.cmd, a Checksum section holds the message length. The four-character
            ' placeholder is replaced by a four-digit zero-padded length, so the text's length
            ' does not change: 187 characters gives 0187. Right keeps only the last four digits of
            ' longer lengths.
            If LCase(sClass) = "xapbsc.cmd" Then
                oMsg.AddSection("Checksum")
                oMsg.AddItem("Checksum", "Length", "~~~~")
                sXap = oMsg.ToXap()
                sLength = Right("0000" & CStr(Len(sXap)), 4)
                sXap = Replace(sXap, "~~~~", sLength)
                SendToSocket(sXap)
            Else
                SendToSocket(oMsg.ToXap())
            End If
            oMsg = Nothing
            sResult = ""
        Catch ex As Exception
            ' Returns an empty string on success and the exception message on failure.
            sResult = ex.Message
        End Try
        Return sResult
    End Function

    Public Sub CheckStaleConnections()
        Dim bFound As Boolean = True
        Dim sKey As String = ""
        Try
            SyncLock RouterCollection
                Do While bFound AndAlso RouterCollection.Count > 0
                    ' A Dictionary cannot be changed while it is being enumerated. Each pass
                    ' therefore finds at most one expired route, leaves the For, removes it and
                    ' starts a fresh pass. A pass that finds none leaves bFound False and ends the
                    ' loop.
                    For Each routes As KeyValuePair(Of String, Router) In RouterCollection
                        bFound = False
                        sKey = ""
                        With routes.Value
                            If .Expired Then
                                sKey = routes.Key
                                bFound = True
                                Exit For
                            End If
                        End With
                    Next
                    If sKey <> "" Then
                        RouterCollection.Remove(sKey)
                    End If
                Loop
            End SyncLock
        Catch ex As Exception
            hsWritelogFile("xapmcsHub", "CheckStaleConnections " & ex.Message)
        End Try
    End Sub
End Class
