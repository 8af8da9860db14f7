' Holds the hub's process-wide state and helpers: message counters, the UDPListen instance,
' readiness and pause flags, paths and an outgoing queue. The xAPHubMain constructor picks the
' path separator. Startup then runs InitXap to find the install folder and read the interface and
' broadcast addresses from the master config file, creates and initialises the UDPListen, and
' marks the hub ready only if that succeeds. SendXap holds messages until the flag is set and
' flushes them ahead of the next send. Every log line goes through hsWritelogFile to a trace file
' that is opened on first use, and hsWritelog also publishes non-debug lines as xAP events.
Imports System.IO
Module xapGlobal
    'Variables for monitoring
    Public iDuplicates As Integer
    Public iReceived As Integer
    Public iForwarded As Integer
    Public iBadFormat As Integer
    Public sXapSource As String
    Public sXapTarget As String
    Public sXapUID As String
    Public sXapClass As String
    Public sHead1 As String
    Public tsoTrace As tsoNet

    Public oXAP As UDPListen
    Public gXAPReady As Boolean
    Public gPause As Boolean = False
    ''' <summary>
    ''' Holds messages from SendXap while gXAPReady is False; it is replaced with a new empty
    ''' Collection once flushed.
    ''' </summary>
    Private XapSendCollection As New Collection
    ''' <summary>
    ''' Returns "Unknown" if the DNS lookup throws; Startup builds the xAP source from this result
    ''' via gThisComputer.
    ''' </summary>
    Public Function GetThisComputerName() As String
        Try
            GetThisComputerName = Net.Dns.GetHostName()
        Catch ex As Exception
            GetThisComputerName = "Unknown"
        End Try
    End Function

    ''' <summary>
    ''' Returns the configured address if the host owns it, otherwise the first non-loopback IPv4
    ''' address, otherwise a fallback; an empty string means the lookup itself threw.
    ''' </summary>
    Private Function GetIP(ByVal sInterfaceAddress As String) As String
        Dim ipHostInfo As Net.IPHostEntry
        Dim IPAddr As Net.IPAddress
        Dim sComputer, s As String

        Try
            sComputer = Net.Dns.GetHostName()
            hsWritelogFile(PLUGIN_NAME, "Specified IP=" & sInterfaceAddress & ", Host=" & sComputer)
            ipHostInfo = Net.Dns.GetHostEntry(sComputer)
            'Try for match
            For Each IPAddr In ipHostInfo.AddressList
                s = IPAddr.ToString
                If s = sInterfaceAddress Then
                    GetIP = sInterfaceAddress
                    Exit Function
                End If
            Next IPAddr
            'Try for any network
            For Each IPAddr In ipHostInfo.AddressList
                s = IPAddr.ToString
                If InStr(1, s, ".") > 0 Then
                    If InStr(1, s, ":") = 0 Then
                        If s <> "127.0.0.1" Then
                            hsWritelogFile(PLUGIN_NAME, "Using network " & s)
                            GetIP = s
                            Exit Function
                        End If
                    End If
                End If
            Next IPAddr
            ' With no usable address, the config word Default falls back to loopback and any other
            ' value is passed through unchanged.
            If sInterfaceAddress = "Default" Then
                s = "127.0.0.1"
            Else
                s = sInterfaceAddress
            End If
            hsWritelogFile(PLUGIN_NAME, "Unable to find network interface, using " & s)
            GetIP = s
        Catch ex As Exception
            hsWritelogFile(PLUGIN_NAME, "GetIP " & ex.Message)
            GetIP = ""
        End Try
    End Function

    ''' <summary>
    ''' When ready, this flushes the queue and then sends; before that, it only queues, so nothing
    ''' goes out until some later call after gXAPReady turns True.
    ''' </summary>
    Public Sub SendXap(ByRef sTarget As String, ByRef sClass As String, ByRef sSection As String, ByRef sData As String)
        Dim ThisQueueMessage As xapQueuedMessage
        Try
            If gXAPReady Then
                'queue
                If XapSendCollection.Count > 0 Then
                    ' Queued messages go out first, in the order they were added, so early log
                    ' events stay ahead of the current one.
                    For Each ThisQueueMessage In XapSendCollection
                        With ThisQueueMessage
                            oXAP.SendXap(.msgTarget, .msgClass, .msgSection, .MsgData)
                        End With
                    Next
                    ThisQueueMessage = Nothing
                    XapSendCollection = New Collection
                End If
                oXAP.SendXap(sTarget, sClass, sSection, sData)
            Else
                'Define a new message object
                ThisQueueMessage = New xapQueuedMessage
                With ThisQueueMessage
                    .msgTarget = sTarget
                    .msgClass = sClass
                    .msgSection = sSection
                    .MsgData = sData
                End With
                ' The strings are copied into the queue object, so later reassignment of the
                ' caller's ByRef variables does not change what is sent.
                XapSendCollection.Add(ThisQueueMessage)
            End If
        Catch ex As Exception
            hsWritelogFile(PLUGIN_NAME, "SendXap  " & sData & " " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Always writes the trace file; anything except debug lines is also sent as an Event.Log
    ''' message, or queued if the hub isn't ready yet.
    ''' </summary>
    Public Sub hsWritelog(ByRef s1 As String, ByRef s2 As String)
        hsWritelogFile(s1, s2)
        If s1 <> PLUGIN_DEBUG Then
            ' Fields are name cValueSep value pairs separated by cMsgSep. Before the hub is ready
            ' this event is queued, not lost.
            SendXap("", "Homeseer.Event", "Event.Log", "Time" & cValueSep & Now & cMsgSep & "Type" & cValueSep & s1 & cMsgSep & "Data" & cValueSep & s2)
        End If
    End Sub

    Public Sub hsWritelogFile(ByRef sName As String, ByRef sName2 As String)
        Dim s As String
        s = Now & " | " & sName & " " & sName2 & " "

        TraceMessage(s)
    End Sub

    Public gThisComputer As String
    Public gBroadcastAddress As String
    Public gInterfaceAddress As String
    Public gAppPath, gHomeseerPath As String
    Public Const q As String = """"

    Public Linux As Boolean
    Public slash As String

    Public Sub InitMessageFile()
        Dim sPath As String

        If tsoTrace Is Nothing Then
            sPath = gHomeseerPath & slash & "Data"
            CreateFolders(sPath)
            sPath = sPath & slash & PLUGIN_NAME & ".txt"
            ' Deleting the previous trace means each run starts with a fresh file.
            If File.Exists(sPath) Then File.Delete(sPath)
            tsoTrace = New tsoNet(sPath)
        End If
    End Sub

    ''' <summary>
    ''' The trace path is fixed on the first message, so slash (set by the xAPHubMain constructor)
    ''' and gHomeseerPath (set by InitXap) must already hold their values by then.
    ''' </summary>
    Public Sub TraceMessage(ByRef sMessage As String)
        InitMessageFile()
        tsoTrace.Writeline(False & " " & Now & " | " & sMessage)
    End Sub

    Public Sub CreateFolders(ByRef s As String)
        If Directory.Exists(s) = False Then
            Directory.CreateDirectory(s)
        End If
    End Sub

    Public Sub InitXap()
        Dim i, j As Integer
        Dim FileName, allText As String

        Try
            gThisComputer = GetThisComputerName()
            gHomeseerPath = My.Application.Info.DirectoryPath
            ' A path containing \VB\ means the program is running from the development tree, so a
            ' fixed install folder is chosen by computer name instead.
            If InStr(1, gHomeseerPath, "\VB\", vbTextCompare) > 0 Then
                'Running from IDE
                If UCase(gThisComputer) = "DEVPC1" Or UCase(gThisComputer) = "DEVPC2" Then
                    gHomeseerPath = "D:\Program Files\Xap\xapmcsHub"
                ElseIf UCase(gThisComputer) = "DEVPC3" Then
                    gHomeseerPath = "C:\Program Files (x86)\Xap\xapmcsHub"
                Else
                    gHomeseerPath = "C:\Program Files\Xap\xapmcsHub"
                End If
            End If
            gAppPath = gHomeseerPath & slash & My.Application.Info.AssemblyName & ".exe"

            CreateFolders(gHomeseerPath & slash & "Data")

            ' Rewrites a UNC path to drive form: for \\srv\c\x\a.exe, i lands on the backslash
            ' after srv and j on the one after c, giving c:\x\a.exe.
            i = InStr(gAppPath, "\\")
            If i > 0 Then
                i = InStr(i + 2, gAppPath, "\")
                If i > 0 Then
                    j = InStr(i + 1, gAppPath, "\")
                    If j > 0 Then
                        gAppPath = Mid(gAppPath, i + 1, j - i - 1) & ":" & Mid(gAppPath, j)
                    End If
                End If
            End If

            FileName = gHomeseerPath & slash & "Config" & slash & XapAppModule.XAP_INI_MASTER_FILE

            ' A missing config file yields an empty string, so FindKey returns Default for both
            ' addresses.
            allText = GetFileContents(FileName)
            gInterfaceAddress = GetIP(FindKey(allText, "InterfaceAddress"))
            gBroadcastAddress = FindKey(allText, "BroadcastAddress")
        Catch ex As Exception
            hsWritelogFile(PLUGIN_NAME, "xAP New " & ex.Message)
        End Try
    End Sub

    Private Function FindKey(sIn As String, sKey As String) As String
        Dim i, j As Integer
        Dim sData As String

        sData = Replace(sIn, vbCrLf, Chr(10))
        i = InStr(1, sData, sKey, vbTextCompare)
        If i > 0 Then
            i = InStr(i, sData, "=")
            If i > 0 Then
                j = InStr(i, sData, Chr(10))
                If j = 0 Then
                    FindKey = Mid(sData, i + 1)
                Else
                    FindKey = Mid(sData, i + 1, j - i - 1)
                End If
                Exit Function
            End If
        End If
        FindKey = "Default"
    End Function

    Public Function GetFileContents(ByVal FullPath As String) As String
        Dim strContents As String
        Dim objReader As StreamReader

        strContents = ""
        Try
            If File.Exists(FullPath) Then
                objReader = New StreamReader(FullPath)
                strContents = objReader.ReadToEnd()
                objReader.Close()
            End If
            Return strContents
        Catch ex As Exception
            hsWritelogFile(PLUGIN_NAME, "GetFileContents")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Gives two hex digits for 0 to 255; e.g. 171 gives Int(10.69)=10 → A and 171 Mod 16=11 → B,
    ''' so "AB". Values outside that range make the lookup throw, log, and return an empty string.
    ''' </summary>
    Public Function ToHex(ByRef iDec As Short) As String
        Dim sHex() As String
        Dim s As String

        Try
            sHex = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}
            s = sHex(Int(iDec / 16)) & sHex(iDec Mod 16)
        Catch ex As Exception
            hsWritelog(PLUGIN_NAME, "ToHex " & iDec)
            s = ""
        End Try
        Return s
    End Function


End Module
Public Class xAPHubMain
    ''' <summary>
    ''' Decides the path separator from whether the program folder contains "/"; this must run
    ''' before any path is built or any line is logged.
    ''' </summary>
    Sub New()
        Linux = InStr(My.Application.Info.DirectoryPath, "/") > 0
        If Linux Then
            slash = "/"
        Else
            slash = "\"
        End If

    End Sub

    Public Sub Startup()
        Dim ret As Integer
        Try
            gXAPReady = False
            gPause = False
            InitXap()
            hsWritelogFile(PLUGIN_NAME, "Hub Startup ")
            oXAP = New UDPListen
            With oXAP
                .XapSource = "branelor.hub." & gThisComputer
                .XapUID = XapAppModule.PLUGIN_XAP_UID
                .BroadcastAddress = gBroadcastAddress
                .InterfaceAddress = gInterfaceAddress
                ret = .Init
            End With
            ' Init returns the port in use on success; zero or a negative error code shuts the
            ' listener down, so Alive then reports False.
            If ret <= 0 Then
                hsWritelogFile(PLUGIN_NAME, "xAP Init Error " & Str(ret) & " occurred")
                Shutdown()
            Else
                oXAP.SendHeartbeat(60)
                ' The flag is raised before hsWritelog, so its SendXap flushes anything queued
                ' during startup ahead of this line.
                gXAPReady = True
                hsWritelog(PLUGIN_NAME, "Using xAP port " & Str(ret))
            End If
        Catch ex As Exception
            hsWritelogFile(PLUGIN_NAME, "Main Load " & ex.Message)
        End Try
    End Sub

    Public Sub Pause()
        gPause = True
    End Sub

    Public Sub UnPause()
        gPause = False
    End Sub

    ''' <summary>
    ''' Expects oXAP to exist; after this Alive returns False.
    ''' </summary>
    Public Sub Shutdown()
        oXAP.ShutdownXAP()
        oXAP = Nothing

    End Sub

    Public Function Alive() As Boolean
        Alive = Not oXAP Is Nothing
    End Function

End Class
