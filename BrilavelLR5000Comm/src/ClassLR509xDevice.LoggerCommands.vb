' Sends commands and queries to a logger device and turns its replies into typed values for the
' caller. Each public method builds a packet through moduleMakePacket and asks setLR5092Timeout to
' approve the wait time. It then either queues the packet and returns at once, or runs it
' synchronously through syncSendJob. The synchronous path relies on shared fields: CommRequestJob
' blocks on the request's mreSync until EventRecvCompleted stores a status in
' commRequest_CommStatus, and syncSendJob then waits for CallBackFunction to put the reply in
' RecvObj and raise iRecvCompleted. Because RecvObj and iRecvCompleted are single fields,
' overlapping synchronous exchanges would share them.
Imports System.IO.Ports
Imports Brilavel.LR5000.Lib
Imports System.Threading

''' <summary>
''' LR5000コミニュケーションクラス
''' </summary>
Partial Friend Class ClassLR5000CommManager
    Partial Friend Class ClassLR509xDevice

#Region "Class member."
        '通信ドライバークラス
        '通信タイムアウト時間

        '通信受信終了

#End Region

#Region "ロガーへのコマンド送信・問い合わせ"
        ''' <summary>
        ''' Sets the logger clock to new_time. The timeout check uses the isLR5092 field rather than
        ''' the fLR5092 parameter, and the reply is analysed by the manager argument instead of
        ''' clsLR5000Manager. In the synchronous path, a Boolean reply of True gives COMM_OK, False
        ''' gives RECEIVE_ERROR_STATUS, and any other type gives FORMAT_ERROR. In the asynchronous
        ''' path the result goes to a_CallBackFunction instead.
        ''' </summary>
        Public Function Send_LR5000TimeCommand(ByVal new_time As DateTime, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, ByVal manager As ClassLR5000CommManager, Optional ByVal fLR5092 As Boolean = False, Optional ByVal fSendToLR5092 As Boolean = False) As ClassCommManager.CommStatus
            Dim wait_ms As Integer = 1000
            Dim packet As ClassSendArgsLR5000
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            Dim result As Object
            Dim recvStatus As ClassCommManager.CommStatus
            ' A non-OK status from setLR5092Timeout ends the call before anything is sent.
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

            packet = moduleMakePacket.MakeLR5000TimeCommand(new_time, fLR5092, fSendToLR5092)
            If a_fSync Then
                recvStatus = syncSendJob(packet, wait_ms)
                If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") + ",Send_LR5000TimeCommand, 0, status = " + recvStatus.ToString)
                    Return recvStatus
                End If
                result = manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
                ' The reply is accepted only when the analysis leaves recvStatus at COMM_OK and
                ' returns an object; otherwise recvStatus is returned as it stands.
                If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") + ",Send_LR5000TimeCommand, 1, status = " + recvStatus.ToString)
                    Return recvStatus
                End If
                ' GetType IsNot compares exact runtime types, so only a boxed Boolean passes; any
                ' other object, even one convertible to Boolean, gives FORMAT_ERROR.
                If result.GetType IsNot GetType(Boolean) Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") + ",Send_LR5000TimeCommand, 2, ObjectがBooleanじゃ無い")
                    Return ClassCommManager.CommStatus.FORMAT_ERROR
                End If
                If CBool(result) Then
                    Return ClassCommManager.CommStatus.COMM_OK
                Else
                    Return ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS
                End If
            Else
                Return CommRequestJob(packet, a_fSync, a_CallBackFunction, Nothing, wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Runs one request synchronously and leaves the reply in RecvObj. RecvObj and
        ''' iRecvCompleted are cleared first so that a reply from an earlier exchange cannot be
        ''' taken for this one. The request is made with fSync True and CallBackFunction as its
        ''' callback, so CommRequestJob blocks on mreSync. After it returns COMM_OK, the loop keeps
        ''' pumping with Tool.MyDoEvents until CallBackFunction writes 1. The loop has no clock or
        ''' count of its own. COMM_OK here only means a reply cycle ended; RecvObj is Nothing if the
        ''' callback reported a failure.
        ''' </summary>
        Private Function syncSendJob(ByVal packet As ClassSendArgsLR5000, ByVal a_wait_ms As Integer) As ClassCommManager.CommStatus
            RecvObj = Nothing
            Thread.VolatileWrite(iRecvCompleted, 0)
            Dim status As ClassCommManager.CommStatus = CommRequestJob(packet, True, AddressOf CallBackFunction, Nothing, a_wait_ms)
            If status <> ClassCommManager.CommStatus.COMM_OK Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") + ",syncSendJob, status = " + status.ToString)
                Return status
            End If

            Do While Thread.VolatileRead(iRecvCompleted) = 0
                Tool.MyDoEvents()
            Loop
            Return ClassCommManager.CommStatus.COMM_OK
        End Function

        ''' <summary>
        ''' Reads the logger clock into logger_time. The second argument to setLR5092Timeout is Not
        ''' fLR5092 And isLR5092, and Not binds tighter than And. So with fLR5092 True the argument
        ''' is False whatever isLR5092 holds, and with fLR5092 False it equals isLR5092.
        ''' </summary>
        Public Function Recv_LR5000TimeQuery(ByRef logger_time As DateTime, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, Optional ByVal fLR5092 As Boolean = False) As ClassCommManager.CommStatus
            Dim wait_ms As Integer
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000TimeQuery(fLR5092)
            wait_ms = 1000
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, Not fLR5092 And isLR5092)
            Dim result As Object
            Dim recvStatus As ClassCommManager.CommStatus
            If status <> ClassCommManager.CommStatus.COMM_OK Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") + ",Recv_LR5000TimeQuery, status0 = " + status.ToString)
                Return status
            End If

            If a_fSync Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") + ",Recv_LR5000TimeQuery, 通信開始")
                recvStatus = syncSendJob(packet, wait_ms)
                If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") + ",Recv_LR5000TimeQuery, syncSendJob, status = " + recvStatus.ToString)
                    Return recvStatus
                End If
                result = clsLR5000Manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
                If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") + ",Recv_LR5000TimeQuery, AnalyzeReceiveData, エラー, status = " + recvStatus.ToString)
                    ' An analysis failure resets logger_time to DateTime.MinValue. A FORMAT_ERROR
                    ' below leaves it unchanged, and so does the asynchronous path.
                    logger_time = DateTime.MinValue
                    Return recvStatus
                End If
                If result.GetType IsNot GetType(DateTime) Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") + ",Recv_LR5000TimeQuery, AnalyzeReceiveData, ObjectがDateじゃ無い")
                    Return ClassCommManager.CommStatus.FORMAT_ERROR
                End If
                logger_time = CDate(result)
                Return ClassCommManager.CommStatus.COMM_OK
            Else
                ' With a_fSync False, CommRequestJob queues the packet and returns COMM_OK once
                ' the driver accepts it; logger_time is not written and the reply goes to
                ' a_CallBackFunction.
                Return CommRequestJob(packet, a_fSync, a_CallBackFunction, Nothing, wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Reads the logger's identification data into info_Lr5000Base. The query packet is always
        ''' built with False, and the timeout check uses isLR5092 directly.
        ''' </summary>
        Public Function Recv_LR5000IDNQuery(ByRef info_Lr5000Base As ClassLR5000Info.InfoLR5000Base, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000IDNQuery(False)
            wait_ms = 1000
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            Dim result As Object
            Dim recvStatus As ClassCommManager.CommStatus
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

            If a_fSync Then
                recvStatus = syncSendJob(packet, wait_ms)
                If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then Return recvStatus
                result = clsLR5000Manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
                If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then
                    ' On analysis failure the caller gets a newly constructed InfoLR5000Base
                    ' rather than Nothing or its previous object.
                    info_Lr5000Base = New ClassLR5000Info.InfoLR5000Base()
                    Return recvStatus
                End If
                If result.GetType IsNot GetType(ClassLR5000Info.InfoLR5000Base) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
                info_Lr5000Base = CType(result, ClassLR5000Info.InfoLR5000Base)
                Return ClassCommManager.CommStatus.COMM_OK
            Else
                Return CommRequestJob(packet, a_fSync, a_CallBackFunction, Nothing, wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Reads the logger state. a_fLR5092 goes to the packet builder and, negated, into the
        ''' timeout check, the same way as in Recv_LR5000TimeQuery.
        ''' </summary>
        Public Function Recv_LR5000StatusQuery(ByRef lr5000_status As ClassLR5000Info.enumLR5000Status, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, Optional ByVal a_fLR5092 As Boolean = False) As ClassCommManager.CommStatus
            Dim wait_ms As Integer
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000StatusQuery(a_fLR5092)
            wait_ms = 1000
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, Not a_fLR5092 And isLR5092)
            Dim result As Object
            Dim recvStatus As ClassCommManager.CommStatus
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

            If a_fSync Then
                recvStatus = syncSendJob(packet, wait_ms)
                If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then Return recvStatus
                result = clsLR5000Manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
                If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then
                    ' error_value marks an analysis failure in the output; a FORMAT_ERROR on the
                    ' next check leaves lr5000_status as it was.
                    lr5000_status = ClassLR5000Info.enumLR5000Status.error_value
                    Return recvStatus
                End If
                If result.GetType IsNot GetType(ClassLR5000Info.enumLR5000Status) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
                lr5000_status = CType(result, ClassLR5000Info.enumLR5000Status)
                Return ClassCommManager.CommStatus.COMM_OK
            Else
                Return CommRequestJob(packet, a_fSync, a_CallBackFunction, Nothing, wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Reads one battery status byte, converted with CByte from a reply that must be exactly a
        ''' Byte.
        ''' </summary>
        Public Function Recv_LR5000BatteryQuery(ByRef battery_status As Byte, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000BatteryQuery(False)
            wait_ms = 1000
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            Dim result As Object
            Dim recvStatus As ClassCommManager.CommStatus
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

            If a_fSync Then
                recvStatus = syncSendJob(packet, wait_ms)
                If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then Return recvStatus
                result = clsLR5000Manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
                If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then
                    ' A failed analysis also yields 0, so the returned status, not the byte, tells
                    ' whether the reading is real.
                    battery_status = 0
                    Return recvStatus
                End If
                If result.GetType IsNot GetType(Byte) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
                battery_status = CByte(result)
                Return ClassCommManager.CommStatus.COMM_OK
            Else
                Return CommRequestJob(packet, a_fSync, a_CallBackFunction, Nothing, wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Starts recording; sync handling and the Boolean reply check are done by
        ''' send_NormalCommand.
        ''' </summary>
        Public Function Send_LR5000RecordStartCommand(ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000RecordStartCommand(False)
            wait_ms = 1000
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status
            Return send_NormalCommand(packet, wait_ms, a_fSync, a_CallBackFunction)
        End Function

        ''' <summary>
        ''' Stops recording, following the same path as Send_LR5000RecordStartCommand.
        ''' </summary>
        Public Function Send_LR5000RecordStopCommand(ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000RecordStopCommand(False)
            wait_ms = 1000
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status
            Return send_NormalCommand(packet, wait_ms, a_fSync, a_CallBackFunction)
        End Function

        ''' <summary>
        ''' Classifies the recording state from a status query. The query always runs synchronously
        ''' through syncSendJob with a 2000 ms wait, and a_fSync and a_CallBackFunction are not
        ''' used. recordStatus is written only when the reply analyses cleanly and is exactly an
        ''' enumLR5000Status.
        ''' </summary>
        Public Function Recv_LR5000RecordStatus(ByVal a_fSync As Boolean, ByRef recordStatus As ClassLR5000Info.enumRecStatus, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim loggerStatus As ClassLR5000Info.enumLR5000Status
            Dim wait_ms As Integer = 2000
            Dim packet As ClassSendArgsLR5000
            Dim result As Object
            Dim recvStatus As ClassCommManager.CommStatus
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

            packet = moduleMakePacket.MakeLR5000StatusQuery(False)
            recvStatus = syncSendJob(packet, wait_ms)
            If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then Return recvStatus
            result = clsLR5000Manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
            If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then Return recvStatus
            If result.GetType IsNot GetType(ClassLR5000Info.enumLR5000Status) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
            loggerStatus = CType(result, ClassLR5000Info.enumLR5000Status)
            ' init and rec_stop map to idle, and recording and rec_wait map to recording.
            ' Every other state, including error values, maps to _stop.
            Select Case loggerStatus
                Case ClassLR5000Info.enumLR5000Status.init, ClassLR5000Info.enumLR5000Status.rec_stop
                    recordStatus = ClassLR5000Info.enumRecStatus.idle
                Case ClassLR5000Info.enumLR5000Status.recording, ClassLR5000Info.enumLR5000Status.rec_wait
                    recordStatus = ClassLR5000Info.enumRecStatus.recording
                Case Else
                    recordStatus = ClassLR5000Info.enumRecStatus._stop
            End Select
            Return ClassCommManager.CommStatus.COMM_OK
        End Function

        ''' <summary>
        ''' Reads three Single values from the logger, always synchronously with a 2000 ms wait.
        ''' </summary>
        Public Function Recv_LR5000FactLR5021Data(ByRef MeasData As Single()) As ClassCommManager.CommStatus
            Dim wait_ms As Integer = 2000
            Dim packet As ClassSendArgsLR5000
            Dim result As Object
            Dim values As Single()
            Dim recvStatus As ClassCommManager.CommStatus
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            Dim i As Integer
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

            packet = moduleMakePacket.MakeLR5000FactLR5021DataQuery()
            recvStatus = syncSendJob(packet, wait_ms)
            If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then Return recvStatus
            result = clsLR5000Manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
            If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then Return recvStatus
            If result.GetType IsNot GetType(Single()) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
            values = CType(result, Single())
            ' Both the reply and the caller's array must hold exactly three elements. MeasData is
            ' filled in place, so the caller must allocate it, and a Nothing array would throw at
            ' .Length. For example, a four-element reply gives FORMAT_ERROR and leaves MeasData
            ' untouched.
            If values.Length <> 3 Then Return ClassCommManager.CommStatus.FORMAT_ERROR
            If MeasData.Length <> 3 Then Return ClassCommManager.CommStatus.FORMAT_ERROR
            For i = 0 To 2
                MeasData(i) = values(i)
            Next
            Return ClassCommManager.CommStatus.COMM_OK
        End Function

        ''' <summary>
        ''' Clears logger data using DEFAULT_TIMEOUT_MS instead of a fixed wait. It applies the same
        ''' negated-flag timeout check as Recv_LR5000StatusQuery.
        ''' </summary>
        Public Function Send_LR5000DataClearCommand(ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, Optional ByVal a_fLR5092 As Boolean = False) As ClassCommManager.CommStatus
            Dim wait_ms As Integer
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000DataClearCommand(a_fLR5092)
            wait_ms = DEFAULT_TIMEOUT_MS
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, Not a_fLR5092 And isLR5092)
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status
            Return send_NormalCommand(packet, wait_ms, a_fSync, a_CallBackFunction)
        End Function

        ''' <summary>
        ''' Sends a reset using DEFAULT_TIMEOUT_MS and the same negated-flag timeout check as
        ''' Send_LR5000DataClearCommand.
        ''' </summary>
        Public Function Send_LR5000ResetCommand(ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, Optional ByVal a_fLR5092 As Boolean = False) As ClassCommManager.CommStatus
            Dim wait_ms As Integer
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000ResetCommand(a_fLR5092)
            wait_ms = DEFAULT_TIMEOUT_MS
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, Not a_fLR5092 And isLR5092)
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status
            Return send_NormalCommand(packet, wait_ms, a_fSync, a_CallBackFunction)
        End Function

        ''' <summary>
        ''' Fills recInfo in three synchronous exchanges: one status query, then a record info query
        ''' for recNo 0 and for recNo 1. a_fSync and a_CallBackFunction are not used. Any failure
        ''' returns at once, so recInfo may already hold RecStatus and the first block when an error
        ''' comes back.
        ''' </summary>
        Public Function Recv_LR5000RecordInfoQuery(ByRef recInfo As ClassLR5000Info.InfoLR5000RecData, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer = 2000
            Dim packet As ClassSendArgsLR5000
            Dim result As Object
            Dim recvStatus As ClassCommManager.CommStatus
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            Dim recBase As ClassLR5000Info.InfoRecBase
            Dim recNo As Byte
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

            packet = New ClassSendArgsLR5000()
            packet = moduleMakePacket.MakeLR5000StatusQuery(False)
            recvStatus = syncSendJob(packet, wait_ms)
            If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then Return recvStatus
            result = clsLR5000Manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
            If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then Return recvStatus
            If result.GetType IsNot GetType(ClassLR5000Info.enumLR5000Status) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
            ' Unlike Recv_LR5000RecordStatus, rec_stop is not listed here, so it maps to
            ' _stop.
            Select Case CType(result, ClassLR5000Info.enumLR5000Status)
                Case ClassLR5000Info.enumLR5000Status.recording, ClassLR5000Info.enumLR5000Status.rec_wait
                    recInfo.RecStatus = ClassLR5000Info.enumRecStatus.recording
                Case ClassLR5000Info.enumLR5000Status.init
                    recInfo.RecStatus = ClassLR5000Info.enumRecStatus.idle
                Case Else
                    recInfo.RecStatus = ClassLR5000Info.enumRecStatus._stop
            End Select

            ' Record 0 goes to infoRecoedData1 and record 1 to infoRecoedData2; each reply must be
            ' exactly an InfoRecBase.
            For recNo = 0 To 1
                packet = moduleMakePacket.MakeLR5000RecordInfoQuery(recNo, False)
                recvStatus = syncSendJob(packet, wait_ms)
                If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then Return recvStatus
                result = clsLR5000Manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
                If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then Return recvStatus
                If result.GetType IsNot GetType(ClassLR5000Info.InfoRecBase) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
                recBase = CType(result, ClassLR5000Info.InfoRecBase)
                If recNo = 0 Then
                    recInfo.infoRecoedData1 = recBase
                Else
                    recInfo.infoRecoedData2 = recBase
                End If
            Next
            Return ClassCommManager.CommStatus.COMM_OK
        End Function

        ''' <summary>
        ''' Reads the settings of record a_recID. The reply is analysed by
        ''' AnalyzeRecordSettingQuery, not AnalyzeReceiveData.
        ''' </summary>
        Public Function Recv_LR5000RecordSettingQuery(ByVal a_recID As Byte, ByRef rec_setting As ClassLR5000Info.LR5000Settings, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer = 2000
            Dim packet As ClassSendArgsLR5000
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            Dim funcName As String
            Dim result As Object
            Dim recvStatus As ClassCommManager.CommStatus
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

            packet = moduleMakePacket.MakeLR5000RecordSettingQuery(a_recID, False)
            If a_fSync Then
                recvStatus = syncSendJob(packet, wait_ms)
                If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then Return recvStatus
                result = clsLR5000Manager.AnalyzeRecordSettingQuery(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
                If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then Return recvStatus
                If result.GetType IsNot GetType(ClassLR5000Info.LR5000Settings) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
                rec_setting = CType(result, ClassLR5000Info.LR5000Settings)
                ' The serial number in the result is replaced with this device's
                ' LoggerInfo.SerialNumber. Then checkCHUseSettingIsOK runs with funcName, and its
                ' outcome does not change the COMM_OK returned.
                rec_setting.SerialNumber = LoggerInfo.SerialNumber
                funcName = "Recv_LR5000RecordSettingQuery : "
                checkCHUseSettingIsOK(rec_setting, funcName)
                Return ClassCommManager.CommStatus.COMM_OK
            Else
                Return CommRequestJob(packet, a_fSync, a_CallBackFunction, Nothing, wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Shared tail for commands whose reply is a Boolean. Unlike the query methods, a failed
        ''' analysis is reported as RECEIVE_ERROR_STATUS rather than as the analysis status, so a
        ''' failed analysis and a False reply give the same result.
        ''' </summary>
        Private Function send_NormalCommand(ByVal a_packet As ClassSendArgsLR5000, ByVal a_wait_ms As Integer, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim result As Object
            Dim recvStatus As ClassCommManager.CommStatus
            If a_fSync Then
                recvStatus = syncSendJob(a_packet, a_wait_ms)
                If recvStatus <> ClassCommManager.CommStatus.COMM_OK Then Return recvStatus
                result = clsLR5000Manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), recvStatus)
                If Not (recvStatus = ClassCommManager.CommStatus.COMM_OK AndAlso result IsNot Nothing) Then Return ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS
                If result.GetType IsNot GetType(Boolean) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
                ' IIf returns Object, so the chosen CommStatus is cast back. A True reply gives
                ' COMM_OK and False gives RECEIVE_ERROR_STATUS.
                Return CType(IIf(CBool(result), ClassCommManager.CommStatus.COMM_OK, ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS), ClassCommManager.CommStatus)
            Else
                Return CommRequestJob(a_packet, a_fSync, a_CallBackFunction, Nothing, a_wait_ms)
            End If
        End Function

        ''' <summary>
        ''' Requests stored data of record a_recID between start_time and end_time. No reply is
        ''' analysed here: the packet goes straight to CommRequestJob together with
        ''' a_CancelFunction, so the data reaches a_CallBackFunction. With a_fSync True the call
        ''' blocks until EventRecvCompleted signals. a_recID is narrowed to a Byte by
        ''' Tool.Integer2Byte.
        ''' </summary>
        Public Function Recv_LR5000RecordData(ByVal a_recID As Integer, ByVal start_time As DateTime, ByVal end_time As DateTime, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, ByVal a_CancelFunction As ClassCommManager.Delegate_IsCancelFunction) As ClassCommManager.CommStatus
            Dim wait_ms As Integer = 2000
            Dim packet As ClassSendArgsLR5000
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

            packet = moduleMakePacket.MakeLR5000RecDataQuery(Tool.Integer2Byte(a_recID), start_time, end_time, False)
            Return CommRequestJob(packet, a_fSync, a_CallBackFunction, a_CancelFunction, wait_ms)
        End Function

        ''' <summary>
        ''' Sends the collected-last-time value for record a_recID together with the manager's
        ''' _sourceAddress. a_collectedLastTime is passed ByRef but is only read.
        ''' </summary>
        Public Function Send_LR5000CollectedLastTime(ByVal a_recID As Byte, ByRef a_collectedLastTime As UInteger, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted) As ClassCommManager.CommStatus
            Dim wait_ms As Integer
            Dim packet As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000SetCollectIDCommand(a_recID, clsLR5000Manager._sourceAddress, a_collectedLastTime, False)
            wait_ms = 1000
            Dim status As ClassCommManager.CommStatus = setLR5092Timeout(wait_ms, isLR5092)
            If status <> ClassCommManager.CommStatus.COMM_OK Then Return status
            Return send_NormalCommand(packet, wait_ms, a_fSync, a_CallBackFunction)
        End Function
#End Region

#Region "通信リクエストを実行する"
        ''' <summary>
        ''' 通信リクエストを実行する
        ''' </summary>
        Private Function CommRequestJob(ByVal packet As ClassSendArgsLR5000, ByVal a_fsync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, ByVal a_IsCancelFunction As ClassCommManager.Delegate_IsCancelFunction, ByVal a_timeout_ms As Integer) As ClassCommManager.CommStatus
            ' A timeout of -1 selects DEFAULT_TIMEOUT_MS; any other value, including 0, goes to
            ' the request unchanged.
            If a_timeout_ms = -1 Then a_timeout_ms = DEFAULT_TIMEOUT_MS
            Dim commRequestObj As New ClassCommRequest(packet, a_fsync, a_CallBackFunction, a_IsCancelFunction, a_timeout_ms)
            ' mreSync is reset before the driver sees the request, so the WaitOne below waits for
            ' this request's signal from EventRecvCompleted.
            commRequestObj.mreSync.Reset()
            Dim status = clsDriver.CommRequest(commRequestObj)
            If status <> ClassCommManager.CommStatus.COMM_OK Then
                System.Diagnostics.Debug.Print(DateAndTime.Now.ToString("HH:mm:ss.ff") + ",CommRequestJob," + status.ToString)
                Return status
            End If

            ' Asynchronous requests return COMM_OK as soon as the driver accepts them; their final
            ' status arrives later through the event.
            If commRequestObj.fSync = False Then Return ClassCommManager.CommStatus.COMM_OK

            commRequestObj.mreSync.WaitOne()
            ' The status is the event kind that EventRecvCompleted stored, read back as a
            ' CommStatus. It is written before mreSync.Set, so it is in place when WaitOne
            ' returns.
            Return CType(Thread.VolatileRead(commRequest_CommStatus), ClassCommManager.CommStatus)
        End Function
#End Region

#Region "送信完了時のイベントハンドラ"
        ''' <summary>
        ''' 送信完了時のイベントハンドラ
        ''' </summary>
        Private Sub CallBackFunction(ByVal status As ClassCommManager.CommStatus, ByVal obj As Object)
            ' Callback used by syncSendJob. A failed exchange stores Nothing, so the waiting
            ' method sees no reply rather than a stale one. RecvObj is assigned before
            ' iRecvCompleted becomes 1, so once syncSendJob's loop reads 1 the reply is already
            ' stored.
            If status <> ClassCommManager.CommStatus.COMM_OK Then
                RecvObj = Nothing
            Else
                RecvObj = obj
            End If
            Thread.VolatileWrite(iRecvCompleted, 1)
        End Sub

#End Region

#Region "Event"
        ''' <summary>
        ''' Runs when the driver finishes a request. The event kind is stored as a Byte in
        ''' commRequest_CommStatus before mreSync is set, which is the order CommRequestJob relies
        ''' on. Asynchronous requests have no waiter, so nothing is set for them.
        ''' </summary>
        Private Sub EventRecvCompleted(ByVal a_eventKind As Object, ByVal a_request As ClassCommRequest)
            Dim eventKind As Byte = CByte(a_eventKind)
            Thread.VolatileWrite(commRequest_CommStatus, eventKind)
            If a_request.fSync = True Then
                a_request.mreSync.Set()
            Else
            End If
            ' Event_CommCompleted is raised only while iDeviceSearchEnabled is 1, and never for a
            ' notify event on a DeviceSearch_Command request. Every other completion is reported
            ' with the event kind cast to CommStatus.
            If Not (eventKind = ClassCommManager.enumCommInvokeKind.cikNotifyEvent AndAlso
                a_request.CommandType = ClassLR5000Packet.enumCommandType.DeviceSearch_Command) Then
                If iDeviceSearchEnabled = 1 Then
                    RaiseEvent Event_CommCompleted(Me.LoggerSerialNumber, CType(a_eventKind, ClassCommManager.CommStatus))
                End If
            End If
        End Sub


        ''' <summary>
        ''' LR5000が接続した時のイベントハンドラ
        ''' </summary>
        Private Sub EventConnectLR5000(ByVal info As ClassLR5000Info.InfoLR5000Base)
        End Sub

        ''' <summary>
        ''' LR5000が抜けた時のイベントハンドラ
        ''' </summary>
        Private Sub EventRemoveLR5000(ByVal info As ClassLR5000Info.InfoLR5000Base)
        End Sub

#End Region

#Region "ロガーへの通信要求"

        ''' <summary>
        ''' Setting KeepAlive to any value zeroes both the disconnect-sent and timeout-occurred tick
        ''' stamps, discarding whatever they held before.
        ''' </summary>
        Friend Property KeepAlive As Boolean
            Get
                Return _keepAlive
            End Get
            Set(value As Boolean)
                _keepAlive = value
                _sendDisconnectTime_ticks = 0
                _timeoutOccurredTime_ticks = 0
            End Set
        End Property
#End Region

#Region "デバイスサーチ中の、次のデバイスサーチまでの間隔を制御するための変数"

        ''' <summary>
        ''' The interval is stored in ticks and converted with msec2_100nsec. The getter uses
        ''' integer division, so a stored tick count that is not a whole multiple rounds down. A
        ''' value set through this property reads back unchanged; for example, setting 500 reads
        ''' back 500.
        ''' </summary>
        Friend Property DeviceSearchInterval_ms As Integer
            Get
                Return CType(_DeviceSearchInterval_ticks \ msec2_100nsec, Integer)
            End Get
            Set(value As Integer)
                _DeviceSearchInterval_ticks = CType(value * msec2_100nsec, Long)
            End Set
        End Property

        Private Sub ThreadDeviceSearchStart()
            ' The end flag is cleared before the thread is created and started, so
            ' Thread_DeviceSearch reads 0 from its first check.
            Thread.VolatileWrite(fThreadDeviceSearchEnd, 0)
            DateAndTime.Now.ToString("HH:mm:ss.ff,ThreadDeviceSearchStart")
            ' Each call stores a new Thread in threadDeviceSearchObj; replacing the reference does
            ' not stop a thread started earlier.
            threadDeviceSearchObj = New System.Threading.Thread(AddressOf Thread_DeviceSearch)
            With threadDeviceSearchObj
                .Name = "ThreadDeviceSearch"
                .Start()
            End With
        End Sub

        Private Sub initDeviceSearchVariable()
            ' Marks the connect time as now and zeroes the disconnect and timeout stamps, the same
            ' two that the KeepAlive setter clears.
            _connectTime_ticks = Now.Ticks
            _sendDisconnectTime_ticks = 0
            _timeoutOccurredTime_ticks = 0
        End Sub
#End Region

    End Class
End Class
