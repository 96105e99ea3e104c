Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading


Public Class RE_Socket_Sender
    Implements IDisposable

    ''' <summary>
    ''' buffer(BufferSize) declares two bytes, but each read fills at most BufferSize, which is one byte.
    ''' </summary>
    Public Class SenderZustand
        ' Client  socket.
        Public workSocket As Socket = Nothing
        ' Size of receive buffer.
        Public Const BufferSize As Integer = 1
        ' Receive buffer.
        Public buffer(BufferSize) As Byte
        ' Received data string.
        Public sb As New Text.StringBuilder
    End Class


    Private Const port As Integer = 11001

    ' ManualResetEvent instances signal completion.
    Private Shared connectDone As New ManualResetEvent(False)
    Private Shared sendDone As New ManualResetEvent(False)
    Private Shared receiveDone As New ManualResetEvent(False)

    ' The response from the remote device.
    Private Shared response As String = String.Empty

    Public client As Socket
    Private ipHostInfo As IPHostEntry
    Private ipAddr As IPAddress
    Private remoteEP As IPEndPoint

    Sub New()

        ' Establish the remote endpoint for the socket.
        ipHostInfo = Dns.GetHostEntry(Dns.GetHostName())
        'Die erste IPv4-Adresse, denn der Socket wird mit InterNetwork angelegt
        ipAddr = Array.Find(ipHostInfo.AddressList, Function(a) a.AddressFamily = AddressFamily.InterNetwork)
        remoteEP = New IPEndPoint(ipAddr, port)

    End Sub

    Public Sub StarteSender()
        Call Main()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        'Verbindung zu Java schließen
        Try
            If client IsNot Nothing Then client.Close()
        Catch ex As Exception
        End Try
    End Sub


    Sub Main()


        ' Create a TCP/IP socket.
        client = New Socket(AddressFamily.InterNetwork, _
            SocketType.Stream, ProtocolType.Tcp)

        ' Connect to the remote endpoint.
        client.BeginConnect(remoteEP, _
            New AsyncCallback(AddressOf ConnectCallback), client)
        ' Each step blocks the calling thread until its callback sets the matching event.
        connectDone.WaitOne()
        'Ohne Verbindung zu Java endet der Sender
        If Not client.Connected Then
            connectDone.Reset()
            Return
        End If

        ' Send test data to the remote device.
        Send(client, New Byte() {0, 1, 2, 3})
        sendDone.WaitOne()

        ' Receive the response from the remote device.
        Receive(client)
        receiveDone.WaitOne()

        ' Write the response to the console.
        Console.WriteLine("Response received : {0}", response)

        ' Release the socket.
        Try
            client.Shutdown(SocketShutdown.Both)
            client.Close()

            ' The events are Shared across all instances, so they must be reset here. Otherwise
            ' the next Main call would pass its waits at once, before its own callbacks run.
            sendDone.Reset()
            connectDone.Reset()
            receiveDone.Reset()


            Me.Finalize()

        Catch ex As Exception

        End Try


    End Sub 'Main

    Private Shared Sub ConnectCallback(ByVal ar As IAsyncResult)
        ' Retrieve the socket from the state object.
        Dim client As Socket = CType(ar.AsyncState, Socket)

        ' Complete the connection.
        Try
            client.EndConnect(ar)

            Console.WriteLine("Socket connected to {0}", client.RemoteEndPoint.ToString())

            ' Signal that the connection has been made.
            connectDone.Set()
        Catch ex As Exception
            'Keine Verbindung: Main wartet nicht ewig
            Console.WriteLine("Connect failed : {0}", ex.Message)
            connectDone.Set()
        End Try


    End Sub 'ConnectCallback

    Private Shared Sub Receive(ByVal client As Socket)
        ' Create the state object.
        Dim state As New SenderZustand
        state.workSocket = client

        ' Begin receiving the data from the remote device.
        Try
            client.BeginReceive(state.buffer, 0, SenderZustand.BufferSize, 0, _
                 New AsyncCallback(AddressOf ReceiveCallback), state)
        Catch ex As Exception
            receiveDone.Set()
        End Try
    End Sub 'Receive

    ''' <summary>
    ''' Reads one byte per call because BufferSize is 1. The loop ends only when a read returns zero
    ''' bytes, which happens when the partner closes its side. If EndReceive throws, bytesRead stays
    ''' 0 and the receive counts as finished.
    ''' </summary>
    Private Shared Sub ReceiveCallback(ByVal ar As IAsyncResult)
        ' Retrieve the state object and the client socket 
        ' from the asynchronous state object.
        Dim state As SenderZustand = CType(ar.AsyncState, SenderZustand)
        Dim client As Socket = state.workSocket

        ' Read data from the remote device.
        Dim bytesRead As Integer

        Try
            bytesRead = client.EndReceive(ar)
        Catch ex As Exception
        End Try

        If bytesRead > 0 Then
            ' There might be more data, so store the data received so far.
            state.sb.Append(Text.Encoding.ASCII.GetString(state.buffer, _
                0, bytesRead))

            ' Get the rest of the data.

            client.BeginReceive(state.buffer, 0, SenderZustand.BufferSize, 0, _
                New AsyncCallback(AddressOf ReceiveCallback), state)
        Else
            ' All the data has arrived; put it in response.
            If state.sb.Length > 0 Then
                response = state.sb.ToString()
            End If
            ' Signal that all bytes have been received.
            receiveDone.Set()
        End If


    End Sub 'ReceiveCallback


    Public Sub Send(ByVal client As Socket, ByVal data() As Byte)

        ' Begin sending the data to the remote device.
        Try
            client.BeginSend(data, 0, data.Length, 0, _
            New AsyncCallback(AddressOf SendCallback), client)
        Catch ex As Exception
            Console.WriteLine("Send failed : {0}", ex.Message)
            sendDone.Set()
        End Try
    End Sub 'Send

    Private Shared Sub SendCallback(ByVal ar As IAsyncResult)
        ' Retrieve the socket from the state object.
        Dim client As Socket = CType(ar.AsyncState, Socket)


        ' Complete sending the data to the remote device.
        Try
            client.EndSend(ar)
        Catch ex As Exception
            Console.WriteLine("Send failed : {0}", ex.Message)
        End Try


        ' Signal that all bytes have been sent.
        sendDone.Set()
    End Sub 'SendCallback

    ''' <summary>
    ''' Sends asynchronously on the client field, and sendDone is set when the send completes.
    ''' </summary>
    Public Sub sendFrameToJava(ByVal Array() As Byte)
        Send(client, Array)
    End Sub


    Sub destroy()
        Call Dispose()
    End Sub


End Class

'Zustandsobjekt für das Empfangen
Public Class SteuerZustand
    ' Client  socket.
    Public workSocket As Socket = Nothing
    ' Size of receive buffer.
    Public Const BufferSize As Integer = 20
    ' Receive buffer.
    Public buffer(BufferSize) As Byte
    ' Received data string.
    Public sb As New Text.StringBuilder
End Class

Public Class RE_Socket_Steuer

    Public Shared ende As Boolean = False

    ' Thread signal.
    Public Shared allDone As New ManualResetEvent(False)

    Public Sub New()

    End Sub


    Public Sub Starte()


        Dim ipAdr As IPAddress
        Dim host As IPHostEntry

        Try
            host = Dns.GetHostEntry(Dns.GetHostName()) 'holen der lokalen Info

            'Die erste IPv4-Adresse des lokalen PC holen
            For i As Integer = 0 To host.AddressList.Length - 1
                ' Only an IPv4 address fits, because the listener socket is created with
                ' InterNetwork.
                If (host.AddressList(i).AddressFamily = AddressFamily.InterNetwork) Then
                    ipAdr = host.AddressList(i)
                    ' Moving i past the last index ends the For loop after the first IPv4 match.
                    i = host.AddressList.Length
                End If
            Next i

            'Listener Objekt anlegen für entgegennahme von Verbindungen
            Dim localEndPoint As New IPEndPoint(ipAdr, 61000)


            Dim listener As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

            listener.Bind(localEndPoint)
            'Start Listen
            listener.Listen(100)

            ' A new BeginAccept is posted only after allDone is set, either by reset() or when
            ' closing a failed handler throws. ende is checked only after that wake-up.
            While ende = False
                ' Set the event to nonsignaled state.
                allDone.Reset()

                ' Start an asynchronous socket to listen for connections.
                Console.WriteLine("Steuer Waiting for a connection...")
                listener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), listener)

                ' Wait until a connection is made before continuing.
                allDone.WaitOne()
            End While
            listener.Close()

        Catch ex As Exception
            Console.WriteLine("Steuer failed : {0}", ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Wakes the accept loop in Starte so that it posts another BeginAccept, or leaves the loop if
    ''' ende is True.
    ''' </summary>
    Public Sub reset()

        allDone.Set()

    End Sub

    Public Shared Sub AcceptCallback(ByVal ar As IAsyncResult)
        ' Get the socket that handles the client request.
        Dim listener As Socket
        Try
            listener = CType(ar.AsyncState, Socket)

            Dim handler As Socket = listener.EndAccept(ar)

            ' Create the state object.
            Dim state As New SteuerZustand
            Console.WriteLine("Steuer Connected...")
            state.workSocket = handler
            Try
                handler.BeginReceive(state.buffer, 0, SteuerZustand.BufferSize, SocketFlags.None, _
                    New AsyncCallback(AddressOf ReadCallback), state)
            Catch ex As Exception
                ' Setting ende makes the accept loop stop on its next pass.
                ende = True
                Try
                    handler.Shutdown(SocketShutdown.Both)
                    handler.Close()
                Catch ex1 As Exception
                    allDone.Set()
                End Try
            End Try

        Catch ex As Exception
        End Try


    End Sub

    Public Shared Sub ReadCallback(ByVal ar As IAsyncResult)
        Try
            ' Retrieve the state object and the handler socket
            ' from the asynchronous state object.
            Dim state As SteuerZustand = CType(ar.AsyncState, SteuerZustand)
            Dim handler As Socket = state.workSocket
            handler.SendBufferSize = 1024
            ' Read data from the client socket. 
            Dim bytesRead As Integer

            Try
                bytesRead = handler.EndReceive(ar)
            Catch ex As Exception

                Console.WriteLine(ex.StackTrace)
            End Try
            If handler.Connected AndAlso bytesRead > 0 Then

                ' Only the first byte of each read is tested, so any read starting with "c" counts
                ' as a status query. The "c" reply is sent only while RE_Com.gefunden is True;
                ' otherwise the query gets no answer.
                If state.buffer(0) = Convert.ToByte("c"c) AndAlso RE_Com.gefunden Then
                    Dim ampel As Byte() = New Byte() {Convert.ToByte("c"c)}

                    Send(handler, ampel)
                End If

                Try

                    ' Re-arms the receive on the same state object, so each read overwrites the
                    ' buffer of the one before.
                    handler.BeginReceive(state.buffer, 0, SteuerZustand.BufferSize, SocketFlags.None, _
                        New AsyncCallback(AddressOf ReadCallback), state)
                Catch ex As Exception
                    ende = True

                    Try
                        handler.Shutdown(SocketShutdown.Both)
                        handler.Close()
                    Catch ex1 As Exception
                        allDone.Set()
                    End Try
                End Try

            Else
                'Client gegangen: Verbindung schließen
                handler.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Shared Sub Send(ByVal handler As Socket, ByVal data As Byte())
        ' Begin sending the data to the remote device.

        Try
            handler.BeginSend(data, 0, data.Length, 0, _
                New AsyncCallback(AddressOf SendCallback), handler)
        Catch ex As Exception
            ende = True

            Try
                handler.Shutdown(SocketShutdown.Both)
                handler.Close()
            Catch ex1 As Exception
                allDone.Set()
            End Try
        End Try

    End Sub

    Private Shared Sub SendCallback(ByVal ar As IAsyncResult)

        Try
            ' Retrieve the socket from the state object.
            Dim handler As Socket = CType(ar.AsyncState, Socket)

            ' Complete sending the data to the remote device.
            handler.EndSend(ar)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when byte 0 and byte 19 are both 13. And evaluates both sides, so an array
    ''' shorter than 20 bytes throws and the result stays False.
    ''' </summary>
    Friend Shared Function isFrame(ByVal frame() As Byte) As Boolean

        Try
            isFrame = False
            If frame(0) = 13 And frame(19) = 13 Then
                isFrame = True
            End If

        Catch ex As Exception

        End Try
    End Function

End Class
