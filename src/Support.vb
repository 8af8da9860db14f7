Imports System
Imports System.IO
Imports System.String
Imports System.Text
Class Router
    '
    ' Basic class to hold object for routing database
    '
    ' Added 1.0.11: Message count and repeat checking
    '
    ' Heartbeat: update the time when last message received
    ' Expired:   Has message rate fallen below interval
    '
    Dim sPort             As String
    Dim iIntervalMax      As Integer
    Dim dLastMessageTime  As Date
    Dim sKey              As String
    Dim iMessageCount     As Integer
    Dim sLastMessage      As String

    Private Sub Class_Initialize_Renamed()
        iMessageCount = 0
        sLastMessage = ""
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Public Property Key As String
        Get
            Return sKey
        End Get
        Set(value As String)
            sKey = value
        End Set
    End Property

    Public Property Port As String
        Get
            Return sPort
        End Get
        Set(value As String)
            sPort = value
        End Set
    End Property

    Public Property IntervalMax As Integer
        Get
            Return iIntervalMax
        End Get
        Set(value As Integer)
            iIntervalMax = value
        End Set
    End Property

    ' r/o properties
    Public ReadOnly Property Expired As Boolean
        Get
            ' Until Heartbeat is called, dLastMessageTime holds the Date default, so Expired is
            ' True. For example, with IntervalMax 60 and a last message at 10:00:00, it turns True
            ' after 10:01:00.
            Return (DateAdd(DateInterval.Second, iIntervalMax, dLastMessageTime) < Now)
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return iMessageCount
        End Get
    End Property

    ''' <summary>
    ''' Reading this property also stores sMessage as the last message, so each read changes state.
    ''' Reading it twice with the same text returns True the second time.
    ''' </summary>
    Default Public ReadOnly Property IsRepeat(sMessage As String) As Boolean
        Get
            IsRepeat = (sMessage = sLastMessage)
            sLastMessage = sMessage
        End Get
    End Property

    Public Sub Heartbeat()
        dLastMessageTime = Now
    End Sub

    Public Sub CountMessage()
        iMessageCount = iMessageCount + 1
    End Sub
End Class
Public Class tsoNet
    ' ----------------------------------------------------------------------------------------------
    ' This class writes to the dump file by opening a filestream in read/write shared mode. Initially
    ' the class is serving to test concept/functionlity in AntiDot and xapTest as a possible
    ' replacement file+io
    ' Current requirements
    '
    ' Writeline (Add/append grouped lines - as single ASCII block)
    '
    ' Usage -
    '      Dim o As New tsoNet(sFileName)
    '          o.WriteLine "111"
    '          o.WriteLine "222"
    '      Set o = Nothing
    '
    Dim oFileStream      As FileStream
    Dim sFile            As String

    Public Sub New(sFileName As String)
        sFile = sFileName
        ' FileShare.ReadWrite lets ReadAll and other processes open the same file while this
        ' stream stays open.
        oFileStream = New FileStream(sFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        ' Writing starts at the end, so lines already in the file are kept.
        oFileStream.Seek(0, SeekOrigin.End)
    End Sub

    ' ===============================================================================
    ' CLASS TERMINATE
    Private Sub Class_Terminate_Renamed()
        Close()
    End Sub

    Public Sub Clear()
        oFileStream.SetLength(0)
        ' Moving back to offset 0 after truncating makes the next write start at the beginning of
        ' the file.
        oFileStream.Seek(0, SeekOrigin.Begin)
    End Sub

    Public Sub Close()
        ' This check makes repeated Close calls harmless.
        If oFileStream Is Nothing Then Exit Sub
        oFileStream.Close()
        oFileStream.Dispose()
        oFileStream = Nothing
    End Sub

    Public Sub Writeline(s As String)
        Dim ascii As ASCIIEncoding = New ASCIIEncoding
        ' ASCII encoding turns any non-ASCII character into '?'. Each call adds CRLF.
        Dim theString() As Byte = ascii.GetBytes(s + vbCrLf)
        oFileStream.Write(theString, 0, theString.Length)
        ' Flushing after every line lets other readers see it at once.
        oFileStream.Flush()
    End Sub
    '
    ' (In testing purposes now only, to see socket corruption issues)
    '
    Public Function ReadAll() As String
        ReadAll = ""
        Dim sContent As String = ""
        Try
            ' An empty file gives a zero-length array, so the loop is skipped and "" is returned.
            Dim content(CInt(oFileStream.Length - 1)) As Byte
            Dim ascii As ASCIIEncoding
            Dim iToRead As Integer = CInt(oFileStream.Length)
            Dim iRead As Integer = 0
            ' A separate stream reads from the start without moving the write position.
            Dim f As New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)

            Do While iToRead > 0
                ' Read may return fewer bytes than asked, so the loop keeps reading until the
                ' count is reached or Read returns 0.
                Dim iLen As Integer = f.Read(content, iRead, iToRead)
                If iLen = 0 Then Exit Do ' break on eof.
                iRead += iLen
                iToRead -= iLen
            Loop

            iToRead = content.Length
            ascii = New ASCIIEncoding
            sContent = ascii.GetString(content)
            f.Close()
            f = Nothing

            Return sContent
        Catch ex As FileNotFoundException
            hsWritelog("xapmcsHub", "tsoNet ReadAll " + ex.Message)
            Return ""
        End Try
    End Function
    '
    ' --- END OF CLASS ---------------------------------------------------------------
End Class
