' Runs a background device-search loop that checks whether a logger module is still attached to
' this device, notices when it has been swapped or has gone away, and on first detection reads its
' identity and settings and raises Event_DriverConnectLR5000. isLR5092 picks one of two probe
' paths: one sends a search command and spins until CallBackFunctionForDeviceSearch sets a
' completion flag, the other polls a status query synchronously. _LoggerInfo.SerialNumber is the
' shared state: zero means no module is known, so the next due pass re-reads it, and several paths
' reset it to zero. The remaining functions wrap LR5092 queries and commands. They either send
' synchronously through syncSendJob and parse RecvObj, or hand the packet to CommRequestJob with a
' callback. ThreadStart and ThreadStop start and stop a worker thread for record-data info.
Option Strict On
Option Explicit On

Imports System.Threading
Imports Brilavel.LR5000.Lib.Tool
Imports Brilavel.LR5000.Lib.Define

Partial Friend Class ClassLR5000CommManager

    Partial Friend Class ClassLR509xDevice
#Region "ThreadDeviceSearchOnly Module"

        ''' <summary>
        ''' Raised on the search thread once identity and settings were both read, so handlers run
        ''' synchronously on that thread and delay the next pass.
        ''' </summary>
        Public Event Event_DriverConnectLR5000 As Event_DriverConnectLR5000EventHandler
        ''' <summary>
        ''' Raised by deviceSearch_LR5000DisconnectJob with the logger serial and the failing
        ''' status, just before the known serial is cleared.
        ''' </summary>
        Public Event Event_CommCompleted As Event_CommCompletedEventHandler
        Public Delegate Sub Event_DriverConnectLR5000EventHandler(ByVal a_info As ClassLR5000Info.InfoLR5000Base)
        Public Delegate Sub Event_CommCompletedEventHandler(ByVal logger_serial As Integer, ByVal status As ClassCommManager.CommStatus)


