Imports System.IO

' CU auto start: a 391x unit in the device file starts the CU stand-in once.
<Collection("Device")>
Public Class CUAutoStartTests

    Private ReadOnly dev As DeviceFixture

    Public Sub New(ByVal fixture As DeviceFixture)
        dev = fixture
    End Sub

    Private Shared Function cuProcesses() As Process()
        Return Process.GetProcessesByName("CU3913j")
    End Function

    <Fact>
    Public Sub A391xUnitStartsTheCUOnceWithLR5000()
        Dim argsFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CU", "CU3913j.args")
        File.Delete(argsFile)
        Assert.Empty(cuProcesses())
        Dim m As ClassCommManager = dev.Manager
        Dim with391x As String = DeviceFixture.Devices & "u391x model=3913 serial=123456" & vbLf
        File.WriteAllText(dev.DeviceFile, with391x)
        m.Watch391xUSBEnabled = True
        m.AutoStart391x = True
        Try
            Assert.True(DeviceFixture.WaitFor(Function() File.Exists(argsFile) AndAlso cuProcesses().Length = 1, 20))
            ' Unplugged and plugged again while the CU runs: it is brought forward, not started again.
            File.WriteAllText(dev.DeviceFile, DeviceFixture.Devices)
            Threading.Thread.Sleep(4000)
            File.WriteAllText(dev.DeviceFile, with391x)
            Threading.Thread.Sleep(4000)
            Assert.Single(cuProcesses())
            Assert.Equal({"/LR5000"}, File.ReadAllLines(argsFile))
            ' Unplugged after the CU was closed, then plugged again: the CU starts again.
            For Each p As Process In cuProcesses()
                p.Kill()
            Next
            File.WriteAllText(dev.DeviceFile, DeviceFixture.Devices)
            Threading.Thread.Sleep(4000)
            File.WriteAllText(dev.DeviceFile, with391x)
            Assert.True(DeviceFixture.WaitFor(Function() cuProcesses().Length = 1, 20))
        Finally
            m.AutoStart391x = False
            m.Watch391xUSBEnabled = False
            File.WriteAllText(dev.DeviceFile, DeviceFixture.Devices)
            For Each p As Process In cuProcesses()
                p.Kill()
            Next
        End Try
    End Sub

End Class
