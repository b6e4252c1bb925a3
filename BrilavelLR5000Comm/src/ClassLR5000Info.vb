' Models LR5000 module identity, recording settings and per-channel range, scaling and alarm
' settings, and translates them to and from byte layouts and display values. LR5000Settings is
' filled either by Init for a module kind or by importFromPacket, which walks a buffer in
' fixed-size sections and hands each channel block to importCHSettingFromPacket. After that,
' CalcAlarmInternalData derives raw alarm thresholds and InitRangeSetting re-derives the display
' digits. The Firm_ properties turn PC-side values back into firmware bytes, and Conv2RecIniFile
' builds a record-file header from the same state. CHSetting owns one ScalingSetting and one
' AlarmSetting, and its conversion functions turn raw Short codes into base-unit or display values
' using AD_Exp, DispDP_Point and the scaling map. Channel decoding branches on ModuleKind, so that
' field has to hold the right kind before a packet is decoded.
Imports System.Text

Imports Brilavel.LR5000.[Lib]

Public Class ClassLR5000Info

    Public Const SERIAL_ERROR_VALUE As Integer = 0

    ''' <summary>
    ''' Identifies one module by kind, serial, firmware version and comment, plus the kind and
    ''' serial of its parent. A kind of -1 and a serial of 0 are the unset defaults.
    ''' </summary>
    Public Class InfoLR5000Base
        Public ModuleKind As Integer = -1
        Public SerialNumber As Integer = 0
        Public ModuleComment As String = ""
        Public FirmwareVersion As Integer
        Public Parent_ModuleKind As Integer = -1
        Public Parent_SerialNumber As Integer = 0

        ''' <summary>
        ''' Copies every field into a new instance. The comment goes through String.Copy so the
        ''' clone gets its own string object, and a null comment stays null.
        ''' </summary>
        Public Function Clone() As InfoLR5000Base
            Dim sys_info As New InfoLR5000Base

            With sys_info
                .ModuleKind = ModuleKind
                .SerialNumber = SerialNumber
                .FirmwareVersion = FirmwareVersion
                If Not IsNothing(ModuleComment) Then .ModuleComment = String.Copy(ModuleComment) Else .ModuleComment = Nothing
                .Parent_ModuleKind = Parent_ModuleKind
                .Parent_SerialNumber = Parent_SerialNumber
            End With

            Return sys_info
        End Function

        ''' <summary>
        ''' Firmware versions are held as hundredths: 123 prints as "01.23" through the "00.00"
        ''' pattern and 5 prints as "0.05" through "0.00". The default argument -1 means use
        ''' FirmwareVersion, so the value -1 itself cannot be formatted. A formatting failure
        ''' returns an empty string.
        ''' </summary>
        Public Function GetVersionString(Optional ByVal iVersion As Integer = -1) As String

            If iVersion = -1 Then iVersion = FirmwareVersion
            Try
                If iVersion >= 100 Then
                    Return (iVersion / 100.0F).ToString("00.00")
                Else
                    Return (iVersion / 100.0F).ToString("0.00")
                End If
            Catch ex As Exception
                Return ""
            End Try

        End Function
    End Class

    ''' <summary>LR5000シリーズ設定クラス</summary>
    Public Class LR5000Settings

        ''''' LR5000部分
        Public ModuleKind As Integer = 100
        Public SerialNumber As Integer = 0
        Public ModuleComment As String

        Public CH1_Comment As String = ""
        Public CH2_Comment As String = ""

        '''' 記録設定部分
        ''' <summary>自動表示OFF設定</summary>
        Public AutoDispOff As Boolean = True
        ''' <summary>インターバルPC側設定値</summary>
        Public IntervalSec As Integer = 1

        ''' <summary>記録モード 瞬時値 or 統計値記録</summary>
        Public RecMode As Integer

        ''' <summary>記録開始方法 enumStartMethod値</summary>
        Public RecStartMethod As Integer = 0
        ''' <summary>記録開始予約時刻</summary>
        Public RecStartTime As Integer = 0

        ''' <summary>記録停止方法 enumStopMethod値</summary>
        Public RecStopMethod As Integer = 0
        ''' <summary>記録停止予約時刻</summary>
        Public RecStopTime As Integer = 0

        ''' <summary>注意 記録停止前データ データ保存 無効は 0 有効は 1</summary>
        Public SaveLastData As Boolean = True

        ''' <summary>保存 n 時前</summary>
        Public SaveHour As Integer = 0

        ''' <summary>LR5092設定送信時に一緒にコメントを設定する。</summary>
        Public LR5092_SendComment As Boolean = True

        ''''' CH個別設定部分
        ''' <summary>CH1設定</summary>
        Public CH1 As New CHSetting(1)
        ''' <summary>CH2設定</summary>
        Public CH2 As New CHSetting((2))

        ''' <summary>
        ''' Raw copy of the last buffer passed to ImportFromRecordHeaderPacket, kept alongside the
        ''' fields decoded from it.
        ''' </summary>
        Public RecordSetrtingPcket() As Byte


        ''' <summary>
        ''' Interval lookup shared by IntervalIndex, Firm_Interval and convIntervalFirm2PC. The
        ''' columns are the PC-side seconds value, the firmware code byte, a label and the seconds
        ''' as UInteger. IntervalSec is a whole number of seconds, so the 0.5 s row uses -1 as its
        ''' PC value and &amp;H10 as its firmware code. All other codes run from 0 to 15 in table
        ''' order, so 300 s maps to code 9.
        ''' </summary>
        Private Shared tableIntervalPC2Firm(,) As Object = {{-1, CType(&H10, Byte), "0.5秒", CType(0, UInteger)}, _
                                {1, CType(0, Byte), "1秒", CType(1, UInteger)}, _
                                {2, CType(1, Byte), "2秒", CType(2, UInteger)}, _
                                {5, CType(2, Byte), "5秒", CType(5, UInteger)}, _
                                {10, CType(3, Byte), "10秒", CType(10, UInteger)}, _
                                {15, CType(4, Byte), "15秒", CType(15, UInteger)}, _
                                {20, CType(5, Byte), "20秒", CType(20, UInteger)}, _
                                {30, CType(6, Byte), "30秒", CType(30, UInteger)}, _
                                {60, CType(7, Byte), "1分", CType(60, UInteger)}, _
                                {60 * 2, CType(8, Byte), "2分", CType(60 * 2, UInteger)}, _
                                {60 * 5, CType(9, Byte), "5分", CType(60 * 5, UInteger)}, _
                                {60 * 10, CType(10, Byte), "10分", CType(60 * 10, UInteger)}, _
                                {60 * 15, CType(11, Byte), "15分", CType(60 * 15, UInteger)}, _
                                {60 * 20, CType(12, Byte), "20分", CType(60 * 20, UInteger)}, _
                                {60 * 30, CType(13, Byte), "30分", CType(60 * 30, UInteger)}, _
                                {60 * 60, CType(14, Byte), "60分", CType(60 * 60, UInteger)}, _
                                {60 * 60 * 24, CType(15, Byte), "1日", CType(60 * 60 * 24, UInteger)}}

        ''' <summary>
        ''' Same PC values and labels, in the same order, as the first and third columns of
        ''' tableIntervalPC2Firm, so a row index here equals IntervalIndex.
        ''' </summary>
        Public Shared TableInterval(,) As Object = {{-1, "0.5秒"}, _
                                {1, "1秒"}, _
                                {2, "2秒"}, _
                                {5, "5秒"}, _
                                {10, "10秒"}, _
                                {15, "15秒"}, _
                                {20, "20秒"}, _
                                {30, "30秒"}, _
                                {60, "1分"}, _
                                {60 * 2, "2分"}, _
                                {60 * 5, "5分"}, _
                                {60 * 10, "10分"}, _
                                {60 * 15, "15分"}, _
                                {60 * 20, "20分"}, _
                                {60 * 30, "30分"}, _
                                {60 * 60, "60分"}, _
                                {60 * 60 * 24, "1日"}}

        ''' <summary>
        ''' Keys are the RecStartMethod values that importFromPacket produces: 0, 1 and 2.
        ''' </summary>
        Public Shared TableStartMethod(,) As Object = {{0, "本体キー操作"}, _
                                {1, "設定後直ぐに記録開始"}, _
                                {2, "予約時刻"}}
        ''' <summary>
        ''' Keys 0 to 3 are the RecStopMethod values. importFromPacket combines them from the start
        ''' and stop bytes, and Firm_RecordMemory and Firm_StopTimeEnabled split them apart again.
        ''' </summary>
        Public Shared TableStopMethod(,) As Object = {{CType(0, Integer), "本体キー操作(エンドレス記録)"}, _
                                {CType(1, Integer), "本体キー操作(ワンタイム記録)"}, _
                                {CType(2, Integer), "予約時刻(エンドレス記録)"}, _
                                {CType(3, Integer), "予約時刻(ワンタイム記録)"}}

        ''' <summary>
        ''' RecMode 1 makes each enabled channel produce four record items instead of one, in both
        ''' MeasItemCount and Conv2RecIniFile.
        ''' </summary>
        Public Shared TableRecMode(,) As Object = {{0, "瞬時値記録"}, _
                                {1, "統計値記録"}}

        ''' <summary>
        ''' Keys are the codes stored in CHSetting.PreheatSec. ConvFirmFilterAndPreheat sends that
        ''' code unchanged for LR5041, LR5042 and LR5043.
        ''' </summary>
        Public Shared TablePreheat(,) As Object = {{0, "OFF"}, _
                                {1, "0.5秒"}, _
                                {2, "1秒"}, _
                                {3, "2秒"}, _
                                {4, "5秒"}, _
                                {5, "10秒"}, _
                                {6, "30秒"}, _
                                {7, "60秒"}}

        ''' <summary>
        ''' Keyed by the AutoDispOff Boolean. The firmware byte is the inverse, 0 for True, as
        ''' Firm_AutoDispOff and the import show.
        ''' </summary>
        Public Shared TableAutoDispOff(,) As Object = {{True, "有効(表示を自動的に消す)"}, _
                                          {False, "無効(常に表示する)"}}

        ''' <summary>
        ''' Powers of ten in steps of three, each paired with its SI prefix letter; exponent 0 pairs
        ''' with a space.
        ''' </summary>
        Public Shared TableExp(,) = {{-12, "p"}, _
                                     {-9, "n"}, _
                                     {-6, "u"}, _
                                     {-3, "m"}, _
                                     {0, " "}, _
                                     {3, "k"}, _
                                     {6, "M"}, _
                                     {9, "G"}, _
                                     {12, "T"}}

        ''' <summary>
        ''' Decimal-place choices 0 to 3, the same counts for which ConvADData2DispString has fixed
        ''' format patterns.
        ''' </summary>
        Public Shared TableDpPoint(,) = {{0, "0"}, _
                                         {1, "1"}, _
                                         {2, "2"}, _
                                         {3, "3"}}

        '''' LR5051用設定
        Public Shared TableLR5051Filter(,) = {{False, "OFF"}, _
                                              {True, "ON"}}
        ''' <summary>
        ''' LR5051 range codes 0 to 6. importCHSettingFromPacket replaces any code above 6 with 5,
        ''' and InitRangeSetting derives the display digits from the code. ConvRangePC2Firm sends 7
        ''' for a disabled channel.
        ''' </summary>
        Public Shared TableLR5051Range(,) = {{0, "500.0mA (9675)"}, _
                                              {1, "5.000A (9675)"}, _
                                              {2, "5.000A (9695-02)"}, _
                                              {3, "50.00A (9695-02)"}, _
                                              {4, "50.00A (CT6500)"}, _
                                              {5, "500.0A (CT6500)"}, _
                                              {6, "1000A (9669)"}}

        '''' LR5021用設定
        Public Shared TableLR5021Range(,) = {{0, "-40～800℃"}, {1, "-40.0～200.0℃"}}

        '' LR5061用設定
        Public Shared TableLR5061Filter(,) = {{True, "ON(機械式接点用"}, {False, "OFF(電子式接点用"}}

        ''' <summary>
        ''' Hour labels for keys 0 to 23.
        ''' </summary>
        Public Shared TableLR5061RecTime(,) = {{0, "00時"}, _
                                                {1, "01時"}, _
                                                {2, "02時"}, _
                                                {3, "03時"}, _
                                                {4, "04時"}, _
                                                {5, "05時"}, _
                                                {6, "06時"}, _
                                                {7, "07時"}, _
                                                {8, "08時"}, _
                                                {9, "09時"}, _
                                                {10, "10時"}, _
                                                {11, "11時"}, _
                                                {12, "12時"}, _
                                                {13, "13時"}, _
                                                {14, "14時"}, _
                                                {15, "15時"}, _
                                                {16, "16時"}, _
                                                {17, "17時"}, _
                                                {18, "18時"}, _
                                                {19, "19時"}, _
                                                {20, "20時"}, _
                                                {21, "21時"}, _
                                                {22, "22時"}, _
                                                {23, "23時"}}


        ''' <summary>
        ''' The getter searches the interval table for IntervalSec, so 300 returns row 10. A value
        ''' not in the table returns 0, which is the 0.5 s row and not the 1 s default. In the
        ''' setter, an index outside 0 to 16 falls back to IntervalSec 1, the row at index 1.
        ''' </summary>
        Public Property IntervalIndex As Integer
            Get
                For index As Integer = 0 To UBound(tableIntervalPC2Firm)
                    If CType(tableIntervalPC2Firm(index, 0), Integer) = IntervalSec Then Return index
                Next
                Return 0
            End Get
            Set(ByVal index As Integer)
                If Not (index >= 0 AndAlso UBound(tableIntervalPC2Firm) >= index) Then
                    IntervalSec = 1
                Else
                    IntervalSec = CType(tableIntervalPC2Firm(index, 0), Integer)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Builds a text with one CRLF-terminated line each for the interval, the start method and
        ''' the start time; all other settings are left out.
        ''' </summary>
        Public Function ToString() As String
            Dim ret As String = ""

            ret &= "記録間隔 " & IntervalSec.ToString() & vbCrLf
            ret &= "記録開始方法 " & RecStartMethod.ToString() & vbCrLf
            ret &= "記録開始 予約時刻 " & RecStartTime.ToString() & vbCrLf

            Return ret
        End Function


        ''' <summary>
        ''' Resets the recording settings and both channels, then sets the module comment, channel
        ''' comments, channel enable flags and ranges for the given kind. CHSetting.Init does not
        ''' touch Enabled, and not every branch assigns CH2_Comment. Any field a branch leaves out,
        ''' and every such field for a kind not listed, therefore keeps its earlier value.
        ''' </summary>
        Public Sub Init(ByVal a_moduleKind As [Lib].Define.enumLR5000ModuleKind)

            ModuleKind = CType(a_moduleKind, Integer)
            AutoDispOff = True
            IntervalSec = 1
            RecMode = 0
            RecStartMethod = 0
            RecStartTime = 0
            RecStopMethod = 0
            RecStopTime = 0
            SaveLastData = True
            SaveHour = 0

            ' Clears scaling, alarm, range, preheat and filter on both channels. The kind-specific
            ' range calls below then set the display digits, exponent and unit.
            CH1.Init()
            CH2.Init()

            Select Case a_moduleKind
                Case [Lib].Define.enumLR5000ModuleKind.LR5001

                    '' モジュールコメント
                    ModuleComment = "LR5001 温湿度ロガー"
                    CH1_Comment = "温度"
                    CH2_Comment = "湿度"

                    CH1.Enabled = True
                    CH2.Enabled = True

                    ' Both channels use range 0. InitRangeSetting branches on the channel number,
                    ' so it gives channel 1 the ℃ unit and channel 2 the % unit.
                    CH1.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5001, 0)
                    CH2.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5001, 0)

                Case [Lib].Define.enumLR5000ModuleKind.LR5011
                    '' モジュールコメント
                    ModuleComment = "LR5011 温度ロガー"
                    CH1_Comment = "温度"

                    CH1.Enabled = True
                    CH2.Enabled = False

                    CH1.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5011, 0)

                Case [Lib].Define.enumLR5000ModuleKind.LR5021
                    '' モジュールコメント
                    ModuleComment = "LR5021 温度ロガー"

                    CH1_Comment = "温度"
                    CH1.Enabled = True

                    CH2_Comment = "温度"
                    CH2.Enabled = True

                    CH1.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5021, 0)
                    CH2.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5021, 0)

                Case [Lib].Define.enumLR5000ModuleKind.LR5031
                    '' モジュールコメント
                    ModuleComment = "LR5031 計装ロガー"
                    CH1_Comment = "直流電流"
                    CH1.Enabled = True
                    CH2.Enabled = False

                    CH1.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5031, 0)

                Case [Lib].Define.enumLR5000ModuleKind.LR5041
                    '' モジュールコメント
                    ModuleComment = "LR5041 電圧ロガー"
                    CH1_Comment = "直流電圧"
                    CH1.Enabled = True
                    CH2.Enabled = False

                    CH1.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5041, 0)

                Case [Lib].Define.enumLR5000ModuleKind.LR5042
                    '' モジュールコメント
                    ModuleComment = "LR5042 電圧ロガー"
                    CH1_Comment = "直流電圧"
                    CH1.Enabled = True
                    CH2.Enabled = False

                    CH1.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5042, 0)

                Case [Lib].Define.enumLR5000ModuleKind.LR5043
                    '' モジュールコメント
                    ModuleComment = "LR5043 電圧ロガー"
                    CH1_Comment = "直流電圧"
                    CH1.Enabled = True
                    CH2.Enabled = False

                    CH1.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5043, 0)

                Case [Lib].Define.enumLR5000ModuleKind.LR5051
                    '' モジュールコメント
                    ModuleComment = "LR5051 クランプロガー"
                    CH1_Comment = "電流"
                    CH1.Enabled = True
                    CH2.Enabled = True

                    ' LR5051 starts both channels at range 5, which InitRangeSetting shows with
                    ' one decimal place and exponent 0.
                    CH1.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5051, 5)
                    CH2.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5051, 5)

                Case [Lib].Define.enumLR5000ModuleKind.LR5061
                    '' モジュールコメント
                    ModuleComment = "LR5061 パルスロガー"
                    CH1_Comment = "パルス"
                    CH1.Enabled = True
                    CH2.Enabled = False

                    CH1.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5061, 0)

                Case [Lib].Define.enumLR5000ModuleKind.LR5049
                    '' モジュールコメント
                    ModuleComment = "LR5049 電圧ロガー"
                    CH1_Comment = "直流電圧"
                    CH1.Enabled = True
                    CH2.Enabled = False

                    CH1.InitRangeSetting([Lib].Define.enumLR5000ModuleKind.LR5049, 0)

            End Select

        End Sub


        '' 記録設定を受信後本体に設定するコマンドからインポートする。
        Public Function ImportFromAllSettingPacket(ByVal buf() As Byte) As Boolean
            ' The settings block starts at byte 0 of this buffer. Any exception, such as a buffer
            ' too short for the fixed layout, returns False, but fields assigned before the
            ' failure keep their new values.
            Try
                importFromPacket(buf, 0)
            Catch ex As Exception
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Record-header packets carry the module kind at byte 10 and the settings block from byte
        ''' 18.
        ''' </summary>
        Public Function ImportFromRecordHeaderPacket(ByVal buf As Byte()) As Boolean

            ' ModuleKind is taken from the packet before importFromPacket runs.
            ' importCHSettingFromPacket uses Me.ModuleKind to choose how to decode each channel's
            ' range byte and byte 2.
            Try
                ''' 更新のため生データを残す。
                ReDim RecordSetrtingPcket(buf.Length - 1)
                System.Buffer.BlockCopy(buf, 0, RecordSetrtingPcket, 0, buf.Length)

                ''' モジュール種別
                ModuleKind = CType(buf(10), Integer)
                ''' 設定本体
                importFromPacket(buf, 18)
            Catch ex As Exception
                Return False
            End Try


            Return True
        End Function
        ''' <summary>通信での全設定送信コマンド"&H0C"の設定コマンド部分を反映する</summary>
        Private Sub importFromPacket(ByVal buf As Byte(), ByVal offset As Integer)
            ' Decodes a settings block starting at offset, in fixed-size sections: a 42-byte
            ' module comment, 6 record bytes, 12 start/stop bytes, then one 114-byte block per
            ' channel. Each string ends at the first zero byte in its field and is decoded with
            ' the encoding from Tool.SJIS_Encording. ModuleKind is not read here, so callers set
            ' it first.
            Dim enc As Encoding = [Lib].Tool.SJIS_Encording

            ' A field with no zero byte within its 42 bytes, or one that starts with zero, gives
            ' an empty comment. Array.IndexOf throws when fewer than 42 bytes remain after offset,
            ' and the public import functions turn that into False.
            Dim comment_index As Integer = Array.IndexOf(buf, CType(0, Byte), offset, 42)
            If comment_index = -1 OrElse comment_index = offset Then
                Me.ModuleComment = ""
            Else
                Me.ModuleComment = enc.GetString(buf, offset, comment_index - offset)
            End If

            offset += 42
            ' The record section holds the mode, start method, firmware interval code,
            ' auto-display byte and save hour at offsets 0 to 4. The sixth byte is skipped by the
            ' offset step below.
            Me.RecMode = CType(buf(offset), Integer)
            Dim startmethod As Byte = buf(offset + 1)
            ' A firmware code that is not in the interval table makes convIntervalFirm2PC return
            ' 0, which leaves IntervalSec at 0.
            Me.IntervalSec = convIntervalFirm2PC(buf(offset + 2))
            ' Firmware 0 means auto display off is enabled; Firm_AutoDispOff writes the same
            ' inversion back.
            Me.AutoDispOff = (buf(offset + 3) = 0)
            Me.SaveHour = CType(buf(offset + 4), Integer)
            offset += 6

            Me.RecStartMethod = CType(IIf(buf(offset) = 0, 0, 2), Integer)  ' 0 -> 0  それ以外(1or2)->2
            ' The save-last-data flag is inverted the same way: 0 in the packet means True.
            Me.SaveLastData = (buf(offset + 1) = 0)

            ' Kept raw, because RecStopMethod is derived below from this byte together with
            ' startmethod from the record section.
            Dim stopmethod As Byte = buf(offset + 2)


            ' The start and stop reservation times are 4-byte integers at offsets 3 and 7. If the
            ' buffer ends before either one, only that time becomes 0 and the import goes on.
            Try
                Me.RecStartTime = BitConverter.ToInt32(buf, offset + 3)
            Catch ex As Exception
                Me.RecStartTime = 0
            End Try

            Try
                Me.RecStopTime = BitConverter.ToInt32(buf, offset + 7)
            Catch ex As Exception
                Me.RecStopTime = 0
            End Try

            ' Start method 1 is chosen only when the section's start byte gave 0 and the flag at
            ' offset 11 is 1. Bytes 0 and 1 give 1, while a start byte of 2 with flag 1 stays 2.
            If Me.RecStartMethod = 0 And buf(offset + 11) = 1 Then Me.RecStartMethod = 1

            ' Combines the record-section start byte and this section's stop byte into
            ' RecStopMethod. Start 0 with stop 0 gives 0, and start 0 with a non-zero stop gives
            ' 2. A non-zero start with stop 0 gives 1, and non-zero with non-zero gives 3.
            ' Firm_RecordMemory and Firm_StopTimeEnabled later split the value back into two
            ' bytes.
            Select Case startmethod
                Case 0
                    If stopmethod = 0 Then
                        Me.RecStopMethod = 0
                    Else
                        Me.RecStopMethod = 2
                    End If

                Case Else
                    If stopmethod = 0 Then
                        Me.RecStopMethod = 1
                    Else
                        Me.RecStopMethod = 3
                    End If

            End Select
            offset += 12

            ' Passed ByRef, so each channel import hands back its comment through this same
            ' variable.
            Dim ch_comment As String = ""

            '' チャンネル 1
            CH1._chNumber = 1
            ' CH1's block starts right after the start/stop section. _chNumber was reset just
            ' above, so InitRangeSetting later picks the right LR5001 unit for each channel.
            importCHSettingFromPacket(buf, offset, enc, Me.CH1, ch_comment)
            CH1_Comment = ch_comment


            ' Each channel block is 114 bytes: 6 range and exponent bytes, 42 comment bytes, 12
            ' scaling bytes, 16 reference-point bytes, 22 unit-string bytes and 16 alarm bytes.
            offset += 114
            CH2._chNumber = 2
            ' CH2 is decoded only when its block starts inside the buffer; a buffer that ends
            ' after CH1 disables CH2 and clears its comment. A CH2 block that starts inside the
            ' buffer but is cut short still throws.
            If offset < buf.Length Then
                importCHSettingFromPacket(buf, offset, enc, Me.CH2, ch_comment)
                CH2_Comment = ch_comment

                '' 5051用
                If ModuleKind = CType([Lib].Define.enumLR5000ModuleKind.LR5051, Integer) Then
                    ' For LR5051, CH2 takes CH1's filter value, so one filter setting covers both
                    ' channels.
                    Me.CH2.Filter = Me.CH1.Filter
                End If

            Else
                Me.CH2.Enabled = False
                CH2_Comment = ""
            End If

            ' Alarm codes are recomputed from the limits just read. This runs with the exponents
            ' taken from the packet, before the range calls below replace them.
            CalcAlarmInternalData()

            '' 5051用
            If ModuleKind = CType([Lib].Define.enumLR5000ModuleKind.LR5051, Integer) Then
                Me.CH2.Filter = Me.CH1.Filter
            End If

            ' Re-derives DispDP_Point, DispExp, AD_Exp and UnitString from the kind and the range
            ' just decoded. For every kind InitRangeSetting handles, this overwrites the exponent
            ' bytes read from each channel block.
            Me.CH1.InitRangeSetting(CType(ModuleKind, [Lib].Define.enumLR5000ModuleKind), CH1.Range)
            Me.CH2.InitRangeSetting(CType(ModuleKind, [Lib].Define.enumLR5000ModuleKind), CH2.Range)

            enc = Nothing
        End Sub


        ''' <summary>
        ''' Decodes one 114-byte channel block into ch_setting and returns its comment through
        ''' ch_comment. Bytes 1 and 2 mean different things for different module kinds, so
        ''' Me.ModuleKind has to be set before this runs.
        ''' </summary>
        Private Sub importCHSettingFromPacket(ByVal buf As Byte(),
                                              ByVal offset As Integer,
                                              ByVal enc As Encoding,
                                              ByVal ch_setting As CHSetting,
                                              ByRef ch_comment As String)
            With ch_setting
                ' The packet uses 0 for enabled, and CHSetting.Firm_Enabled writes 0 for True in
                ' the same way.
                .Enabled = (buf(offset) = 0)

                ' Only LR5021, LR5051 and LR5049 keep the range byte. LR5021 accepts 0 or 1 and
                ' turns anything else into 0, and LR5051 accepts 0 to 6 and turns anything else
                ' into 5. LR5049 takes the byte unchecked, and all other kinds use range 0.
                Select Case Me.ModuleKind
                    Case CType([Lib].Define.enumLR5000ModuleKind.LR5021, Integer)

                        .Range = buf(offset + 1)
                        If .Range > 1 Then .Range = 0

                    Case CType([Lib].Define.enumLR5000ModuleKind.LR5051, Integer)

                        .Range = buf(offset + 1)
                        If .Range > 6 Then .Range = 5

                    Case CType([Lib].Define.enumLR5000ModuleKind.LR5049, Integer)

                        .Range = buf(offset + 1)

                    Case Else
                        .Range = 0

                End Select

                ' Byte 2 is the filter flag for LR5051 and LR5061, the preheat code for LR5041 to
                ' LR5043, and the display-unit bit set for LR5049. For LR5049, PreheatSec and
                ' Filter keep their earlier values. ConvFirmFilterAndPreheat builds the same byte
                ' in the other direction.
                Select Case Me.ModuleKind
                    Case CType([Lib].Define.enumLR5000ModuleKind.LR5051, Integer),
                         CType([Lib].Define.enumLR5000ModuleKind.LR5061, Integer)

                        .Filter = (buf(offset + 2) <> 0)
                        .PreheatSec = 0

                    Case CType([Lib].Define.enumLR5000ModuleKind.LR5041, Integer),
                         CType([Lib].Define.enumLR5000ModuleKind.LR5042, Integer), _
                         CType([Lib].Define.enumLR5000ModuleKind.LR5043, Integer)

                        .PreheatSec = buf(offset + 2)
                        .Filter = False

                    Case CType([Lib].Define.enumLR5000ModuleKind.LR5049, Integer)

                        .Scaling.Firm_DispUnit = buf(offset + 2)

                    Case Else
                        .PreheatSec = 0
                        .Filter = False

                End Select

                ' The three exponent and decimal-point bytes go through Tool.Byte2SByte into the
                ' SByte fields.
                .AD_Exp = Tool.Byte2SByte(buf(offset + 3))
                .DispDP_Point = Tool.Byte2SByte(buf(offset + 4))
                .DispExp = Tool.Byte2SByte(buf(offset + 5))
                offset += 6

                ' The channel comment follows the same 42-byte, zero-terminated rule as the module
                ' comment.
                Dim comment_index As Integer = Array.IndexOf(buf, CType(0, Byte), offset, 42)
                If comment_index = -1 OrElse comment_index = offset Then
                    ch_comment = ""
                Else
                    ch_comment = enc.GetString(buf, offset, comment_index - offset)
                End If
                offset += 42

                ' The scaling section is 12 bytes: enable flag, decimal point, exponent and
                ' input-method flag, then A and B as 4-byte Singles.
                .Scaling.Enabeled = (buf(offset) <> 0)
                .Scaling.DpPoint = Tool.Byte2SByte(buf(offset + 1))
                .Scaling.Exp = Tool.Byte2SByte(buf(offset + 2))
                .Scaling.SettingMethod_Example = (buf(offset + 3) <> 0)
                .Scaling.A = System.BitConverter.ToSingle(buf, offset + 4)
                .Scaling.B = System.BitConverter.ToSingle(buf, offset + 8)
                ' B is kept divided by 10^Exp. With Exp 3, a packet value of 1500 becomes 1.5, and
                ' B_abs multiplies it back to 1500.
                .Scaling.B = CType(.Scaling.B / (10 ^ .Scaling.Exp), Single)
                offset += 12

                ' Two source/destination pairs as Singles, 16 bytes in all.
                .Scaling.SourceData1 = System.BitConverter.ToSingle(buf, offset)
                .Scaling.DestinationData1 = System.BitConverter.ToSingle(buf, offset + 4)
                .Scaling.SourceData2 = System.BitConverter.ToSingle(buf, offset + 8)
                .Scaling.DestinationData2 = System.BitConverter.ToSingle(buf, offset + 12)
                offset += 16

                ' The unit-string field is 22 bytes and also ends at the first zero byte.
                comment_index = Array.IndexOf(buf, CType(0, Byte), offset, 22)
                If comment_index = -1 OrElse comment_index = offset Then
                    .Scaling.UnitString = ""
                Else
                    .Scaling.UnitString = enc.GetString(buf, offset, comment_index - offset)
                End If
                offset += 22

                ' The alarm section is 16 bytes: enable, high/low selector, polarity and output
                ' flag, four bytes not read here, then the low and high limits as Singles at +8
                ' and +12.
                .Alarm.Enabled = (buf(offset) <> 0)
                Dim enabled_hl As Byte = buf(offset + 1)
                ' The selector values match AlarmSetting.GetEnabledHiLo: 1 is high only, 2 low
                ' only, 3 both, and anything else neither. CalcAlarmInternalData later sets both
                ' flags from Alarm.Enabled, overriding these.
                Select Case enabled_hl
                    Case 1
                        .Alarm.EnabledHiLimit = True
                        .Alarm.EnabledLoLimit = False
                    Case 2
                        .Alarm.EnabledHiLimit = False
                        .Alarm.EnabledLoLimit = True
                    Case 3
                        .Alarm.EnabledHiLimit = True
                        .Alarm.EnabledLoLimit = True
                    Case Else
                        .Alarm.EnabledHiLimit = False
                        .Alarm.EnabledLoLimit = False
                End Select

                .Alarm._AlarmPolar = buf(offset + 2)
                .Alarm.Output = (buf(offset + 3) <> 0)
                .Alarm.LoLimit = System.BitConverter.ToSingle(buf, offset + 8)
                .Alarm.HiLimt = System.BitConverter.ToSingle(buf, offset + 12)

                ' Packet limits are multiplied by 10 to the minus exponent to give display units.
                ' The scaling exponent is used when scaling is on, otherwise the display exponent
                ' read above. With DispExp -3, a packet limit of 0.0025 becomes 2.5;
                ' Firm_AlarmLoLimit and Firm_AlarmHiLimit reverse this.
                If .Scaling.Enabeled Then
                    .Alarm.LoLimit = CType(.Alarm.LoLimit * 10 ^ -.Scaling.Exp, Single)
                    .Alarm.HiLimt = CType(.Alarm.HiLimt * 10 ^ -.Scaling.Exp, Single)
                Else
                    .Alarm.LoLimit = CType(.Alarm.LoLimit * 10 ^ -.DispExp, Single)
                    .Alarm.HiLimt = CType(.Alarm.HiLimt * 10 ^ -.DispExp, Single)
                End If

            End With
        End Sub


        ''' <summary>
        ''' Reverse interval lookup from firmware code to PC seconds: code 7 gives 60 and &amp;H10
        ''' gives -1. With no match the loop ends without a Return, so the function returns
        ''' Integer's default of 0.
        ''' </summary>
        Friend Function convIntervalFirm2PC(ByVal a_interval As Byte) As Integer

            For index As Integer = 0 To UBound(tableIntervalPC2Firm)
                If CType(tableIntervalPC2Firm(index, 1), Byte) = a_interval Then
                    Return CType(tableIntervalPC2Firm(index, 0), Integer)
                End If
            Next

        End Function

        ''' <summary>
        ''' Builds the range byte for the firmware. LR5041, LR5042 and LR5043 get fixed codes
        ''' whatever the channel holds. A disabled LR5021 channel gets 2 and a disabled LR5051
        ''' channel gets 7, each one past the last range code the import accepts. Otherwise the
        ''' stored range goes out as is, and kinds not listed send 0.
        ''' </summary>
        Friend Function ConvRangePC2Firm(ByVal a_CH As CHSetting) As Byte

            Select Case Me.ModuleKind
                Case CType([Lib].Define.enumLR5000ModuleKind.LR5041, Integer)
                    Return (0)
                Case CType([Lib].Define.enumLR5000ModuleKind.LR5042, Integer)
                    Return (2)
                Case CType([Lib].Define.enumLR5000ModuleKind.LR5043, Integer)
                    Return (3)
                Case CType([Lib].Define.enumLR5000ModuleKind.LR5021, Integer)
                    If Not a_CH.Enabled Then Return CType(2, Byte)
                    Return CType(a_CH.Range, Byte)
                Case CType([Lib].Define.enumLR5000ModuleKind.LR5051, Integer)
                    If Not a_CH.Enabled Then Return CType(7, Byte)
                    Return CType(a_CH.Range, Byte)
                Case CType([Lib].Define.enumLR5000ModuleKind.LR5049, Integer)
                    Return CType(a_CH.Range, Byte)
                Case Else
                    Return 0
            End Select

        End Function

        ''' <summary>
        ''' Builds the kind-dependent byte 2 of a channel block, the reverse of
        ''' importCHSettingFromPacket. The byte is filter 1 or 0, the preheat code, or the LR5049
        ''' display-unit bits; other kinds send 0.
        ''' </summary>
        Friend Function ConvFirmFilterAndPreheat(ByVal a_ch_setting As CHSetting) As Byte
            Select Case Me.ModuleKind
                Case CType([Lib].Define.enumLR5000ModuleKind.LR5051, Integer), _
                     CType([Lib].Define.enumLR5000ModuleKind.LR5061, Integer)

                    Return CType(IIf(a_ch_setting.Filter, 1, 0), Byte)

                Case CType([Lib].Define.enumLR5000ModuleKind.LR5041, Integer), _
                     CType([Lib].Define.enumLR5000ModuleKind.LR5042, Integer), _
                     CType([Lib].Define.enumLR5000ModuleKind.LR5043, Integer)

                    Return CType(a_ch_setting.PreheatSec, Byte)

                Case CType([Lib].Define.enumLR5000ModuleKind.LR5049, Integer)

                    Return CType(a_ch_setting.Scaling.Firm_DispUnit, Byte)

                Case Else
                    Return 0
            End Select


        End Function

