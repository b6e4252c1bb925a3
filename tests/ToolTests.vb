''' <summary>
''' Checks the static Tool helpers one at a time, each test alone, with no shared state: date to
''' seconds-count conversion with its clamps, reinterpretation of byte bit patterns, Shift-JIS text
''' and comment checks, linear scaling coefficients, display rounding and version text. The scaling
''' test reuses sA, sB, dA and dB across calls. The value dA left by the first call, 2, is the one
''' later passed to ScalingSettingValue2String.
''' </summary>
Public Class ToolTests

    <Fact>
    Public Sub SecondsFrom2000RoundTripAndClamp()
        Dim d As New Date(2024, 2, 29, 12, 34, 56)
        Dim t As UInteger = Tool.To2300Time(d)
        Assert.Equal(d, Tool.ToDate(t))
        Assert.Equal(0UI, Tool.To2300Time(New Date(1999, 12, 31)))
        ' 1262303999 is 14610 days of 86400 s less one, and later dates clamp to it, as earlier
        ' ones clamp to 0.
        Assert.Equal(1262303999UI, Tool.To2300Time(New Date(2045, 1, 1)))
        Assert.Equal(Date.MinValue, Tool.ToDate(-1))
        ' The count is inclusive: (600 - 0) / 60 + 1 = 11. A start after the end gives 0.
        Assert.Equal(11UI, Tool.CalcReocrdTimeCount(0UI, 600UI, 60))
        Assert.Equal(0UI, Tool.CalcReocrdTimeCount(600UI, 0UI, 60))
    End Sub

    <Fact>
    Public Sub BytePatternsAreReinterpreted()
        Assert.Equal(CByte(255), Tool.Sbyte2Byte(-1))
        Assert.Equal(CSByte(-56), Tool.Byte2SByte(200))
        Assert.Equal(CByte(255), Tool.Integer2Byte(-1))
        Assert.Equal(4294967295UI, Tool.Integer2Uinteger(-1))
    End Sub

    <Fact>
    Public Sub ShiftJisTextRoundTripsAndFileNameCharactersAreRefused()
        Dim buf(9) As Byte
        ' Two kanji at 2 bytes each plus 3 ASCII bytes fill 7 of the 10 bytes, and the read back
        ' ignores the rest.
        Assert.True(Tool.ConvString2SJISBytes("温度ABC", buf, 0, buf.Length))
        Assert.Equal("温度ABC", Tool.ConvSJISBytes2String(buf, 0, buf.Length))
        Dim bad As String = ""
        Assert.True(Tool.CheckCommentString("温度 ch1", bad))
        Assert.False(Tool.CheckCommentString("a/b:c/", bad))
        ' Each refused character is listed once, in the order first seen, though "/" occurs twice.
        Assert.Equal("「/」「:」", bad)
        Assert.False(Tool.CheckCommentString("€", bad))
    End Sub

    <Fact>
    Public Sub ScalingCoefficientsAndDisplayText()
        Dim sA As String = "", sB As String = "", dA As Decimal, dB As Decimal
        ' Mapping 1→5 and 3→9 gives A = (9 - 5) / (3 - 1) = 2 and B = 5 - 2×1 = 3. Equal inputs,
        ' as in the next-but-one call, leave no span to divide by.
        Assert.True(Tool.ConvScalingStringAB("1", "3", "5", "9", 1D, 1D, sA, sB, dA, dB))
        Assert.Equal("2", sA)
        Assert.Equal("3", sB)
        Assert.False(Tool.ConvScalingStringAB("x", "3", "5", "9", 1D, 1D, sA, sB, dA, dB))
        Assert.False(Tool.ConvScalingStringAB("3", "3", "5", "9", 1D, 1D, sA, sB, dA, dB))
        Dim y1 As Decimal, y2 As Decimal, s1 As String = "", s2 As String = ""
        ' With A = 2 and B = 3, the input 3 maps to 2×3 + 3 = 9.
        Assert.True(Tool.ConvScalingCoefficientValue("2", "3", "1", "3", 1D, 1D, y1, y2, s1, s2))
        Assert.Equal("9", s2)
        Assert.Equal("3.142", Tool.ScalingSettingValue2String(3.14159D, dA))
        Assert.Equal("1.24", Tool.ConvDispString(1.2349F, 2))
        Assert.Equal("9999", Tool.ConvDispString(12345.0F, -1))
        Assert.Equal("5.0", Tool.ConvDispString(10.0F, 2.0F, 3.0F, 1, 1))
    End Sub

    <Fact>
    Public Sub VersionTextDropsAZeroThirdPart()
        ' The minor and third parts are padded to two digits. A third part of 0 is dropped, and
        ' text with fewer than four parts gives "".
        Assert.Equal("1.02.03", Tool.GetVersionString("1.2.3.0"))
        Assert.Equal("1.02", Tool.GetVersionString("1.2.0.7"))
        Assert.Equal("", Tool.GetVersionString("1.2"))
    End Sub

End Class
