Imports System.IO
Imports System.Threading

' Starts one ClassCommManager on the USB device stand-in of stubs/ for every device test.
Public Class DeviceFixture
    Implements IDisposable

    ''' <summary>
    ''' Serial numbers from the serial= fields of Devices. Logger 500001 sits under unit 200001, and
    ''' logger 500002 sits under unit 100001.
    ''' </summary>
    Public Const Unit5092 As Integer = 200001
    Public Const Logger5092 As Integer = 500001
    Public Const Unit5091 As Integer = 100001
    Public Const Logger5091 As Integer = 500002

    ''' <summary>
    ''' Kept as its own string so a test can cut exactly these two lines out of Devices with
    ''' Replace, which drops the second unit and its logger in one step.
    ''' </summary>
    Public Shared ReadOnly LR5091Lines As String =
        "unit kind=5091 serial=100001" & vbLf &
        "logger kind=104 serial=500002 fw=101 battery=2 monitor=1.234,0" & vbLf

    Public Shared ReadOnly Devices As String =
        "unit kind=5092 serial=200001 fw=103 sd=1" & vbLf &
        "logger kind=100 serial=500001 fw=100 battery=3 monitor=25.5,60.1 lr5021=1.5,2.5,3.5" & vbLf &
        "record id=2 start=2025-06-02T00:00:00 interval=1 samples=3000 values=100,200,300" & vbLf &
        "record id=1 start=2025-06-01T08:00:00 interval=60 samples=30 values=250,600" & vbLf &
        "stored kind=100 serial=500001 id=1 start=2025-06-01T08:00:00 interval=60 samples=30 values=250,600" & vbLf &
        "stored kind=100 serial=500001 id=2 start=2025-06-02T00:00:00 interval=1 samples=3000 values=11,22 collected=2025-06-03T00:00:00" & vbLf &
        "stored kind=104 serial=500009 id=5 start=2025-05-01T00:00:00 interval=10 samples=6 values=7" & vbLf &
        LR5091Lines

    ''' <summary>
    ''' The GUID in the name gives each fixture its own temp file. Tests rewrite this file to add or
    ''' drop devices, and Dispose deletes it.
    ''' </summary>
    Public ReadOnly DeviceFile As String = Path.Combine(Path.GetTempPath(), "lr5000-devices-" & Guid.NewGuid().ToString("N") & ".txt")
    Public ReadOnly Manager As ClassCommManager
    Public ReadOnly Removed As New List(Of Integer)

    ''' <summary>
    ''' The file is written and the environment variable set before the manager is built and
    ''' started. The constructor then polls for up to 30 seconds until both loggers are listed.
    ''' </summary>
    Public Sub New()
        File.WriteAllText(DeviceFile, Devices)
        Environment.SetEnvironmentVariable("BRILAVEL_DEVICE_FILE", DeviceFile)
        Manager = New ClassCommManager(AppDomain.CurrentDomain.BaseDirectory, False)
        ' Removal events arrive as lists. Their serial numbers are appended under a lock on
        ' Removed, which is the same lock the tests take when they read it.
        AddHandler Manager.Event_RemoveLR5000, Sub(list)
                                                   SyncLock Removed
                                                       Removed.AddRange(list.Select(Function(d) d.SerialNumber))
                                                   End SyncLock
                                               End Sub
        Manager.StartManager()
        WaitFor(Function() Manager.IsLR5000Exist(Logger5092) AndAlso Manager.IsLR5000Exist(Logger5091), 30)
        Manager.DeviceSearchEnabled = False
    End Sub

    ''' <summary>
    ''' Checks the condition before each 50 ms sleep, so a condition that is already true returns
    ''' True at once. For example, 15 seconds allows roughly 300 checks before it returns False.
    ''' </summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > deadline Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Manager.StopManager()
        File.Delete(DeviceFile)
    End Sub

End Class

''' <summary>
''' Every class tagged Collection("Device") shares one DeviceFixture, and xUnit does not run those
''' classes in parallel with each other.
''' </summary>
<CollectionDefinition("Device")>
Public Class DeviceCollection
    Implements ICollectionFixture(Of DeviceFixture)
End Class
