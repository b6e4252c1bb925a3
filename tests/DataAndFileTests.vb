Imports System.IO
Imports Brilavel.LR5000.Lib.Define
Imports Brilavel.LR5000.Comm.ClassLR5000Info

' Data and file jobs of the Comm part: settings model, module ini image, HLB files, log.
Public Class DataAndFileTests

    ''' <summary>
    ''' Each call makes its own folder, named with a GUID in "N" form (32 hex digits, no hyphens),
    ''' so tests never share files. Nothing here deletes it.
    ''' </summary>
    Private Shared Function tempPath(ByVal name As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "lr5000-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return Path.Combine(dir, name)
    End Function

    <Fact>
    Public Sub InitSetsChannelsOfEachLoggerKindAndTheTablesMapIntervals()
        ' The loop runs over ten logger kinds. CH2 is on only when GetCHCount is 2. RecMode 1
        ' multiplies the item count by four, so a two-channel kind goes from 2 items to 8.
        For Each kind As enumLR5000ModuleKind In {enumLR5000ModuleKind.LR5001, enumLR5000ModuleKind.LR5011, enumLR5000ModuleKind.LR5021,
                                                 enumLR5000ModuleKind.LR5031, enumLR5000ModuleKind.LR5041, enumLR5000ModuleKind.LR5042,
                                                 enumLR5000ModuleKind.LR5043, enumLR5000ModuleKind.LR5051, enumLR5000ModuleKind.LR5061,
                                                 enumLR5000ModuleKind.LR5049}
            Dim s As New LR5000Settings()
            s.Init(kind)
            Assert.Equal(CInt(kind), s.ModuleKind)
            Assert.True(s.CH1.Enabled)
            Assert.Equal(GetCHCount(kind) = 2, s.CH2.Enabled)
            Assert.Equal(GetCHCount(kind), s.MeasItemCount)
            s.RecMode = 1
            Assert.Equal(4 * GetCHCount(kind), s.MeasItemCount)
        Next
        ' Index 8 maps to 60 s, and the unknown index 99 falls back to 1 s. Setting 7 s, which has
        ' no index, gives index 0.
        Dim st As New LR5000Settings()
        st.IntervalIndex = 8
        Assert.Equal(60, st.IntervalSec)
        st.IntervalIndex = 99
        Assert.Equal(1, st.IntervalSec)
        st.IntervalSec = 7
        Assert.Equal(0, st.IntervalIndex)
        ' LR5051 range 0 is 500.0 mA: one decimal in milli units.
        st.CH1.InitRangeSetting(enumLR5000ModuleKind.LR5051, 0)
        Assert.Equal(CSByte(1), st.CH1.DispDP_Point)
        Assert.Equal(CSByte(-4), st.CH1.AD_Exp)
    End Sub

    <Fact>
    Public Sub AlarmLimitsBecomeSampleCodes()
        Dim s As New LR5000Settings()
        s.Init(enumLR5000ModuleKind.LR5001)
        s.CH1.Alarm.Enabled = True
        s.CH1.Alarm.HiLimt = 25.3F
        s.CH1.Alarm.LoLimit = 10.04F
        ' The limits become sample codes at this kind's resolution: 25.3 gives 253, and 10.04,
        ' which is 100.4 codes, is rounded up to 101.
        s.CalcAlarmInternalData()
        Assert.Equal(253S, s.CH1.Alarm._HiADData)
        ' A low limit between two codes moves up one code.
        Assert.Equal(101S, s.CH1.Alarm._LoADData)
        ' The low limit counts as enabled here, while CH2's alarm, never switched on, stays
        ' without a high limit.
        Assert.True(s.CH1.Alarm.EnabledLoLimit)
        Assert.False(s.CH2.Alarm.EnabledHiLimit)
        ' With scaling on and A = 0 no code can be computed.
        s.CH1.Scaling.Enabeled = True
        s.CH1.Scaling.A = 0
        s.CalcAlarmInternalData()
        ' With no usable A, the high code goes to Short.MaxValue and the low code to
        ' Short.MinValue.
        Assert.Equal(Short.MaxValue, s.CH1.Alarm._HiADData)
        Assert.Equal(Short.MinValue, s.CH1.Alarm._LoADData)
    End Sub

    <Fact>
    Public Sub SamplesBecomeValuesAndSampleCodesBecomeTheirStatus()
        Dim s As New LR5000Settings()
        s.Init(enumLR5000ModuleKind.LR5031)
        Dim st As MEAS_DATA_STATUS
        ' For LR5031 CH1, code 1234 gives 0.01234 as the measured value and 12.34 on display. The
        ' string keeps two decimals and the sign.
        Assert.Equal(0.01234F, s.CH1.ConvADData2MeasSingle(1234, st), 6)
        Assert.Equal(MEAS_DATA_STATUS.NONE, st)
        Assert.Equal(12.34F, s.CH1.ConvADData2DispSingle(1234, st), 4)
        Assert.Equal("12.34", s.CH1.ConvADData2DispString(1234, st))
        Assert.Equal("-12.34", s.CH1.ConvADData2DispString(-1234, st))

        Dim codes = {New With {.Code = AD_DATA_NO_DATA, .Status = MEAS_DATA_STATUS.NO_DATA, .Text = "欠落"},
                     New With {.Code = AD_DATA_SYSTEM_ERROR, .Status = MEAS_DATA_STATUS.SYSTEM_ERROR, .Text = "測定値異常"},
                     New With {.Code = AD_DATA_OVER_FLOW, .Status = MEAS_DATA_STATUS.OVER_FLOW, .Text = "OF"},
                     New With {.Code = AD_DATA_UNDER_FLOW, .Status = MEAS_DATA_STATUS.UNDER_FLOW, .Text = "UF"},
                     New With {.Code = AD_DATA_CONV_ERROR, .Status = MEAS_DATA_STATUS.CONV_ERROR, .Text = "演算値異常"}}
        ' Each status is checked again after the string call, so that call must set the status as
        ' well and not just return the marker text.
        For Each c In codes
            s.CH1.ConvADData2DispSingle(c.Code, st)
            Assert.Equal(c.Status, st)
            Assert.Equal(c.Text, s.CH1.ConvADData2DispString(c.Code, st))
            Assert.Equal(c.Status, st)
        Next

        ' Scaling: value × A + B in the scaled unit.
        s.CH1.Scaling.Enabeled = True
        ' Traced: 12.34 × 2 + 1 = 25.68. DpPoint 1 rounds the string to "25.7".
        s.CH1.Scaling.A = 2
        s.CH1.Scaling.B = 1
        s.CH1.Scaling.Exp = -3
        s.CH1.Scaling.DpPoint = 1
        Assert.Equal(25.68F, s.CH1.ConvADData2DispSingle(1234, st), 3)
        Assert.Equal("25.7", s.CH1.ConvADData2DispString(1234, st))
    End Sub

    <Fact>
    Public Sub LR5092BaseSettingPacketRoundTrips()
        Dim b As New LR5092BaseSetting()
        ' The default flags pack to 0. Turning two of them off gives 9, which is 1 + 8.
        Assert.Equal(0UI, b.ConvPacketParameter())
        b.Japanese = False
        b.BeepON = False
        Assert.Equal(9UI, b.ConvPacketParameter())
        Dim back As New LR5092BaseSetting()
        ' Offset 1 skips the leading &HFF, so the 9 is read and the same two flags come back off
        ' while the backlight is on.
        back.ImportPacket(New Byte() {&HFF, 9, 0, 0, 0}, 1)
        Assert.False(back.Japanese)
        Assert.True(back.BacklightON)
        Assert.False(back.BeepON)
    End Sub

    <Fact>
    Public Sub RecIniFileHasAHeaderThenOneRecordPerMeasuredItem()
        Dim s As New LR5000Settings()
        s.Init(enumLR5000ModuleKind.LR5001)
        s.SerialNumber = 4321
        s.RecMode = 1
        Dim start As New Date(2025, 1, 2, 3, 4, 5)
        Dim ini() As Byte = s.Conv2RecIniFile(7, start, start.AddHours(1))
        ' The file is a 78-byte header plus 88 bytes per item. Two channels times four items is 8,
        ' so the file is 782 bytes.
        Assert.Equal(78 + 88 * 8, ini.Length)
        Assert.Equal(7US, BitConverter.ToUInt16(ini, 0))
        Assert.Equal("LR5001", Tool.ConvSJISBytes2String(ini, 2, 12))
        Assert.Equal("4321", Tool.ConvSJISBytes2String(ini, 14, 12))
        Assert.Equal(s.ModuleComment, Tool.ConvSJISBytes2String(ini, 26, 42))
        ' The end time at offset 72 is the start in To2300Time form plus 3600, one hour later. The
        ' item count follows at 76.
        Assert.Equal(Tool.To2300Time(start) + 3600UI, BitConverter.ToUInt32(ini, 72))
        Assert.Equal(8US, BitConverter.ToUInt16(ini, 76))
        For item As Integer = 0 To 7
            ' In each record the 1-based item number is at +0, the unit text at +12 and a kind
            ' byte at +44, which cycles 3, 1, 2, 0.
            Dim rec As Integer = 78 + 88 * item
            Assert.Equal(CUShort(item + 1), BitConverter.ToUInt16(ini, rec))
            Assert.Equal(CByte({3, 1, 2, 0}(item Mod 4)), ini(rec + 44))
            ' The four items of the first channel carry ℃ and the next four carry %.
            Assert.Equal(If(item < 4, "℃", "%"), Tool.ConvSJISBytes2String(ini, rec + 12, 22))
        Next
    End Sub

    ''' <summary>
    ''' The comment set here comes back as CHComment in the tests below.
    ''' </summary>
    Private Shared Function hlbSetting() As LR5000Settings
        Dim s As New LR5000Settings()
        s.Init(enumLR5000ModuleKind.LR5001)
        s.IntervalSec = 10
        s.CH1_Comment = "温度"
        Return s
    End Function

    ''' <summary>
    ''' There is one record whose sample array holds the channels interleaved.
    ''' </summary>
    Private Shared Function hlbData(ByVal samples As Short()) As List(Of ClassRecvedRecordData)
        Dim rec As New ClassRecvedRecordData()
        rec.FirstDataDate = New Date(2025, 3, 4, 5, 6, 0)
        rec.RecordData = samples
        Return New List(Of ClassRecvedRecordData) From {rec}
    End Function

    <Fact>
    Public Sub HlbFileIsWrittenAndReadBackWithErrorSamplesAsMarkers()
        Dim file As String = tempPath("a.hlb")
        Dim hlb As New ClassCU.ClassHLB()
        ' CH1 and CH2 interleaved: CH1 gets 253, OVER_FLOW, -5.
        Assert.True(hlb.AddOneCH(hlbSetting(), hlbData({253, 600, AD_DATA_OVER_FLOW, 601, -5, 602}), 1, ClassCU.enumItemKind.INT, 3))
        Assert.True(hlb.WriteHLBFile(file))

        Dim back As New ClassCU.ClassHLB(file)
        Assert.Equal(1, back.CHCount())
        Assert.Equal(New List(Of Short) From {3}, back.CHNumbers())
        Assert.True(back.CH_Exist(3))
        Assert.False(back.CH_Exist(1))
        Assert.Equal("温度", back.CHComment(3))
        Assert.Equal(3, back.CH_DataCount(3))
        Dim values() As Single = back.clsCH(0).ch_data.MeasData
        ' 253 reads back as 25.3, the overflow code as the 9.99999E+30 marker, and -5 as -0.5.
        Assert.Equal(25.3F, values(0), 3)
        Assert.Equal(9.99999E+30F, values(1))
        Assert.Equal(-0.5F, values(2), 3)
    End Sub

    <Fact>
    Public Sub HlbRefusesABadChannelAndNothingToSaveAndARewriteLeavesNoStaleTail()
        Dim hlb As New ClassCU.ClassHLB()
        ' Channel numbers 0 and 17 are refused, and so are an empty sample array and an AVE item,
        ' which RecMode 0 does not record.
        Assert.False(hlb.AddOneCH(hlbSetting(), hlbData({1, 2}), 1, ClassCU.enumItemKind.INT, 0))
        Assert.False(hlb.AddOneCH(hlbSetting(), hlbData({1, 2}), 1, ClassCU.enumItemKind.INT, 17))
        Assert.False(hlb.AddOneCH(hlbSetting(), hlbData({}), 1, ClassCU.enumItemKind.INT, 1))
        ' RecMode 0 keeps only instantaneous values.
        Assert.False(hlb.AddOneCH(hlbSetting(), hlbData({1, 2}), 1, ClassCU.enumItemKind.AVE, 1))
        ' With no channel added there is nothing to write, so it returns False.
        Assert.False(hlb.WriteHLBFile(tempPath("none.hlb")))
        ' A file that could not be read still takes a channel.
        Dim unread As New ClassCU.ClassHLB(tempPath("missing.hlb"))
        Assert.True(unread.AddOneCH(hlbSetting(), hlbData({1, 2}), 1, ClassCU.enumItemKind.INT, 1))

        ' A file with two 400-sample channels is overwritten with a one-channel file. The result
        ' must match a freshly written copy byte for byte, so none of the longer old content may
        ' remain.
        Dim file As String = tempPath("b.hlb")
        Dim big As New ClassCU.ClassHLB()
        Assert.True(big.AddOneCH(hlbSetting(), hlbData(Enumerable.Range(1, 400).Select(Function(i) CShort(i)).ToArray()), 1, ClassCU.enumItemKind.INT, 1))
        Assert.True(big.AddOneCH(hlbSetting(), hlbData(Enumerable.Range(1, 400).Select(Function(i) CShort(i)).ToArray()), 2, ClassCU.enumItemKind.INT, 2))
        Assert.True(big.WriteHLBFile(file))
        Dim small As New ClassCU.ClassHLB()
        Assert.True(small.AddOneCH(hlbSetting(), hlbData({1, 2}), 1, ClassCU.enumItemKind.INT, 5))
        Dim fresh As String = tempPath("c.hlb")
        Assert.True(small.WriteHLBFile(fresh))
        Assert.True(small.WriteHLBFile(file))
        Assert.Equal(System.IO.File.ReadAllBytes(fresh), System.IO.File.ReadAllBytes(file))
        Assert.Equal(New List(Of Short) From {5}, New ClassCU.ClassHLB(file).CHNumbers())
    End Sub

    <Fact>
    Public Sub LogAppendsExceptionsToTheDaysFileAndClearLogDeletesOldMonths()
        Dim folder As String = Path.GetDirectoryName(tempPath("x"))
        Dim ea As New ExceptionEA()
        ea.excpt = New InvalidOperationException("first failure")
        ea.LogFolder = folder
        ' Constructing ClassLog already logs the first exception, and OutLogMessage then logs the
        ' current one, both into the day's yyyyMMdd.csv in Shift_JIS.
        Dim log As New ClassLog(ea)
        ea.excpt = New InvalidOperationException("second failure")
        log.OutLogMessage()
        Dim dayFile As String = Path.Combine(folder, Now.ToString("yyyyMMdd") & ".csv")
        Dim text As String = File.ReadAllText(dayFile, System.Text.Encoding.GetEncoding("shift_jis"))
        Assert.Contains("first failure", text)
        Assert.Contains("second failure", text)

        ' The folder and file that ExceptionEA names.
        ea.LogFileName = "named.csv"
        Dim named As New ClassLog(ea)
        Assert.Contains("second failure", File.ReadAllText(Path.Combine(folder, "named.csv")))

        ' A month 13 back must be deleted by ClearLog, while last month's file and today's file
        ' stay.
        Dim old As String = Path.Combine(folder, Now.AddMonths(-13).ToString("yyyyMM") & "01.csv")
        Dim recent As String = Path.Combine(folder, Now.AddMonths(-1).ToString("yyyyMM") & "01.csv")
        File.WriteAllText(old, "old")
        File.WriteAllText(recent, "recent")
        log.ClearLog()
        Assert.False(File.Exists(old))
        Assert.True(File.Exists(recent))
        Assert.True(File.Exists(dayFile))
    End Sub

End Class