#Region "DeviceSearch"


        ''' <summary>
        ''' Sets the end flag, then pumps MyDoEvents until the search thread reports Stopped. It
        ''' must not be called from the search thread itself, because that thread cannot reach
        ''' Stopped while it is running this loop.
        ''' </summary>
        Private Sub ThreadDeviceSearchStop()
            Dim state As ThreadState
            If threadDeviceSearchObj Is Nothing Then Exit Sub
            Thread.VolatileWrite(fThreadDeviceSearchEnd, 1)
            Do
                state = CType(Thread.VolatileRead(CInt(threadDeviceSearchObj.ThreadState)), ThreadState)
                If state = ThreadState.Stopped Then Exit Do
                MyDoEvents()
            Loop
            ' Dropping the reference makes later calls return at the Nothing check, so stopping
            ' twice is harmless.
            threadDeviceSearchObj = Nothing
        End Sub
        ''' <summary>
        ''' A search is due only when nothing has been received for longer than the interval, so
        ''' regular traffic keeps postponing it. Ticks are 100 ns units: with an interval of
        ''' 10,000,000 ticks (1 s) and a last receive at T, the first due pass is after T + 1 s.
        ''' </summary>
        Private Function IsDeviceSearchExecTime() As Boolean
            If (Now.Ticks > Thread.VolatileRead(clsDriver.LastReceiveTime_Ticks) + _DeviceSearchInterval_ticks) Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Search thread body. Each pass ends with MyDoEvents and a 10 ms sleep. The loop ends when
        ''' fThreadDeviceSearchEnd becomes nonzero or when the probe reports an API or device error.
        ''' </summary>
        Private Sub Thread_DeviceSearch()
            Dim status As ClassCommManager.CommStatus = ClassCommManager.CommStatus.TIMEOUT
            Dim packet As ClassSendArgsLR5000 = New ClassSendArgsLR5000
            Dim app_packet As ClassLR5000Packet.ApplicationPacket = New ClassLR5000Packet.ApplicationPacket
            Dim clone_info As ClassLR5000Info.InfoLR5000Base
            Dim LR5000Setting As ClassLR5000Info.LR5000Settings

            While (Thread.VolatileRead(fThreadDeviceSearchEnd) = 0)
                ' A disabled or not-yet-due pass jumps to the label and still sleeps, so the loop
                ' does not spin at full speed.
                If iDeviceSearchEnabled = 0 Then GoTo Thread_DeviceSearch_Continue

                If IsDeviceSearchExecTime() = False Then GoTo Thread_DeviceSearch_Continue

                ' Fills packet, status and app_packet by reference. app_packet.DS_SourceAddress is
                ' what the judge methods below compare with the known serial.
                Me.deviceSearch_sendDeviceSearch(packet, status, app_packet)

                Select Case status
                    ' These two errors end the thread for good after clearing the serial, so
                    ' searching stays off until the thread is started again.
                    Case ClassCommManager.CommStatus.API_ERROR, ClassCommManager.CommStatus.DEVICE_ERROR
                        System.Diagnostics.Debug.Print("{0} Thread_DeviceSearch API,DEVICEエラーで終了", Now.ToString("HH:mm:ss.ff"))
                        _LoggerInfo.SerialNumber = 0
                        Exit While
                End Select
                ' Any other failure, such as TIMEOUT, goes to the disconnect job, which decides
                ' whether it counts as a real disconnection.
                If status <> ClassCommManager.CommStatus.COMM_OK Then
                    Me.deviceSearch_LR5000DisconnectJob(status)
                Else
                    ' Clearing the first-timeout time means the next timeout starts a fresh
                    ' measurement in deviceSearch_LR5000DisconnectJob.
                    _timeoutOccurredTime_ticks = 0                                                  '#3420
                    If isLR5092 = False Then
                        Me.deviceSearch_LR5091_JudgeModuleChanged(packet, status, app_packet)
                    Else
                        Me.deviceSearch_LR5092_JudgeModuleChanged(packet, status, app_packet)
                    End If

                    ' Zero here means either no module was known yet or the judge call just
                    ' cleared it because the serial changed; in both cases identity and settings
                    ' are read again in this same pass.
                    If _LoggerInfo.SerialNumber = 0 Then
                        clone_info = New ClassLR5000Info.InfoLR5000Base()
                        status = Me.Recv_LR5000IDNQuery(clone_info, True, Nothing)
                        If status = ClassCommManager.CommStatus.COMM_OK Then
                            ' CInt on strSerialNumber throws if that string is not numeric.
                            clone_info.Parent_ModuleKind = CInt(_LR509xKind)
                            clone_info.Parent_SerialNumber = CInt(clsDeviceInfo.strSerialNumber)
                            LR5000Setting = New ClassLR5000Info.LR5000Settings()
                            ' If the settings read fails, _LoggerInfo keeps serial zero, so the
                            ' whole identity and settings read is retried on the next due pass.
                            status = Me.Recv_LR5000AllSettingForDeviceSearch(LR5000Setting, True, Nothing)             '#3310
                            If status <> ClassCommManager.CommStatus.COMM_OK Then
                                System.Diagnostics.Debug.Print("{0} DeviceSearch:測定条件取得でエラー{1}", Now.ToString("HH:mm:ss.ff"), status)
                            Else
                                clone_info.ModuleComment = LR5000Setting.ModuleComment                            '#3310
                                ' A clone is stored while the original object is passed to the
                                ' event, and initDeviceSearchVariable runs before handlers are
                                ' called.
                                _LoggerInfo = clone_info.Clone()
                                Me.initDeviceSearchVariable()                                                     '#3331
                                RaiseEvent Event_DriverConnectLR5000(clone_info)
                            End If
                        End If
                    End If
                End If
