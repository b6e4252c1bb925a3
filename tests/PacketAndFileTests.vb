Imports Brilavel.LR5000.Lib.Define
Imports Brilavel.LR5000.Comm.ClassLR5000Info

Public Class PacketAndFileTests

    ' What the driver does with a received frame: drop the 7D E0 / 7D E1 markers, undo the
    ' escapes, then check the FCS over the data and its two FCS bytes.
    Private Shared Function driverFcsCheck(ByVal sent() As Byte, ByVal count As Integer) As Boolean
        Dim frame(count - 5) As Byte
        Buffer.BlockCopy(sent, 2, frame, 0, frame.Length)
        Dim n As Integer = ClassSendArgsLR5000.DeleteEscapeCode(frame, 0, frame.Length)
        Return ClassCRC_CCITT.IsFCS_OK(frame, 0, n, 65535)
    End Function

    <Fact>
    Public Sub FrameFromModuleMakePacketPassesTheDriverCheckAndAChangedByteFails()
        ' Pins CalcFCS to a fixed check value for the ASCII digits 1 to 9 with start value &HFFFF,
        ' so the frame checks below rest on a known CRC.
        Assert.Equal(CUShort(&H906E), ClassCRC_CCITT.CalcFCS(Text.Encoding.ASCII.GetBytes("123456789"), 0, 9, &HFFFF))
        ' A clock with a 7D byte in it is escaped on the wire.
        Dim send As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000TimeCommand(Tool.ToDate(&H7D7D7DUI), True)
        Assert.Equal(CByte(&H7D), send.SendData(0))
        Assert.Equal(CByte(&HE0), send.SendData(1))
        Assert.Equal(CByte(&HE1), send.SendData(send.SendBytes - 1))
        Assert.True(driverFcsCheck(send.SendData, send.SendBytes))
        ' Flips the low bit of the second byte after the start marker, so the check over the
        ' unescaped frame must fail.
        send.SendData(3) = CByte(send.SendData(3) Xor 1)
        Assert.False(driverFcsCheck(send.SendData, send.SendBytes))
    End Sub

    <Fact>
    Public Sub ATwoByteDisconnectIsParsedAndTheEndMarkerIsFoundWhereItStands()
        ' Only two bytes are given and the length is 2, so the kind must come from those two bytes
        ' alone.
        Dim disconnect As New ClassLR5000Packet.ApplicationPacket({&H49, &H53}, 2)
        Assert.Equal(ClassLR5000Packet.ApplicationPacket.enumPacketKind.DisconnectCommand, disconnect.PacketKind)
        ' IsCEEOF returns the index of the 7D in a 7D E1 pair, here 1, and -1 when no pair lies in
        ' the range.
        Assert.Equal(1, ClassSendArgsLR5000.IsCEEOF({1, &H7D, &HE1, 2, 3, 4}, 0, 6))
        Assert.Equal(-1, ClassSendArgsLR5000.IsCEEOF({1, 2, 3}, 0, 3))
    End Sub

    ''' <summary>
    ''' Non-ASCII comments exercise the Shift-JIS conversion, and the False flag and numbers check
    ''' that fields not left at their defaults survive a round trip.
    ''' </summary>
    Private Shared Function twoChannelSetting() As LR5000Settings
        Dim setting As New LR5000Settings()
        setting.Init(enumLR5000ModuleKind.LR5001)
        setting.ModuleComment = "倉庫A"
        setting.CH2_Comment = "湿度2"
        setting.IntervalSec = 60
        setting.SerialNumber = 123456
        setting.LR5092_SendComment = False
        Return setting
    End Function

    <Fact>
    Public Sub LR5092SettingFileRoundTrips()
        ' A one-element placeholder; the check for 320 shows that ConvLR5000Settings2Bytes gives
        ' buf a new array.
        Dim buf(0) As Byte
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, ClassLR5092.ConvLR5000Settings2Bytes(twoChannelSetting(), buf))
        Assert.Equal(320, buf.Length)
        Dim back As LR5000Settings = Nothing
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, ClassLR5092.ConvBytes2LR5000Settings(buf, back))
        Assert.Equal(CInt(enumLR5000ModuleKind.LR5001), back.ModuleKind)
        Assert.Equal("倉庫A", back.ModuleComment)
        Assert.Equal("湿度2", back.CH2_Comment)
        Assert.Equal(60, back.IntervalSec)
        Assert.False(back.LR5092_SendComment)
        ' A file one byte short, or with another signature, is refused.
        Assert.Equal(ClassCommManager.CommStatus.FORMAT_ERROR, ClassLR5092.ConvBytes2LR5000Settings(buf.Take(319).ToArray(), back))
        ' buf is full length again here, so the FORMAT_ERROR can come only from this one byte.
        buf(2) = CByte(Asc("1"c))
        Assert.Equal(ClassCommManager.CommStatus.FORMAT_ERROR, ClassLR5092.ConvBytes2LR5000Settings(buf, back))
    End Sub

    <Fact>
    Public Sub LR5092RecordSettingAndRecordDataFilesRoundTrip()
        Dim setting As LR5000Settings = twoChannelSetting()
        Dim start As New Date(2025, 6, 1, 8, 0, 0)
        Dim recSet() As Byte = ClassLR5092.MakeLR5092RecordSettingBytes(start, 7, setting)
        Assert.Equal(338, recSet.Length)
        Dim info As InfoLR5092RecData = Nothing
        Dim back As LR5000Settings = Nothing
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, ClassLR5092.ConvRecSettingFile2Class(recSet, 0, back, info))
        Assert.Equal(CByte(7), info.RecordID)
        Assert.Equal(Tool.To2300Time(start), info.StartTime)
        Assert.Equal(123456, info.SerialNumber)
        Assert.Equal("倉庫A", back.ModuleComment)

        Dim rec As New ClassRecvedRecordData()
        rec.FirstDataDate_uInt = Tool.To2300Time(start)
        ' Six values under a two-channel setting make three record times, and the file is 32 bytes
        ' plus 2 bytes for each value.
        rec.RecordData = New Short() {1, 2, 3, 4, 5, 6}
        Dim data() As Byte = ClassLR5092.MakeLR5092RecordDataFileBytes(New List(Of ClassRecvedRecordData) From {rec}, setting)
        Assert.Equal(32 + 12, data.Length)
        Dim got As New ClassRecvedRecordData()
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, ClassLR5092.ConvRecDataFile2Class(data, info, got))
        Assert.Equal(rec.RecordData, got.RecordData)
        ' The last entry covers three record times at IntervalSec 60, so its last time is two
        ' intervals, 120 s, after the first.
        Dim last As InfoRecBase = info.InfoRecoedDataList.Last()
        Assert.Equal(3UI, last.RecordTimeCount)
        Assert.Equal(rec.FirstDataDate_uInt + 120UI, last.LastDataTime)
    End Sub

End Class
