Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports RE_Com_Bridge
Imports Xunit

Public Class RE_ComTest

    'Startet den Stand-in des RE-Geräts (stubs/re-device) an pfad
    Private Function starteGeraet(ByVal pfad As String, ByVal ParamArray texte() As String) As Process
        ' The program path is resolved four directories above the test output folder, so the test
        ' depends on that build layout.
        Dim stub As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../stubs/re-device"))
        ' Standard input is redirected so the test can later close it to make the device go away.
        Dim info As New ProcessStartInfo(stub) With {.RedirectStandardInput = True}
        info.ArgumentList.Add(pfad)
        For Each text As String In texte
            info.ArgumentList.Add(text)
        Next
        Dim geraet As Process = Process.Start(info)
        Dim bis As DateTime = DateTime.Now.AddSeconds(5)
        ' Polls every 50 ms for up to 5 seconds until the device path exists, then returns either
        ' way; a device that starts too slowly surfaces later as a failed assertion.
        While Not File.Exists(pfad) AndAlso DateTime.Now < bis
            Thread.Sleep(50)
        End While
        Return geraet
    End Function

    <Fact>
    Public Sub ComFindetGeraetUndReichtFramesWeiter()
        ' gefunden is Shared, so it is reset first in case an earlier test left it True.
        RE_Com.gefunden = False
        Dim java As New TcpListener(hostAdresse(), 11001)
        java.Start()
        Dim stumm As Process = starteGeraet("/tmp/ttyRETestStumm")
        Dim geraet As Process = starteGeraet("/tmp/ttyRETest", "frame eins")
        Try
            Dim sender As New RE_Socket_Sender()
            Dim senderThread As Thread = imHintergrund(AddressOf sender.StarteSender)
            Using verbindung As TcpClient = java.AcceptTcpClient()
                Dim strom As NetworkStream = verbindung.GetStream()
                ' 10 seconds covers the 2-second read timeout on the silent port plus device
                ' startup.
                strom.ReadTimeout = 10000
                ' Discards the 4 bytes the sender writes on connecting, before any frame.
                lies(strom, 4)

                'Der stumme Port wird übersprungen, der Frame des Geräts kommt bei Java an
                Dim com As New RE_Com(sender, New String() {"/tmp/ttyRETestStumm", "/tmp/ttyRETest"})
                Dim comThread As Thread = imHintergrund(AddressOf com.Starte)
                ' The 20 expected bytes are CR, "frame eins" (10), 8 spaces and CR: 1 + 10 + 8 +
                ' 1.
                Assert.Equal(Text.Encoding.ASCII.GetBytes(vbCr & "frame eins        " & vbCr), lies(strom, 20))
                Assert.True(RE_Com.gefunden)

                'Das Gerät geht: gefunden wird wieder False und Starte kehrt zurück
                geraet.StandardInput.Close()
                ' Closing stdin ends the device, so the endless read loop throws, the inner Catch
                ' clears gefunden and Starte returns; Join gives False if it is still running
                ' after 5 seconds.
                Assert.True(comThread.Join(5000))
                Assert.False(RE_Com.gefunden)
            End Using
            ' The sender thread is expected to end once End Using has closed the Java side.
            Assert.True(senderThread.Join(5000))
        Finally
            java.Stop()
            If Not stumm.HasExited Then stumm.Kill(True)
            If Not geraet.HasExited Then geraet.Kill(True)
        End Try
    End Sub

End Class