' Target of the GoTo skips; every path through the loop reaches the pump and sleep here.
Thread_DeviceSearch_Continue:
                MyDoEvents()
                Thread.Sleep(10)
            End While
            System.Diagnostics.Debug.Print("{0} Thread_DeviceSearch 終了", Now.ToString("HH:mm:ss.ff"))
        End Sub

        ''' <summary>
        ''' All three arguments are outputs. On the LR5092 path only status and
        ''' app_packet.DS_SourceAddress are written.
        ''' </summary>
        Private Sub deviceSearch_sendDeviceSearch(ByRef packet As ClassSendArgsLR5000, _
                                                  ByRef status As ClassCommManager.CommStatus, _
                                                  ByRef app_packet As ClassLR5000Packet.ApplicationPacket)
            Dim LR5000_Status, serialNumber As Integer
            ' 送信処理
            ' DeviceSearchコマンド送信
            If isLR5092 = False Then
                ' The response slot and completion flag are cleared before sending. Without this,
                ' a result left from an earlier request would end the wait at once.
                packet = moduleMakePacket.MakeDeviceSearchCommand(Me._sourceAddress)
                RecvObjForDeviceSearch = Nothing
                System.Threading.Thread.VolatileWrite(iRecvCompletedForDeviceSearch, 0)
                Diagnostics.Debug.Print(Now.ToString("HH:mm:ss.ff") & " DeviceSearch送信")   '#3281
                status = Me.CommRequestJob(packet, True, AddressOf CallBackFunctionForDeviceSearch, Nothing, _DeviceSearchTimeout_ms)
                ' The wait ends only once the flag is 1, which CallBackFunctionForDeviceSearch
                ' sets after storing the response.
                While (System.Threading.Thread.VolatileRead(iRecvCompletedForDeviceSearch) = 0)
                    MyDoEvents()
                End While
                If (status <> ClassCommManager.CommStatus.COMM_OK) Then Exit Sub
                ' A missing response with an OK send status is reported as TIMEOUT, so the caller
                ' treats it like no reply.
                If RecvObjForDeviceSearch Is Nothing Then status = ClassCommManager.CommStatus.TIMEOUT
                app_packet = CType(RecvObjForDeviceSearch, ClassLR5000Packet.ApplicationPacket)
            Else
                ' LR5092 path: a synchronous status query returns whether a module is attached and
                ' its serial number.
                status = Me.Recv_LR5092_LR5000Status(LR5000_Status, serialNumber)
                If status <> ClassCommManager.CommStatus.COMM_OK Then
                    System.Diagnostics.Debug.Print("{0} LR5092_DeviceSearch 受信エラー", Now.ToString("HH:mm:ss.ff"))
                Else
                    ' A zero status is mapped to TIMEOUT so that "not attached" flows through the
                    ' same disconnect handling as a missing reply.
                    If LR5000_Status = 0 Then
                        status = ClassCommManager.CommStatus.TIMEOUT        '#3281
                    Else
                        status = ClassCommManager.CommStatus.COMM_OK
                    End If
                    If status = ClassCommManager.CommStatus.TIMEOUT Then
                        System.Diagnostics.Debug.Print("{0} LR5092_DeviceSearch データミニ未接続", Now.ToString("HH:mm:ss.ff"))
                    End If
                End If
                If status = ClassCommManager.CommStatus.COMM_OK Then
                    ' The serial is stored in DS_SourceAddress so
                    ' deviceSearch_LR5092_JudgeModuleChanged can compare the same field the other
                    ' path fills.
                    app_packet.DS_SourceAddress = CUInt(serialNumber)
                Else
                    ' Backs off 500 ms on the search thread after a failure or a missing module,
                    ' which slows the loop while nothing is attached.
                    System.Threading.Thread.Sleep(500)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Decides whether a failed probe is reported as a disconnection. A status other than
        ''' TIMEOUT clears the serial without an event. TIMEOUT on the LR5092 path is always
        ''' reported. On the other path it is reported at once if no disconnect command has been
        ''' sent. Otherwise the first timeout only records its time, and later timeouts are reported
        ''' by comparing Now against the judge times: judge time 1 inside the window after the
        ''' disconnect, judge time 2 after it.
        ''' </summary>
        Private Sub deviceSearch_LR5000DisconnectJob(ByRef status As ClassCommManager.CommStatus)       '#3420
            Dim bDisconnect As Boolean
            If status = ClassCommManager.CommStatus.TIMEOUT Then
                bDisconnect = False
                If isLR5092 = False Then
                    If _sendDisconnectTime_ticks = 0 Then

                        bDisconnect = True

                    Else
                        If _timeoutOccurredTime_ticks = 0 Then
                            _timeoutOccurredTime_ticks = Now.Ticks
                        Else
                            ' The window runs from _sendDisconnectTime_ticks for
                            ' _LR5000SleepStep2Time_ticks. Inside it a report needs Now past judge
                            ' time 1; after it a report needs Now before judge time 2.
                            If Now.Ticks < _sendDisconnectTime_ticks + _LR5000SleepStep2Time_ticks Then
                                If Now.Ticks > _disconnectJudgeTime_ticks_1 Then bDisconnect = True
                            Else
                                If Now.Ticks < _disconnectJudgeTime_ticks_2 Then bDisconnect = True
                            End If
                        End If
                    End If
                Else
                    bDisconnect = True
                End If
                If bDisconnect Then
                    ' Raised before the serial is cleared, so the event carries the serial of the
                    ' module that went away.
                    RaiseEvent Event_CommCompleted(LoggerSerialNumber, status)
                    _LoggerInfo.SerialNumber = 0
                End If
            Else
                _LoggerInfo.SerialNumber = 0
            End If
        End Sub
        ''' <summary>
        ''' Keeps the known serial in step with the address the search reply came from, and sends a
        ''' disconnect command once the keep-alive period after connecting has passed.
        ''' </summary>
        Private Sub deviceSearch_LR5091_JudgeModuleChanged(ByRef packet As ClassSendArgsLR5000, ByRef status As ClassCommManager.CommStatus, ByRef appPacket As ClassLR5000Packet.ApplicationPacket)
            ' A serial of -1 paired with an all-ones address is left as it is, so this case is not
            ' taken as a module swap.
            If _LoggerInfo.SerialNumber = -1 And appPacket.DS_SourceAddress = UInt32.MaxValue Then
                Exit Sub
                '20131021 LR5091の時に波形の展開中にDSしてきたデータミニと差し替わってから、展開後の表示中にDSをかけるとモジュール差し替えの対象となるバグの対応
            End If
            ' The mask keeps the low 30 bits of the address. For example, &HC0000123 becomes &H123
            ' (291) and matches a known serial of 291. A mismatch clears the serial, so the caller
            ' re-reads identity in the same pass.
            If _LoggerInfo.SerialNumber <> (appPacket.DS_SourceAddress And CUInt(&H3FFFFFFF)) Then     '20130815 0x3FFFFFFSではklockの最上位ビットを排除するため
                _LoggerInfo.SerialNumber = 0
            Else
                ' Only after _connectTime_ticks plus _keepAliveTime_ticks has passed, and only
                ' while _keepAlive is False, is a disconnect command sent.
                If Now.Ticks > _connectTime_ticks + _keepAliveTime_ticks Then
                    If _keepAlive = False Then
                        packet = moduleMakePacket.MakeDisconnectCommand(Me._sourceAddress, Me.isLR5092)
                        RecvObjForDeviceSearch = Nothing
                        System.Threading.Thread.VolatileWrite(iRecvCompletedForDeviceSearch, 0)
                        ' Same send-and-wait handshake as the search command, sharing the same
                        ' response slot and flag.
                        status = Me.CommRequestJob(packet, True, AddressOf CallBackFunctionForDeviceSearch, Nothing, _DeviceSearchTimeout_ms)
                        While (System.Threading.Thread.VolatileRead(iRecvCompletedForDeviceSearch) = 0)
                            MyDoEvents()
                        End While
                        ' The send time is recorded only on success.
                        ' deviceSearch_LR5000DisconnectJob uses it to decide how later timeouts
                        ' are judged.
                        If (status <> ClassCommManager.CommStatus.COMM_OK) Then
                        Else
                            '#3274:disconnect送信時、LR300 Keepalive 20秒 データミニ起動後60秒でDS切断
                            _sendDisconnectTime_ticks = Now.Ticks
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The LR5092 variant only checks for a swapped module, using the same 30-bit mask; it
        ''' never sends a disconnect command.
        ''' </summary>
        Private Sub deviceSearch_LR5092_JudgeModuleChanged(ByRef packet As ClassSendArgsLR5000, ByRef status As ClassCommManager.CommStatus, ByRef appPacket As ClassLR5000Packet.ApplicationPacket)
            If _LoggerInfo.SerialNumber <> (appPacket.DS_SourceAddress And CUInt(&H3FFFFFFF)) Then     '20130815 0x3FFFFFFSではklockの最上位ビットを排除するため
                System.Diagnostics.Debug.Print("{0} LR5092_JudgeModuleChanged:データミニが入れ替わった", Now.ToString("HH:mm:ss.ff"))
                _LoggerInfo.SerialNumber = 0
            Else
            End If
        End Sub

        ''' <summary>
        ''' Completion callback shared by the search and disconnect requests. The response is stored
        ''' before the flag is set, so a loop that sees the flag at 1 also sees the stored object.
        ''' </summary>
        Private Sub CallBackFunctionForDeviceSearch(ByVal status As ClassCommManager.CommStatus, _
                                          ByVal obj As Object)
            If status <> ClassCommManager.CommStatus.COMM_OK Then
                RecvObjForDeviceSearch = Nothing
            Else
                RecvObjForDeviceSearch = obj
            End If
            System.Threading.Thread.VolatileWrite(iRecvCompletedForDeviceSearch, 1)

        End Sub
