Imports System
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices

Partial Public Class UDPListen

#Region "Winsock Api Constants"

    ''' <summary>
    ''' Winsock version 1.1 packed into one word, with the major number in the low byte and the
    ''' minor in the high byte.
    ''' </summary>
    Private Const WS_VERSION_REQD As Integer = &H101
    Private Const WS_VERSION_MAJOR As Boolean = True
    Private Const WS_VERSION_MINOR As Boolean = True
    Private Const MIN_SOCKETS_REQD As Short = 1
    ''' <summary>
    ''' Winsock calls return -1 on failure.
    ''' </summary>
    Private Const SOCKET_ERROR As Short = -1
    Private Const WSADESCRIPTION_LEN As Short = 256
    Private Const WSASYS_STATUS_LEN As Short = 128


#End Region

End Class
