' SPOT stand-in: not the payment terminal, only a plain console replacement for it, so that
' SPOTTableUploader can run on one machine. It listens on 127.0.0.1, port 5200, serves one
' connection after another, prints each frame it receives in hex, and answers the two frames
' that start every session: the mode change and the download request, whose reply carries the
' unit's serial number (8 decimal digits, the program's only argument). It answers nothing else.
Module SpotStandIn

    Sub Main(ByVal args() As String)
        Dim serial As String = args(0)
        Dim listener As New TcpListener(IPAddress.Loopback, 5200)
        listener.Start()
        Console.WriteLine("SPOT stand-in on 127.0.0.1:5200, serial " & serial)

        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New System.IO.BinaryReader(stream)
                Try
                    Do
                        Dim head() As Byte = reader.ReadBytes(2)
                        If head.Length < 2 Then Exit Do
                        Dim body() As Byte = reader.ReadBytes(head(0) * &H100 + head(1) - 2)
                        Console.WriteLine("Rx: " & BitConverter.ToString(head) & "-" & BitConverter.ToString(body))

                        Select Case BitConverter.ToString(body)
                            Case "00-00-01-81-00-00-3C" 'Mode change
                                Reply(stream, New Byte() {&H80, 0, 1, 0})
                            Case "01-00-10-02-00" 'Download request: ready, with the serial in bytes 16 to 23
                                Dim ready(23) As Byte
                                ready(0) = &H81 : ready(2) = &H10 : ready(3) = 2 : ready(6) = 1
                                System.Text.Encoding.ASCII.GetBytes(serial).CopyTo(ready, 16)
                                Reply(stream, ready)
                        End Select
                    Loop
                Catch ex As System.IO.IOException
                    Console.WriteLine(ex.Message)
                End Try
            End Using
            Console.WriteLine("Connection closed")
        Loop
    End Sub

    'Sends one frame: 2 bytes of big-endian length, counting themselves, then the body
    Private Sub Reply(ByVal stream As NetworkStream, ByVal body() As Byte)
        Dim frame(body.Length + 1) As Byte
        frame(0) = CByte((body.Length + 2) \ &H100)
        frame(1) = CByte((body.Length + 2) Mod &H100)
        body.CopyTo(frame, 2)
        stream.Write(frame, 0, frame.Length)
    End Sub

End Module
