Option Strict On
Option Explicit On 

Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Single-window tool: all upload work happens in Load, and the window only shows progress.
''' </summary>
Public Class frmMain

    Private CrcTableInit As Boolean
    Private CRCTable(255) As Long

    Public Function BytesToHex(ByVal Input() As Byte, ByVal blnAddSpace As Boolean) As String
        'Purpose: Converts a Byte() Array to Hex
        'Returns: Hexideciml values delimited by a space

        If ((Input Is Nothing) OrElse (Input.Length = 0)) Then Return ""

        Dim i As Integer
        Dim j As Integer
        Dim Output As String
        Dim strFormat As String
        Dim bytAsc As Byte

        If blnAddSpace = True Then
            ' Output is pre-sized and filled in place by Mid. With spaces, {&H0A, &HFF} gives "0A
            ' FF " with a trailing space; without, "0AFF".
            Output = Space((Input.GetUpperBound(0) + 1) * 3)
            strFormat = " "
        Else
            Output = Space((Input.GetUpperBound(0) + 1) * 2)
            strFormat = ""
        End If

        j = 1
        For i = 0 To Input.GetUpperBound(0)
            bytAsc = Input(i)

            ' Hex drops the leading zero, so values below 16 are padded. For example &H0A is
            ' written as "0A".
            If bytAsc < 16 Then
                Mid(Output, j) = "0"
                j += 1
                Mid(Output, j) = Hex(bytAsc)
                j += 1
            Else
                Mid(Output, j) = Hex(bytAsc)
                j = j + 2
            End If

            If blnAddSpace = True Then
                Mid(Output, j) = strFormat
                j += 1
            End If
        Next i

        Return Output
    End Function

    Public Function BytesToHex(ByVal Input() As Byte, ByVal Offset As Integer, ByVal Len As Integer, ByVal blnAddSpace As Boolean) As String
        'Purpose: Converts a Byte() Array to Hex
        'Returns: Hexideciml values delimited by a space
        Dim bytes(Len - 1) As Byte
        ' Offset + Len must lie inside Input or Array.Copy throws. Len 0 returns "".
        Array.Copy(Input, Offset, bytes, 0, Len)

        Return BytesToHex(bytes, blnAddSpace)
    End Function

    'Convert a hex-string to a Byte() array
    'E.g. "40 00 06" -> 0x40 0x00 0x06
    Public Function HexToBytes(ByVal Strng As String) As Byte()
        'Purpose: Converts HEX values to Byte()
        'Inputs: Strng If non HEX values are included in the string they will be ignored.
        'Returns A Byte() of the HEX values passed.
        Dim i As Integer         'For Loop variable
        Dim j As Integer
        Dim hx As String

        hx = ""
        j = Strng.Length
        For i = 0 To j - 1
            If Strng.Substring(i, 1) <> " " Then
                hx = hx & Strng.Substring(i, 1)
            End If
        Next i

        j = hx.Length
        If j Mod 2 <> 0 Then
            j = j + 1
            ' A leading zero is added for odd lengths, so "123" gives 01 23. An empty string gives
            ' an empty array.
            hx = "0" & hx
        End If

        Dim Bytes((j \ 2) - 1) As Byte
        For i = 0 To (j \ 2) - 1
            Bytes(i) = CByte("&H" & hx.Substring(i * 2, 2))   'CByte is used instead of CType for .NET 1.0 compatibility
        Next i

        Return Bytes

    End Function

    Public Function calcCRC32(ByVal ByteArray() As Byte) As Long
        ' The table is built on the first call only; later calls reuse it.
        If Not CrcTableInit Then Init_CRCTable()

        Dim crc As Long = &HFFFFFFFF
        Dim ctr As Long

        For ctr = 0 To UBound(ByteArray)
            crc = (((crc And (&HFFFFFF00)) \ 256) And &HFFFFFF) Xor CRCTable(CInt((crc And &HFF) Xor ByteArray(CInt(ctr))))
        Next ctr

        crc = crc Xor &HFFFFFFFF

        Return crc
    End Function

    Private Sub Init_CRCTable()
        Dim crc As Long
        Dim Poly As Long
        Dim count As Long
        Dim ctr As Long
        Poly = &HEDB88320

        For count = 0 To 255
            crc = count
            For ctr = 0 To 7
                If (crc And &H1) <> 0 Then
                    ' Shifts right one bit; the mask keeps the result a non-negative 31-bit value
                    ' before the polynomial is applied.
                    crc = (((crc And (&HFFFFFFFE)) \ 2) And &H7FFFFFFF) Xor Poly
                Else
                    crc = ((crc And (&HFFFFFFFE)) \ 2) And &H7FFFFFFF
                End If
            Next ctr
            CRCTable(CInt(count)) = crc
        Next count

        CrcTableInit = True
    End Sub

    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        'Kill the application when we close the window
        'Thread-blocking reads won't ever make an app exit otherwise
        End
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim tcpServer As TcpClient = Nothing
            Dim strIPAddress As String = ""
            Dim port As Integer = 5200
            Dim blnSuccess As Boolean = True
            Dim retAPDU(3) As Byte
            Dim ABuff(7) As Byte
            Dim PP As Integer = &H187000
            Dim strLICFileList(0) As String
            Dim bIsLicensed As Boolean = False
            Dim fname As String = ""
            Dim strTableFile As String = "clessemvtabdef.ini"
            Dim filecrc As Long = 0
            Dim filecrcbytes(3) As Byte
            Dim FileLen As Int16 = 0
            Dim FileLenBytes(1) As Byte
            Dim hdrlen As Short = 0
            Dim num As Integer
            Dim HexVal As String
            Dim buffer As Byte()
            Dim byteArr() As Byte
            Dim q As StreamReader

            Try
                ' Load runs before the form is visible, and all socket work below blocks the UI
                ' thread. Showing the form first and calling Refresh after each message keeps the
                ' progress text visible.
                Me.Show()

                Init_CRCTable()

                'Connect to the SPOT
                strIPAddress = InputBox("Enter SPOT IP Address: ", "IP Address Entry")
                ' An empty or cancelled entry throws FormatException here, which is reported by
                ' the Catch below.
                Dim newAdd As IPAddress = IPAddress.Parse(strIPAddress)

                txtText.Select(0, 0)
                txtText.Text += "Connecting to SPOT..." & vbNewLine
                txtText.Refresh()

                If (tcpServer Is Nothing) Then
                    tcpServer = New TcpClient()
                End If

                'Initialize Read Buffer
                buffer = New Byte(tcpServer.ReceiveBufferSize) {}
                Try
                    tcpServer.Connect(newAdd, port)
                Catch ex As SocketException
                    txtText.Text += "ERROR: " & ex.Message & vbNewLine
                    txtText.Refresh()

                    Return
                End Try

                txtText.Text += "File Upload Started" & vbNewLine
                txtText.Refresh()

                tcpServer.SendBufferSize = 1400
                Dim theStream As NetworkStream = tcpServer.GetStream()
                ' With linger on, Close in Finally can block for up to 30 seconds while unsent
                ' data is delivered.
                tcpServer.LingerState = New LingerOption(True, 30)
                tcpServer.NoDelay = False
                ' 900000 ms is 15 minutes; a Read that waits longer throws, and the Catch below
                ' ends the session.
                tcpServer.ReceiveTimeout = 900000

                'Put the SPOT into Eclipse/SDM mode first
                byteArr = HexToBytes("00090000018100003c")
                'Write Message To Server
                theStream.Write(byteArr, 0, byteArr.Length)
                System.Diagnostics.Debug.WriteLine("Tx: " & BytesToHex(byteArr, 0, byteArr.Length, True))

                Dim fs As New StreamReader(strTableFile)
                ' Only the first Length - 34 bytes of the file are sent, so the file must be at
                ' least 34 bytes long. A 1034-byte file sends 1000 bytes, and anything over 32801
                ' bytes overflows CShort.
                Dim byteBuff(CInt(fs.BaseStream.Length - 35)) As Byte
                FileLen = CShort(fs.BaseStream.Length - 34)
                FileLenBytes = System.BitConverter.GetBytes(FileLen)

                'Actual Eclipse app uses byte-order = 0xa
                Array.Reverse(FileLenBytes, 0, 2)

                fs.BaseStream.Read(byteBuff, 0, FileLen)
                fs.Close()

                filecrc = calcCRC32(byteBuff)
                filecrcbytes = System.BitConverter.GetBytes(filecrc)

                'Keep the low 4 bytes
                ReDim Preserve filecrcbytes(3)

                Array.Reverse(filecrcbytes, 0, 4)

                'Process server's reply
                Do While blnSuccess
                    'Get data from server
                    num = theStream.Read(buffer, 0, 2)
                    ' A length split across TCP segments is read on; fewer than 2 bytes means the
                    ' SPOT closed the connection, which ends the session.
                    If num = 1 Then num += theStream.Read(buffer, 1, 1)
                    If num < 2 Then Exit Do

                    If num = 2 Then
                        Dim nlenc As Integer
                        ' Each reply starts with a 2-byte big-endian length that counts those 2
                        ' bytes as well, so nlenc is what is left to read. For example 00 09 gives
                        ' 7.
                        nlenc = buffer(0) * &H100 + buffer(1) - 2
                        ' At least 4 bytes are needed because the reply type is taken from
                        ' buffer(0) to buffer(3).
                        If nlenc < 4 Then
                            txtText.Text += "Invalid reply length = " & nlenc.ToString() & vbNewLine
                            txtText.Refresh()
                            blnSuccess = False
                            Exit Do
                        End If
                        ' The buffer may shrink here; the later read only fills indices 0 to nlenc
                        ' - 1.
                        ReDim Preserve buffer(nlenc + 1)

                        'Now, based on the response, handle a command appropriately, to implement the rest of the application:
                        num = theStream.Read(buffer, 0, nlenc)
                        ' A reply split across TCP segments is read on until all nlenc bytes are in;
                        ' if the SPOT closes the connection first, Exit Do ends the session.
                        While num < nlenc
                            Dim more As Integer = theStream.Read(buffer, num, nlenc - num)
                            If more = 0 Then Exit Do
                            num += more
                        End While

                        System.Diagnostics.Debug.WriteLine("Rx: " & BytesToHex(buffer, 0, num, True))

                        HexVal = BytesToHex(buffer, 0, 4, False)
                        If HexVal = "80000100" Then
                            byteArr = HexToBytes("00070100100200")
                            System.Diagnostics.Debug.WriteLine("Tx: " & BytesToHex(byteArr, 0, byteArr.Length, True))
                            theStream.Write(byteArr, 0, byteArr.Length)

                        ElseIf HexVal = "81001002" Then 'Initiate the download
                            If num >= 24 AndAlso buffer(6) = CByte(1) Then 'SPOT is ready for file download
                                ' PP keeps the &H187000 default unless the reply is long enough
                                ' and flags readiness. A non-numeric field throws and ends the
                                ' session through the outer Catch.
                                PP = CInt(System.Text.Encoding.Default.GetString(buffer, 16, 8))
                                System.Diagnostics.Debug.WriteLine("PPNN=" & PP.ToString())
                            End If

                            strLICFileList(0) = "clessemvtabdef.ini.lic*"
                            Dim lstLICFiles = My.Computer.FileSystem.GetFiles(".", FileIO.SearchOption.SearchTopLevelOnly, strLICFileList)
                            For Each fname In lstLICFiles
                                q = New StreamReader(fname)
                                q.BaseStream.Read(ABuff, 0, 8)
                                ' A licence file starts with an 8-character decimal start number,
                                ' then one separator byte, then 4 bytes per unit. For example,
                                ' with PPStart 1000 and PP 1003 the 4 bytes are read from file
                                ' position 9 + 12 = 21.
                                Dim PPStart As Integer = CInt(System.Text.Encoding.Default.GetString(ABuff))
                                Dim PPOffset As Integer = (PP - PPStart)
                                If (PPOffset >= 0) And ((PPOffset * 4) < q.BaseStream.Length) Then

                                    q.BaseStream.Seek(1, SeekOrigin.Current)
                                    q.BaseStream.Seek(PPOffset * 4, SeekOrigin.Current)
                                    q.BaseStream.Read(retAPDU, 0, 4)
                                    q.Close()
                                    bIsLicensed = True
                                    ' The first licence file that covers this unit wins; the rest
                                    ' are not opened.
                                    Exit For
                                Else
                                    q.Close()
                                    q = Nothing
                                End If
                            Next

                            If Not bIsLicensed Then
                                txtText.Text += "License not found" & vbNewLine
                                txtText.Refresh()
                                blnSuccess = False
                            Else
                                ' The template is overwritten at fixed offsets: length at 10 to
                                ' 11, checksum at 12 to 15, licence bytes at 17 to 20. The same
                                ' frame is built again after a deletion, so both copies must stay
                                ' in step.
                                byteArr = HexToBytes("0025010000014501000004b38f54616802f2b4fd1200000000000000000000000000000000")
                                FileLenBytes.CopyTo(byteArr, 10)
                                filecrcbytes.CopyTo(byteArr, 12)
                                retAPDU.CopyTo(byteArr, 17)
                                System.Diagnostics.Debug.WriteLine("Tx(Lic): " & BytesToHex(byteArr, 0, byteArr.Length, True))
                                theStream.Write(byteArr, 0, byteArr.Length)
                            End If

                        ElseIf HexVal = "81000001" Then 'Response to giving the file length, file name, file crc

                            Select Case buffer(4)
                                Case 0
                                    'OK - Send the file
                                    byteArr = New Byte(FileLen + 11) {}
                                    HexToBytes("04bf0100000200000000").CopyTo(byteArr, 0)
                                    FileLenBytes.CopyTo(byteArr, 10)
                                    byteBuff.CopyTo(byteArr, 12)

                                    hdrlen = CShort(byteArr.Length)
                                    Dim byteHdrLen() As Byte = System.BitConverter.GetBytes(hdrlen)

                                    Array.Reverse(byteHdrLen)

                                    'Replace nln with actual frame length
                                    byteHdrLen.CopyTo(byteArr, 0)

                                    System.Diagnostics.Debug.WriteLine("Tx: " & BytesToHex(byteBuff, 0, byteBuff.Length, True))
                                    System.Diagnostics.Debug.WriteLine("")
                                    System.Diagnostics.Debug.WriteLine("Tx: " & BytesToHex(byteArr, 0, byteArr.Length, True))

                                    'Send File
                                    theStream.Write(byteArr, 0, byteArr.Length)
                                Case 22
                                    'File already exists - delete the old file
                                    txtText.Text += "Old file will be deleted" & vbNewLine
                                    txtText.Refresh()
                                    ' A successful delete comes back as 81000004, which resends
                                    ' the length and checksum frame and leads back to 81000001.
                                    byteArr = HexToBytes("0008010000044501")
                                    System.Diagnostics.Debug.WriteLine("Tx: " & BytesToHex(byteArr, 0, byteArr.Length, True))
                                    theStream.Write(byteArr, 0, byteArr.Length)
                            End Select
                        ElseIf HexVal = "81000002" Then 'Response after finishing the upload
                            If buffer(4) = 2 Then
                                txtText.Text += "File Upload Completed Successfully" & vbNewLine
                                txtText.Refresh()
                                txtText.Text += "SPOT system will now be restarted..." & vbNewLine
                                txtText.Refresh()

                                byteArr = HexToBytes("0005000006")
                                System.Diagnostics.Debug.WriteLine("Tx: " & BytesToHex(byteArr, 0, byteArr.Length, True))
                                theStream.Write(byteArr, 0, byteArr.Length)
                                ' Holds the connection for 5 seconds after the restart command
                                ' before Finally closes it.
                                System.Threading.Thread.Sleep(5000)
                                blnSuccess = False
                            Else
                                txtText.Text += "File Upload Failed. Error code = " & buffer(4).ToString("x") & vbNewLine
                                txtText.Refresh()
                                blnSuccess = False
                            End If
                        ElseIf HexVal = "81000004" Then 'Response to a file deletion
                            If buffer(4) = 0 Then
                                byteArr = HexToBytes("0025010000014501000004b38f54616802f2b4fd1200000000000000000000000000000000")
                                FileLenBytes.CopyTo(byteArr, 10)
                                filecrcbytes.CopyTo(byteArr, 12)
                                retAPDU.CopyTo(byteArr, 17)
                                System.Diagnostics.Debug.WriteLine("Tx: " & BytesToHex(byteArr, 0, byteArr.Length, True))
                                theStream.Write(byteArr, 0, byteArr.Length)
                            Else
                                txtText.Text += "Error deleting file = " & buffer(4).ToString() & vbNewLine
                                txtText.Refresh()
                                blnSuccess = False
                            End If
                        End If

                    End If

                Loop

            Catch ex As Exception
                txtText.Text += ex.Message & vbNewLine
                txtText.Refresh()
            Finally
                'End the communication by closing the socket channel
                If tcpServer IsNot Nothing AndAlso tcpServer.Connected Then
                    txtText.Text += "Disconnected from SPOT" & vbNewLine
                    txtText.Refresh()
                End If

                If (Not tcpServer Is Nothing) Then
                    Try
                        ' GetStream throws when the client never connected, so the error is
                        ' swallowed and Close still runs.
                        tcpServer.GetStream().Close()
                    Catch
                    End Try

                    tcpServer.Close()
                End If

            End Try

        Catch ex As Exception
            txtText.Text += ex.Message & vbNewLine
            txtText.Refresh()
        Finally
            txtText.Text += "Please close the window to exit." & vbNewLine
            txtText.Refresh()
        End Try
    End Sub

End Class
