Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

'Die Klassen teilen Shared-Zustand und feste Ports: Tests nacheinander
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Hilfe

    'Adresse dieses Rechners, wie sie die Bridge verwendet
    Function hostAdresse() As IPAddress
        Return Array.Find(Dns.GetHostEntry(Dns.GetHostName()).AddressList, Function(a) a.AddressFamily = AddressFamily.InterNetwork)
    End Function

    'Startet arbeit in einem Hintergrund-Thread
    Function imHintergrund(ByVal arbeit As ThreadStart) As Thread
        Dim faden As New Thread(arbeit) With {.IsBackground = True}
        faden.Start()
        Return faden
    End Function

    'Liest genau anzahl Bytes
    Function lies(ByVal strom As Stream, ByVal anzahl As Integer) As Byte()
        Dim puffer(anzahl - 1) As Byte
        Dim gelesen As Integer = 0
        While gelesen < anzahl
            Dim n As Integer = strom.Read(puffer, gelesen, anzahl - gelesen)
            If n = 0 Then Throw New EndOfStreamException()
            gelesen += n
        End While
        Return puffer
    End Function

End Module
