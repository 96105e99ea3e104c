Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RE_Com_Bridge
Imports Xunit

Public Class RE_Socket_SteuerTest

    'Sendet "c" und gibt die Antwort zurück, leer wenn keine innerhalb der Wartezeit kommt
    Private Function frage(ByVal client As Socket, ByVal wartezeitMs As Integer) As String
        client.Send(New Byte() {Convert.ToByte("c"c)})
        If Not client.Poll(wartezeitMs * 1000, SelectMode.SelectRead) Then Return ""
        Dim puffer(0) As Byte
        Dim n As Integer = client.Receive(puffer)
        Return Text.Encoding.ASCII.GetString(puffer, 0, n)
    End Function

    Private Function verbinde() As Socket
        For versuch As Integer = 1 To 50
            Try
                Return New TcpClient(Dns.GetHostName(), 61000).Client
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("Steuer-Server nicht erreichbar")
    End Function

    <Fact>
    Public Sub StatusAbfrageAufPort61000()
        RE_Com.gefunden = False
        Dim steuer As New RE_Socket_Steuer()
        Dim steuerThread As Thread = imHintergrund(AddressOf steuer.Starte)

        'Gerät nicht gefunden: keine Antwort; der Client geht, die Bridge lebt weiter
        Dim ohneGeraet As Socket = verbinde()
        Assert.Equal("", frage(ohneGeraet, 500))
        ohneGeraet.Close()
        Thread.Sleep(300)

        'Nach reset() wird die nächste Verbindung bedient
        steuer.reset()
        Dim mitGeraet As Socket = verbinde()
        RE_Com.gefunden = True
        Assert.Equal("c", frage(mitGeraet, 5000))

        'Eine weitere Verbindung wartet auf reset()
        Dim wartend As Socket = verbinde()
        Assert.Equal("", frage(wartend, 500))
        steuer.reset()
        Assert.Equal("c", frage(wartend, 5000))

        'Mit ende beendet reset() Starte
        RE_Socket_Steuer.ende = True
        steuer.reset()
        Assert.True(steuerThread.Join(5000))
        mitGeraet.Close()
        wartend.Close()
        RE_Com.gefunden = False
    End Sub

End Class
