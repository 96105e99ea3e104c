Imports System.IO.Ports
Imports System.Threading

'Start der Bridge: Steuer-Server, Sender zu Java und die serielle Seite
Module Start

    Sub Main(ByVal args() As String)

        Dim steuer As New RE_Socket_Steuer()
        Dim sender As New RE_Socket_Sender()

        Dim steuerThread As New Thread(AddressOf steuer.Starte)
        steuerThread.Start()
        Dim senderThread As New Thread(AddressOf sender.StarteSender)
        senderThread.Start()

        'Ohne Angabe alle Ports durchsuchen
        If args.Length = 0 Then args = SerialPort.GetPortNames()
        Dim com As New RE_Com(sender, args)
        com.Starte()

    End Sub

End Module
