Imports System.Threading
Imports Brilavel.LR5000.Lib.Define
Imports Brilavel.LR5000.Comm.ClassLR5000Info
Imports Brilavel.LR5000.Comm.ClassCommManager

' The remaining device jobs of ClassCommManager, each run against the USB device stand-in.
<Collection("Device")>
Public Class DeviceJobTests

    Private Const Unit As Integer = DeviceFixture.Unit5092
    Private Const Logger As Integer = DeviceFixture.Logger5092
    Private Const Logger91 As Integer = DeviceFixture.Logger5091
    ''' <summary>
    ''' This is the fixture's single manager, so device state changed by one test is seen by the
    ''' next one.
    ''' </summary>
    Private ReadOnly m As ClassCommManager

    Public Sub New(ByVal fixture As DeviceFixture)
        m = fixture.Manager
    End Sub

    ' Collects the callbacks of an asynchronous call until its final one.
    Private Class Calls
        ''' <summary>
        ''' Holds only the RECEIVED_PART payloads. FinalStatus stays NOT_EXIST until some other
        ''' status arrives.
        ''' </summary>
        Public ReadOnly Parts As New List(Of Object)
        Public FinalStatus As CommStatus = CommStatus.NOT_EXIST
        Public FinalObject As Object
        Public Called As Boolean
        ''' <summary>
        ''' Set only by a non-part callback, so Wait blocks through any number of parts.
        ''' </summary>
        Private ReadOnly done As New ManualResetEvent(False)
        ''' <summary>
        ''' A value of -1 turns IsCancel off. A value of N asks for a cancel once N parts have
        ''' arrived.
        ''' </summary>
        Public CancelAfterParts As Integer = -1

        ''' <summary>
        ''' A part is stored and returns without signalling. Any other status counts as final: it
        ''' stores status and object, then releases Wait. If a second final callback arrived, it
        ''' would overwrite the first.
        ''' </summary>
        Public Sub Callback(ByVal status As CommStatus, ByVal obj As Object)
            SyncLock Parts
                If status = CommStatus.RECEIVED_PART Then
                    Parts.Add(obj)
                    Return
                End If
                Called = True
                FinalStatus = status
                FinalObject = obj
            End SyncLock
            done.Set()
        End Sub

        ''' <summary>
        ''' Reads Parts under the same lock Callback writes it. With CancelAfterParts = 1 this stays
        ''' False until the first part arrives, then returns True on every later check.
        ''' </summary>
        Public Function IsCancel() As Boolean
            SyncLock Parts
                Return CancelAfterParts >= 0 AndAlso Parts.Count >= CancelAfterParts
            End SyncLock
        End Function

        ''' <summary>
        ''' Fails the test if no final callback comes within seconds × 1000 ms. The default of 30
        ''' gives 30000 ms.
        ''' </summary>
        Public Function Wait(Optional ByVal seconds As Integer = 30) As CommStatus
            Assert.True(done.WaitOne(seconds * 1000), "no final callback")
            Return FinalStatus
        End Function
    End Class

    ''' <summary>
    ''' Sends a full LR5041 setting with non-ASCII comments, scaling and alarm values to the logger
    ''' under the 5091 unit, then reads it back both synchronously and asynchronously.
    ''' </summary>
    <Fact>
    Public Sub AllSettingsSentComeBackTheSame()
        Dim s As New LR5000Settings()
        s.Init(enumLR5000ModuleKind.LR5041)
        s.ModuleComment = "ライン3 電圧"
        s.CH1_Comment = "入力"
        s.IntervalSec = 300
        s.CH1.Scaling.Enabeled = True
        s.CH1.Scaling.A = 2.5F
        s.CH1.Scaling.UnitString = "kPa"
        s.CH1.Alarm.Enabled = True
        s.CH1.Alarm.HiLimt = 3.5F
        s.CH1.Alarm.LoLimit = 0.5F
        ' Called after the alarm limits are set and before sending, so the values derived from
        ' HiLimt and LoLimit are in the setting that goes out.
        s.CalcAlarmInternalData()
        Try
            Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000AllSetting(Logger91, s))
        Finally
            ' In the Finally block, so device search is switched off again even if the send
            ' assertion fails.
            m.DeviceSearchEnabled = False
        End Try
        Dim back As LR5000Settings = Nothing
        ' In the synchronous form, the reply is decoded into back through the ByRef argument, and
        ' the callback is Nothing.
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000AllSetting(Logger91, back, True, Nothing))
        Assert.Equal("ライン3 電圧", back.ModuleComment)
        Assert.Equal("入力", back.CH1_Comment)
        Assert.Equal(300, back.IntervalSec)
        Assert.True(back.CH1.Scaling.Enabeled)
        Assert.Equal(2.5F, back.CH1.Scaling.A)
        Assert.Equal("kPa", back.CH1.Scaling.UnitString)
        Assert.True(back.CH1.Alarm.Enabled)
        Assert.Equal(3.5F, back.CH1.Alarm.HiLimt)
        Assert.Equal(Logger91, back.SerialNumber)

        ' The same reply taken asynchronously and decoded by the caller.
        Dim c As New Calls()
        ' In the asynchronous form, no target object is passed. The raw reply arrives as
        ' FinalObject and is decoded by AnalyzeLR5000SettingQuery, given the module kind the
        ' caller expects.
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000AllSetting(Logger91, Nothing, False, AddressOf c.Callback))
        Assert.Equal(CommStatus.COMM_OK, c.Wait())
        Dim st As CommStatus
        Dim decoded = CType(m.AnalyzeLR5000SettingQuery(c.FinalObject, CInt(enumLR5000ModuleKind.LR5041), st), LR5000Settings)
        Assert.Equal(CommStatus.COMM_OK, st)
        Assert.Equal("ライン3 電圧", decoded.ModuleComment)
    End Sub

    ''' <summary>
    ''' Runs a clear, start, stop, reset and clear cycle on logger 500002. It starts from a cleared
    ''' bank, so the outcome does not depend on earlier tests.
    ''' </summary>
    <Fact>
    Public Sub RecordStartStopResetAndClearOnALogger()
        Dim info As New InfoLR5000RecData()
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000ClearRecordData(Logger91, True, Nothing))
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000RecordDataInfo(Logger91, info, True, Nothing))
        ' An empty bank reads as record 0.
        Assert.Equal(CByte(0), info.infoRecoedData1.RecordID)
        ' The first True starts recording. The same call with False stops it.
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000RecordStartStop(Logger91, True, True, Nothing))
        Dim st As enumRecStatus
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000RecordStatus(Logger91, st, True, Nothing))
        Assert.Equal(enumRecStatus.recording, st)
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000RecordStartStop(Logger91, False, True, Nothing))
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000RecordDataInfo(Logger91, info, True, Nothing))
        Assert.Equal(enumRecStatus._stop, info.RecStatus)
        ' After one start and stop, slot 1 holds record 1 with at least one time count, and slot 2
        ' is still empty (record 0).
        Assert.Equal(CByte(1), info.infoRecoedData1.RecordID)
        Assert.True(info.infoRecoedData1.RecordTimeCount >= 1UI)
        Assert.Equal(CByte(0), info.infoRecoedData2.RecordID)
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000ResetCommand(Logger91, True, Nothing))
        ' The reset is followed by a clear, so the logger ends with an empty bank for later tests.
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000ClearRecordData(Logger91, True, Nothing))
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000RecordDataInfo(Logger91, info, True, Nothing))
        Assert.Equal(CByte(0), info.infoRecoedData1.RecordID)
    End Sub

    ''' <summary>
    ''' The expected pair comes from monitor=25.5,60.1 on logger 500001 in the device file.
    ''' </summary>
    <Fact>
    Public Sub MonitorValuesSynchronousAndAsynchronous()
        Dim moni() As Single = Nothing
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000MonitorValue(Logger, moni, True, Nothing))
        Assert.Equal({25.5F, 60.1F}, moni)
        Dim c As New Calls()
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000MonitorValue(Logger, moni, False, AddressOf c.Callback))
        Assert.Equal(CommStatus.COMM_OK, c.Wait(10))
        Dim st As CommStatus
        ' The asynchronous reply is the raw object. AnalyzeReceiveData turns it into the same
        ' Single array the synchronous call filled.
        Assert.Equal({25.5F, 60.1F}, CType(m.AnalyzeReceiveData(c.FinalObject, st), Single()))
    End Sub

    ''' <summary>
    ''' Reads record info, record setting and the sample data of record 2 on logger 500001, then
    ''' marks the record collected.
    ''' </summary>
    <Fact>
    Public Sub RecordCollectionFromALoggerAcrossSeveralGroups()
        Dim info As New InfoLR5000RecData()
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000RecordDataInfo(Logger, info, True, Nothing))
        Dim rec As InfoRecBase = info.infoRecoedData1
        ' Slot 1 holds record 2, the later start, and slot 2 holds record 1. This is the order of
        ' the two record lines in the device file.
        Assert.Equal(CByte(2), rec.RecordID)
        Assert.Equal(3000UI, rec.RecordTimeCount)
        Assert.Equal(CByte(1), info.infoRecoedData2.RecordID)

        Dim setting As LR5000Settings = Nothing
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000RecordDataSetting(Logger, 2, setting, True, Nothing))
        ' The kind=100 logger's record setting reports module kind LR5001.
        Assert.Equal(CInt(enumLR5000ModuleKind.LR5001), setting.ModuleKind)
        Assert.Equal(Logger, setting.SerialNumber)
        ' An unknown record gives an empty reply and leaves the setting as it was.
        Dim none As LR5000Settings = Nothing
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000RecordDataSetting(Logger, 99, none, True, Nothing))
        Assert.Null(none)

        Dim c As New Calls()
        Dim samples As New List(Of Short)
        Dim first As UInteger = 0
        ' Decodes every non-empty callback object. The second argument is True only until the
        ' first part has been seen, which is while no samples and no first time exist. The first
        ' part's FirstDataDate_uInt is kept, and the callback is then forwarded to c so parts and
        ' the final status are still tracked.
        Dim collect As Delegate_CommCompleted = Sub(status As CommStatus, obj As Object)
                          If obj IsNot Nothing Then
                              Dim st As CommStatus
                              Dim part = CType(m.AnalyzeRecDataQuery(obj, samples.Count = 0 AndAlso first = 0, st), ClassRecvedRecordData)
                              Assert.Equal(CommStatus.COMM_OK, st)
                              If first = 0 Then first = part.FirstDataDate_uInt
                              If part.RecordData IsNot Nothing Then samples.AddRange(part.RecordData)
                          End If
                          c.Callback(status, obj)
                      End Sub
        ' Starting from the record's own start time and ending at Date.MaxValue asks for the whole
        ' record.
        Dim start As Date = Tool.ToDate(rec.StartTime)
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000RecoadData(Logger, 2, start, Date.MaxValue, False, collect, Nothing))
        Assert.Equal(CommStatus.COMM_OK, c.Wait(60))
        ' Two or more RECEIVED_PART callbacks before the final one show the data came in several
        ' groups.
        Assert.True(c.Parts.Count >= 2, "the ACK path ran")
        Assert.Equal(rec.StartTime, first)
        ' 6000 is twice the 3000 samples of record 2. The first four values show the
        ' values=100,200,300 list starting over after 300.
        Assert.Equal(6000, samples.Count)
        Assert.Equal({100S, 200S, 300S, 100S}, samples.Take(4).ToArray())
        ' Sending LastDataTime as the collected time should come back as CollectedLastTime in the
        ' next record info.
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000CollectedLastTime(Logger, 2, CInt(rec.LastDataTime), True, Nothing))
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000RecordDataInfo(Logger, info, True, Nothing))
        Assert.Equal(rec.LastDataTime, info.infoRecoedData1.CollectedLastTime)
    End Sub

    <Fact>
    Public Sub ACancelDuringRecordCollectionStopsIt()
        Dim c As New Calls() With {.CancelAfterParts = 1}
        ' With CancelAfterParts = 1, IsCancel turns True once the first part arrives. The
        ' collection must then end with FORCE_STOP and exactly one part.
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000RecoadData(Logger, 2, Date.MinValue, Date.MaxValue, False, AddressOf c.Callback, AddressOf c.IsCancel))
        Assert.Equal(CommStatus.FORCE_STOP, c.Wait(60))
        Assert.Single(c.Parts)
    End Sub

    ''' <summary>
    ''' Exercises the numbered setting slots of unit 200001 from an empty state and leaves them
    ''' empty again.
    ''' </summary>
    <Fact>
    Public Sub SettingSlotsOfTheLR5092()
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092_DeleteAllLR5000Setting(Unit, True, Nothing))
        Dim count As Integer = -1
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092_LR5000SettingCount(Unit, count, True, Nothing))
        Assert.Equal(0, count)
        Dim s As New LR5000Settings()
        s.Init(enumLR5000ModuleKind.LR5021)
        s.ModuleComment = "炉A"
        ' The same settings object is written to slots 1 and 2 with a different comment in each.
        ' Reading slot 2 gives the second comment, so each write kept its own copy.
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092_LR5000Setting(Unit, 1, s, True, Nothing))
        s.ModuleComment = "炉B"
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092_LR5000Setting(Unit, 2, s, True, Nothing))
        Dim back As LR5000Settings = Nothing
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092_LR5000Setting(Unit, 2, back, True, Nothing))
        Assert.Equal("炉B", back.ModuleComment)
        Assert.Equal(CInt(enumLR5000ModuleKind.LR5021), back.ModuleKind)
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092_LR5000SettingCount(Unit, count, True, Nothing))
        Assert.Equal(2, count)
        ' An empty slot gives Nothing; a slot the unit does not have is refused.
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092_LR5000Setting(Unit, 3, back, True, Nothing))
        Assert.Null(back)
        ' Slot 17 is refused by the unit with RECEIVE_ERROR_STATUS, while slot 3 above is accepted
        ' but empty.
        Assert.Equal(CommStatus.RECEIVE_ERROR_STATUS, m.Send_LR5092_LR5000Setting(Unit, 17, s, True, Nothing))
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092_DeleteAllLR5000Setting(Unit, True, Nothing))
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092_LR5000SettingCount(Unit, count, True, Nothing))
        Assert.Equal(0, count)
    End Sub

    ''' <summary>
    ''' Reads the unit's stored records. Its three stored lines are record 1 and record 2 of logger
    ''' 500001, and record 5 of logger 500009.
    ''' </summary>
    <Fact>
    Public Sub RecordsHeldByTheLR5092InRamAndOnTheSDCard()
        ' RAM: one callback with the record list.
        Dim ram As New Calls()
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092RecordDataInfo(Unit, False, False, AddressOf ram.Callback, Function() False))
        Assert.Equal(CommStatus.COMM_OK, ram.Wait())
        Dim list = CType(ram.FinalObject, List(Of InfoLR5092RecData))
        Assert.Equal(3, list.Count)
        Dim r2 = list.Single(Function(r) r.SerialNumber = Logger AndAlso r.RecordID = 2)
        Assert.Equal(3000UI, r2.InfoRecoedDataList.Single().RecordTimeCount)
        ' The collected time comes from collected=2025-06-03T00:00:00 on the stored line of record
        ' 2.
        Assert.Equal(Tool.To2300Time(New Date(2025, 6, 3)), r2.CollectedTime)
        Assert.Equal(1, r2.Setting.IntervalSec)

        ' SD card: one part per record-start folder, and the folder counts.
        Dim sd As New Calls()
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092RecordDataInfo(Unit, True, False, AddressOf sd.Callback, Function() False))
        Assert.Equal(CommStatus.COMM_OK, sd.Wait())
        ' The SD card listing gives one part for each of the three stored records before the final
        ' callback.
        Assert.Equal(3, sd.Parts.Count)
        Dim folders As New Calls()
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092RecordDataFolderCount(Unit, True, AddressOf folders.Callback, Function() False))
        Assert.Equal(CommStatus.COMM_OK, folders.Wait())
        ' With True the folder count is 2 and with False it is 3. The stored lines hold two
        ' distinct logger serials and three records.
        Assert.Equal(2, CInt(folders.FinalObject))
        folders = New Calls()
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092RecordDataFolderCount(Unit, False, AddressOf folders.Callback, Function() False))
        Assert.Equal(CommStatus.COMM_OK, folders.Wait())
        Assert.Equal(3, CInt(folders.FinalObject))

        Dim setting As LR5000Settings = Nothing
        Dim info As InfoLR5092RecData = Nothing
        Dim recStart As New Date(2025, 5, 1)
        ' Kind 104, serial 500009, record 5 and the start date select the third stored line, whose
        ' interval=10 is checked next.
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092RecordSetting(Unit, True, 104, 500009, 5, recStart, setting, info))
        Assert.Equal(500009, info.SerialNumber)
        Assert.Equal(10, setting.IntervalSec)

        ' The data file of that record, from its start.
        Dim c As New Calls()
        Dim values As New List(Of Short)
        ' The second argument is True only while no values have been gathered, so only the first
        ' part is decoded as the start of the file.
        Dim collect As Delegate_CommCompleted = Sub(status As CommStatus, obj As Object)
                          If obj IsNot Nothing Then
                              Dim st As CommStatus
                              Dim part = CType(m.AnalyzeLR5092_RecDataQuery(obj, values.Count = 0, st), ClassRecvedRecordData)
                              Assert.Equal(CommStatus.COMM_OK, st)
                              values.AddRange(part.RecordData)
                          End If
                          c.Callback(status, obj)
                      End Sub
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092RecordData(Unit, True, 104, 500009, 5, recStart, recStart, collect, Function() False))
        Assert.Equal(CommStatus.COMM_OK, c.Wait())
        ' The stored line has samples=6 but values=7, so the single value fills all six samples.
        Assert.Equal(Enumerable.Repeat(7S, 6), values)

        Dim modules As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo) = Nothing
        ' Walks the listing from loggers, to record starts, to files. The two loggers give 2
        ' modules, and logger 500001 has two record starts.
        Assert.Equal(CommStatus.COMM_OK, m.test_Recv_LR5092RecModuleList(Unit, modules))
        Assert.Equal(2, modules.Count)
        Dim starts As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo) = Nothing
        Assert.Equal(CommStatus.COMM_OK, m.test_Recv_LR5092RecStartList(Unit, modules.First(Function(x) x.SerialNumber = Logger), starts))
        Assert.Equal(2, starts.Count)
        Dim files As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo) = Nothing
        Assert.Equal(CommStatus.COMM_OK, m.test_Recv_LR5092RecFileList(Unit, starts.First(Function(x) x.RecID = 1), files))
        ' Record 1 starts at 08:00 and has 30 samples at a 60-second interval. Its last sample is
        ' 29 intervals later, at 08:29.
        Assert.Equal(Tool.To2300Time(New Date(2025, 6, 1, 8, 29, 0)), files.Single().LastDataTime)
    End Sub

    <Fact>
    Public Sub LR5092CommentBaseSettingTimeoutAndClearAll()
        ' Checks that a non-ASCII comment round-trips unchanged, and that the two flags sent in
        ' the base setting come back while Japanese stays True.
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092Comment(Unit, "第2倉庫"))
        Dim comment As String = Nothing
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092Comment(Unit, comment))
        Assert.Equal("第2倉庫", comment)
        Dim b As New LR5092BaseSetting() With {.BacklightON = False, .BeepON = False}
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092BaseSetting(Unit, b))
        Dim back As LR5092BaseSetting = Nothing
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092BaseSetting(Unit, back))
        Assert.True(back.Japanese)
        Assert.False(back.BacklightON)
        Assert.False(back.BeepON)
        ' Writing a default LR5092BaseSetting returns the unit to its default base setting for
        ' later tests.
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092BaseSetting(Unit, New LR5092BaseSetting()))
        Assert.Equal(CommStatus.COMM_OK, m.test_Send_LR5092SetIrDATimeout_ms(Unit, 1500))
    End Sub

    <Fact>
    Public Sub FactoryAdjustment()
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactAdjustModeCommand(1, Logger91, True, Nothing, Nothing))
        ' Mode 2 is send-only: it completes with no packet, and the synchronous call returns the send status.
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactAdjustModeCommand(2, Logger91, True, Nothing, Nothing))
        Dim c As New Calls()
        ' The asynchronous form of mode 2 also ends with COMM_OK, and with no reply object.
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactAdjustModeCommand(2, Logger91, False, AddressOf c.Callback, Nothing))
        Assert.Equal(CommStatus.COMM_OK, c.Wait(10))
        Assert.Null(c.FinalObject)
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactAdjustCommand(3, 1.25F, Logger91, True, Nothing, Nothing))
        ' The same adjust command is accepted with a Single value but gives FORMAT_ERROR when
        ' passed a string.
        Assert.Equal(CommStatus.FORMAT_ERROR, m.Send_LR5000FactAdjustCommand(3, "x", Logger91, True, Nothing, Nothing))

        ' A 128-byte pattern where byte i is (i × 7) And 255. For example, i = 40 gives 280 And
        ' 255 = 24.
        Dim image(127) As Byte
        For i As Integer = 0 To 127
            image(i) = CByte((i * 7) And &HFF)
        Next
        ' Blocks 0 to 7 are accepted, and block 8 gives FORMAT_ERROR. All eight blocks hold the
        ' same image, so the read-back must equal it.
        For id As Byte = 0 To 7
            Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactAdjustWriteData(Logger91, id, image))
        Next
        Assert.Equal(CommStatus.FORMAT_ERROR, m.Send_LR5000FactAdjustWriteData(Logger91, 8, image))
        Dim obj As Object = Nothing
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000FactAdjustData(Logger91, obj))
        Assert.Equal(image, CType(obj, Byte()))
        Dim q As New Calls()
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactAdjustQuery(Logger91, False, AddressOf q.Callback, Nothing))
        Assert.Equal(CommStatus.COMM_OK, q.Wait(10))
        Dim st As CommStatus
        Assert.IsType(Of ClassLR5000Packet.ClassAdjustValue)(m.AnalyzeReceiveData(q.FinalObject, st))

        ' The array is sized for three values before the call. The expected numbers are
        ' lr5021=1.5,2.5,3.5 on logger 500001.
        Dim lr5021(2) As Single
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000FactLR5021Data(Logger, lr5021))
        Assert.Equal({1.5F, 2.5F, 3.5F}, lr5021)

        Dim mem As New Calls()
        ' Asks for 300 bytes from address &H1000. The bytes come back in the final callback object
        ' and are decoded by AnalyzeLR5000FactReadMemoryQuery.
        Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5000FactMemory(&H1000UI, 300UI, Logger91, AddressOf mem.Callback))
        Assert.Equal(CommStatus.COMM_OK, mem.Wait(10))
        Dim bytes = CType(m.AnalyzeLR5000FactReadMemoryQuery(mem.FinalObject, st), Byte())
        Assert.Equal(300, bytes.Length)
        Assert.Equal(CByte(&H2B), bytes(299))
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactMakeDummyData(Logger91))
    End Sub

    <Fact>
    Public Sub FirmwareUpdate()
        ' Enters update mode 1, sends two firmware blocks (the second with the Boolean set to
        ' True), then sends mode 2.
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactVerupModeCommand(1, Logger91, True, Nothing, Nothing))
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactTransFirmwareCommand(New Byte() {1, 2, 3, &H7D, 5}, False, Logger91, True, Nothing, Nothing))
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactTransFirmwareCommand(New Byte() {9, 8}, True, Logger91, True, Nothing, Nothing))
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactVerupModeCommand(2, Logger91, True, Nothing, Nothing))
    End Sub

    ''' <summary>
    ''' Each query puts its answer in obj, whose type depends on the command: Boolean, serial
    ''' number, Date or a Single array.
    ''' </summary>
    <Fact>
    Public Sub InspectionCommands()
        Dim obj As Object = Nothing
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactInspectionCommand(InspectionCommand.Start, obj, Logger91))
        Assert.Equal(True, obj)
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactInspectionCommand(InspectionCommand.Magnet_Query, obj, Logger91))
        Assert.Equal(True, obj)
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactInspectionCommand(InspectionCommand.Serial_Query, obj, Logger91))
        Assert.Equal(Logger91, obj)
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactInspectionCommand(InspectionCommand.Time_Query, obj, Logger91))
        Assert.IsType(Of Date)(obj)
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactInspectionCommand(InspectionCommand.LR5001_Query, obj, Logger))
        Assert.Equal({25.5F, 60.1F}, CType(obj, Single()))
        ' Segment 95 is accepted and 96 gives FORMAT_ERROR.
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactInspectionCommand(InspectionCommand.LCD_Segment, 95, 1, obj, Logger91))
        Assert.Equal(True, obj)
        Assert.Equal(CommStatus.FORMAT_ERROR, m.Send_LR5000FactInspectionCommand(InspectionCommand.LCD_Segment, 96, 1, obj, Logger91))
        ' LCD_Start1 with these two numbers gives FORMAT_ERROR.
        Assert.Equal(CommStatus.FORMAT_ERROR, m.Send_LR5000FactInspectionCommand(InspectionCommand.LCD_Start1, 1, 1, obj, Logger91))
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5000FactInspectionCommand(InspectionCommand._End, obj, Logger91))
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092FactInspectionCommand(InspectionCommand.LR5092_LCD_Check, Unit))
        Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092FactInspectionCommand(InspectionCommand.LR5092_End, Unit))
    End Sub

    <Fact>
    Public Sub LR5092SerialNumberAndLanguage()
        m.DeviceSearchEnabled = False
        Try
            ' The unit is given serial 777001 with the flag False, and the language then reads
            ' back as False.
            Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092FactSerialNumber(Unit, 777001, False))
            Dim serial As Integer
            Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092FactSerialNumber(Unit, serial))
            Assert.Equal(777001, serial)
            Dim japanese As Boolean = True
            Assert.Equal(CommStatus.COMM_OK, m.Recv_LR5092FactLanguage(Unit, japanese))
            Assert.False(japanese)
        Finally
            ' Runs in the Finally block with the flag True, giving the unit back serial 200001
            ' that the other tests and the Unit constant rely on.
            Assert.Equal(CommStatus.COMM_OK, m.Send_LR5092FactSerialNumber(Unit, Unit, True))
        End Try
    End Sub

End Class
