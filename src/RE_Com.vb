Imports System.IO.Ports

'Serielle Seite der Bridge: sucht das RE-Gerät und reicht seine Frames an Java weiter
Public Class RE_Com

    Public Shared gefunden As Boolean = False

    Private sender As RE_Socket_Sender
    Private portNamen As String()

    Public Sub New(ByVal sender As RE_Socket_Sender, ByVal portNamen As String())
        Me.sender = sender
        Me.portNamen = portNamen
    End Sub

    Public Sub Starte()

        For Each name As String In portNamen
            Try
                Using port As New SerialPort(name)
                    port.ReadTimeout = 2000
                    port.Open()
                    Dim frame As Byte() = leseFrame(port)

                    'Der erste Port mit gültigem Frame ist das RE-Gerät
                    If RE_Socket_Steuer.isFrame(frame) Then
                        gefunden = True
                        Console.WriteLine("RE found on {0}...", name)
                        port.ReadTimeout = SerialPort.InfiniteTimeout
                        Try
                            Do
                                If RE_Socket_Steuer.isFrame(frame) Then sender.sendFrameToJava(frame)
                                frame = leseFrame(port)
                            Loop
                        Catch ex As Exception
                            'Port verloren
                            gefunden = False
                            Return
                        End Try
                    End If
                End Using
            Catch ex As Exception
                'Kein gültiger Frame an diesem Port
            End Try
        Next

    End Sub

    'Liest einen Frame von 20 Bytes
    Private Function leseFrame(ByVal port As SerialPort) As Byte()

        Dim frame As Byte() = New Byte(19) {}
        Dim gelesen As Integer = 0
        While gelesen < frame.Length
            gelesen += port.Read(frame, gelesen, frame.Length - gelesen)
        End While
        Return frame

    End Function

End Class