#Region "Firmware側データ設定"

        ''' <summary>
        ''' An IntervalSec that is not in the table sends code 0, the 1 s interval, while
        ''' IntervalSec -1 sends &amp;H10.
        ''' </summary>
        Friend ReadOnly Property Firm_Interval As Byte
            Get
                For index As Integer = 0 To UBound(tableIntervalPC2Firm)
                    If CType(tableIntervalPC2Firm(index, 0), Integer) = Me.IntervalSec Then
                        Return CType(tableIntervalPC2Firm(index, 1), Byte)
                    End If
                Next
                Return 0
            End Get
        End Property

        Friend ReadOnly Property Firm_RecordMode() As Byte
            Get
                Return CType(Me.RecMode, Byte)
            End Get
        End Property

        ''' <summary>
        ''' Stop methods 1 and 3 send 1, and every other value sends 0. This matches the
        ''' record-section byte at offset 1, which importFromPacket reads as startmethod and turns
        ''' back into 1 or 3.
        ''' </summary>
        Friend ReadOnly Property Firm_RecordMemory() As Byte
            Get
                Select Case Me.RecStopMethod
                    Case 1, 3
                        Return CType(1, Byte)
                    Case 2
                        Return CType(0, Byte)
                End Select

                Return CType(0, Byte)
            End Get
        End Property

        ''' <summary>
        ''' Inverted, so AutoDispOff True goes out as 0.
        ''' </summary>
        Friend ReadOnly Property Firm_AutoDispOff() As Byte
            Get
                Return CType(IIf(Me.AutoDispOff, 0, 1), Byte)
            End Get
        End Property

        Friend ReadOnly Property Firm_SaveTime() As Byte
            Get
                Return Tool.Integer2Byte(Me.SaveHour)
            End Get
        End Property

        ''' <summary>
        ''' Only reservation time (2) sends 1. Methods 0 and 1 both send 0 here, and method 1 is
        ''' told apart through Firm_RecordStartCommand.
        ''' </summary>
        Friend ReadOnly Property Firm_RecordStartMethod() As Byte
            Get
                If Me.RecStartMethod = 2 Then Return 1
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Inverted like the import, so SaveLastData True goes out as 0.
        ''' </summary>
        Friend ReadOnly Property Firm_SaveStopTimeData() As Byte
            Get
                Return CType(IIf(Me.SaveLastData, 0, 1), Byte)
            End Get
        End Property

        ''' <summary>
        ''' Stop methods 2 and 3 send 1. Combined with Firm_RecordMemory, method 3 becomes the bytes
        ''' 1 and 1, and method 0 becomes 0 and 0.
        ''' </summary>
        Friend ReadOnly Property Firm_StopTimeEnabled() As Byte
            Get
                Select Case Me.RecStopMethod
                    Case 2, 3
                        Return CType(1, Byte)
                    Case Else
                        Return CType(0, Byte)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Sends 1 only for start method 1; this is the byte importFromPacket reads at offset 11 of
        ''' the start/stop section.
        ''' </summary>
        Friend ReadOnly Property Firm_RecordStartCommand() As Byte
            Get
                Return CType(IIf(RecStartMethod = 1, 1, 0), Byte)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Refreshes the raw alarm thresholds of both channels, so _HiADData and _LoADData match
        ''' after limits, scaling or ranges change.
        ''' </summary>
        Public Sub CalcAlarmInternalData()
            calcAlarmInternalDataSub(CH1)
            calcAlarmInternalDataSub(CH2)
        End Sub

        ''' <summary>
        ''' Converts a channel's display-unit alarm limits into raw AD codes. The high code is the
        ''' rounded code of HiLimt. The low code is the rounded code of LoLimit, moved one step when
        ''' that code does not read back exactly as the limit. A disabled alarm clears both selector
        ''' flags and leaves the stored codes as they were, while an enabled one sets both flags.
        ''' </summary>
        Private Sub calcAlarmInternalDataSub(ByRef ch As CHSetting)
            Dim xi As Short
            Dim yf As Single
            Debug.Print("----  calcAlarmInternalDataSub  ----")
            Debug.Print("---- 上限値 = " & ch.Alarm.HiLimt.ToString() & " 下限値 = " & ch.Alarm.LoLimit.ToString())
            Debug.Print("---- 測定値指数 = " & ch.AD_Exp.ToString())
            If Not ch.Alarm.Enabled Then
                ch.Alarm.EnabledHiLimit = False
                ch.Alarm.EnabledLoLimit = False
                Exit Sub
            Else
                ch.Alarm.EnabledHiLimit = True
                ch.Alarm.EnabledLoLimit = True
            End If

            '' アラーム上下偏極設定
            If Not ch.Scaling.Enabeled Then
                ' Polarity is 0 without scaling or with a positive A, and 1 when A is zero or
                ' negative. A negative slope makes a higher value map to a lower raw code.
                ch.Alarm._AlarmPolar = 0
            ElseIf ch.Scaling.A > 0 Then
                ch.Alarm._AlarmPolar = 0
            Else
                ch.Alarm._AlarmPolar = 1
            End If

            ' A slope of zero has no inverse, so it goes straight to the error codes,
            ' Short.MaxValue high and Short.MinValue low. The same codes are used when a limit's
            ' code does not fit a Short or the low code overflows when stepped.
            If ch.Scaling.Enabeled And ch.Scaling.A = 0 Then GoTo ERR_ALARM_SETTING

            Debug.Print("--- 係数A = " & ch.Scaling.A.ToString & " B = " & ch.Scaling.B.ToString)
            '' Xi  と Yf を求める
            If Not calcAlarmXiYf(ch, ch.Alarm.HiLimt, xi, yf) Then GoTo ERR_ALARM_SETTING
            Debug.Print("--- Xi = " & xi.ToString() & " Yf = " & yf.ToString())
            ch.Alarm._HiADData = xi

            '' Xi  と Yf を求める
            Dim loXi As Short   '　下限アラーム用Xi
            Dim loValue As Single    ' 下限値

            ' The low limit reuses xi and yf. loValue puts LoLimit into the same units as yf by
            ' multiplying it by 10^Exp or 10^DispExp.
            If Not calcAlarmXiYf(ch, ch.Alarm.LoLimit, xi, yf) Then GoTo ERR_ALARM_SETTING

            '' 下限Xiの設定
            ' 下限：Yf と 下限値と比較２回目調整値
            If ch.Scaling.Enabeled Then
                loValue = CType(ch.Alarm.LoLimit * 10 ^ (ch.Scaling.Exp), Single)
            Else
                loValue = CType(ch.Alarm.LoLimit * 10 ^ (ch.DispExp), Single)
            End If

            ' An exact match keeps the code; otherwise the code steps by one, up without scaling
            ' or with a positive A, down with a negative A. For LR5001 with DP 1, a low limit of
            ' 25.3 gives code 253 and keeps it. A limit of 25.34 also rounds to 253, but it reads
            ' back as 25.3 and so becomes 254.
            If loValue = yf Then
                loXi = xi
            Else
                ' xi + 1 or xi − 1 outside the Short range throws on conversion, which sends the
                ' channel to the error codes.
                Try
                    If ch.Scaling.Enabeled Then
                        If ch.Scaling.A > 0 Then
                            loXi = CType(xi + 1, Short)
                        Else
                            loXi = CType(xi - 1, Short)
                        End If
                    Else
                        loXi = CType(xi + 1, Short)
                    End If

                Catch ex As Exception
                    GoTo ERR_ALARM_SETTING
                End Try
            End If
            ch.Alarm._LoADData = loXi
            Debug.Print("--- Hi = " & ch.Alarm._HiADData.ToString & " Lo = " & ch.Alarm._LoADData.ToString)
            Exit Sub

ERR_ALARM_SETTING:
            ch.Alarm._HiADData = Short.MaxValue
            ch.Alarm._LoADData = Short.MinValue

        End Sub

        ''' <summary>
        ''' Converts one alarm limit into a raw measurement code (Xi) and the value that code
        ''' reads back as (Yf). Without scaling: Xi = round(limit × 10^DispDP_Point) and Yf = Xi
        ''' × 10^AD_Exp. For LR5001 (DP 1, AD_Exp -1) a limit of 25.3 gives Xi 253 and Yf 25.3.
        ''' With scaling: Xi = round((limit − B) × 10^(Exp − AD_Exp) / A) and Yf = A × Xi ×
        ''' 10^AD_Exp + B × 10^Exp. For example A 2, B 1, Exp 0, AD_Exp -1 and limit 11 give Xi 50
        ''' and Yf 11. Returns False when the code does not fit a Short, because the conversion then
        ''' throws.
        ''' </summary>
        Private Function calcAlarmXiYf(ByVal ch As CHSetting, _
                                       ByVal limit As Single, _
                                       ByRef a_Xi As Short, _
                                       ByRef a_Yf As Single) As Boolean
            Try
                If ch.Scaling.Enabeled Then
                    ' Math.Round rounds halves to the even neighbour, so 252.5 gives 252 and 253.5
                    ' gives 254. A result outside the Short range throws, and the function returns
                    ' False.
                    a_Xi = CType(Math.Round((limit - ch.Scaling.B) * 10 ^ (ch.Scaling.Exp - ch.AD_Exp) / ch.Scaling.A),
                                 Short)
                    a_Yf = CType((ch.Scaling.A * (a_Xi * 10 ^ ch.AD_Exp) + ch.Scaling.B * 10 ^ ch.Scaling.Exp), Single)
                Else
                    a_Xi = CType(Math.Round(limit * 10 ^ ch.DispDP_Point), Short)
                    a_Yf = CType(a_Xi * 10 ^ ch.AD_Exp, Single)
                End If

                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Counts record items: one per enabled channel, times four when RecMode is 1, so both
        ''' channels in statistics mode give 8. Conv2RecIniFile multiplies by four for any non-zero
        ''' RecMode, not only 1.
        ''' </summary>
        Public ReadOnly Property MeasItemCount() As Integer
            Get
                Dim ret As Integer = 0
                If CH1.Enabled Then ret = 1
                If CH2.Enabled Then ret += 1
                If RecMode = 1 Then ret *= 4
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Size of the record-file header, and size of each item record that follows it in
        ''' Conv2RecIniFile.
        ''' </summary>
        Private Const REC_INI_HEADER_BYTES As Integer = 78
        Private Const REC_INI_CH_INFO_BYTES As Integer = 88

        ''' <summary>本体設定から記録ファイルを作成する</summary>
        ''' <param name="a_Version">記録データのVERSIONを指定</param>
        ''' <param name="a_StartDate">計測開始時刻を記録したいTime_t値</param>
        ''' <param name="a_StopDate">計測終了時刻を記録したいTime_t値</param>
        Public Function Conv2RecIniFile(ByVal a_Version As UInt16, ByVal a_StartDate As DateTime, ByVal a_StopDate As DateTime) As Byte()
            ' Header layout: version at 0, module name at 2 to 13, serial digits from 14 and
            ' comment from 26. The start and stop times go at 68 and 72, the item count at 76 and
            ' 77, then one 88-byte record per item. Both channels in statistics mode give 8 items
            ' and a buffer of 78 + 8 × 88 = 782 bytes. Bytes that are not written stay zero from
            ' the array allocation.
            Dim meas_item_count As UInt16 = 0
            If Me.CH1.Enabled Then meas_item_count += CType(1, UInt16)
            If Me.CH2.Enabled Then meas_item_count += CType(1, UInt16)
            If Me.RecMode <> 0 Then meas_item_count *= CType(4, UInt16)

            Dim buf_size As Integer = REC_INI_HEADER_BYTES + REC_INI_CH_INFO_BYTES * meas_item_count
            Dim ret((buf_size) - 1) As Byte

            '' バージョン(2byte)
            ret(0) = CType(a_Version Mod 256, Byte)
            ret(1) = CType(a_Version \ 256, Byte)

            '' モジュール名
            Dim name_bytes() As Byte = Define.GetModuleNameBytes(CType(Me.ModuleKind, Define.enumLR5000ModuleKind))
            ' Copies exactly 12 bytes, so GetModuleNameBytes has to return at least 12.
            System.Buffer.BlockCopy(name_bytes, 0, ret, 2, 12)

            '' シリアル
            Dim dst_str As String = CType(Me.SerialNumber, String)
            Dim enc_asc As System.Text.ASCIIEncoding = New ASCIIEncoding()
            Dim bufBuffer() As Byte = enc_asc.GetBytes(dst_str)
            enc_asc = Nothing
            System.Buffer.BlockCopy(bufBuffer, 0, ret, 14, bufBuffer.Length)

            '' コメント
            Dim bufComment() As Byte = Tool.SJIS_Encording.GetBytes(Me.ModuleComment)
            System.Buffer.BlockCopy(bufComment, 0, ret, 26, bufComment.Length)

            '' 計測開始時刻
            Dim bufTime() As Byte = System.BitConverter.GetBytes(Tool.To2300Time(a_StartDate))
            System.Buffer.BlockCopy(bufTime, 0, ret, 68, bufTime.Length)

            '' 計測終了時刻
            bufTime = System.BitConverter.GetBytes(Tool.To2300Time(a_StopDate))
            System.Buffer.BlockCopy(bufTime, 0, ret, 72, bufTime.Length)

            '' 項目数
            Dim bufItemNum() As Byte = System.BitConverter.GetBytes(meas_item_count)
            System.Buffer.BlockCopy(bufItemNum, 0, ret, 76, bufItemNum.Length)
            Dim offset As Integer = REC_INI_HEADER_BYTES ' ヘッダ終了

            ' itemNumber and offset are passed ByRef, so CH2's records follow CH1's. In statistics
            ' mode CH1 writes items 1 to 4 at bytes 78 to 429, and CH2 writes items 5 to 8 from
            ' byte 430. With CH1 disabled, CH2 starts at item 1 and byte 78.
            Dim itemNumber As UInt16 = 1
            If Me.CH1.Enabled Then
                ' Refreshing the range first makes the decimal point, exponent and unit written
                ' below match the current kind and range.
                Me.CH1.InitRangeSetting(CType(Me.ModuleKind, Define.enumLR5000ModuleKind), Me.CH1.Range)
                conv2IniCHHeader(ret, offset, itemNumber, Me.CH1, Me.CH1_Comment)
            End If

            If Me.CH2.Enabled Then
                Me.CH2.InitRangeSetting(CType(Me.ModuleKind, Define.enumLR5000ModuleKind), Me.CH2.Range)
                conv2IniCHHeader(ret, offset, itemNumber, Me.CH2, Me.CH2_Comment)
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Writes one 88-byte item record per record item for a channel, four in statistics mode,
        ''' all with the same settings except byte 44. Multi-byte numbers are written low byte
        ''' first, except the two bytes at 42 and 43.
        ''' </summary>
        Private Sub conv2IniCHHeader(ByVal buf() As Byte, _
                                     ByRef offset As Integer, _
                                     ByRef itemNumber As UInt16, _
                                     ByVal a_ch_setting As CHSetting, _
                                     ByVal a_ch_comment As String)
            If Not a_ch_setting.Enabled Then Exit Sub

            Dim meas_count As UInt16 = CType(IIf(Me.RecMode = 0, 1, 4), UInt16)

            For index As Integer = 0 To meas_count - 1
                '' 項目番号
                Dim bufValue() As Byte = System.BitConverter.GetBytes(itemNumber)
                ' The item number takes two bytes, followed by three 16-bit fields holding 4, 1
                ' and 4, each written low byte first.
                System.Buffer.BlockCopy(bufValue, 0, buf, offset, 2)
                buf(offset + 3) = 0
                buf(offset + 2) = 4

                buf(offset + 5) = 0
                buf(offset + 4) = 1

                buf(offset + 7) = 0
                buf(offset + 6) = 4

                '' 小数点位置、表示指数

                If Not a_ch_setting.Scaling.Enabeled Then
                    ' The decimal point goes at +8 and the exponent at +10 as 16-bit values. They
                    ' come from the scaling settings when scaling is on, so the file matches the
                    ' values shown.
                    bufValue = System.BitConverter.GetBytes(CType(a_ch_setting.DispDP_Point, Short))
                Else
                    bufValue = System.BitConverter.GetBytes(CType(a_ch_setting.Scaling.DpPoint, Short))
                End If
                System.Buffer.BlockCopy(bufValue, 0, buf, offset + 8, 2)

                If Not a_ch_setting.Scaling.Enabeled Then
                    bufValue = System.BitConverter.GetBytes(CType(a_ch_setting.DispExp, Short))
                Else
                    bufValue = System.BitConverter.GetBytes(CType(a_ch_setting.Scaling.Exp, Short))
                End If
                System.Buffer.BlockCopy(bufValue, 0, buf, offset + 10, 2)
                ' 単位
                Dim unit_name As String = CType(IIf(a_ch_setting.Scaling.Enabeled,
                                                    a_ch_setting.Scaling.UnitString,
                                                    a_ch_setting.UnitString),
                                                String)
                bufValue = Tool.SJIS_Encording.GetBytes(unit_name)
                System.Buffer.BlockCopy(bufValue, 0, buf, offset + 12, bufValue.Length)

                '' アラーム設定
                Dim lo_value As Single = Single.NaN
                Dim hi_value As Single = Single.NaN
                If a_ch_setting.Alarm.Enabled Then
                    lo_value = a_ch_setting.Alarm.LoLimit
                    hi_value = a_ch_setting.Alarm.HiLimt
                End If
                Dim bf() As Byte = New Byte(3) {}
                bf = BitConverter.GetBytes(lo_value)
                System.Buffer.BlockCopy(bf, 0, buf, offset + 34, 4)
                bf = BitConverter.GetBytes(hi_value)
                System.Buffer.BlockCopy(bf, 0, buf, offset + 38, 4)


                '' 手入力時の単位
                If Not a_ch_setting.Scaling.Enabeled Then
                    Const To_A_V As Short = 0
                    buf(offset + 43) = CType(To_A_V And &HFF, Byte)
                    buf(offset + 42) = CType((To_A_V >> 8) And &HFF, Byte)
                Else
                    Const To_percent As Short = &HFFFFS
                    buf(offset + 43) = CType(To_percent And &HFF, Byte)
                    buf(offset + 42) = CType((To_percent >> 8) And &HFF, Byte)
                End If

                ' Byte 44 numbers the records of one channel: 3 for the first, then 1, 2 and 0 for
                ' the other three in statistics mode. In instantaneous mode the single record gets
                ' 3.
                buf(offset + 45) = 0
                Select Case index
                    Case 0
                        buf(offset + 44) = 3
                    Case 1
                        buf(offset + 44) = 1
                    Case 2
                        buf(offset + 44) = 2
                    Case Else
                        buf(offset + 44) = 0
                End Select

                '' アイテムコメント
                Dim bufComment() As Byte = Tool.SJIS_Encording.GetBytes(a_ch_comment)
                ' The channel comment starts at +46.
                System.Buffer.BlockCopy(bufComment, 0, buf, offset + 46, bufComment.Length)

                ' Advancing the ByRef counters here is what positions the next record and the next
                ' channel.
                itemNumber += CType(1, UInt16)
                offset += REC_INI_CH_INFO_BYTES
            Next
        End Sub

        ''' <summary>
        ''' Drops the seconds of a time value. Tool.ToDate turns it into a DateTime, which is
        ''' printed to minute precision and parsed again, so 12:34:56 becomes 12:34:00, and
        ''' Tool.To2300Time converts it back. Both the print and the parse use the invariant
        ''' culture, so the text round trip does not depend on the machine's locale.
        ''' </summary>
        Public Function CutSeconds(ByVal a_time As Integer) As Integer
            Dim dt As DateTime = [Lib].Tool.ToDate(a_time)

            Const format As String = "yyyy-MM-dd HH:mm"
            Dim svalue As String = dt.ToString(format, System.Globalization.CultureInfo.InvariantCulture)

            dt = Convert.ToDateTime(svalue, System.Globalization.CultureInfo.InvariantCulture)

            Return CType(Tool.To2300Time(dt), Integer)
        End Function

        ''' <summary>
        ''' Same decoding as ImportFromAllSettingPacket, but at a caller-given offset. ModuleKind is
        ''' not taken from the buffer, so it has to be set before the call.
        ''' </summary>
        Public Function ImportFromLR5092SettingFile(ByVal buf() As Byte, ByVal offset As Integer) As Boolean
            Try
                importFromPacket(buf, offset)
            Catch ex As Exception
                Return False
            End Try

            Return True
        End Function

    End Class

    ''' <summary>LR5000CHセッティングクラス</summary>
    Public Class CHSetting
        ''' <summary>
        ''' Holds one channel's enable flag, range, display digits, scaling and alarm. Init leaves
        ''' Enabled, the exponents and UnitString as they were, so the kind-specific values come
        ''' from InitRangeSetting.
        ''' </summary>
        Public Enabled As Boolean = False
        ''' <summary>
        ''' InitRangeSetting uses this number to give LR5001 channel 1 the ℃ unit and other channels
        ''' the % unit.
        ''' </summary>
        Public _chNumber As Integer

        Public Scaling As New ScalingSetting()
        Public Alarm As New AlarmSetting()

        ''' <summary>レンジ バッテリーは0以下</summary>
        Public Range As Integer
        ''' <summary>Preheat LR5011_5021</summary>
        Public PreheatSec As Integer

        Public Filter As Boolean
        Public UnitString As String

        Public Sub New(ByVal a_ch_number As Integer)
            Me._chNumber = a_ch_number
            Me.Init()
        End Sub
        Public Sub Init()
            Me.Scaling.Init()
            Me.Alarm.Init()
            Me.Range = 0
            Me.PreheatSec = 0
            Me.Filter = False
        End Sub

        ''' <summary>
        ''' AD_Exp is the power of ten that turns a raw code into the base unit, and
        ''' InitRangeSetting sets it to DispExp − DispDP_Point. For LR5041 (DP 2, DispExp -3) it is
        ''' -5, so raw 1234 is 0.01234 V and is shown as 12.34 with exponent -3.
        ''' </summary>
        Public AD_Exp As SByte
        Public DispDP_Point As SByte
        Public DispExp As SByte
        ''' <summary>
        ''' Sets the decimal places, display exponent and unit from the module kind and range. A
        ''' kind not listed keeps the earlier digits and unit, but AD_Exp is still recomputed from
        ''' them.
        ''' </summary>
        Public Sub InitRangeSetting(ByVal a_moduleKind As [Lib].Define.enumLR5000ModuleKind, ByVal a_range As Integer)
            Me.Range = a_range
            Select Case a_moduleKind
                Case [Lib].Define.enumLR5000ModuleKind.LR5001
                    Me.DispDP_Point = 1
                    Me.DispExp = 0
                    Me.UnitString = CType(IIf(Me._chNumber = 1, "℃", "%"), String)
                Case [Lib].Define.enumLR5000ModuleKind.LR5011
                    Me.DispDP_Point = 1
                    Me.DispExp = 0
                    Me.UnitString = "℃"
                Case [Lib].Define.enumLR5000ModuleKind.LR5021
                    Select Case a_range
                        Case 0
                            Me.DispDP_Point = 0
                        Case Else
                            Me.DispDP_Point = 1
                    End Select
                    Me.DispExp = 0
                    Me.UnitString = "℃"
                Case [Lib].Define.enumLR5000ModuleKind.LR5031
                    Me.DispDP_Point = 2
                    Me.DispExp = -3
                    Me.UnitString = "A"
                Case [Lib].Define.enumLR5000ModuleKind.LR5041
                    Me.DispDP_Point = 2
                    Me.DispExp = -3
                    Me.UnitString = "V"
                Case [Lib].Define.enumLR5000ModuleKind.LR5042
                    Me.DispDP_Point = 3
                    Me.DispExp = 0
                    Me.UnitString = "V"
                Case [Lib].Define.enumLR5000ModuleKind.LR5043
                    Me.DispDP_Point = 2
                    Me.DispExp = 0
                    Me.UnitString = "V"
                Case [Lib].Define.enumLR5000ModuleKind.LR5051
                    ' LR5051 range 0 shows one decimal with exponent -3. Ranges 1 and 2 show three
                    ' decimals, 3 and 4 show two, 5 shows one, and 6 or any other code shows none.
                    Select Case a_range
                        Case 0
                            Me.DispDP_Point = 1
                            Me.DispExp = -3
                        Case 1, _
                             2
                            Me.DispDP_Point = 3
                            Me.DispExp = 0
                        Case 3, _
                             4
                            Me.DispDP_Point = 2
                            Me.DispExp = 0
                        Case 5
                            Me.DispDP_Point = 1
                            Me.DispExp = 0
                        Case Else
                            Me.DispDP_Point = 0
                            Me.DispExp = 0
                    End Select
                    Me.UnitString = "A"
                Case [Lib].Define.enumLR5000ModuleKind.LR5061
                    Me.DispDP_Point = 0
                    Me.DispExp = 0
                    Me.UnitString = ""
                Case [Lib].Define.enumLR5000ModuleKind.LR5049
                    Select Case a_range
                        Case 0
                            ''5V
                            Me.DispDP_Point = 2
                            Me.DispExp = -3
                        Case 1
                            ''2.5V
                            Me.DispDP_Point = 1
                            Me.DispExp = -3
                        Case 2
                            ''10V
                            Me.DispDP_Point = 3
                            Me.DispExp = 0
                        Case 3
                            ''30V
                            Me.DispDP_Point = 2
                            Me.DispExp = 0
                        Case Else
                            Me.DispDP_Point = 1
                            Me.DispExp = 0
                    End Select

                    Me.UnitString = "V"
            End Select
            ' For LR5051 range 0 this is -3 − 1 = -4, so raw 5000 is 0.5 A and displays as 500.0
            ' with exponent -3.
            Me.AD_Exp = CType(Me.DispExp - Me.DispDP_Point, SByte)

        End Sub


        ''' <summary>
        ''' Returns the value in base units: raw × 10^AD_Exp, or with scaling A × that + B × 10^Exp.
        ''' For LR5001, raw 253 gives 25.3, and with scaling A 2, B 1, Exp 0 it gives 51.6. Sentinel
        ''' codes return their marker value with a status other than NONE.
        ''' </summary>
        Public Function ConvADData2MeasSingle(ByVal a_AD_data As Short, ByRef meas_data_status As Define.MEAS_DATA_STATUS) As Single

            Dim meas_data As Single

            meas_data_status = checkADDataStatus(a_AD_data, meas_data)
            If meas_data_status <> Define.MEAS_DATA_STATUS.NONE Then Return meas_data

            If Not Me.Scaling.Enabeled Then
                meas_data = CType(meas_data * 10 ^ Me.AD_Exp, Single)
            Else
                meas_data = CType(meas_data * 10 ^ Me.AD_Exp * Me.Scaling.A, Single)
                meas_data = CType(meas_data + Me.Scaling.B * (10 ^ (Me.Scaling.Exp)), Single)
            End If

            Return meas_data
        End Function

        ''' <summary>
        ''' Returns the value in display units. Without scaling it is raw × 10^-DispDP_Point, so
        ''' LR5041 raw 1234 gives 12.34. With scaling it is raw × 10^(AD_Exp − Exp) × A + B, where B
        ''' is the stored value already divided by 10^Exp.
        ''' </summary>
        Public Function ConvADData2DispSingle(ByVal a_AD_data As Short, ByRef meas_data_status As Define.MEAS_DATA_STATUS) As Single

            Dim dp_point As Integer
            Dim meas_data As Single

            meas_data_status = checkADDataStatus(a_AD_data, meas_data)
            If meas_data_status <> Define.MEAS_DATA_STATUS.NONE Then Return meas_data

            If Not Me.Scaling.Enabeled Then
                meas_data = CType(meas_data * 10 ^ (-1 * Me.DispDP_Point), Single)
                dp_point = Me.DispDP_Point
            Else
                meas_data = CType(meas_data * 10 ^ (Me.AD_Exp - Me.Scaling.Exp) * Me.Scaling.A, Single)
                meas_data += Me.Scaling.B
                dp_point = Me.Scaling.DpPoint
            End If

            Return (meas_data)

        End Function

        ''' <summary>
        ''' Maps each sentinel code from Define to its own Single marker: NaN, positive infinity,
        ''' Single.MaxValue, Single.MinValue or negative infinity. A caller keeping only the value
        ''' can still tell them apart. Any other code comes back as its plain number with status
        ''' NONE.
        ''' </summary>
        Private Function checkADDataStatus(ByVal a_AD_data As Short, ByRef meas_data As Single) As Define.MEAS_DATA_STATUS
            Select Case a_AD_data
                Case Define.AD_DATA_NO_DATA
                    meas_data = Single.NaN
                    Return Define.MEAS_DATA_STATUS.NO_DATA
                Case Define.AD_DATA_SYSTEM_ERROR
                    meas_data = Single.PositiveInfinity
                    Return Define.MEAS_DATA_STATUS.SYSTEM_ERROR
                Case Define.AD_DATA_OVER_FLOW  ''LR5000の最大は9999だけど
                    meas_data = Single.MaxValue
                    Return Define.MEAS_DATA_STATUS.OVER_FLOW
                Case Define.AD_DATA_UNDER_FLOW
                    meas_data = Single.MinValue
                    Return Define.MEAS_DATA_STATUS.UNDER_FLOW
                Case Define.AD_DATA_CONV_ERROR
                    meas_data = Single.NegativeInfinity
                    Return Define.MEAS_DATA_STATUS.CONV_ERROR
                Case Else
                    meas_data = CType(a_AD_data, Single)
            End Select

            Return Define.MEAS_DATA_STATUS.NONE
        End Function

        ''' <summary>
        ''' Formats a raw code for display. Sentinel codes give fixed labels; other codes go through
        ''' ConvADData2DispSingle and are then formatted with fixed or magnitude-chosen decimals.
        ''' </summary>
        Public Function ConvADData2DispString(ByVal a_AD_data As Short, ByRef meas_data_status As Define.MEAS_DATA_STATUS) As String
            meas_data_status = Define.MEAS_DATA_STATUS.NONE

            Select Case a_AD_data
                Case Define.AD_DATA_NO_DATA
                    meas_data_status = Define.MEAS_DATA_STATUS.NO_DATA
                    Return "欠落"
                Case Define.AD_DATA_SYSTEM_ERROR
                    meas_data_status = Define.MEAS_DATA_STATUS.SYSTEM_ERROR
                    Return "測定値異常"
                Case Define.AD_DATA_OVER_FLOW
                    meas_data_status = Define.MEAS_DATA_STATUS.OVER_FLOW
                    Return "OF"
                Case Define.AD_DATA_UNDER_FLOW
                    meas_data_status = Define.MEAS_DATA_STATUS.UNDER_FLOW
                    Return "UF"
                Case Define.AD_DATA_CONV_ERROR
                    meas_data_status = Define.MEAS_DATA_STATUS.CONV_ERROR
                    Return "演算値異常"
                Case Else
                    Dim ret As String = ""
                    Dim fmt As String
                    Dim fltLimitValue As Single = Single.MaxValue

                    Dim meas_data As Single
                    meas_data = CType(a_AD_data, Single)

                    meas_data = Me.ConvADData2DispSingle(a_AD_data, meas_data_status)

                    Dim dp_point As Integer
                    If Not Me.Scaling.Enabeled Then
                        dp_point = Me.DispDP_Point
                    Else
                        dp_point = Me.Scaling.DpPoint
                    End If

                    ' Fixed decimals apply without scaling, or with a scaling DpPoint other than
                    ' -1, the default from ScalingSetting.Init. A DpPoint of -1 takes the
                    ' magnitude branch below.
                    If Not Me.Scaling.Enabeled OrElse Me.Scaling.DpPoint <> -1 Then
                        ' Adds 4 × 10^-(dp+1) away from zero before formatting, so with dp 0 a
                        ' value of 12.2 becomes 12.6 and prints as "13".
                        If a_AD_data < 0 Then
                            meas_data = CType(meas_data - (10 ^ ((-1 * (dp_point + 1))) * 4), Single)
                        Else
                            meas_data = CType(meas_data + (10 ^ ((-1 * (dp_point + 1))) * 4), Single)
                        End If

                        ' Picks the pattern for 0 to 3 decimals and a limit just under the largest
                        ' four-digit reading. With dp 2, 150 is clamped to 99.994 and prints as
                        ' "99.99". Other dp values use the integer pattern.
                        Select Case dp_point
                            Case 0
                                fmt = "###0"
                                fltLimitValue = CType(IIf(meas_data >= 0, 9999.4, -9999.4), Single)
                            Case 1
                                fmt = "##0.0"
                                fltLimitValue = CType(IIf(meas_data >= 0, 999.94, -999.94), Single)
                            Case 2
                                fmt = "#0.00"
                                fltLimitValue = CType(IIf(meas_data >= 0, 99.994, -99.994), Single)
                            Case 3
                                fmt = "0.000"
                                fltLimitValue = CType(IIf(meas_data >= 0, 9.9994, -9.9994), Single)

                            Case Else
                                fmt = "###0"
                                fltLimitValue = CType(IIf(meas_data >= 0, 9999.4, -9999.4), Single)
                        End Select

                        ' Clamps toward the limit of the same sign, so negative values stop at
                        ' -9999.4, -999.94 and so on.
                        If meas_data < 0 Then
                            If meas_data < fltLimitValue Then meas_data = fltLimitValue
                        Else
                            If meas_data > fltLimitValue Then meas_data = fltLimitValue
                        End If

                    Else
                        ' Values beyond ±9999.4 return "9999" or "-9999". Otherwise positive
                        ' values get three decimals below 10, two below 100, one below 1000 and
                        ' none below 10000, so 56.789 prints as "56.79". Values between -10 and 0
                        ' get three decimals.
                        Const fltPositiveBorder As Double = 9999.4
                        Const fltNegativeBorder As Double = -9999.4

                        ''3276.7
                        ''指数で補正して、-327.6 . . . +0として、"-0.000"と表示される場合は表示形式を0.000にする・

                        If fltPositiveBorder < meas_data Then Return "9999"
                        If meas_data < fltNegativeBorder Then Return "-9999"

                        If 0 <= meas_data And meas_data < 10 Then
                            fmt = "0.000"
                        ElseIf 10 <= meas_data And meas_data < 100 Then
                            fmt = "#0.00"
                        ElseIf 100 <= meas_data And meas_data < 1000 Then
                            fmt = "##0.0"
                        ElseIf 1000 <= meas_data And meas_data < 10000 Then
                            fmt = "###0"
                        ElseIf -10 < meas_data And meas_data < 0 Then
                            fmt = "0.000"
                        ElseIf -100 < meas_data And meas_data <= 10 Then
                            fmt = "#0.00"
                        ElseIf -1000 < meas_data And meas_data <= 100 Then
                            fmt = "##0.0"
                        ElseIf -10000 < meas_data And meas_data <= 1000 Then
                            fmt = "###0"
                        Else
                            fmt = "###0"
                        End If
                    End If

                    ' Single.ToString with a pattern uses the current culture's decimal separator.
                    ret = meas_data.ToString(fmt)
                    Return ret
            End Select

        End Function

