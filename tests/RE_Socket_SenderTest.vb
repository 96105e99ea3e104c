Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports RE_Com_Bridge
Imports Xunit

Public Class RE_Socket_SenderTest

    <Fact>
    Public Sub SenderVerbindetSendetUndZeigtAntwort()
        ' The listener is not started yet, so the first sender's connection is refused.
        Dim java As New TcpListener(hostAdresse(), 11001)
        Dim konsole As TextWriter = Console.Out
        Dim ausgabe As New StringWriter()
        ' Synchronized because sender threads write to the console while the test reads the
        ' buffer.
        Console.SetOut(TextWriter.Synchronized(ausgabe))
        Try
            'Java hört nicht: Main wartet nicht ewig
            Dim ohneJava As New RE_Socket_Sender()
            Dim ohneJavaThread As Thread = imHintergrund(AddressOf ohneJava.StarteSender)
            Assert.True(ohneJavaThread.Join(5000))

            java.Start()
            Dim sender As New RE_Socket_Sender()
            Dim senderThread As Thread = imHintergrund(AddressOf sender.StarteSender)
            Using verbindung As TcpClient = java.AcceptTcpClient()
                Dim strom As NetworkStream = verbindung.GetStream()
                strom.ReadTimeout = 5000
                ' Before any frame the sender writes the four bytes 0, 1, 2, 3.
                Assert.Equal(New Byte() {0, 1, 2, 3}, lies(strom, 4))

                Dim frame As Byte() = Text.Encoding.ASCII.GetBytes(vbCr & "frame eins        " & vbCr)
                sender.sendFrameToJava(frame)
                Assert.Equal(frame, lies(strom, 20))

                'Java antwortet mit einem Zeichen und schließt
                strom.Write(New Byte() {Convert.ToByte("x"c)}, 0, 1)
            End Using
            Assert.True(senderThread.Join(5000))
            Assert.Contains("Response received : x" & Environment.NewLine, ausgabe.ToString())

            'Nach dem Schließen geht ein Frame nicht still verloren
            sender.sendFrameToJava(New Byte(19) {})
            Assert.Contains("Send failed", ausgabe.ToString())

            'destroy() schließt die Verbindung
            sender.client = New TcpClient(hostAdresse().ToString(), 11001).Client
            Using verbindung As TcpClient = java.AcceptTcpClient()
                verbindung.GetStream().ReadTimeout = 5000
                sender.destroy()
                ' Read returning 0 means the peer closed the connection; the 5-second timeout
                ' turns a hang into a failure.
                Assert.Equal(0, verbindung.GetStream().Read(New Byte(0) {}, 0, 1))
            End Using
        Finally
            ' Restores the real console even when an assertion fails.
            Console.SetOut(konsole)
            java.Stop()
        End Try
    End Sub

End Class
