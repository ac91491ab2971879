Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Security.Cryptography

Namespace TorreRio
''' <summary>
''' Serves a line-based text command interface over TCP on port intRobot_Port + 100, one client at a
''' time. classAPI1Server.subMain accepts a connection, gathers ASCII text until it holds a CRLF,
''' and hands it to subAPIToMainIF, which fills the shared strAPIMessage and raises
''' evntAPICommandReceived. API1ParseAndRespond replaces strAPIMessage with the result of
''' ftnAPICommands and sets evntParseComplete, which releases subMain to send that string back.
''' subAPITimeout sets booltimeOut, which ends the current connection at the next loop check and
''' clears the login state.
''' </summary>
Module modIF_Api1_Server
    ''' <summary>
    ''' Carries the received command in and the reply out, shared by the socket thread and
    ''' API1ParseAndRespond, so it holds the raw command until ftnAPICommands replaces it.
    ''' </summary>
    Private strAPIMessage As String
    Private evntSendComplete As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Reset before each command is handed off and set by API1ParseAndRespond; subMain waits on it
    ''' for at most 1000 ms.
    ''' </summary>
    Private evntParseComplete As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Login state handed to ftnAPICommands; cleared on every new connection and on timeout.
    ''' </summary>
    Private boolLoggedIn As Boolean = False
    Private booltimeOut As Boolean = False

    ''' <summary>
    ''' The receive loop sees booltimeOut and drops the client, and the next connection starts
    ''' logged out.
    ''' </summary>
    Public Sub subAPITimeout()
        booltimeOut = True
        boolLoggedIn = False
        subDoEventsIfMainThread()
    End Sub

    Public Sub API1ParseAndRespond()
        On Error Resume Next
        ' With On Error Resume Next, a failure inside ftnAPICommands skips the assignment, so the
        ' unchanged command text becomes the reply, and the event below is still set.
        strAPIMessage = ftnAPICommands(strAPIMessage, boolLoggedIn)
        evntParseComplete.Set()
    End Sub

    Public Class classAPI1Server
        Public Shared Event evntAPICommandReceived(ByVal boolAPICommandReceived As Boolean)
        Public Shared Connected As Boolean = False
        Private Shared boolErrorDetected As Boolean = False
        Private Shared strMessageReceived As String = String.Empty
        Private Shared evntAllDone As New System.Threading.ManualResetEvent(False)
        Public Shared data As String = Nothing

        Public Shared Sub subMain()
            '// This code opens a listening socket, which sits and waits for a client to connect (blocking connection) and once it connects returns an open socket for communication
            On Error Resume Next
            Dim iSend, i, iRec As Integer
            Dim openSocket As Socket
            Dim bytes(1024) As Byte
            Dim hostName As String = Dns.GetHostName()
            Dim localMachine As IPHostEntry
            Dim ipAddress As IPAddress

            localMachine = Dns.GetHostEntry(hostName)
            ipAddress = IPAddress.Loopback

            While Not boolShutDown
                ' Example: with intRobot_Port 5000 this listens on 5100; both branches below
                ' replace this endpoint and socket.
                Dim ipEndPoint As New IPEndPoint(ipAddress, intRobot_Port + 100)
                Dim listeningSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                booltimeOut = False
                boolErrorDetected = False
                boolLoggedIn = False
                If Socket.OSSupportsIPv6 Then
                    '// Listen on Both IPv6 *and* IPv4 
                    ipAddress = IPAddress.IPv6Loopback
                    ipEndPoint = New IPEndPoint(IPAddress.IPv6Any, intRobot_Port + 100)
                    listeningSocket = New Socket(AddressFamily.InterNetworkV6, SocketType.Stream, ProtocolType.Tcp)
                    ' IPv6Only = 0 makes the IPv6 socket dual-mode, so IPv4 clients reach the same
                    ' port.
                    listeningSocket.SetSocketOption(SocketOptionLevel.IPv6, CType(SocketOptionName.IPv6Only, SocketOptionName), 0)
                    listeningSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontLinger, True)
                Else
                    '// Listen on IPv4 only 
                    ipAddress = IPAddress.Loopback
                    ipEndPoint = New IPEndPoint(IPAddress.Any, intRobot_Port + 100)
                    listeningSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                End If
                listeningSocket.Bind(ipEndPoint)
                listeningSocket.Listen(10)
                openSocket = listeningSocket.Accept() 'This is the blocking operation, the connection is opened on a different socket and the original socket continues to listen
                openSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
                openSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1000)
                data = Nothing
                Connected = openSocket.Connected

                '// Receive Data
                While Not boolShutDown And Not booltimeOut And openSocket.Connected
                    ' Each pass sleeps 50 ms and then polls for up to 100 ms (100000
                    ' microseconds), so an idle connection re-checks the shutdown and timeout
                    ' flags about every 150 ms.
                    Thread.Sleep(50)
                    ' A fresh 1025-byte buffer each pass; at most that many bytes are read at a
                    ' time.
                    bytes = New Byte(1024) {}
                    i = 0
                    If openSocket.Poll(100000, SelectMode.SelectRead) Then
                        i = openSocket.Receive(bytes, bytes.Length, 0)
                        ' Readable with nothing to read: the caller has left.
                        If i = 0 Then Exit While
                    End If
                    If i > 0 Then
                        data += Encoding.ASCII.GetString(bytes, 0, i)
                    End If
                    ' Once any CRLF is present, everything buffered is passed as one command and
                    ' then cleared, so 'A' CRLF 'B' CRLF arriving together reach subAPIToMainIF as
                    ' a single string.
                    If data IsNot Nothing AndAlso data.IndexOf(vbCrLf) > -1 Then
                        evntParseComplete.Reset()
                        subAPIToMainIF(data)
                        ' If no parse finishes within 1000 ms, the reply is whatever strAPIMessage
                        ' holds then: the command itself or the timeout or error text.
                        evntParseComplete.WaitOne(1000)
                        Dim msg As Byte() = Text.Encoding.ASCII.GetBytes(strAPIMessage)
                        data = ""
                        If openSocket.Connected Then openSocket.Send(msg)
                    End If
                End While
                openSocket.Disconnect(Not boolShutDown)
                ' The next pass binds a new listening socket to the same port.
                listeningSocket.Close()
                Thread.Sleep(500)
                Connected = openSocket.Connected
            End While

        End Sub

        Private Shared Sub subAPIToMainIF(ByVal strMessage As String)
            On Error Resume Next

            ' A timeout seen here answers API_Timeout and turns on the error state, so later
            ' commands on this connection get Error_Detected until the next connection clears the
            ' flag.
            If booltimeOut Then
                evntAllDone.Set()
                strAPIMessage = "API_Timeout" & vbCr
                booltimeOut = False
                boolErrorDetected = True
            ElseIf boolErrorDetected Then
                evntAllDone.Set()
                strAPIMessage = "Error_Detected" & vbCr
                booltimeOut = False
                boolErrorDetected = True
            Else
                strAPIMessage = strMessage
            End If

            RaiseEvent evntAPICommandReceived(True)
        End Sub

    End Class

End Module
End Namespace