#Region "Firmware側データ設定"
        ''' <summary>
        ''' Inverted for the firmware, so 0 means enabled, matching the import.
        ''' </summary>
        Public ReadOnly Property Firm_Enabled() As Byte
            Get
                Return CType(IIf(Me.Enabled, 0, 1), Byte)
            End Get
        End Property

        ''' <summary>
        ''' Converts the display-unit limit back to packet units, the reverse of the import: with
        ''' DispExp -3, a limit of 2.5 becomes 0.0025.
        ''' </summary>
        Public ReadOnly Property Firm_AlarmLoLimit() As Single
            Get
                If Me.Scaling.Enabeled Then
                    Return CType(Me.Alarm.LoLimit * 10 ^ (Me.Scaling.Exp), Single)
                Else
                    Return CType(Me.Alarm.LoLimit * 10 ^ (Me.DispExp), Single)
                End If
            End Get
        End Property

        Public ReadOnly Property Firm_AlarmHiLimit() As Single
            Get
                If Me.Scaling.Enabeled Then
                    Return CType(Me.Alarm.HiLimt * 10 ^ (Me.Scaling.Exp), Single)
                Else
                    Return CType(Me.Alarm.HiLimt * 10 ^ (Me.DispExp), Single)
                End If
            End Get
        End Property
#End Region

    End Class

    ''' <summary>
    ''' A linear map y = A·x + B with its own decimal point, exponent and unit. B is stored already
    ''' divided by 10^Exp.
    ''' </summary>
    Public Class ScalingSetting
        Public Enabeled As Boolean
        Public A As Single
        Public B As Single
        Public Exp As Integer
        Public UnitString As String
        Public DpPoint As Integer

        Public SettingMethod_Example As Boolean
        Public SourceData1 As Single
        Public SourceData2 As Single
        Public DestinationData1 As Single
        Public DestinationData2 As Single


        Public Sub New()
            Init()
        End Sub
        ''' <summary>
        ''' The defaults give an identity map, A 1 and B 0. DpPoint -1 selects magnitude-based
        ''' display, and the reference points are (0, 0) and (100, 100).
        ''' </summary>
        Public Sub Init()
            Me.Enabeled = False
            Me.A = 1.0F
            Me.B = 0.0F
            Me.Exp = 0
            Me.UnitString = ""
            Me.DpPoint = -1

            Me.SettingMethod_Example = True
            Me.SourceData1 = 0.0F
            Me.DestinationData1 = 0.0F
            Me.SourceData2 = 100.0F
            Me.DestinationData2 = 100.0F

            '' 単位設定
            Me.DispUnit_A = False
            Me.DispUnit_Degree = False
            Me.DispUnit_m = False
            Me.DispUnit_Percent = False
            Me.DispUnit_V = False

        End Sub

        ''' <summary>
        ''' B in packet units: B 1.5 with Exp 3 gives 1500.
        ''' </summary>
        Public ReadOnly Property B_abs() As Single
            Get
                Return CType(Me.B * (10 ^ Me.Exp), Single)
            End Get
        End Property

        ''' <summary>
        ''' One bit per unit flag, packed and unpacked by Firm_DispUnit.
        ''' </summary>
        <Flags()> Private Enum _settingUnitBit As Byte
            Disp_A = 1I
            Disp_V = 2I
            Disp_Percent = 4I
            Disp_Degree = 8I
            Disp_m = 16I
        End Enum

#Region "Firmware側データ設定"
        Public ReadOnly Property Firm_Enabled() As Byte
            Get
                Return CType(IIf(Me.Enabeled, 1, 0), Byte)
            End Get
        End Property

        Public ReadOnly Property Firm_DpPoint() As Byte
            Get
                Return Tool.Integer2Byte(Me.DpPoint)
            End Get
        End Property

        Public ReadOnly Property Firm_Exp() As Byte
            Get
                Return Tool.Integer2Byte(Me.Exp)
            End Get
        End Property

        Public ReadOnly Property Firm_ImputMethod() As Byte
            Get
                Return CType(IIf(Me.SettingMethod_Example, 1, 0), Byte)
            End Get
        End Property

        ''' <summary>
        ''' Packs the five unit flags into a bit set, A 1, V 2, % 4, degree 8 and m 16, so V with %
        ''' gives 6. The setter clears all flags first, so bits that are absent switch off and bits
        ''' other than these five are ignored.
        ''' </summary>
        Public Property Firm_DispUnit() As Byte
            Get
                Dim db As Byte = 0

                If Me.DispUnit_A Then db = CType(db Or _settingUnitBit.Disp_A, Byte)
                If Me.DispUnit_V Then db = CType(db Or _settingUnitBit.Disp_V, Byte)
                If Me.DispUnit_Percent Then db = CType(db Or _settingUnitBit.Disp_Percent, Byte)
                If Me.DispUnit_Degree Then db = CType(db Or _settingUnitBit.Disp_Degree, Byte)
                If Me.DispUnit_m Then db = CType(db Or _settingUnitBit.Disp_m, Byte)

                Return db
            End Get
            Set(ByVal value As Byte)
                Me.DispUnit_A = False
                Me.DispUnit_Degree = False
                Me.DispUnit_m = False
                Me.DispUnit_Percent = False
                Me.DispUnit_V = False

                If (value And _settingUnitBit.Disp_A) <> 0 Then Me.DispUnit_A = True
                If (value And _settingUnitBit.Disp_V) <> 0 Then Me.DispUnit_V = True
                If (value And _settingUnitBit.Disp_Percent) <> 0 Then Me.DispUnit_Percent = True
                If (value And _settingUnitBit.Disp_Degree) <> 0 Then Me.DispUnit_Degree = True
                If (value And _settingUnitBit.Disp_m) <> 0 Then Me.DispUnit_m = True
            End Set
        End Property
