''' <summary>
''' Checks Win32Utils number, colour and text conversions against worked values, including inputs it
''' must reject.
''' </summary>
Public Class ConvertTests
    <Fact>
    Public Sub BaseConvertConvertsBetweenBases()
        ' Bases run 2 to 36 with digits 0-9 then A-Z, so 35 in base 36 is the single digit Z.
        Assert.Equal("255", Win32Utils.BaseConvert("ff", 16, 10))
        Assert.Equal("11111111", Win32Utils.BaseConvert("255", 10, 2))
        Assert.Equal("Z", Win32Utils.BaseConvert("35", 10, 36))
        Assert.Equal("0", Win32Utils.BaseConvert("0", 10, 16))
    End Sub

    <Fact>
    Public Sub BaseConvertGivesErrorForBadInput()
        ' Every bad input must return the text Error rather than throw: empty digits, a base
        ' outside 2 to 36, or a digit invalid in its base.
        Assert.Equal("Error", Win32Utils.BaseConvert("", 10, 2))
        Assert.Equal("Error", Win32Utils.BaseConvert("1", 1, 10))
        Assert.Equal("Error", Win32Utils.BaseConvert("1", 37, 10))
        ' Output base 1 once looped forever, so it runs on its own task with a time limit.
        Dim baseOne = Task.Run(Function() Win32Utils.BaseConvert("5", 10, 1))
        ' Wait gives false after 10 seconds, so a call that never ends fails rather than hangs the
        ' run.
        Assert.True(baseOne.Wait(10000))
        Assert.Equal("Error", baseOne.Result)
        Assert.Equal("Error", Win32Utils.BaseConvert("5", 10, 37))
        Assert.Equal("Error", Win32Utils.BaseConvert("2", 2, 10))
        Assert.Equal("Error", Win32Utils.BaseConvert("1-", 10, 2))
    End Sub

    <Fact>
    Public Sub HexColourConvertsBothWays()
        Dim s As String = "#FFF"
        Assert.Equal(Color.FromArgb(255, 128, 0), Win32Utils.hextocolor("#FF8000"))
        Assert.Equal("#ff8000", Win32Utils.LongToRGBHex(&HFF8000))
        Assert.Equal("#000FFF", Win32Utils.hexfill(s, 6))
        Assert.Equal("#000FFF", s)
    End Sub

    <Fact>
    Public Sub HextocolorPadsShortAndEmptyValues()
        ' FFF is padded left to 000FFF: red 00, green 0F = 15, blue FF = 255.
        Assert.Equal(Color.FromArgb(0, 15, 255), Win32Utils.hextocolor("FFF"))
        Assert.Equal(Color.Transparent, Win32Utils.hextocolor(""))
    End Sub

    <Fact>
    Public Sub TextAndNumbersConvertToHex()
        Assert.Equal("410A", Win32Utils.strAscHex("A" & vbLf))
        Assert.Equal("A" & vbLf, Win32Utils.strHexAsc("410A"))
        Assert.Equal("00FF", Win32Utils.IntotHex(255, 4))
        Assert.Equal("12345", Win32Utils.IntotHex(&H12345, 2))
    End Sub

    <Fact>
    Public Sub ShiftsWorkOn32Bits()
        Assert.Equal(&H123L, Win32Utils.Shr(&H1234, 4))
        Assert.Equal(-1L, Win32Utils.Shr(-3, 1))
        Assert.Equal(40L, Win32Utils.Shl(5, 3))
        Assert.Equal(-2147483648L, Win32Utils.Shl(&H40000000, 1))
        ' A count of 32 must clear every bit, unlike VB's own shift operators, which take the
        ' count modulo 32.
        Assert.Equal(0L, Win32Utils.Shl(5, 32))
        Assert.Equal(0L, Win32Utils.Shr(5, 32))
    End Sub
End Class
