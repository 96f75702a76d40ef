' Each test shows a frmMain and answers its IP entry box. Closing a frmMain runs End, which would
' end the test process, so the forms are left open.
<TestFixture>
Public Class SessionTests

    Private workDir As String

    <SetUp>
    Public Sub MakeWorkingDirectory()
        workDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(workDir)
        File.WriteAllText(Path.Combine(workDir, "clessemvtabdef.ini"), "[CLESS]" & vbNewLine & "AID=A0000000031010" & vbNewLine & "TAC=0000000000" & vbNewLine)
        Environment.CurrentDirectory = workDir
    End Sub

    'Shows a new frmMain, types the address into its entry box and returns the window's text
    Private Function RunSession(ByVal address As String) As String
        Dim form As New frmMain
        Dim answer As New Timer With {.Interval = 200}
        AddHandler answer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms
                    If box IsNot form AndAlso box.AcceptButton IsNot Nothing Then
                        answer.Stop()
                        box.Controls.OfType(Of TextBox)().First().Text = address
                        box.AcceptButton.PerformClick()
                        Exit For
                    End If
                Next
            End Sub
        answer.Start()
        form.Show()
        Return form.Controls("txtText").Text
    End Function

    <Test, Timeout(60000)>
    Public Sub UploadEndsAtLicenseNotFound()
        Dim standIn As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(TestContext.CurrentContext.TestDirectory, "SpotStandIn.exe") & """ 12345678") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            standIn.StandardOutput.ReadLine()
            Assert.That(RunSession("127.0.0.1"), [Is].EqualTo(String.Join(vbNewLine, "Connecting to SPOT...", "File Upload Started", "License not found", "Disconnected from SPOT", "Please close the window to exit.", "")))
        Finally
            standIn.Kill()
            standIn.WaitForExit()
        End Try
    End Sub

    <Test, Timeout(60000)>
    Public Sub ErrorsAreReported()
        'An empty entry is no address: nothing is connected
        Dim noAddress As String = Assert.Throws(Of FormatException)(Sub() IPAddress.Parse("")).Message
        Assert.That(RunSession(""), [Is].EqualTo(noAddress & vbNewLine & "Please close the window to exit." & vbNewLine))

        'Nothing listens on port 5200
        Assert.That(RunSession("127.0.0.1"), Does.StartWith("Connecting to SPOT..." & vbNewLine & "ERROR: "))

        Dim listener As New TcpListener(IPAddress.Loopback, 5200)
        listener.Start()
        Try
            'A reply whose length field leaves fewer than 4 bytes
            listener.AcceptTcpClientAsync().ContinueWith(Sub(accepted) accepted.Result.GetStream().Write(New Byte() {0, 5}, 0, 2))
            Assert.That(RunSession("127.0.0.1"), Does.Contain("File Upload Started" & vbNewLine & "Invalid reply length = 3" & vbNewLine & "Disconnected from SPOT"))

            'A reply that comes in two parts is answered, then the SPOT closes the connection
            Dim request() As Byte = Nothing
            listener.AcceptTcpClientAsync().ContinueWith(
                Sub(accepted)
                    Dim stream As NetworkStream = accepted.Result.GetStream()
                    Dim reader As New BinaryReader(stream)
                    reader.ReadBytes(9)
                    stream.Write(New Byte() {0, 6, &H80, 0}, 0, 4)
                    Threading.Thread.Sleep(200)
                    stream.Write(New Byte() {1, 0}, 0, 2)
                    request = reader.ReadBytes(7)
                    accepted.Result.Close()
                End Sub)
            Assert.That(RunSession("127.0.0.1"), Does.EndWith("File Upload Started" & vbNewLine & "Disconnected from SPOT" & vbNewLine & "Please close the window to exit." & vbNewLine))
            Assert.That(request, [Is].EqualTo(New Byte() {0, 7, 1, 0, &H10, 2, 0}))

            'No table file in the working directory
            File.Delete(Path.Combine(workDir, "clessemvtabdef.ini"))
            Assert.That(RunSession("127.0.0.1"), Does.Match("File Upload Started\r?\n.*clessemvtabdef\.ini.*\r?\nDisconnected from SPOT"))
        Finally
            listener.Stop()
        End Try
    End Sub

End Class