#End Region

        Public DispUnit_A As Boolean
        Public DispUnit_V As Boolean
        Public DispUnit_Percent As Boolean
        Public DispUnit_Degree As Boolean
        Public DispUnit_m As Boolean

    End Class

    ''' <summary>
    ''' Holds the limits in display units and the raw thresholds _HiADData and _LoADData that
    ''' calcAlarmInternalDataSub derives from them. Init resets the flags and limits but not the
    ''' polarity or the raw thresholds.
    ''' </summary>
    Public Class AlarmSetting
        Public Enabled As Boolean
        Public HiLimt As Single
        Public LoLimit As Single
        Public Output As Boolean

        Public EnabledHiLimit As Boolean
        Public EnabledLoLimit As Boolean

        Public _AlarmPolar As Byte
        Public _HiADData As Short
        Public _LoADData As Short

        Public Sub New()
            Init()
        End Sub
        Public Sub Init()

            Me.Enabled = False
            Me.HiLimt = 1.0F
            Me.LoLimit = 0.0F
            Me.EnabledHiLimit = False
            Me.EnabledLoLimit = False
            Me.Output = False

        End Sub
        ''' <summary>
        ''' Encodes the high/low flags as 1, 2 or 3, the same values importCHSettingFromPacket
        ''' decodes; no flag gives 0.
        ''' </summary>
        Public Function GetEnabledHiLo() As Byte
            Dim ret As Byte = 0

            If Me.EnabledHiLimit Then ret = CType(ret Or CType(1, Byte), Byte)
            If Me.EnabledLoLimit Then ret = CType(ret Or CType(2, Byte), Byte)

            Return ret
        End Function

#Region "Firmware側データ設定"
        Public ReadOnly Property Firm_Enabled() As Byte
            Get
                Return CType(IIf(Me.Enabled, 1, 0), Byte)
            End Get
        End Property

        Public ReadOnly Property Firm_EnabledHiLo() As Byte
            Get
                Return Me.GetEnabledHiLo()
            End Get
        End Property

        Public ReadOnly Property Firm_Poler() As Byte
            Get
                Return Me._AlarmPolar
            End Get
        End Property

        Public ReadOnly Property Firm_Output() As Byte
            Get
                Return CType(IIf(Me.Output, 1, 0), Byte)
            End Get
        End Property
#End Region

    End Class

    Public Enum enumLR5000Status As UInt16
        init = 0
        error_occured = 1
        rec_stop = 2
        setting_screen = 3
        rec_wait = 4
        recording = 5
        recording_view_setting = 6
        battery_low = 7
        fact_adjust = 8
        command_rec_wait = 9
        error_value = 10
    End Enum


    Public Class InfoLR5000RecData
        Public RecStatus As enumRecStatus = enumRecStatus._stop

        Public infoRecoedData1 As New InfoRecBase
        Public infoRecoedData2 As New InfoRecBase

    End Class

    Public Enum enumRecStatus As Integer
        _stop = &H0I
        idle = &H1I
        recording = &H2I
    End Enum


    Public Class InfoRecBase

        Public RecordID As Byte = 0

        Public StartTime As UInt32 = 0

        Public FirstDataTime As UInt32 = 0

        Public LastDataTime As UInt32 = 0

        Public RecordTimeCount As UInt32 = 0

        Public CollectedID As UInt32 = 0

        Public CollectedLastTime As UInt32

        Public CollectedTime As UInt32 = 0

    End Class


    ''' <summary>
    ''' Init sets RecordData to an empty array rather than Nothing, so its Length can be read before
    ''' any data is stored.
    ''' </summary>
    Public Class ClassRecvedRecordData
        Public FirstDataDate As Date
        Public FirstDataDate_uInt As UInt32
        Public RecordData() As Short

        Public Sub New()
            Init()
        End Sub

        Public Sub Init()
            Me.FirstDataDate = Nothing
            Me.FirstDataDate_uInt = 0
            ReDim Me.RecordData(-1)
        End Sub

    End Class

    ''' <summary>
    ''' Groups a module's identity and record start with its own settings instance and a list of
    ''' record entries; both Setting and the list are created with each instance.
    ''' </summary>
    Public Class InfoLR5092RecData
        Public ModuleKind As Integer
        Public SerialNumber As Integer
        Public RecordID As Byte
        Public StartTime As UInt32
        Public Setting As New LR5000Settings

        Public CollectedTime As UInt32 = 0

        Public InfoRecoedDataList As New List(Of InfoRecBase)

    End Class

    ''' <summary>
    ''' Values 0 to 2 equal the RecStartMethod codes.
    ''' </summary>
    Public Enum enumStartMethod
        KeyPress = 0
        Command = 1
        ReservedTime = 2
    End Enum

    ''' <summary>
    ''' Values 0 to 3 equal the numeric RecStopMethod codes.
    ''' </summary>
    Public Enum enumStopMethod
        KeyPress = 0
        MemoryFull = 1
        ReservedTime_Endless = 2
        ReservedTime_Onetime = 3
    End Enum

    ''' <summary>
    ''' 設定クラス
    ''' </summary>
    Public Class LR5092BaseSetting

        ''' <summary>
        ''' The Booleans are held in their default-on sense, while the packet word carries bits only
        ''' for the non-default choice, so the defaults from Init give 0. ConvPacketParameter and
        ''' ImportPacket are inverses over bits 1, 4 and 8.
        ''' </summary>
        Public Japanese As Boolean
        Public BacklightON As Boolean
        Public BeepON As Boolean
        Sub New()
            Init()
        End Sub
        Public Sub Init()
            Me.Japanese = True
            Me.BacklightON = True
            Me.BeepON = True
        End Sub

        <Flags()> Private Enum _settingBit As UInt32
            English = &H1UI
            BacklightOFF = &H4UI
            BeepOFF = &H8UI
        End Enum

        ''' <summary>
        ''' English with beep off gives 1 Or 8 = 9; bit 2 is never set.
        ''' </summary>
        Public Function ConvPacketParameter() As UInt32
            Dim ret As UInt32 = 0

            If Not Me.Japanese Then ret = CType(ret Or _settingBit.English, UInt32)
            If Not Me.BacklightON Then ret = CType(ret Or _settingBit.BacklightOFF, UInt32)
            If Not Me.BeepON Then ret = CType(ret Or _settingBit.BeepOFF, UInt32)

            Return ret
        End Function

        ''' <summary>
        ''' Init runs first, so any clear bit leaves its default. The four bytes from a_offset are
        ''' read with BitConverter, and bits other than 1, 4 and 8 are ignored.
        ''' </summary>
        Public Sub ImportPacket(ByVal a_buf() As Byte, ByVal a_offset As Integer)
            Me.Init()

            Dim uData As UInteger = BitConverter.ToUInt32(a_buf, a_offset)
            If (uData And _settingBit.English) <> 0 Then Me.Japanese = False
            If (uData And _settingBit.BacklightOFF) <> 0 Then Me.BacklightON = False
            If (uData And _settingBit.BeepOFF) <> 0 Then Me.BeepON = False

        End Sub

    End Class

    ''' <summary>
    ''' Holds ModuleComment, fSendClosk and two settings references. Neither settings field is
    ''' created here, so both start as Nothing until assigned.
    ''' </summary>
    Public Class LR5092Settings
        Public ModuleComment As String
        Public fSendClosk As Boolean
        Public LR5000Settings As LR5000Settings
        Public SD_LR5000Settings As List(Of LR5000Settings)
    End Class


    Public Enum enumSDCardStatus As Integer
        NOT_EXIST = 0
        EXIST_WRITE_OK
        EXIST_READ_ONLY
        EXIST_UNFORMATTED
    End Enum

End Class
