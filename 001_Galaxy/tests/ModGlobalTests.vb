Imports Xunit

Public Class ModGlobalTests
    <Fact>
    Public Sub HexAndBinaryConversions()
        ' FC is FF XOR 01 XOR 02, the same check byte SendReport builds for its frames.
        Assert.Equal("FC", CRC("0102"))
        Assert.Equal(31.0, Hex2Dec("1F"))
        Assert.Equal(255.0, Hex2Dec("ff"))
        Assert.Equal(0.0, Hex2Dec("")) ' logged, not thrown
        Assert.Equal(0.0, Hex2Dec("G"))
        Assert.Equal("00011111", Binaire("1F"))
        ' Spaces are skipped and each hex digit becomes four bits, so two bytes give sixteen.
        Assert.Equal("0000101000011011", Binaire("0A 1B"))
        Assert.Equal("", Binaire("G"))
        Assert.Equal("F", Hexa("1111"))
        ' Three bits make no whole hex digit, so nothing comes back.
        Assert.Equal("", Hexa("111"))
    End Sub

    <Fact>
    Public Sub FrameOfACommand()
        ' SendAsciiCommand's frame for "XVN": header 0x42 (ACK asked, three bytes), data, check byte.
        Dim data As String = Replace(Ascii2Hex("XVN"), " ", "")
        Dim frame() As Byte = FillBytes("42" & data & CRC("42" & data))
        ' 0x42 is 0x40 Or (3 - 1), and FD is FF XOR 42, 58, 56 and 4E in turn.
        Assert.Equal(New Byte() {&H42, &H58, &H56, &H4E, &HFD}, frame)
        Assert.Equal("42 58 56 4E FD ", Bytes2Hex(frame))
        Assert.Equal("42 58 ", Bytes2Hex(frame, 2))
    End Sub
End Class
