Imports System.IO

' ClassCommManager's start on the USB device stand-in: discovery, identity, state, clock.
<Collection("Device")>
Public Class DeviceStartTests

    ''' <summary>
    ''' Kept for DeviceFile and Removed, which the plug and unplug tests use.
    ''' </summary>
    Private ReadOnly dev As DeviceFixture
    Private ReadOnly m As ClassCommManager

    Public Sub New(ByVal fixture As DeviceFixture)
        dev = fixture
        m = fixture.Manager
    End Sub

    ''' <summary>
    ''' Kind=5092 unit 200001 is listed with kind 151 and no parent, and its logger points to it.
    ''' Logger 500002 points to unit 100001, which is not itself listed.
    ''' </summary>
    <Fact>
    Public Sub StartListsTheLR5092UnitAndEachLoggerUnderItsUnit()
        Dim list = m.DeviceList.ToList()
        Dim unit = list.Single(Function(d) d.SerialNumber = DeviceFixture.Unit5092)
        Assert.Equal(151, unit.ModuleKind)
        Assert.Equal(0, unit.Parent_SerialNumber)
        Assert.Equal(DeviceFixture.Unit5092, list.Single(Function(d) d.SerialNumber = DeviceFixture.Logger5092).Parent_SerialNumber)
        Dim logger = list.Single(Function(d) d.SerialNumber = DeviceFixture.Logger5091)
        Assert.Equal(DeviceFixture.Unit5091, logger.Parent_SerialNumber)
        Assert.Equal(104, logger.ModuleKind)
        Assert.DoesNotContain(list, Function(d) d.SerialNumber = DeviceFixture.Unit5091)
        ' IsLR5000Exist also takes the serial as a string.
        Assert.True(m.IsLR5000Exist(DeviceFixture.Logger5092.ToString()))
        Assert.False(m.IsLR5000Exist(42))
        Assert.Equal("指定された送信相手が存在しない", m.GetErrorMessage(ClassCommManager.CommStatus.NOT_EXIST))
    End Sub

    <Fact>
    Public Sub IdentityBatteryAndRecordStateOfTheLoggers()
        Dim idn As New ClassLR5000Info.InfoLR5000Base()
        ' The IDN answer matches the device line: kind 104, fw=101.
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, m.Recv_LR5000IDNQuery(DeviceFixture.Logger5091, idn, True, Nothing))
        Assert.Equal(104, idn.ModuleKind)
        Assert.Equal(DeviceFixture.Logger5091, idn.SerialNumber)
        Assert.Equal(101, idn.FirmwareVersion)
        Dim battery As Byte
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, m.Recv_LR5000BatteryQuery(DeviceFixture.Logger5092, battery, True, Nothing))
        Assert.Equal(CByte(3), battery)
        ' Starts as recording so the assertion shows the call overwrote it with idle.
        Dim status As ClassLR5000Info.enumRecStatus = ClassLR5000Info.enumRecStatus.recording
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, m.Recv_LR5000RecordStatus(DeviceFixture.Logger5091, status, True, Nothing))
        Assert.Equal(ClassLR5000Info.enumRecStatus.idle, status)
        Assert.True(m.GetWriteReadTime(DeviceFixture.Logger5091) > 0)
        ' An unlisted serial gives -1, while a listed logger gives a positive time.
        Assert.Equal(-1L, m.GetWriteReadTime(42))
    End Sub

    <Fact>
    Public Sub TheLR5092UnitReportsItsLoggerAndSDCard()
        Dim st As Integer, serial As Integer
        ' Status 1 is reported together with the serial of the logger under unit 200001.
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, m.Recv_LR5092_LR5000Status(DeviceFixture.Unit5092, st, serial))
        Assert.Equal(1, st)
        Assert.Equal(DeviceFixture.Logger5092, serial)
        Dim sd As ClassLR5000Info.enumSDCardStatus
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, m.Recv_LR5092SDCardStatus(DeviceFixture.Unit5092, sd, True, Nothing))
        ' Follows sd=1 on the unit line.
        Assert.Equal(ClassLR5000Info.enumSDCardStatus.EXIST_WRITE_OK, sd)
    End Sub

    <Fact>
    Public Sub ClockIsSetAndReadOnALoggerAndOnTheUnit()
        Dim t As New Date(2031, 7, 8, 9, 10, 11)
        Dim back As Date
        ' A logger's clock is set one second ahead; the unit's as given.
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, m.Send_LR5000Clock(DeviceFixture.Logger5092, t, True, Nothing))
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, m.Recv_LR5000Clock(DeviceFixture.Logger5092, back, True, Nothing))
        ' The upper bound allows two seconds of delay: the logger's clock should read between one
        ' and three seconds after t.
        Assert.InRange(back, t.AddSeconds(1), t.AddSeconds(3))
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, m.Send_LR5000Clock(DeviceFixture.Unit5092, t, True, Nothing))
        Assert.Equal(ClassCommManager.CommStatus.COMM_OK, m.Recv_LR5000Clock(DeviceFixture.Unit5092, back, True, Nothing))
        ' The unit's clock should read between t and two seconds after it.
        Assert.InRange(back, t, t.AddSeconds(2))
    End Sub

    <Fact>
    Public Sub ASerialThatIsNotListedIsNotExist()
        Dim idn As New ClassLR5000Info.InfoLR5000Base()
        Dim back As Date
        ' Serial 42 is not in the device file, so both sending and receiving give NOT_EXIST.
        Assert.Equal(ClassCommManager.CommStatus.NOT_EXIST, m.Recv_LR5000IDNQuery(42, idn, True, Nothing))
        Assert.Equal(ClassCommManager.CommStatus.NOT_EXIST, m.Recv_LR5000Clock(42, back, True, Nothing))
        Assert.Equal(ClassCommManager.CommStatus.NOT_EXIST, m.Send_LR5000Clock(42, Now, True, Nothing))
    End Sub

    <Fact>
    Public Sub AnUnpluggedUnitIsRemovedAndComesBackWhenPluggedAgain()
        ' Rewrites the file without the 5091 unit and its logger. The logger must leave the list
        ' first and then appear in Removed, while logger 500001 stays.
        File.WriteAllText(dev.DeviceFile, DeviceFixture.Devices.Replace(DeviceFixture.LR5091Lines, ""))
        Try
            Assert.True(DeviceFixture.WaitFor(Function() Not m.IsLR5000Exist(DeviceFixture.Logger5091), 15))
            ' The Remove event follows once the unit's device is closed, after the list has changed.
            Assert.True(DeviceFixture.WaitFor(Function()
                                                  SyncLock dev.Removed
                                                      Return dev.Removed.Contains(DeviceFixture.Logger5091)
                                                  End SyncLock
                                              End Function, 15))
            Assert.True(m.IsLR5000Exist(DeviceFixture.Logger5092))
        Finally
            ' Restores the full file even when an assertion fails, then waits up to 30 seconds for
            ' logger 500002 to return for later tests.
            File.WriteAllText(dev.DeviceFile, DeviceFixture.Devices)
        End Try
        Assert.True(DeviceFixture.WaitFor(Function() m.IsLR5000Exist(DeviceFixture.Logger5091), 30))
    End Sub

    <Fact>
    Public Sub ASecondLR5092UnitIsListedBesideTheFirst()
        ' Appends a second 5092 unit with logger 500003. Both units must be listed with no parent,
        ' and the first must not be reported removed.
        File.WriteAllText(dev.DeviceFile, DeviceFixture.Devices & "unit kind=5092 serial=200002 fw=103 sd=1" & vbLf & "logger kind=100 serial=500003 fw=100 battery=3" & vbLf)
        Try
            Assert.True(DeviceFixture.WaitFor(Function() m.IsLR5000Exist(500003), 30))
            Dim list = m.DeviceList.ToList()
            Assert.Equal(0, list.Single(Function(d) d.SerialNumber = DeviceFixture.Unit5092).Parent_SerialNumber)
            Assert.Equal(0, list.Single(Function(d) d.SerialNumber = 200002).Parent_SerialNumber)
            SyncLock dev.Removed
                Assert.DoesNotContain(DeviceFixture.Unit5092, dev.Removed)
            End SyncLock
        Finally
            File.WriteAllText(dev.DeviceFile, DeviceFixture.Devices)
        End Try
        ' After the file is restored, the extra unit must leave the list again before the next
        ' test.
        Assert.True(DeviceFixture.WaitFor(Function() Not m.IsLR5000Exist(200002), 30))
    End Sub

End Class
