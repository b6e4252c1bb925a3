' Finds the units and loggers, reads each logger's identity and clock, sets a clock and reads it back.
Module Program

    Sub Main()
        ' The second constructor argument is passed as False, and DeviceList and the
        ' Event_ConnectLR5000 handler below both hang off this one manager.
        Dim manager As New ClassCommManager(AppDomain.CurrentDomain.BaseDirectory, False)
        Dim connected As New Threading.AutoResetEvent(False)
        ' The handler only signals the event, so the wait loop wakes as soon as a connect arrives
        ' instead of sitting out its full 500 ms.
        AddHandler manager.Event_ConnectLR5000, Sub(list) connected.Set()
        manager.StartManager()

        ' Units appear at once, the loggers behind them after the first device search.
        Dim deadline As Date = Now.AddSeconds(20)
        ' The Where count is taken again on every pass, so the loop ends once two devices with a
        ' nonzero parent serial are listed, or when 20 seconds are up.
        Do While Now < deadline AndAlso manager.DeviceList.Where(Function(d) d.Parent_SerialNumber <> 0).Count() < 2
            connected.WaitOne(500)
        Loop
        manager.DeviceSearchEnabled = False

        ' ToList copies the list, so the loop walks a fixed snapshot.
        For Each dev As ClassLR5000Info.InfoLR5000Base In manager.DeviceList.ToList()
            Console.WriteLine("device kind={0} serial={1} parent={2}", dev.ModuleKind, dev.SerialNumber, dev.Parent_SerialNumber)
        Next
        For Each dev As ClassLR5000Info.InfoLR5000Base In manager.DeviceList.Where(Function(d) d.Parent_SerialNumber <> 0).ToList()
            Dim idn As New ClassLR5000Info.InfoLR5000Base()
            Dim status As ClassCommManager.CommStatus = manager.Recv_LR5000IDNQuery(dev.SerialNumber, idn, True, Nothing)
            Console.WriteLine("logger {0}: {1} kind={2} firmware={3}", dev.SerialNumber, status, idn.ModuleKind, idn.GetVersionString())
            Dim clock As Date
            status = manager.Recv_LR5000Clock(dev.SerialNumber, clock, True, Nothing)
            Console.WriteLine("  clock: {0} {1:yyyy-MM-dd HH:mm:ss}", status, clock)
            status = manager.Send_LR5000Clock(dev.SerialNumber, New Date(2030, 1, 2, 3, 4, 5), True, Nothing)
            Console.WriteLine("  set clock to 2030-01-02 03:04:05: {0}", status)
            ' Its status is not checked, so the next line prints whatever clock holds after the
            ' call.
            manager.Recv_LR5000Clock(dev.SerialNumber, clock, True, Nothing)
            Console.WriteLine("  clock: {0:yyyy-MM-dd HH:mm:ss}", clock)
        Next
        manager.StopManager()
    End Sub

End Module
