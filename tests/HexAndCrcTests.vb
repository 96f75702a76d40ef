''' <summary>
''' Checks frmMain's hex conversions both ways, with and without spaces, and that calcCRC32 gives
''' the well-known CRC-32 check value for "123456789".
''' </summary>
<TestFixture>
Public Class HexAndCrcTests

    <Test>
    Public Sub HexHelpersConvertBothWays()
        Dim form As New frmMain
        Assert.That(form.BytesToHex(New Byte() {&HA, &HFF}, True), [Is].EqualTo("0A FF "))
        Assert.That(form.BytesToHex(New Byte() {&HA, &HFF}, False), [Is].EqualTo("0AFF"))
        Assert.That(form.BytesToHex(New Byte() {1, 2, 3, 4}, 1, 2, False), [Is].EqualTo("0203"))
        Assert.That(form.HexToBytes("40 00 06"), [Is].EqualTo(New Byte() {&H40, 0, 6}))
        ' An odd digit count puts the lone first digit in a byte of its own.
        Assert.That(form.HexToBytes("123"), [Is].EqualTo(New Byte() {1, &H23}))
    End Sub

    <Test>
    Public Sub Crc32OfCheckString()
        Dim crc As Long = New frmMain().calcCRC32(System.Text.Encoding.ASCII.GetBytes("123456789"))
        ' Only the low 32 bits of the Long result are compared.
        Assert.That(crc And &HFFFFFFFFL, [Is].EqualTo(&HCBF43926L))
    End Sub

End Class
