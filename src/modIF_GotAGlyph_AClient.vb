' Keeps one TCP connection to local port 9050 open on a looping thread and passes text commands
' and replies between caller threads and that socket through module strings and reset events. A
' caller queues a command through ftnSendCommandGotAGlyph, and subMain wakes, sends it and waits
' briefly for the send callback. The receive callback appends each chunk to
' strGotAGlyphReceiveMessage under objGotAGlyphReceiveLock and signals when a line looks complete,
' then waits for ftnGetTextGotAGlyph to take it. Any socket error, a zero-byte read, or too many
' polls without "OK" sets boolErrorDetected, which ends the inner loop, closes the socket and
' starts a new connection.
Imports System.Net.Sockets

Namespace TorreRio
Module modIF_GotAGlyph_AClient

    ''' <summary>
    ''' Holds one pending command with its line ending; a second queued command replaces the first
    ''' if subMain has not sent it yet.
    ''' </summary>
    Public strGotAGlyphSendMessage As String = ""
    ''' <summary>
    ''' Reply text gathered by the receive callback; ftnGetTextGotAGlyph takes it and empties it.
    ''' </summary>
    Public strGotAGlyphReceiveMessage As String = ""

    ''' <summary>
    ''' Wakes the subMain loop early; the loop acts only when boolGotAGlyphDataWaitingToSend is also
    ''' True.
    ''' </summary>
    Public evntGotAGlyphDataWaitingToSend As New System.Threading.ManualResetEvent(False)
    Public boolGotAGlyphDataWaitingToSend As Boolean = False
    ''' <summary>
    ''' Set by the send callback so subSend stops waiting before its 300 ms limit.
    ''' </summary>
    Public evntGotAGlyphDataSent As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Set by the receive callback once a line ending or "&gt;" is buffered, releasing
    ''' ftnGetTextGotAGlyph before its timeout.
    ''' </summary>
    Public evntGotAGlyphDataReceived As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Set by the reader after taking the text; the receive callback waits up to 300 ms on it
    ''' before posting its next read.
    ''' </summary>
    Public evntGotAGlyphClientDataPassed As New System.Threading.ManualResetEvent(False)

    ''' <summary>
    ''' Zeroed whenever a read or awaited reply contains "OK" and raised by one otherwise, empty
    ''' polls included; subMain drops the connection once it passes 24.
    ''' </summary>
    Private intNoResponseCounter As Integer = 0
    Private boolErrorDetected As Boolean = False
    Private ReadOnly objGotAGlyphReceiveLock As New Object

    ''' <summary>
    ''' When strResponse is empty it returns right after queuing and the result is Nothing;
    ''' otherwise it returns all text read until strResponse appears or inttimeOut ms pass.
    ''' </summary>
    Public Function ftnGotAGlyph_Communicate(ByVal strCommand As String, ByVal strResponse As String, ByVal inttimeOut As Integer) As String
        On Error Resume Next
        If Not (classGotAGlyphClient.Connected And Not boolShutDown) Then Exit Function
        ftnSendCommandGotAGlyph(strCommand)
        If Not strResponse = "" Then ftnGotAGlyph_Communicate = ftnWaitForExpectedResponseGotAGlyph(strResponse, inttimeOut)
    End Function
    Public Function ftnSendCommandGotAGlyph(ByVal strCommand As String) As String
        ftnSendCommandGotAGlyph = ""
        If Not (classGotAGlyphClient.Connected And Not boolShutDown) Then Exit Function
        Try
            ' Cleared first so a hand-off signal left from an earlier read does not count for this
            ' command.
            evntGotAGlyphClientDataPassed.Reset()
            strGotAGlyphSendMessage = strCommand & vbCrLf
            boolGotAGlyphDataWaitingToSend = True
            ' Only queues the command; the socket write happens later on the subMain thread.
            evntGotAGlyphDataWaitingToSend.Set()
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Each pass waits up to 150 ms, so a 1000 ms timeout with no reply gives about seven polls;
    ''' the text returned is whatever arrived, matched or not.
    ''' </summary>
    Public Function ftnWaitForExpectedResponseGotAGlyph(ByVal strTextToWaitFor As String, ByVal inttimeOut As Integer) As String
        Dim dteTimeout As Date = Now.AddMilliseconds(inttimeOut)
        ftnWaitForExpectedResponseGotAGlyph = ""
        Do
            ftnWaitForExpectedResponseGotAGlyph += ftnGetTextGotAGlyph(150)
        Loop Until Now > dteTimeout Or InStr(ftnWaitForExpectedResponseGotAGlyph, strTextToWaitFor) <> 0 Or boolStop Or boolShutDown
        ' Once the counter passes 3, boolEnableGotAGlyph is off for about 1200 ms and then on
        ' again; since every empty poll also adds one, a single timed-out wait is enough.
        If InStr(ftnWaitForExpectedResponseGotAGlyph, "OK") Then
            intNoResponseCounter = 0
        Else
            intNoResponseCounter += 1
            If boolEnableGotAGlyph And Not boolShutDown And intNoResponseCounter > 3 Then
                boolEnableGotAGlyph = False
                subWait(1200)
                boolEnableGotAGlyph = True
            End If
        End If
    End Function
    Public Function ftnGetTextGotAGlyph(ByVal inttimeOut As Integer) As String
        On Error Resume Next
        ftnGetTextGotAGlyph = ""
        If classGotAGlyphClient.Connected And Not boolShutDown Then

            ' With a timeout of 0 the current text is taken at once.
            If inttimeOut > 0 Then evntGotAGlyphDataReceived.WaitOne(inttimeOut)

            ' Take-and-clear runs under the same lock the receive callback appends under, so no
            ' chunk lands between the read and the clear.
            System.Threading.Monitor.Enter(objGotAGlyphReceiveLock)
            ftnGetTextGotAGlyph = strGotAGlyphReceiveMessage
            strGotAGlyphReceiveMessage = ""
            System.Threading.Monitor.Exit(objGotAGlyphReceiveLock)
            evntGotAGlyphDataReceived.Reset()
            ' Releases the receive callback, which may be waiting on this event before it posts
            ' its next read.
            If Not boolShutDown Then evntGotAGlyphClientDataPassed.Set()
        End If

        If InStr(ftnGetTextGotAGlyph, "OK") <> 0 Then
            intNoResponseCounter = 0
        Else
            intNoResponseCounter += 1
        End If

    End Function

    ''' <summary>
    ''' Connection state lives in shared fields and module variables, so every instance sees one
    ''' connection status.
    ''' </summary>
    Public Class classGotAGlyphClient

        Public Shared evntConnectDone As New System.Threading.ManualResetEvent(False)
        Public Shared Connected As Boolean = False
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Returns only once boolShutDown is set; each pass makes a new socket, tries one
        ''' connection, serves queued sends until a failure, then tears it down and starts over.
        ''' </summary>
        Public Sub subMain()
            On Error Resume Next
            Do Until boolShutDown
                Connected = False
                boolErrorDetected = False
                intNoResponseCounter = 0
                Dim remoteEP As New System.Net.IPEndPoint(Net.IPAddress.Parse("127.0.0.1"), 9050)
                Dim client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1500)
                client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 1500)
                client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
                client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontLinger, True)


                ' With boolEnableGotAGlyph False no connect is tried and the inner loop is
                ' skipped, so subDisconnect's 500 ms pause paces the retries.
                If boolEnableGotAGlyph And Not Connected And Not boolErrorDetected And Not boolShutDown Then
                    System.Threading.Thread.Sleep(100)
                    evntConnectDone.Reset()
                    client.BeginConnect(remoteEP, AddressOf subConnectCallback, client)
                    ' If the callback never sets the event, this returns after 1500 ms with
                    ' Connected still False.
                    evntConnectDone.WaitOne(1500)
                    ' Starts the receive chain, which re-arms itself from subReceiveCallback.
                    If Connected And Not boolShutDown Then subReceive(client)
                End If

                intNoResponseCounter = 0
                Do While Connected And Not boolErrorDetected And Not boolShutDown
                    ' Waking at least once a second lets the loop see changes to Connected,
                    ' boolErrorDetected or boolShutDown made by the callbacks.
                    evntGotAGlyphDataWaitingToSend.WaitOne(1000)
                    evntGotAGlyphDataWaitingToSend.Reset()
                    If boolGotAGlyphDataWaitingToSend And Not boolErrorDetected And Not boolShutDown Then
                        boolGotAGlyphDataWaitingToSend = False
                        subSend(client, strGotAGlyphSendMessage)
                        ' More than 24 polls or replies without "OK" since the connection began
                        ' ends this connection.
                        If intNoResponseCounter > 24 Then boolErrorDetected = True
                    End If
                Loop
                subDisconnect(client)
            Loop
        End Sub
        ''' <summary>
        ''' When the socket is connected, the pauses after shutdown, disconnect and dispose add
        ''' about 1.5 s; a failure marks an error and still disposes the socket.
        ''' </summary>
        Private Sub subDisconnect(ByRef client As Socket)
            Try
                Connected = False
                intNoResponseCounter = 0
                If Not client Is Nothing Then
                    If client.Connected Then
                        client.Shutdown(SocketShutdown.Both)
                        System.Threading.Thread.Sleep(500)

                        ' Asks for socket reuse only while the program is not shutting down.
                        client.Disconnect(Not boolShutDown)
                        System.Threading.Thread.Sleep(500)
                    End If
                    client.Dispose()
                End If
                System.Threading.Thread.Sleep(500)
            Catch ex As Exception
                Connected = False
                boolErrorDetected = True
                If Not client Is Nothing Then client.Dispose()
                System.Threading.Thread.Sleep(500)
            End Try
        End Sub
        ''' <summary>
        ''' Finishes the connect only when the socket already reports connected; otherwise
        ''' evntConnectDone stays unset and subMain waits out its 1500 ms.
        ''' </summary>
        Private Shared Sub subConnectCallback(ByVal ar As System.IAsyncResult)
            Try
                If boolErrorDetected Or boolShutDown Then Exit Sub
                If ar Is Nothing Then Exit Sub
                Dim client As Socket = CType(ar.AsyncState, Socket)
                If Not client Is Nothing Then
                    If client.Connected And Not boolShutDown Then
                        client.EndConnect(ar)
                        Connected = client.Connected
                        evntConnectDone.Set()
                    End If
                    Connected = client.Connected
                End If
            Catch ex As Exception
                boolErrorDetected = True
                Connected = False 'signals the main thread to close the connection.
            End Try
        End Sub
        ''' <summary>
        ''' typeSocketClass carries the socket, the byte buffer and a StringBuilder from one read
        ''' completion to the next.
        ''' </summary>
        Private Shared Sub subReceive(ByVal client As Socket)
            If Not Connected Or boolShutDown Or boolErrorDetected Or client Is Nothing Then Exit Sub
            Try
                Dim so As New typeSocketClass
                so.workSocket = client
                client.BeginReceive(so.byteReceiveBuffer, 0, 4096, 0, AddressOf subReceiveCallback, so)
            Catch ex As Exception
                boolErrorDetected = True
            End Try
        End Sub
        ''' <summary>
        ''' Each completion moves the new bytes into the shared reply text, signals the reader when
        ''' a line looks complete, then posts the next read with the same state, so reads run one at
        ''' a time.
        ''' </summary>
        Private Shared Sub subReceiveCallback(ByVal ar As System.IAsyncResult)
            Try
                If Not Connected Or boolShutDown Or boolErrorDetected Or ar Is Nothing Then
                    boolErrorDetected = True
                    Exit Sub
                End If
                Dim read As Integer
                Dim so As typeSocketClass = CType(ar.AsyncState, typeSocketClass)

                Dim Socket As Socket = so.workSocket
                read = Socket.EndReceive(ar)
                If read = 0 Then boolErrorDetected = True
                ' Each chunk is appended to whatever text the reader has not yet taken.

                If Connected And Not boolErrorDetected And read > 0 And Not boolShutDown And Not Socket Is Nothing Then
                    ' A chunk is kept only while the builder stays below the buffer's upper bound
                    ' minus this read; two spaces follow each chunk.
                    If so.sbReceivedData.Length < UBound(so.byteReceiveBuffer) - read Then
                        so.sbReceivedData.Append(System.Text.Encoding.ASCII.GetString(so.byteReceiveBuffer, 0, read) & " ")
                        so.sbReceivedData.Append(" ")
                        SyncLock objGotAGlyphReceiveLock
                        ' If the shared text is already too long, the chunk stays in the builder
                        ' and moves over on a later completion.
                        If strGotAGlyphReceiveMessage.Length + read < UBound(so.byteReceiveBuffer) Then
                            strGotAGlyphReceiveMessage += so.sbReceivedData.ToString
                            so.sbReceivedData.Clear()
                        End If
                        End SyncLock
                    End If
                    ' Text counts as ready at more than 3 characters holding a carriage return or
                    ' ">"; the callback then holds the next read for up to 300 ms while the reader
                    ' takes it.
                    If strGotAGlyphReceiveMessage.Length > 3 AndAlso ((InStr(strGotAGlyphReceiveMessage, vbCr) <> 0) Or (InStr(strGotAGlyphReceiveMessage, ">") <> 0)) Then
                        evntGotAGlyphDataReceived.Set()
                        evntGotAGlyphClientDataPassed.WaitOne(300)
                        evntGotAGlyphClientDataPassed.Reset()
                        so.sbReceivedData.Clear()
                    End If
                End If
                If Connected And Not boolShutDown And Not boolErrorDetected And Not Socket Is Nothing Then
                    Socket.BeginReceive(so.byteReceiveBuffer, 0, 4096, 0, AddressOf subReceiveCallback, so)
                Else
                    Exit Sub
                End If

            Catch
                boolErrorDetected = True
            End Try
        End Sub
        ''' <summary>
        ''' Starts an asynchronous send, then blocks up to 300 ms for its callback, so subMain sends
        ''' one message at a time.
        ''' </summary>
        Private Sub subSend(ByVal GotAGlyphClientSocket As Socket, ByVal strMessage As String)
            Dim byteData As [Byte]() = System.Text.Encoding.ASCII.GetBytes(strMessage)
            Try
                If Connected And Not boolErrorDetected And Not boolShutDown And Not GotAGlyphClientSocket Is Nothing Then
                    GotAGlyphClientSocket.BeginSend(byteData, 0, byteData.Length, 0, AddressOf subSendCallback, GotAGlyphClientSocket)
                End If
            Catch
                boolErrorDetected = True
            End Try
            evntGotAGlyphDataSent.WaitOne(300)
            evntGotAGlyphDataSent.Reset()
        End Sub
        ''' <summary>
        ''' Signals evntGotAGlyphDataSent on failure too, so subSend is released at once instead of
        ''' after 300 ms.
        ''' </summary>
        Private Sub subSendCallback(ByVal ar As System.IAsyncResult)
            Try
                If Connected And Not boolErrorDetected And Not boolShutDown And Not ar Is Nothing Then
                    Dim socket As Socket = CType(ar.AsyncState, Socket)
                    socket.EndSend(ar)
                    evntGotAGlyphDataSent.Set()
                End If
            Catch e As Exception
                evntGotAGlyphDataSent.Set()
                boolErrorDetected = True
            End Try
        End Sub

    End Class
End Module
End Namespace