#End Region

        ''' <summary>
        ''' In synchronous mode the parsed reply must be a Boolean. True gives COMM_OK, False or a
        ''' failed or empty parse gives RECEIVE_ERROR_STATUS, and any other type gives FORMAT_ERROR.
        ''' In asynchronous mode the return value is only CommRequestJob's status, and the reply
        ''' goes to the callback.
        ''' </summary>
        Private Function send_LR5092NormalCommand(ByVal a_packet As ClassSendArgsLR5000, _
                                                  ByVal a_wait_ms As Integer, _
                                                  ByVal a_fSync As Boolean, _
                                                  ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim obj As Object
            Dim status As ClassCommManager.CommStatus
            If a_fSync Then
                status = syncSendJob(a_packet, a_wait_ms)
                If status <> ClassCommManager.CommStatus.COMM_OK Then
                    Return status
                Else
                    obj = clsLR5000Manager.AnalyzeLR5092ReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), status)
                    If status <> ClassCommManager.CommStatus.COMM_OK OrElse obj Is Nothing Then
                        Return ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS
                    Else
                        If obj.GetType() IsNot GetType(Boolean) Then
                            Return ClassCommManager.CommStatus.FORMAT_ERROR
                        Else
                            ' IIf evaluates both arguments, which is harmless here because both
                            ' are constant enum values.
                            Return CType(IIf(CBool(obj), ClassCommManager.CommStatus.COMM_OK, ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS), ClassCommManager.CommStatus)
                        End If
                    End If
                End If
            Else
                Return CommRequestJob(a_packet, a_fSync, a_CallBackFunction, Nothing, a_wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Identity query with a 1 s wait. After a failed or empty parse the output is replaced by
        ''' a new empty object and the analysis status is returned.
        ''' </summary>
        Public Function Recv_LR5092IDNQuery(ByRef info_Lr5000Base As ClassLR5000Info.InfoLR5000Base, _
                                            ByVal a_fSync As Boolean, _
                                            ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000IDNQuery(True)
            wait_ms = 1000
            Dim obj As Object
            Dim status As ClassCommManager.CommStatus
            If a_fSync Then
                status = syncSendJob(packet, wait_ms)
                If status <> ClassCommManager.CommStatus.COMM_OK Then
                    Return status
                Else
                    obj = clsLR5000Manager.AnalyzeLR5092ReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), status)
                    If status <> ClassCommManager.CommStatus.COMM_OK OrElse obj Is Nothing Then
                        info_Lr5000Base = New ClassLR5000Info.InfoLR5000Base()
                        Return status
                    Else
                        ' The type test is exact, so a subclass of InfoLR5000Base would be
                        ' rejected as FORMAT_ERROR.
                        If obj.GetType() IsNot GetType(ClassLR5000Info.InfoLR5000Base) Then
                            Return ClassCommManager.CommStatus.FORMAT_ERROR
                        Else
                            info_Lr5000Base = CType(obj, ClassLR5000Info.InfoLR5000Base)
                            Return ClassCommManager.CommStatus.COMM_OK
                        End If
                    End If
                End If
            Else
                Return CommRequestJob(packet, a_fSync, a_CallBackFunction, Nothing, wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Always synchronous with a 2 s wait. The status and serial outputs are written by the
        ''' analyzer only when the send succeeded.
        ''' </summary>
        Public Function Recv_LR5092_LR5000Status(ByRef LR5000_Status As Integer, ByRef serialNumber As Integer) As ClassCommManager.CommStatus
            Dim wait_ms As Integer = 2000
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5092_LR5000StatusQuery()
            Dim status As ClassCommManager.CommStatus = syncSendJob(packet, wait_ms)
            If status <> ClassCommManager.CommStatus.COMM_OK Then
                Return status
            Else
                status = clsLR5000Manager.AnalyzeLR5092_LR5000StatusQuery(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), LR5000_Status, serialNumber)
                If status <> ClassCommManager.CommStatus.COMM_OK Then
                    Return status
                Else
                    Return ClassCommManager.CommStatus.COMM_OK
                End If
            End If
        End Function

        ''' <summary>
        ''' The slot number is narrowed with CByte, which throws for values outside 0 to 255. An OK
        ''' parse that yields nothing sets setting to Nothing and still returns COMM_OK, which
        ''' Recv_LR5092_LR5000SettingCount reads as an empty slot.
        ''' </summary>
        Public Function Recv_LR5092_LR5000Setting(ByVal a_SettingNumber As Integer, _
                                                  ByRef setting As ClassLR5000Info.LR5000Settings, _
                                                  ByVal a_fSync As Boolean, _
                                                  ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer = 2000
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5092_LR5000SettingQuery(CByte(a_SettingNumber))
            Dim obj As Object
            Dim status As ClassCommManager.CommStatus
            If a_fSync Then
                status = syncSendJob(packet, wait_ms)
                If status <> ClassCommManager.CommStatus.COMM_OK Then
                    Return status
                Else
                    obj = clsLR5000Manager.AnalyzeLR5092_LR5000SettingQuery(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), status)
                    If status <> ClassCommManager.CommStatus.COMM_OK Then
                        Return status
                    Else
                        If obj Is Nothing Then
                            setting = Nothing
                            Return ClassCommManager.CommStatus.COMM_OK
                        Else
                            If obj.GetType() IsNot GetType(ClassLR5000Info.LR5000Settings) Then
                                Return ClassCommManager.CommStatus.FORMAT_ERROR
                            Else
                                setting = CType(obj, ClassLR5000Info.LR5000Settings)
                                ' The parsed settings are stamped with the currently known logger
                                ' serial, not a serial taken from the reply.
                                setting.SerialNumber = LoggerInfo.SerialNumber
                                Return ClassCommManager.CommStatus.COMM_OK
                            End If
                        End If
                    End If
                End If
            Else
                Return CommRequestJob(packet, a_fSync, a_CallBackFunction, Nothing, wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Settings write with a 3 s wait. The reply is judged by send_LR5092NormalCommand's
        ''' Boolean rule.
        ''' </summary>
        Public Function Send_LR5092_LR5000Setting(ByVal a_SettingNumber As Integer, _
                                                  ByVal a_setting As ClassLR5000Info.LR5000Settings, _
                                                  ByVal a_fSync As Boolean, _
                                                  ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer = 3000
            Dim packet As ClassSendArgsLR5000
            packet = moduleMakePacket.MakeLR5092_LR5000SettingCommand(CByte(a_SettingNumber), a_setting)
            Return send_LR5092NormalCommand(packet, wait_ms, a_fSync, a_CallBackFunction)
        End Function

        ''' <summary>
        ''' SD card status query with a 1 s wait. The boxed enum must match the exact enum type, or
        ''' FORMAT_ERROR is returned.
        ''' </summary>
        Public Function Recv_LR5092SDCardStatus(ByRef sd_status As ClassLR5000Info.enumSDCardStatus, _
                                                ByVal a_fSync As Boolean, _
                                                ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer = 1000
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5092_SDStatusQuery()
            Dim obj As Object
            Dim status As ClassCommManager.CommStatus
            If a_fSync Then
                status = syncSendJob(packet, wait_ms)
                If status <> ClassCommManager.CommStatus.COMM_OK Then
                    Return status
                Else
                    obj = clsLR5000Manager.AnalyzeLR5092_SDStatusQuery(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), status)
                    If status <> ClassCommManager.CommStatus.COMM_OK OrElse obj Is Nothing Then
                        Return status
                    Else
                        If obj.GetType() IsNot GetType(ClassLR5000Info.enumSDCardStatus) Then
                            Return ClassCommManager.CommStatus.FORMAT_ERROR
                        Else
                            sd_status = CType(obj, ClassLR5000Info.enumSDCardStatus)
                            Return ClassCommManager.CommStatus.COMM_OK
                        End If
                    End If
                End If
            Else
                Return CommRequestJob(packet, a_fSync, a_CallBackFunction, Nothing, wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Counts filled slots by reading slots 1 to 16 synchronously and stopping at the first
        ''' empty one, so the result is at most 16. For example, with slots 1 to 3 filled and slot 4
        ''' empty, count is 3. On an error the error is returned, with count holding the slots read
        ''' before it.
        ''' </summary>
        Public Function Recv_LR5092_LR5000SettingCount(ByRef count As Integer, _
                                                       ByVal a_fSync As Boolean, _
                                                       ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim setting As ClassLR5000Info.LR5000Settings = New ClassLR5000Info.LR5000Settings()
            count = 0
            Dim status As ClassCommManager.CommStatus
            For i As Integer = 1 To 16
                status = Recv_LR5092_LR5000Setting(i, setting, True, Nothing)
                If status <> ClassCommManager.CommStatus.COMM_OK Then Return status
                If setting Is Nothing Then Return ClassCommManager.CommStatus.COMM_OK
                count += 1
            Next
            Return ClassCommManager.CommStatus.COMM_OK
        End Function

        ''' <summary>
        ''' Delete command with a 2 s wait, judged by send_LR5092NormalCommand's Boolean rule.
        ''' </summary>
        Public Function Send_LR5092_DeleteAllLR5000Setting(ByVal a_fSync As Boolean, _
                                                           ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer = 2000
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5092_DeleteLR5000SettingCommand(255)
            Return send_LR5092NormalCommand(packet, wait_ms, a_fSync, a_CallBackFunction)
        End Function

        ''' <summary>
        ''' Returns COMM_OK as soon as a worker thread is started. The outcome is not in the return
        ''' value; the callback and cancel delegates are handed to the thread.
        ''' </summary>
        Public Function Recv_LR5092RecordDataInfo(ByVal a_SDCard As Boolean, _
                                                  ByVal a_fSync As Boolean, _
                                                  ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, _
                                                  ByVal a_CancelFunction As ClassCommManager.Delegate_IsCancelFunction) As ClassCommManager.CommStatus
            If a_SDCard = False Then
                ThreadStartRAM(a_CallBackFunction, a_CancelFunction)
                Return ClassCommManager.CommStatus.COMM_OK
            Else
                ' Cleared so the shared thread body reads record info rather than a folder count.
                fGetFolderCount = False
                ThreadStart(a_CallBackFunction, a_CancelFunction)
                Return ClassCommManager.CommStatus.COMM_OK
            End If
        End Function

        ''' <summary>
        ''' Sets the folder-count flags and then starts the same worker thread that record-info
        ''' reads use.
        ''' </summary>
        Public Function Recv_LR5092RecordDataFolderCount(ByVal a_fModuleCount As Boolean, _
                                                         ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, _
                                                         ByVal a_CancelFunction As ClassCommManager.Delegate_IsCancelFunction) As ClassCommManager.CommStatus
            fGetFolderCount = True
            fGetModuleFolderCount = a_fModuleCount
            ThreadStart(a_CallBackFunction, a_CancelFunction)
            Return ClassCommManager.CommStatus.COMM_OK
        End Function

        ''' <summary>
        ''' The delegates are stored in fields the thread body reads. The end flag is reset before
        ''' starting, so an earlier stop request does not end the new thread at once.
        ''' </summary>
        Private Sub ThreadStart(ByVal a_callbackFunc As ClassCommManager.Delegate_CommCompleted, _
                                ByVal a_cancelFunc As ClassCommManager.Delegate_IsCancelFunction)
            callBackFunc_RecvLR5092Info = a_callbackFunc
            isCancelFunc_RecvLR5092Info = a_cancelFunc
            Thread.VolatileWrite(fThreadEnd_RecvLR5092Info, 0)
            threadObj_RecvLR5092Info = New System.Threading.Thread(AddressOf thread_RecvLR5092RecordInfo)
            With threadObj_RecvLR5092Info
                .Name = "Thread_RecvLR5092RecordInfo"
                .Start()
            End With
        End Sub

        ''' <summary>
        ''' Sets the end flag and pumps MyDoEvents until the worker reports Stopped. Unlike
        ''' ThreadDeviceSearchStop, it keeps the thread reference.
        ''' </summary>
        Private Sub ThreadStop(ByVal a_callbackFunc As ClassCommManager.Delegate_CommCompleted, _
                               ByVal a_cancelFunc As ClassCommManager.Delegate_IsCancelFunction)
            Thread.VolatileWrite(fThreadEnd_RecvLR5092Info, 1)
            Do
                Dim state As ThreadState
                state = CType(Thread.VolatileRead(CInt(threadObj_RecvLR5092Info.ThreadState)), ThreadState)
                If state = ThreadState.Stopped Then Exit Do
                MyDoEvents()
            Loop
        End Sub

#End Region

    End Class


End Class
