''' <summary>
''' Stateless helpers shared across the library: dates as a count of seconds since 2000-01-01 00:00,
''' signed values reread as unsigned byte patterns, Shift_JIS text in fixed-length zero-terminated
''' byte fields, scaling-coefficient arithmetic, and display formatting. The only shared state is
''' the public Shift_JIS encoding field, and every text conversion and the comment check go through
''' it. Each scaling helper has a string overload that parses its inputs with CType. On a parse
''' failure it blanks its output strings and returns False; otherwise it passes the values to a
''' Decimal overload that does the arithmetic and shortens each result with
''' ScalingSettingValue2String. A small Win32 message pump dispatches one pending window message per
''' call.
''' </summary>
Public Module Tool
    ''' <summary>
    ''' Shared by every conversion in this module. CheckCommentString compares each character's
    ''' round trip through it.
    ''' </summary>
    Public SJIS_Encording As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")

    ''' <summary>
    ''' 2000年1月1日0時0分からの秒数を返す
    ''' </summary>
    ''' <returns>2000.1.1からの秒数、但し一部フォーマットの都合上前後にかかわらず 0 または System.UInt32.MaxValue もしくは 2039.12.31のいずれかが帰る</returns>
    ''' <remarks>2039年を越えるものは2039年12月31日 23:59:59 の秒数を、DateTime.MaxValueはSystem.UInt32.MaxValueを返す</remarks>
    Public Function To2300Time(ByVal d As Date) As UInteger
        ' Date.MinValue and Date.MaxValue become the sentinels 0 and UInteger.MaxValue before any
        ' arithmetic, so they never reach DateDiff.
        If d = Date.MinValue Then
            Return 0
        End If
        If d = Date.MaxValue Then
            Return UInteger.MaxValue
        End If

        Dim ui As UInteger
        Dim uiLimit As UInteger = 1262303999UI
        ' Any year after 2039 returns the fixed limit constant without calling DateDiff.
        If d.Year > 2039 Then
            Return uiLimit
        Else
            Try
                ' DateDiff gives a Long count of whole seconds, so 2000-01-01 00:01:00 gives 60. A
                ' date before 2000 gives a negative count, the UInteger conversion throws
                ' OverflowException, and the Catch turns it into 0.
                ui = CType(DateDiff(DateInterval.Second, New Date(2000, 1, 1, 0, 0, 0), d), UInteger)
            Catch ex As Exception
                ui = 0
            End Try
            Return ui
        End If
    End Function

    ''' <summary>
    ''' Reverses To2300Time for the unsigned form: the seconds are added to 2000-01-01 00:00:00, so
    ''' 60 gives 00:01:00 on that day. UInteger.MaxValue is not mapped back to Date.MaxValue, and
    ''' any exception from AddSeconds becomes Date.MinValue.
    ''' </summary>
    Public Function ToDate(ByVal time2300 As UInteger) As Date
        Dim dt As New Date(2000, 1, 1, 0, 0, 0)
        Try
            ToDate = dt.AddSeconds(time2300)
        Catch ex As Exception
            ToDate = Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' 2000年1月1日0時0分からの秒数を日時に変換する
    ''' </summary>
    ''' <param name="time2300">2000年1月1日0時0分からの秒数</param>
    ''' <returns>変換した日時、失敗時はDate.MinValue</returns>
    Public Function ToDate(ByVal time2300 As Integer) As Date
        Dim dt As New Date(2000, 1, 1, 0, 0, 0)
        ' Negative counts would fall before the epoch, so they are rejected as Date.MinValue;
        ' otherwise this overload matches the unsigned one.
        If 0 > time2300 Then
            Return Date.MinValue
        End If
        Try
            ToDate = dt.AddSeconds(time2300)
        Catch ex As Exception
            ToDate = Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Returns the two's-complement byte of a signed byte. A negative value is widened to Short and
    ''' the first BitConverter byte is taken, which is the low-order byte on a little-endian
    ''' platform, so -1 becomes 255 and -128 becomes 128.
    ''' </summary>
    Public Function Sbyte2Byte(ByVal sb As SByte) As Byte
        If 0 > sb Then
            Dim bs() As Byte = BitConverter.GetBytes(CType(sb, Short))
            Return bs(0)
        End If
        Return CType(sb, Byte)
    End Function

    ''' <summary>
    ''' Reverses Sbyte2Byte: values from 128 to 255 have 256 subtracted in Integer arithmetic, so
    ''' 200 becomes -56 and 255 becomes -1.
    ''' </summary>
    Public Function Byte2SByte(ByVal b As Byte) As SByte
        If 128 > b Then
            Return CType(b, SByte)
        End If
        Return CType(b - 256, SByte)
    End Function

    ''' <summary>
    ''' Integerバイトパターンに対してバイト値を作る
    ''' </summary>
    ''' <param name="i">整数 範囲-128～-1,0～127</param>
    Public Function Integer2Byte(ByVal i As Integer) As Byte
        ' A negative value takes the first BitConverter byte of the Integer, so on a little-endian
        ' platform -1 gives 255 and -128 gives 128. A non-negative value goes through CType, which
        ' throws OverflowException above 255.
        If 0 > i Then
            Dim bs() As Byte = BitConverter.GetBytes(i)
            Return bs(0)
        End If
        Return CType(i, Byte)
    End Function

    ''' <summary>
    ''' ﾊﾞｲﾄﾊﾟﾀｰﾝに対してUIntegerを作る
    ''' </summary>
    Public Function Integer2Uinteger(ByVal i As Integer) As UInteger
        ' The four bytes of a negative Integer are reread as UInt32 instead of converting the
        ' value, so -1 becomes 4294967295 and -2 becomes 4294967294.
        If 0 > i Then
            Dim bs() As Byte = BitConverter.GetBytes(i)

            Return BitConverter.ToUInt32(bs, 0)
        End If
        Return CType(i, UInteger)
    End Function

    ''' <summary>
    ''' Shift_JIS文字列をByte配列に変換する
    ''' </summary>
    ''' <param name="comment">Shift_JISコード内の文字列</param>
    Public Function ConvString2Bytes(ByVal comment As String) As Byte()
        Return SJIS_Encording.GetBytes(comment)
    End Function

    'Microsoft.VisualBasic.Forms.Application.DoEvents();が完全解決できてないため
    '仕方なくWindowsAPIを使用して実現
    Private Declare Function PeekMessage Lib "user32.dll" _
   Alias "PeekMessageA" (ByRef lpMsg As MSG, _
   ByVal hwnd As Integer, ByVal wMsgFilterMin As Integer, _
   ByVal wMsgFilterMax As Integer, _
   ByVal wRemoveMsg As PeekMsgOption) As Boolean
    ''' <summary>
    ''' Only PM_REMOVE is passed, so the peeked message is taken off the queue before it is
    ''' dispatched.
    ''' </summary>
    Private Enum PeekMsgOption
        PM_NOREMOVE = 0
        PM_REMOVE = 1
    End Enum
    Private Declare Function TranslateMessage Lib "user32.dll" _
     Alias "TranslateMessage" (ByRef lpMsg As MSG) As Boolean
    Private Declare Function DispatchMessage Lib "user32.dll" _
      Alias "DispatchMessageA" (ByRef lpMsg As MSG) As Integer
    ''' <summary>
    ''' The three user32 calls read and write this structure by reference, so its field order and
    ''' types form the layout they rely on; reordering the fields breaks them.
    ''' </summary>
    Public Structure MSG
        Public HWnd As IntPtr
        Public Msg As Integer
        Public WParam As IntPtr
        Public LParam As IntPtr
        Public Time As Integer
        Public Pt As POINTAPI
    End Structure
    Public Structure POINTAPI
        Public x As Integer
        Public y As Integer
    End Structure
    Public Sub MyDoEvents()
        Dim m As MSG
        ' A window handle of 0 with both filters 0 accepts any message for the calling thread. At
        ' most one message is translated and dispatched per call, so a caller that wants to empty
        ' the queue must call this in a loop.
        If PeekMessage(m, 0, 0, 0, PeekMsgOption.PM_REMOVE) Then
            TranslateMessage(m)
            DispatchMessage(m)
        End If
    End Sub

    Public Function GetVersionString(ByVal strProductVersion As String) As String
        Dim strResult As String = ""
        Dim val() As String = Split(strProductVersion, ".")
        If val.Length = 4 Then
            For idx As Integer = 0 To 2
                Dim num As Integer = Convert.ToInt32(val(idx))
                If idx = 2 And num = 0 Then
                    Exit For
                End If
                If idx = 0 Then
                    strResult += num.ToString
                Else
                    strResult += "." + num.ToString("00")
                End If
            Next
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Returns True only when no forbidden file-name character appears and every text element
    ''' survives a Shift_JIS round trip. Otherwise strNotSJISString lists each offending element
    ''' once, wrapped in 「」, and the result is False; null or empty text passes.
    ''' </summary>
    Public Function CheckCommentString(ByVal str As String, ByRef strNotSJISString As String) As Boolean
        strNotSJISString = ""
        If String.IsNullOrEmpty(str) Then
            Return True
        End If

        Dim tee As System.Globalization.TextElementEnumerator
        ' Walking text elements rather than Chars keeps a surrogate pair, or a base character with
        ' combining marks, together as one unit that is tested and reported whole.
        tee = System.Globalization.StringInfo.GetTextElementEnumerator(str)
        Do While tee.MoveNext()
            Dim oneChar As String = CType(tee.Current(), String)
            ' The nine characters \ / : * ? " < > | are rejected even though Shift_JIS encodes
            ' them, and Continue Do skips the round-trip test for them.
            If oneChar.Equals("\") Then
                ' Searching the list built so far keeps a repeated character from being added
                ' twice, so "a:b:" yields "「:」" and False.
                If strNotSJISString.IndexOf(oneChar) < 0 Then
                    strNotSJISString = strNotSJISString + "「" + oneChar + "」"
                End If
                Continue Do
                'ファイル名禁止文字
            ElseIf oneChar.Equals("/") Then
                If strNotSJISString.IndexOf(oneChar) < 0 Then
                    strNotSJISString = strNotSJISString + "「" + oneChar + "」"
                End If
                Continue Do
            ElseIf oneChar.Equals(":") Then
                If strNotSJISString.IndexOf(oneChar) < 0 Then
                    strNotSJISString = strNotSJISString + "「" + oneChar + "」"
                End If
                Continue Do
            ElseIf oneChar.Equals("*") Then
                If strNotSJISString.IndexOf(oneChar) < 0 Then
                    strNotSJISString = strNotSJISString + "「" + oneChar + "」"
                End If
                Continue Do
            ElseIf oneChar.Equals("?") Then
                If strNotSJISString.IndexOf(oneChar) < 0 Then
                    strNotSJISString = strNotSJISString + "「" + oneChar + "」"
                End If
                Continue Do
            ElseIf oneChar.Equals("""") Then
                If strNotSJISString.IndexOf(oneChar) < 0 Then
                    strNotSJISString = strNotSJISString + "「" + oneChar + "」"
                End If
                Continue Do
            ElseIf oneChar.Equals("<") Then
                If strNotSJISString.IndexOf(oneChar) < 0 Then
                    strNotSJISString = strNotSJISString + "「" + oneChar + "」"
                End If
                Continue Do
            ElseIf oneChar.Equals(">") Then
                If strNotSJISString.IndexOf(oneChar) < 0 Then
                    strNotSJISString = strNotSJISString + "「" + oneChar + "」"
                End If
                Continue Do
            ElseIf oneChar.Equals("|") Then
                If strNotSJISString.IndexOf(oneChar) < 0 Then
                    strNotSJISString = strNotSJISString + "「" + oneChar + "」"
                End If
                Continue Do
            Else
            End If
            ' Every element not caught above is encoded and decoded with the shared encoding, and
            ' the comparison below is the only Shift_JIS test.
            Dim sjisByte() As Byte = SJIS_Encording.GetBytes(oneChar)

            Dim testString As String = SJIS_Encording.GetString(sjisByte)

            ' A character with no Shift_JIS form comes back as "?" or as a similar letter, so
            ' any element that does not survive the round trip unchanged is reported.
            If Not testString.Equals(oneChar) Then
                If strNotSJISString.IndexOf(oneChar) < 0 Then
                    strNotSJISString = strNotSJISString + "「" + oneChar + "」"
                End If
            End If
        Loop

        If strNotSJISString = "" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' スケーリングAとBを算出する
    ''' </summary>
    ''' <param name="str_x1">スケーリング前第1点</param>
    ''' <param name="str_x2">スケーリング前第2点</param>
    ''' <param name="str_y1">スケーリング後第1点</param>
    ''' <param name="str_y2">スケーリング後第2点</param>
    ''' <param name="base_exp">目盛指数</param>
    ''' <param name="scaling_exp">スケロ指数</param>
    ''' <param name="stringA">演算したスケーリングAの設定指示値</param>
    ''' <param name="stringB">演算したスケーリングBの設定指示値</param>
    ''' <param name="decimalA">演算したスケーリングAの値</param>
    ''' <param name="decimalB">演算したスケーリングBの値</param>
    ''' <returns>演算<=>結果</returns>
    Public Function ConvScalingStringAB(ByVal str_x1 As String, _
                         ByVal str_x2 As String, _
                         ByVal str_y1 As String, _
                         ByVal str_y2 As String, _
                         ByVal base_exp As Decimal, _
                         ByVal scaling_exp As Decimal, _
                         ByRef stringA As String, _
                         ByRef stringB As String, _
                         ByRef decimalA As Decimal, _
                         ByRef decimalB As Decimal) As Boolean
        Dim x1 As Decimal
        Dim x2 As Decimal
        Dim y1 As Decimal
        Dim y2 As Decimal
        Try
            ' If any of the four strings does not parse, both output strings are blanked, decimalA
            ' and decimalB keep their old values, and False is returned without computing.
            x1 = CType(str_x1, Decimal)
            x2 = CType(str_x2, Decimal)
            y1 = CType(str_y1, Decimal)
            y2 = CType(str_y2, Decimal)
        Catch ex As Exception
            stringA = ""
            stringB = ""
            Return False
        End Try
        Return ConvScalingStringAB(x1, x2, y1, y2, base_exp, scaling_exp, stringA, stringB, decimalA, decimalB)
    End Function

    ''' <summary>
    ''' スケーリングAとBを算出する
    ''' </summary>
    ''' <param name="base_exp">目盛指数</param>
    ''' <param name="scaling_exp">スケロ指数</param>
    ''' <param name="stringA">演算したスケーリングAの設定指示値</param>
    ''' <param name="stringB">演算したスケーリングBの設定指示値</param>
    ''' <param name="decimalA">演算したスケーリングAの値</param>
    ''' <param name="decimalB">演算したスケーリングBの値</param>
    Public Function ConvScalingStringAB(ByVal x1 As Decimal, _
                                        ByVal x2 As Decimal, _
                                        ByVal y1 As Decimal, _
                                        ByVal y2 As Decimal, _
                                        ByVal base_exp As Decimal, _
                                        ByVal scaling_exp As Decimal, _
                                        ByRef stringA As String, _
                                        ByRef stringB As String, _
                                        ByRef decimalA As Decimal, _
                                        ByRef decimalB As Decimal) As Boolean
        ' Solves A and B so that y = A * x * base_exp / scaling_exp + B passes through (x1, y1)
        ' and (x2, y2). ConvScalingCoefficientValue evaluates the same formula, so the two methods
        ' reverse each other.
        Dim A As Decimal

        ' When y1 equals y2, A is set to 1 rather than solved, so B = y1 - x1 * base_exp /
        ' scaling_exp. Equal x values with different y values have no solution and fail with
        ' blanked strings.
        If y1 = y2 Then
            A = 1
        ElseIf x1 = x2 Then
            stringA = ""
            stringB = ""
            Return False
        Else
            ' With both exponents at 1, the points (0, 0) and (10, 100) give A = 100 / 10 = 10 and
            ' B = (0 - 10 * 0) / 1 = 0. A zero base_exp or scaling_exp makes a division throw
            ' DivideByZeroException, which this overload does not catch.
            A = ((y2 - y1) * scaling_exp) / ((x2 - x1) * base_exp)
        End If

        Dim B As Decimal = ((y1 * scaling_exp) - (A * x1 * base_exp)) / (scaling_exp)

        ' decimalA and decimalB receive the shortened values, not the exact A and B, and an empty
        ' string for either coefficient makes the call fail.
        stringA = ScalingSettingValue2String(A, decimalA)
        stringB = ScalingSettingValue2String(B, decimalB)

        If stringA = "" OrElse stringB = "" Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' スケーリングAとBからスケーリング後の値を算出する
    ''' </summary>
    Public Function ConvScalingCoefficientValue(ByVal str_A As String, _
                                                ByVal str_B As String, _
                                                ByVal str_x1 As String, _
                                                ByVal str_x2 As String, _
                                                ByVal base_exp As Decimal, _
                                                ByVal scaling_exp As Decimal, _
                                                ByRef decimal_y1 As Decimal, _
                                                ByRef decimal_y2 As Decimal, _
                                                ByRef string_y1 As String, _
                                                ByRef string_y2 As String) As Boolean
        Dim scaling_A As Decimal
        Dim scaling_B As Decimal
        Dim x1 As Decimal
        Dim x2 As Decimal

        Try
            ' This overload parses and then passes the values on, like the string form of
            ' ConvScalingStringAB. Any input that does not parse blanks both strings and returns
            ' False, leaving the Decimal outputs untouched.
            scaling_A = CType(str_A, Decimal)
            scaling_B = CType(str_B, Decimal)
            x1 = CType(str_x1, Decimal)
            x2 = CType(str_x2, Decimal)
        Catch ex As Exception
            string_y1 = ""
            string_y2 = ""
            Return False
        End Try

        Return ConvScalingCoefficientValue(scaling_A, scaling_B, x1, x2, base_exp, scaling_exp, decimal_y1, decimal_y2, string_y1, string_y2)
    End Function
    ''' <summary>
    ''' スケーリングAとBからスケーリング後の値を算出する
    ''' </summary>
    Public Function ConvScalingCoefficientValue(ByVal scaling_A As Decimal, _
                                                ByVal scaling_B As Decimal, _
                                                ByVal x1 As Decimal, _
                                                ByVal x2 As Decimal, _
                                                ByVal base_exp As Decimal, _
                                                ByVal scaling_exp As Decimal, _
                                                ByRef decimal_y1 As Decimal, _
                                                ByRef decimal_y2 As Decimal, _
                                                ByRef string_y1 As String, _
                                                ByRef string_y2 As String) As Boolean

        Try

            ' Evaluates y = x * base_exp * A / scaling_exp + B for each point; with A = 10, B = 0
            ' and both exponents at 1, x values of 0 and 10 give 0 and 100. Here a zero
            ' scaling_exp throws inside the Try and is reported as False.
            Dim deci_y1 As Decimal = ((x1 * base_exp * scaling_A) + (scaling_B * scaling_exp)) / scaling_exp
            Dim deci_y2 As Decimal = ((x2 * base_exp * scaling_A) + (scaling_B * scaling_exp)) / scaling_exp

            string_y1 = ScalingSettingValue2String(deci_y1, decimal_y1)
            string_y2 = ScalingSettingValue2String(deci_y2, decimal_y2)

            If string_y1 = "" OrElse string_y2 = "" Then
                Return False
            End If
        Catch ex As Exception
            string_y1 = ""
            string_y2 = ""
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' スケーリングAまたはBの文字列設定値を計算して返す
    ''' </summary>
    ''' <param name="a_scaleValue">設定に利用する数値</param>
    ''' <param name="afterValue">設定に利用する数値のuW3000設定用加工値</param>
    ''' <returns>uW3000設定用加工済み数字</returns>
    Public Function ScalingSettingValue2String(ByVal a_scaleValue As Decimal, _
                                               ByRef afterValue As Decimal) As String

        Dim strFormat As String

        If a_scaleValue = Single.NaN Then
            Return ""
        End If

        ' The sign is removed so the range tests below handle only magnitudes, and it is restored
        ' at the end on both the text and afterValue.
        Dim bMinus As Boolean = False
        If a_scaleValue < 0 Then
            bMinus = True
            a_scaleValue *= -1
        End If

        Dim strText As String
        ' Zero is handled on its own, giving "0" and afterValue 0.
        If a_scaleValue = Decimal.Zero Then
            strText = "0"
            afterValue = a_scaleValue
        Else
            ' A Decimal keeps the trailing zeros of its scale, so a computed 1.500 prints as
            ' "1.500"; eraseTailZero trims this to "1.5" before the length tests.
            strText = eraseTailZero(a_scaleValue.ToString)

            ' Text of at most four characters, or of five characters including a point such as
            ' "12.34", already fits, so afterValue is the input unchanged.
            If strText.Length <= 4 Then
                afterValue = a_scaleValue
            ElseIf strText.Length = 5 And strText.IndexOf(".") > 0 Then
                afterValue = a_scaleValue
            Else
                ' Longer values are reformatted with a pattern chosen by magnitude that keeps
                ' about four significant digits. For example, 3.14159 takes "0.000" and becomes
                ' "3.142", and 0.0123456 takes "0.0####" and becomes "0.01235"; the smallest and
                ' largest ranges use exponent patterns.
                If a_scaleValue < 0.01 Then
                    strFormat = "####E-00"
                ElseIf 0.01 <= a_scaleValue And a_scaleValue < 0.1 Then
                    strFormat = "0.0####"
                ElseIf 0.1 <= a_scaleValue And a_scaleValue < 1 Then
                    strFormat = "0.####"
                ElseIf 1 <= a_scaleValue And a_scaleValue < 10 Then
                    strFormat = "0.000"
                ElseIf 10 <= a_scaleValue And a_scaleValue < 100 Then
                    strFormat = "00.00"
                ElseIf 100 <= a_scaleValue And a_scaleValue < 1000 Then
                    strFormat = "000.0"
                ElseIf 1000 <= a_scaleValue And a_scaleValue < 10000 Then
                    strFormat = "0000"
                ElseIf 10000 <= a_scaleValue Then
                    strFormat = "####E+00"
                Else
                    strFormat = "###0"
                End If
                strText = a_scaleValue.ToString(strFormat)
                ' afterValue is parsed back from the formatted text, so the Decimal given to
                ' callers matches what the string shows.
                afterValue = CType(strText, Decimal)
            End If
        End If

        If strText <> "" And bMinus Then
            strText = "-" + strText
            afterValue = afterValue * -1
        End If

        Return strText
    End Function

    ''' <summary>
    ''' Removes trailing fractional zeros, so "2.500" gives "2.5" and "2.00" gives "2". Text in
    ''' exponent form, text without ".", and text with a single fractional digit such as "2.0" come
    ''' back unchanged.
    ''' </summary>
    Private Function eraseTailZero(ByVal strValue As String) As String
        If String.IsNullOrEmpty(strValue) Then
            Return strValue
        End If

        If strValue.IndexOf("E") <> -1 Then
            Return strValue
        End If

        ' Only "." is recognized as the decimal separator, so text written with another separator
        ' passes through untouched.
        Dim pointIdx As Integer = strValue.IndexOf(".")
        If pointIdx = -1 Then
            Return strValue
        End If

        Dim val() As String = Split(strValue, ".")
        If val.Length < 2 Then
            Return strValue
        End If

        If val(1).Length < 2 Then
            Return strValue
        End If

        Dim strTail As String
        strTail = val(1).TrimEnd("0"c)
        If strTail.Length = 0 Then
            Return val(0)
        End If
        Return val(0) + "." + strTail

    End Function

    ''' <summary>
    ''' 画面表示用の文字列を計算して返す（オートレンジを採択している）
    ''' </summary>
    ''' <param name="y">計算した値（計算誤差を含んでいる）</param>
    ''' <param name="a_dp_point">小数点以下の有効桁数</param>
    ''' <returns>uW3000設定用加工済み数字</returns>
    Public Function ConvDispString(ByVal y As Single, ByVal a_dp_point As Integer) As String
        Dim strFormat As String
        Dim lim As Single = Single.MaxValue

        ' With a fixed number of decimals, the value is first moved away from zero by 4 units in
        ' the next decimal place (0.004 for two decimals). It is then clamped to a limit that
        ' keeps the text within four digits.
        If a_dp_point <> -1 Then

            'Single型には6～7桁しか記憶領域が無いので計算誤差を含んでいる
            'このため、本関数では表示桁表示とほぼ同じであるにも関わらず倍近い小数点第n位の値を入れている事に対し対処する
            If y < 0 Then
                y = y - ((10 ^ (0 - (a_dp_point + 1))) * 4)
            Else
                y = y + ((10 ^ (0 - (a_dp_point + 1))) * 4)
            End If

            ' For two decimals, 99.999 becomes 100.003, exceeds 99.994, is clamped and prints as
            ' "99.99". Any count outside 0 to 3 is formatted like 0 decimals, but the offset above
            ' has already used the given count.
            Select Case a_dp_point
                Case 0
                    strFormat = "###0"
                    lim = IIf(y >= 0, 9999.4, -9999.4)
                Case 1
                    strFormat = "##0.0"
                    lim = IIf(y >= 0, 999.94, -999.94)
                Case 2
                    strFormat = "#0.00"
                    lim = IIf(y >= 0, 99.994, -99.994)
                Case 3
                    strFormat = "0.000"
                    lim = IIf(y >= 0, 9.9994, -9.9994)
                Case Else
                    strFormat = "###0"
                    lim = IIf(y >= 0, 9999.4, -9999.4)
            End Select
            ' The limit takes its sign from y after the offset, so positive values are capped from
            ' above and negative values from below.
            If y < 0 Then
                If y < lim Then
                    y = lim
                End If
            Else
                If y > lim Then
                    y = lim
                End If
            End If

        Else
            ' In auto range, values beyond ±9999.4 return the fixed texts "9999" and "-9999".
            ' Otherwise the number of decimals follows the magnitude, so a positive value shows
            ' about four digits; 12.3456 prints as "12.35".
            If 9999.4 < y Then
                Return "9999"
            ElseIf y < -9999.4 Then
                Return "-9999"
            ElseIf 0 <= y And y < 10 Then
                strFormat = "0.000"
            ElseIf 10 <= y And y < 100 Then
                strFormat = "#0.00"
            ElseIf 100 <= y And y < 1000 Then
                strFormat = "##0.0"
            ElseIf 1000 <= y And y < 10000 Then
                strFormat = "###0"
            ElseIf -10 < y And y < 0 Then
                strFormat = "0.000"
            ElseIf -100 < y And y <= 10 Then
                strFormat = "#0.00"
            ElseIf -1000 < y And y <= 100 Then
                strFormat = "##0.0"
            ElseIf -10000 < y And y <= 1000 Then
                strFormat = "###0"
            Else
                strFormat = "###0"
            End If
        End If
        Return y.ToString(strFormat)

    End Function

    ''' <summary>
    ''' 画面表示用の文字列を計算して返す（オートレンジを採択している）
    ''' </summary>
    ''' <param name="x">計算する値</param>
    ''' <param name="a_scale_A">スケーリングA</param>
    ''' <param name="a_scale_B">スケーリングB</param>
    ''' <param name="a_scale_exp">スケーリング指数</param>
    ''' <param name="a_scale_dp_point">小数点以下の有効桁数</param>
    ''' <returns>uW3000設定用加工済み数字</returns>
    Public Function ConvDispString(ByVal x As Single, _
                ByVal a_scale_A As Single, _
                ByVal a_scale_B As Single, _
                ByVal a_scale_exp As Integer, _
                ByVal a_scale_dp_point As Integer) As String

        Dim strFormat As String
        ' The scaling is applied first, giving x * A / 10^exp + B. For example, x = 500, A = 2, B
        ' = 1 and exp = 2 give (1000 + 100) * 0.01 = 11, which the auto range prints as "11.00".
        Dim y As Single = x * a_scale_A + a_scale_B * (10 ^ a_scale_exp)
        y = y * 10 ^ (-1.0F * a_scale_exp)
        Dim lim As Single = Single.MaxValue

        ' Unlike the single-value overload, no away-from-zero offset is added before clamping; the
        ' limits and formats are the same.
        If a_scale_dp_point <> -1 Then
            Select Case a_scale_dp_point
                Case 0
                    strFormat = "###0"
                    lim = IIf(y >= 0, 9999.4, -9999.4)
                Case 1
                    strFormat = "##0.0"
                    lim = IIf(y >= 0, 999.94, -999.94)
                Case 2
                    strFormat = "#0.00"
                    lim = IIf(y >= 0, 99.994, -99.994)
                Case 3
                    strFormat = "0.000"
                    lim = IIf(y >= 0, 9.9994, -9.9994)
                Case Else
                    strFormat = "###0"
                    lim = IIf(y >= 0, 9999.4, -9999.4)
            End Select
            If y < 0 Then
                If y < lim Then
                    y = lim
                End If
            Else
                If y > lim Then
                    y = lim
                End If
            End If
        Else
            If 9999.4 < y Then
                Return "9999"
            ElseIf y < -9999.4 Then
                Return "-9999"
            ElseIf 0 <= y And y < 10 Then
                strFormat = "0.000"
            ElseIf 10 <= y And y < 100 Then
                strFormat = "#0.00"
            ElseIf 100 <= y And y < 1000 Then
                strFormat = "##0.0"
            ElseIf 1000 <= y And y < 10000 Then
                strFormat = "###0"
            ElseIf -10 < y And y < 0 Then
                strFormat = "0.000"
            ElseIf -100 < y And y <= 10 Then
                strFormat = "#0.00"
            ElseIf -1000 < y And y <= 100 Then
                strFormat = "##0.0"
            ElseIf -10000 < y And y <= 1000 Then
                strFormat = "###0"
            Else
                strFormat = "###0"
            End If
        End If
        Return y.ToString(strFormat)

    End Function

    ''' <summary>
    ''' 8bitキャラクタの文字列からShift_JIS文字列に変換する
    ''' </summary>
    ''' <param name="buf">8bitキャラクタコードの文字列を含んだ byte 配列</param>
    ''' <param name="index">変換を開始してよい byte 配列内の最初のインデックス</param>
    ''' <param name="count">変換データの長さ(ただし、NULL文字排除のため変換データの長さは visual basic でcountに指定された値と同じとは限らない)</param>
    ''' <returns>Shift_JIS文字列</returns>
    ''' <remarks>index ,count の検査を行っていない。</remarks>
    Public Function ConvSJISBytes2String(ByVal buf As Byte(), ByVal index As Integer, ByVal count As Integer) As String

        Dim ws As String = ""

        ' Only buf(index) through buf(index + count - 1) are searched for a zero byte, and the
        ' text is decoded from the bytes before the first one found. If that range holds no zero
        ' byte, or its first byte is zero, the result is "".
        Dim indexNullstr As Integer = Array.IndexOf(Of Byte)(buf, CType(0, Byte), index, count)
        If Not -1 = indexNullstr Then
            If Not index = indexNullstr Then
                ws = SJIS_Encording.GetString(buf, index, indexNullstr - index)
            End If
        End If
        Return ws

    End Function


    ''' <summary>
    ''' Shift_JIS 文字列に対してバイトコードを作る
    ''' </summary>
    ''' <param name="strSource">変換対象の文字列</param>
    ''' <param name="buf">変換結果を確保する byte 配列</param>
    ''' <param name="offset">配列の格納位置</param>
    ''' <param name="len">変換結果の長さ</param>
    ''' <returns>成功<=>true 失敗<=>false</returns>
    ''' <remarks>NULL 文字を含むことはないと保証されており、
    ''' 1バイト増やす必要があることは呼び出し側で処理する事
    ''' 計算途中に例外が発生しない限り成功する
    ''' 入力値チェックは、引数(bufの大きさチェックのみ)
    ''' NULL文字の考慮がない
    ''' bufのデータは変換に成功・失敗にかかわらず、初期化される
    ''' </remarks>
    Public Function ConvString2SJISBytes(ByVal strSource As String, ByRef buf As Byte(), ByVal offset As Integer, ByVal len As Integer) As Boolean

        ' The whole target region must fit inside buf; otherwise False is returned and buf is left
        ' untouched.
        If buf.Length < offset + len Then
            Return False
        End If

        ' The region is zeroed first, so no bytes from an earlier, longer value remain behind the
        ' new text.
        For idxBuf As Integer = offset To offset + len - 1
            buf(idxBuf) = 0
        Next

        If String.IsNullOrEmpty(strSource) Then
            Return True
        End If

        Dim sjis As Byte() = SJIS_Encording.GetBytes(strSource)

        If sjis.Length < 1 Then
            Return True
        End If

        ' At most len - 1 bytes are copied, so the last byte of the region stays 0 as a
        ' terminator. With len 8, "ABCDEFGHIJ" stores "ABCDEFG" followed by one zero byte.
        Dim writeLen As Integer = IIf(sjis.Length < len - 1, sjis.Length, len - 1)
        Buffer.BlockCopy(sjis, 0, buf, offset, writeLen)

        Return True
    End Function


    ''' <summary>
    ''' 記録件数算出
    ''' </summary>
    ''' <param name="a_FirstDataTime">先頭レコーダデータ時間</param>
    ''' <param name="a_LastDataTime">最終レコーダデータ時間</param>
    ''' <param name="a_IntervalSec">測定間隔[秒]</param>
    Public Function CalcReocrdTimeCount(ByVal a_FirstDataTime As UInteger, _
                                        ByVal a_LastDataTime As UInteger, _
                                        ByVal a_IntervalSec As Integer) As UInteger

        ' A last time earlier than the first time, or an interval below 1 second, gives 0 records
        ' rather than an error.
        If a_LastDataTime < a_FirstDataTime Then
            Return 0
        End If

        If a_IntervalSec < 1 Then
            Return 0
        End If

        ' Both end points are counted: first 0, last 60 and interval 10 give 60 \ 10 + 1 = 7, and
        ' equal times give 1. The difference is converted to Integer first, so a gap above
        ' Integer.MaxValue seconds throws OverflowException.
        Return CType(CType(a_LastDataTime - a_FirstDataTime, Integer) \ a_IntervalSec + 1, UInteger)
    End Function
End Module
