' Runs one worker thread that takes communication requests from a synchronized queue, writes each
' request's frame to a USB device through the SI_ calls, and polls the device receive queue until
' a matching response frame arrives or a deadline passes. CommRequest adds a request and signals a
' ManualResetEvent. The worker handles one request at a time and reports each result through the
' request's callback and Event_DriverCommCompleted. Received bytes collect in a 64 KB read buffer.
' CheckBOFExist and CheckEOFExist find frame boundaries using the shared fCE, fBOF and fEOF flags,
' and IsReceivedFrameOK then unescapes, CRC-checks, filters and reassembles each frame. After an
' API or device error, or after Close, the worker fails every queued request and exits.
Option Explicit On
Imports Brilavel.LR5000.Lib
Imports Brilavel.LR5000.Lib.Define
''' <summary>
''' LR5091/LR5092通信のうち、物理層の面倒をみるクラスです。
''' </summary>
Friend Class ClassLR509xDriver
    ''' <summary>
    ''' Device handle passed to every SI_ call. Close replaces it with INVALID_HANDLE_VALUE only
    ''' after the worker thread has stopped.
    ''' </summary>
    Dim hUSBDevice As UInteger
    ''' <summary>
    ''' Read only in SendNormalPacket, where the LR5091 kind (or a send-only request) decides
    ''' whether the outgoing bytes are dumped to debug output.
    ''' </summary>
    Dim LR509xKind As Int32

    ''' <summary>
    ''' One read buffer reused across all requests. The worker appends at next_save_index, and the
    ''' frame scanners move start_index forward.
    ''' </summary>
    Dim clsReadBuffer As ClassReadBuffer

    ''' <summary>
    ''' IsReceivedFrameOK compares only the low 30 bits of this value with a device search
    ''' response's destination address.
    ''' </summary>
    Dim _sourceAddress As UInt32    'LR5092では不要

    ''' <summary>
    ''' The worker sets this to 1 when an API or device error has ended its work. Only the
    ''' constructor clears it.
    ''' </summary>
    Public iDeviceErrorOccurred As Int32   'デバイスエラーが発生していたら=1にする

    ''' <summary>
    ''' Written with VolatileWrite both when a frame parses successfully and when a request finally
    ''' times out, so it marks the end of the last receive attempt, not only the last successful
    ''' receive.
    ''' </summary>
    Public LastReceiveTime_Ticks As Int64  'データを最後に受信した時刻(Tickes)

    ''' <summary>
    ''' The queue and the timeout are set before ThreadStart, because CommRequest needs RequestList
    ''' and the event that ThreadStart creates. The new worker blocks on that event until the first
    ''' request arrives.
    ''' </summary>
    Public Sub New(ByVal a_hUSBDevice As UInteger, ByVal a_LR509xKind As enumLR5000ModuleKind, ByVal a_sourceAddress As UInt32)
        hUSBDevice = a_hUSBDevice
        LR509xKind = a_LR509xKind
        clsReadBuffer = New ClassReadBuffer
        RequestList = ArrayList.Synchronized(New ArrayList)
        Timeout_ms = 1000
        _sourceAddress = a_sourceAddress
        iDeviceErrorOccurred = 0
        ThreadStart()
    End Sub


#Region "ThreadWriteRead 別スレッドWriteRead"
    ''' <summary>
    ''' Worker thread. It runs until ThreadStop sets fThreadEnd or an error ends it.
    ''' </summary>
    Private ThreadObj As Threading.Thread
    ''' <summary>
    ''' Set by CommRequest and by ThreadStop. The worker resets it only while the queue is empty and
    ''' no stop has been requested, so the event stays set for as long as a request is being
    ''' handled.
    ''' </summary>
    Private mreThreadWriteRead As Threading.ManualResetEvent
    ''' <summary>
    ''' 0 while running and 1 once a stop is requested. It is always accessed through VolatileRead
    ''' and VolatileWrite, and CommRequest refuses new requests once it is nonzero.
    ''' </summary>
    Private fThreadEnd As Int32


    ''' <summary>別スレッドのWriteRead用オブジェクトです。</summary>
    Public RequestList As ArrayList

    ''' <summary>
    ''' Copy of the last frame written, at most 4096 bytes, with SendFrameBytes as its length.
    ''' IsReceivedFrameOK uses it to drop frames identical to what was sent and to match normal
    ''' command responses.
    ''' </summary>
    Dim SendFrame(4095) As Byte
    Dim SendFrameBytes As Int32

    ''' <summary>
    ''' Microseconds from the last write to the last successfully parsed frame. For example, a
    ''' Stopwatch.Frequency of 10,000,000 and a difference of 25,000 ticks gives 2,500 µs.
    ''' </summary>
    Public WriteReadTime_us As Int64    'デバッグ用
    ''' <summary>
    ''' Stamped just before SI_Write in SendNormalPacket. WriteReadTime_us is measured from this
    ''' value.
    ''' </summary>
    Dim WriteTimestamp As Int64         '最後に書き込んだ時刻(Stopwatch)

    ''' <summary>別スレッドを開始する</summary>
    Private Sub ThreadStart()
        ' A repeated call returns at once, so the constructor starts exactly one worker.
        If ThreadObj IsNot Nothing Then Exit Sub
        ' The event starts unsignalled, so the worker's first WaitOne blocks until CommRequest
        ' queues something.
        mreThreadWriteRead = New Threading.ManualResetEvent(False)
        Threading.Thread.VolatileWrite(fThreadEnd, 0)
        ThreadObj = New Threading.Thread(New Threading.ThreadStart(AddressOf ThreadWriteRead))
        ThreadObj.Name = "LR509xWriteReadThread"
        ThreadObj.Start()
    End Sub
    ''' <summary>別スレッドを停止する</summary>
    Public Sub Close()
        ' INVALID_HANDLE_VALUE marks a closed driver, so a second Close does nothing.
        If hUSBDevice = INVALID_HANDLE_VALUE Then Exit Sub

        ' ThreadStop returns only after the worker reports Stopped, so the handle is replaced only
        ' when no worker SI_ call can still be using it.
        ThreadStop()
        hUSBDevice = INVALID_HANDLE_VALUE
    End Sub
    ''' <summary>
    ''' Stops the worker and waits for it. A request already being handled runs to its end, and the
    ''' worker then fails every still-queued request with FORCE_STOP.
    ''' </summary>
    Private Sub ThreadStop()
        If ThreadObj Is Nothing Then Exit Sub

        ' The flag is written under the same lock CommRequest holds for its check and add. A new
        ' request is therefore either queued before the stop, and failed by the worker, or refused
        ' with NOT_EXIST; it is never left unhandled.
        SyncLock (RequestList.SyncRoot)
            Threading.Thread.VolatileWrite(fThreadEnd, 1)
        End SyncLock
        ' Wakes a waiting worker. Because the worker no longer resets the event once fThreadEnd is
        ' 1, its next WaitOne also returns immediately.
        mreThreadWriteRead.Set()
        Dim Status As Threading.ThreadState
        ' Polls every millisecond with no time limit. Close blocks until the current request has
        ' finished, including its timeouts and any one-second Ack waits.
        Do
            Status = Threading.Thread.VolatileRead(ThreadObj.ThreadState)
            If Status = Threading.ThreadState.Stopped Then Exit Do
            Threading.Thread.Sleep(1)
        Loop
        ' Closed only after the worker has stopped, so WaitOne never runs on a disposed handle.
        ' Later CommRequest calls return NOT_EXIST before touching the event.
        mreThreadWriteRead.Close()
        mreThreadWriteRead = Nothing
    End Sub

    ''' <summary>
    ''' Assembly buffer of 1 MiB for multi-frame binary responses. Bytes 0–2 hold the A, C and S
    ''' header bytes, followed by the concatenated application data.
    ''' </summary>
    Private Const MAX_BINARY_DATA_BYTES As Int32 = 1048576
    Dim ReceivedBinaryData(MAX_BINARY_DATA_BYTES - 1) As Byte
    ''' <summary>
    ''' Fill count of ReceivedBinaryData. It is reset when a request is accepted and after each
    ''' block that needs an Ack is returned.
    ''' </summary>
    Dim ReceivedBinaryDataBytes As Int32

    ''' <summary> 通信データを書き込み、応答があればデータを読む処理</summary>
    Private Sub ThreadWriteRead()
        Dim Status As ClassCommManager.CommStatus
        Dim ApiResult As Int32
        Dim ThreadFirst As Boolean
        Dim a As Int32
        Dim bytes_in_queue As UInt32
        Dim bytes_reaped As Int32

        Dim packetReceive As ClassLR5000Packet.ApplicationPacket      'データを受信し、フレームチェックしたのを解析するオブジェクト
        Dim current_request As ClassCommRequest = Nothing
        packetReceive = New ClassLR5000Packet.ApplicationPacket

        Dim ErrorOccurred As Boolean = False
        Do
1:
            mreThreadWriteRead.WaitOne()
            ' Work continues only while no stop is requested and no error has occurred. Otherwise
            ' every queued request is failed and the thread ends.
            If (Threading.Thread.VolatileRead(fThreadEnd) = 0) AndAlso (ErrorOccurred = False) Then
            Else
                ' After an error, Status still holds the API_ERROR or DEVICE_ERROR that ended the
                ' previous request, so queued requests are failed with that status instead of
                ' FORCE_STOP.
                If ErrorOccurred = False Then Status = ClassCommManager.CommStatus.FORCE_STOP
                'スレッド終了時
                For a = RequestList.Count - 1 To 0 Step -1
                    Dim current_rq As ClassCommRequest = DirectCast(RequestList(a), ClassCommRequest)
                    If current_rq.CallBackFunction IsNot Nothing Then
                        Debug.Print("{0} ThreadWriteReadがTIMEOUT発行", Now.ToString("HH:mm:ss.ff"))
                        current_rq.CallBackFunction(Status, Nothing)    '通常通信完了
                    End If
                    RaiseEvent Event_DriverCommCompleted(Status, current_rq)
                    RequestList.RemoveAt(a)
                Next
                If ErrorOccurred Then
                    Debug.Print("{0} ThreadWriteRead 1 DeviceErrorOccurred = 1", Now.ToString("HH:mm:ss.ff"))
                    iDeviceErrorOccurred = 1
                End If
                ' Returning ends the thread, which lets the Stopped poll in ThreadStop finish.
                Exit Sub
            End If

            Do
                ' A new request is taken only when there is none or the current one is marked
                ' fCompleted. Otherwise the same request goes round again, for example to write an
                ' Ack after a continuous frame or to resend after a first timeout.
                If (current_request Is Nothing) OrElse current_request.fCompleted Then
                    '要求がない場合の処理
                    SyncLock (RequestList.SyncRoot)
                        With RequestList
                            If (.Count = 0) Then
                                ' Reset runs under the same lock as the Set in CommRequest, so a
                                ' request queued right after the empty check still wakes the
                                ' thread. Once Close has set fThreadEnd, the event stays set.
                                If Threading.Thread.VolatileRead(fThreadEnd) = 0 Then mreThreadWriteRead.Reset()
                                current_request = Nothing
                                If ErrorOccurred Then
                                    Debug.Print("{0} ThreadWriteRead 2 DeviceErrorOccurred = 1", Now.ToString("HH:mm:ss.ff"))
                                    iDeviceErrorOccurred = 1
                                End If
                                Debug.Print("{0} ThreadWriteRead 待ち状態に", Now.ToString("HH:mm:ss.ff"))
                            Else
                                '要求受付処理
                                current_request = DirectCast(.Item(0), ClassCommRequest)
                                ' Always taking entry 0 makes the queue first-in, first-out.
                                .Remove(.Item(0))
                                ' Each accepted request starts a fresh binary assembly, uses its
                                ' own Timeout_ms for the deadline, and is allowed one silent
                                ' resend through ThreadFirst.
                                ReceivedBinaryDataBytes = 0
                                Timeout_ms = current_request.Timeout_ms
                                ThreadFirst = True
                                Debug.Print("{0} ThreadWriteRead 要求受付", Now.ToString("HH:mm:ss.ff"))
                            End If
                        End With
                    End SyncLock
                End If

                ' The jump lands on WaitOne in the outer loop. Since the event was just reset
                ' under the lock, the worker sleeps there until the next CommRequest.
                If (current_request Is Nothing) Then GoTo 1

                ' Cancellation is checked before every write and again at Comm_End after every
                ' receive round.
                If current_request.IsCancel IsNot Nothing Then
                    If current_request.IsCancel() Then
                        '要求キャンセル時
                        Debug.Print("{0} ThreadWriteRead キャンセル受付", Now.ToString("HH:mm:ss.ff"))
                        Status = ClassCommManager.CommStatus.FORCE_STOP
                        packetReceive = Nothing
                        current_request.fCompleted = True
                        GoTo Comm_End
                    End If
                End If

                If (current_request.fSendCompleted = False) Then
                    'データ未書き込み処理
                    current_request.fBinaryMode = False
                    ' Both device buffers are flushed before every write, including Ack writes and
                    ' resends, so stale bytes from earlier exchanges are not read as a response.
                    ApiResult = ModuleUSBExpress.SI_FlushBuffers(hUSBDevice, 1, 1)
                    If ApiResult <> ModuleUSBExpress.SI_SUCCESS Then
                        '書き込みシーケンス失敗時
                        Status = ClassCommManager.CommStatus.DEVICE_ERROR
                        current_request.fCompleted = True
                        GoTo Comm_End
                    End If
                    ' fSendAcknowledge is set by the receive path after a ContinuousFrame. In that
                    ' case an Ack packet is written in place of the request's own frame.
                    If current_request.fSendAcknowledge Then
                        Debug.Print("{0} Ack送信", Now.ToString("HH:mm:ss.ff"))
                        'Ack送信時
                        If SendAckPacket(current_request) <> ClassCommManager.CommStatus.COMM_OK Then
                            Status = ClassCommManager.CommStatus.API_ERROR
                            current_request.fCompleted = True
                            GoTo Comm_End
                        End If
                    Else
                        'データ書き込み開始
                        If SendNormalPacket(current_request) <> ClassCommManager.CommStatus.COMM_OK Then
                            Status = ClassCommManager.CommStatus.API_ERROR
                            current_request.fCompleted = True
                            GoTo Comm_End
                        End If
                    End If
                    '書き込み終了
                    current_request.fSendCompleted = True
                End If

                ' Send-only requests complete right after the write with COMM_OK and no packet.
                If current_request.fSendOnly Then
                    'データ書き込み完了時の処理(コマンド送信のみ)
                    Status = ClassCommManager.CommStatus.COMM_OK
                    packetReceive = Nothing
                    current_request.fCompleted = True

                Else
                    ' The deadline is taken after the write. With Timeout_ms 1000 it lies one
                    ' second ahead, and IsReceivedFrameOK pushes it forward each time a middle
                    ' binary frame arrives.
                    TimeoutTime = GetTimeoutTime()
                    current_request.fReceiveCompleted = False
                    Do
                        If Now > TimeoutTime Then
                            'タイムアウト発生時
                            If ThreadFirst Then
                                Debug.Print("{0}  タイムアウト発生←1回目なので無視", Date.Now.ToString("HH:mm:ss.ff"))
                                ThreadFirst = False
                                current_request.fSendCompleted = False
                                Exit Do
                            End If
                            Debug.Print("{0}  タイムアウト発生", Now.ToString("HH:mm:ss.ff"))
                            Status = ClassCommManager.CommStatus.TIMEOUT
                            Threading.Thread.VolatileWrite(LastReceiveTime_Ticks, Now.Ticks)
                            current_request.fCompleted = True
                            Exit Do
                        End If
                        Try
                            ' When the receive queue is empty, the read is skipped and the thread
                            ' sleeps. An exception from IsRXQueueEmpty ends the request as
                            ' DEVICE_ERROR.
                            If IsRXQueueEmpty(bytes_in_queue) Then
                                GoTo Comm_Sleep
                            End If
                        Catch ex As Exception
                            Status = ClassCommManager.CommStatus.DEVICE_ERROR
                            current_request.fCompleted = True
                            Exit Do
                        End Try
                        bytes_reaped = 0
                        ' With no BOF pending, the read overwrites the buffer from index 0. While
                        ' a frame is open, new bytes are appended after the earlier ones, so the
                        ' frame stays contiguous for IsReceivedFrameOK.
                        If fBOF = False Then clsReadBuffer.next_save_index = 0
                        ' Reads no more than the space left in the 64 KB buffer. For example, with
                        ' next_save_index at 1000, at most 64,536 bytes are read.
                        ApiResult = ModuleUSBExpress.SI_Read(hUSBDevice, _
                                                          clsReadBuffer.buffer(clsReadBuffer.next_save_index), _
                                                          65536 - clsReadBuffer.next_save_index, _
                                                          bytes_reaped, 0)
                        Select Case ApiResult
                            Case ModuleUSBExpress.SI_SUCCESS
                                '読みとり成功時
                                With clsReadBuffer
                                    ' Scanning restarts at the first newly read byte. Whether the
                                    ' previous byte was a CE carries over between reads in fCE.
                                    .start_index = .next_save_index
                                    .next_save_index += bytes_reaped
                                End With
                                Dim strBytes As String = ""
                                For b As Int32 = clsReadBuffer.start_index To clsReadBuffer.next_save_index - 1
                                    strBytes = strBytes & System.Convert.ToString(clsReadBuffer.buffer(b), 16) & " "
                                Next
                                Debug.Print("{0} {1}Byte受信:{2}", Now.ToString("HH:mm:ss.ff"), bytes_reaped.ToString, strBytes)
                            Case ModuleUSBExpress.SI_INVALID_HANDLE
                                '自分より後に接続された機器もオープンされていない扱いになる
                                Debug.Print("{0}  デバイスエラー", Now.ToString("HH:mm:ss.ff"))
                                Status = ClassCommManager.CommStatus.DEVICE_ERROR
                                current_request.fCompleted = True
                                Exit Do
                            Case Else
                                Debug.Print("{0}  APIエラー", Now.ToString("HH:mm:ss.ff"))
                                Status = ClassCommManager.CommStatus.API_ERROR
                                current_request.fCompleted = True
                                Exit Do
                        End Select
                        If (ApiResult <> ModuleUSBExpress.SI_SUCCESS) Then GoTo Comm_Sleep

                        'フレームチェック
                        Dim temp_buf_start As Int32 = clsReadBuffer.next_save_index
                        Dim temp_bytes_reaped As Int32 = bytes_reaped
                        ' Alternates between BOF and EOF searches over the new bytes. Each search
                        ' moves start_index past the byte where it stopped, so several frames from
                        ' one read are handled in turn, until fewer than two unscanned bytes
                        ' remain.
                        Do
                            If (fBOF) Then      'EOF探し
                                CheckEOFExist(clsReadBuffer)
                            Else                'BOF探し
                                CheckBOFExist(clsReadBuffer)
                            End If
                            If (fEOF) Then
                                'EOF後2バイトが揃っていれば処理
                                packetReceive = Nothing
                                ' Nothing means the frame was rejected or is a middle binary
                                ' frame. IsReceivedFrameOK has then cleared the flags, and
                                ' scanning goes on looking for a BOF.
                                packetReceive = IsReceivedFrameOK(clsReadBuffer, current_request)
                                If (packetReceive Is Nothing) = False Then
                                    '解釈成功
                                    Threading.Thread.VolatileWrite(LastReceiveTime_Ticks, Now.Ticks)
                                    WriteReadTime_us = (Stopwatch.GetTimestamp() - WriteTimestamp) * 1000000 \ Stopwatch.Frequency
                                    current_request.fReceiveCompleted = True
                                    ' A ContinuousFrame reports RECEIVED_PART and makes the
                                    ' request write an Ack next. fSendAcknowledgeLR5092 chooses
                                    ' which Ack form MakeAcknowledgePacket builds.
                                    If packetReceive.BinaryResponseKind = ClassLR5000Packet.enumResponseKInd.ContinuousFrame Then
                                        Status = ClassCommManager.CommStatus.RECEIVED_PART 'データ中間受信
                                        current_request.fSendCompleted = False      '書き込み未完了
                                        current_request.fSendAcknowledge = True     '次はAck送信
                                        current_request.fSendAcknowledgeLR5092 = packetReceive.isLR5092Response
                                        If current_request.fSendAcknowledge Then    'LR5000デバイスの仕様か 送ったらとりあえず一秒待たないとRXキュー上昇しない
                                            Threading.Thread.Sleep(1000)            'よくわかんないけど50msじゃ無理だから1s待ち
                                        End If
                                    Else
                                        Status = ClassCommManager.CommStatus.COMM_OK        'データ受信完了
                                    End If
                                    ' After a continuous frame fSendCompleted has just been
                                    ' cleared, so only a final or single frame completes the
                                    ' request here.
                                    If (current_request.fSendCompleted And current_request.fReceiveCompleted) Then '分割リクエストは要求処理を完了
                                        current_request.fCompleted = True
                                    End If
                                    ' Leaves the scan after a successful parse. Any bytes after
                                    ' that frame in this read are not examined.
                                    Exit Do
                                End If
                            End If
                            If (clsReadBuffer.start_index < clsReadBuffer.next_save_index - 1) = False Then Exit Do
                        Loop
Comm_Sleep:
                        Threading.Thread.Sleep(1)   'ずっとポーリングしていると、他の要求を処理できない場合があるので、いったん譲る
                    Loop While (current_request.fReceiveCompleted = False)
                End If
                'データ処理終了=====================================================================================
Comm_End:
                ' Clearing the scan flags makes the next receive round begin with a BOF search.
                ' Because fBOF is false, its first read also overwrites the buffer from index 0.
                fCE = False
                fBOF = False
                fEOF = False
                ' A cancel seen after a receive round ends the request with FORCE_STOP, even
                ' partway through a multi-frame exchange.
                If (current_request.IsCancel IsNot Nothing) AndAlso _
                   (current_request.IsCancel()) Then
                    '要求キャンセル時
                    Debug.Print("{0} ThreadWriteRead キャンセル受付", Now.ToString("HH:mm:ss.ff"))
                    Status = ClassCommManager.CommStatus.FORCE_STOP
                    packetReceive = Nothing
                    current_request.fCompleted = True
                    GoTo WalkThrough
                End If

                If (current_request.fSendCompleted And current_request.fReceiveCompleted) Then
                    '要求処理完了処理
                    current_request.fCompleted = True
                    Exit Do

                ElseIf ((Status = ClassCommManager.CommStatus.API_ERROR) OrElse _
                        (Status = ClassCommManager.CommStatus.DEVICE_ERROR)) Then
                    Exit Do
                ElseIf Status = ClassCommManager.CommStatus.RECEIVED_PART Then
                    ' The partial packet goes to the callback while the request stays open. The
                    ' loop then comes round to write the Ack.
                    If (current_request.CallBackFunction IsNot Nothing) Then
                        Debug.Print("{0} ThreadWriteRead コールバック {1}", Now.ToString("HH:mm:ss.ff"), Status.ToString())
                        current_request.CallBackFunction(Status, packetReceive)      '分割でAck切る兵たタイミングかな
                    End If
                End If
                'データ中間受信処理
            Loop

WalkThrough:
            ' The callback gets packetReceive as it stands: the parsed packet after a completed
            ' receive, and Nothing after a cancel or a send-only request.
            If (current_request.CallBackFunction IsNot Nothing) Then
                Debug.Print("{0} ThreadWriteRead コールバック {1}", Now.ToString("HH:mm:ss.ff"), Status.ToString())
                If (packetReceive Is Nothing) Then
                    current_request.CallBackFunction(Status, Nothing)    '通常通信完了
                Else
                    current_request.CallBackFunction(Status, packetReceive)    '通常通信完了
                End If
            End If

            Debug.Print("{0} ThreadWriteRead 最後のイベント発行処理", Now.ToString("HH:mm:ss.ff"))
            RaiseEvent Event_DriverCommCompleted(Status, current_request)
            Select Case Status
                Case ClassCommManager.CommStatus.DEVICE_ERROR, _
                     ClassCommManager.CommStatus.API_ERROR
                    Debug.Print("{0} ThreadWriteRead API or Deviceエラー", Now.ToString("HH:mm:ss.ff"))
                    ' The event normally stays set while a request is handled, so the next WaitOne
                    ' returns immediately. The error branch then fails the queue and ends the
                    ' thread.
                    ErrorOccurred = True
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Writes the request's SendData and stamps WriteTimestamp just before the write. SendFrame is
    ''' refreshed only after a successful write, so a failed write leaves the previous frame for
    ''' matching.
    ''' </summary>
    Private Function SendNormalPacket(ByVal request As ClassCommRequest) As ClassCommManager.CommStatus
        Dim bytes_written As Int32
        Dim status As Int32
        If (request.fSendOnly Or (LR509xKind = enumLR5000ModuleKind.LR5091)) Then
            Dim strBytes As String = ""
            For a As Int32 = 0 To request.SendBytes - 1
                strBytes = strBytes & System.Convert.ToString(request.SendData(a), 16) & " "
            Next
            Debug.Print("{0} {1}Byte送信:{2}", Now.ToString("HH:mm:ss.ff"), bytes_written.ToString, strBytes)
        End If
        WriteTimestamp = Stopwatch.GetTimestamp()
        With request
            ' SendData(0) is passed by reference as the start of the buffer, and SendBytes bytes
            ' from there are written.
            status = ModuleUSBExpress.SI_Write(hUSBDevice, .SendData(0), .SendBytes, bytes_written, 0)
        End With
        If status <> ModuleUSBExpress.SI_SUCCESS Then
            request.fCompleted = True
            Return ClassCommManager.CommStatus.API_ERROR
        End If
        With request
            SendFrameBytes = .SendBytes
            Buffer.BlockCopy(.SendData, 0, SendFrame, 0, .SendBytes)
        End With

        Return ClassCommManager.CommStatus.COMM_OK
    End Function
    ''' <summary>
    ''' Builds an Ack packet, hands it to the request with SetPacket, and writes the request's send
    ''' data through SendNormalPacket. A build failure returns FORMAT_ERROR, which the worker
    ''' reports as API_ERROR.
    ''' </summary>
    Private Function SendAckPacket(ByVal request As ClassCommRequest) As ClassCommManager.CommStatus
        Dim data As ClassSendArgsLR5000
        Try
            data = moduleMakePacket.MakeAcknowledgePacket(request.fSendAcknowledgeLR5092)
        Catch ex As Exception
            Return ClassCommManager.CommStatus.FORMAT_ERROR
        End Try
        request.SetPacket(data)
        Return SendNormalPacket(request)
    End Function
#End Region

#Region "共通のプロパティ"
    Dim _Timeout_ms As Int32
    ''' <summary>
    ''' The worker overwrites this with each accepted request's Timeout_ms, so the constructor's
    ''' 1000 only applies until the first request.
    ''' </summary>
    Friend Property Timeout_ms() As Int32
        Get
            Return _Timeout_ms
        End Get
        Set(ByVal Value As Int32)
            _Timeout_ms = Value
        End Set
    End Property
    ''' <summary>
    ''' Current receive deadline. Both the worker loop and IsReceivedFrameOK (through the timeout
    ''' extension) write it, all on the worker thread.
    ''' </summary>
    Dim TimeoutTime As Date = Date.MaxValue
    Private Function GetTimeoutTime() As Date
        ' Int32 milliseconds times Int64 ticks per millisecond yields Int64. For example, 1000 ms
        ' × 10,000 = 10,000,000 ticks, one second from now.
        Return Now.AddTicks(_Timeout_ms * TimeSpan.TicksPerMillisecond)
    End Function
#End Region

    'イベント通知
    Friend Event Event_DriverCommCompleted(ByVal EventKind As Object, ByVal a_commRequest As ClassCommRequest)

    ''' <summary>ユーザーAPIから通信要求をリクエストします。</summary>
    Public Function CommRequest(ByVal obj As ClassCommRequest) As ClassCommManager.CommStatus
        ' Checking fThreadEnd, adding the request and setting the event all happen under one lock.
        ' This pairs with ThreadStop's flag write and with the worker's Reset, so a queued request
        ' always wakes the worker.
        SyncLock (RequestList.SyncRoot)
            If Threading.Thread.VolatileRead(fThreadEnd) Then Return ClassCommManager.CommStatus.NOT_EXIST
            RequestList.Add(obj)
            mreThreadWriteRead.Set()
        End SyncLock
        Return ClassCommManager.CommStatus.COMM_OK
    End Function

    ''' <summary>RequestListにある通信要求数を返します</summary>
    Friend ReadOnly Property RequestCount() As Int32
        Get
            ' Counts only waiting requests. The one being handled was already removed from the
            ' list when the worker accepted it.
            SyncLock (RequestList.SyncRoot)
                Return RequestList.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>USBExpressデバイスに、データを送信し受信します。</summary>
    ''' <param name="data">送信データを入れる空バッファを渡してください</param>
    ''' <param name="a_fSendOnly">Trueなら送信のみ。Falseなら送信して応答を受信します。</param>
    ''' <param name="a_fSync">Trueなら、非同期通信になります</param>
    ''' <param name="a_CallBackFunction">非同期通信のときのコールバック関数</param>
    ''' <param name="a_IsCancelFunction">非同期通信のときのキャンセル通知関数</param>
    Public Function Send(ByVal data() As Byte, _
                         ByVal a_fSendOnly As Boolean, _
                         ByVal a_fSync As Boolean, _
                         ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, _
                         ByVal a_IsCancelFunction As ClassCommManager.Delegate_IsCancelFunction) As ClassCommManager.CommStatus
    End Function

#Region "データ受信部"
    Private ThreadReadObj As Threading.Thread
    Private fThreadReadEnd As Int32

    Private fReadEnabled As Int32
    Private fForceStop As Int32 = 0
#End Region

#Region "デバイスデータ通信部"
    ''' <summary>データ送信します</summary>
    ''' <param name="a_SendData">送信データ</param>
    ''' <param name="a_DataSize">送信データサイズ</param>
    ''' <returns>送信成功ならTrue</returns>
    Public Function WriteData(ByVal a_SendData() As Byte, _
                              ByVal a_DataSize As Int32) As Boolean
        ' Writes straight to the device, outside the queue and the worker. It does not update
        ' SendFrame or WriteTimestamp and ignores the byte count. The result is True only on
        ' SI_SUCCESS.
        Dim byte_set As Int32 = 0

        '1セット書く
        WriteData = (SI_Write(hUSBDevice, _
                             a_SendData(0), _
                             a_DataSize, _
                             byte_set, _
                             0) = ModuleUSBExpress.SI_SUCCESS)
    End Function
#End Region

    ''' <summary>
    ''' Scan state shared by CheckBOFExist, CheckEOFExist, IsReceivedFrameOK and the worker, and
    ''' kept between reads. fCE means the previous byte was a CE, fBOF that a BOF was found and an
    ''' EOF is being sought, and fEOF that a whole frame is located.
    ''' </summary>
    Private fCE As Boolean = False
    Private fBOF As Boolean = False
    Private fEOF As Boolean = False 'あらかじめ定義してるのはCE、BOFの場合見つけた時点でEOFフレームの先頭と確定するけど
    'EOF為の場合始まりは未定

    Private Class ClassReadBuffer
        Public buffer(65535) As Byte '最大 1Kbyte/frame くらいになりそう。C#もBufferした方が、USBアクセスが減るので速い?
        Public start_index As Int32 '解析時のStart
        Public next_save_index As Int32 'バッファに突っ込む場合の次の空きインデックス。
        ''' <summary>
        ''' Index of the BOF byte itself, the byte right after its CE.
        ''' </summary>
        Public BOF_index As Int32 = -1 'BOFの先頭。Init時は-1
        Public CE1_index As Int32
        Private _EOF_index As Int32 'EOFフレームの先頭byte Setもしてるのは、EOFの次の2byteは今回受信データと繋がってない可能性があるため、
        Public bytes_in_frame As Int32 'BOF-EOF間のByte数(再利用のため。EOFはCRCのため無意味)
        Public Sub New()
            Init()
        End Sub
        Public Sub Init()
            ' Each Init allocates a fresh 64 KB array rather than clearing the old one.
            ReDim buffer(65535)
            start_index = 0
            next_save_index = 0
            BOF_index = -1
        End Sub
        Public Property EOF_index() As Int32
            Get
                Return _EOF_index
            End Get
            Set(ByVal Value As Int32)
                _EOF_index = Value
                ' Counts the bytes between the BOF and the CE just before the EOF. For example,
                ' with BOF at 1 and EOF at 20, the result is 20 − 2 − 2 + 1 = 17, covering indices
                ' 2 through 18.
                bytes_in_frame = _EOF_index - 2 - (BOF_index + 1) + 1
            End Set
        End Property
    End Class
    ''' <summary>BOF/EOF検索処理</summary>
    Private Sub CheckBOFExist(ByVal clsBuffer As ClassReadBuffer)
        ' A BOF counts only as the byte right after a CE. The byte after a CE is consumed whether
        ' or not it is a BOF. With no BOF found, start_index ends at next_save_index + 1, which
        ' ends the worker's scan loop.
        Dim i As Int32
        For i = clsBuffer.start_index To clsBuffer.next_save_index - 1
            If (fCE = False) Then
                'none CE
                If ClassSendArgsLR5000.IsCE(clsBuffer.buffer(i)) Then fCE = True
            Else
                'after CE
                fCE = False
                '続く2個があればそれで解釈。無ければとりあえうずCEを無視する
                fBOF = ClassSendArgsLR5000.IsBOF(clsBuffer.buffer(i))
                If (fBOF) Then
                    clsBuffer.BOF_index = i
                    Exit For
                End If
            End If
        Next

        clsBuffer.start_index = i + 1
    End Sub
    ''' <summary>
    ''' Same CE rule as CheckBOFExist. Finding an EOF records its index, which recomputes
    ''' bytes_in_frame, and clears fBOF, so the next search looks for a new BOF.
    ''' </summary>
    Private Sub CheckEOFExist(ByVal clsBuffer As ClassReadBuffer)
        Dim i As Int32
        For i = clsBuffer.start_index To clsBuffer.next_save_index - 1
            If fCE = False Then
                'none CE
                If ClassSendArgsLR5000.IsCE(clsBuffer.buffer(i)) Then fCE = True
            Else
                'after CE
                fCE = False
                fEOF = ClassSendArgsLR5000.IsEOF(clsBuffer.buffer(i))
                If fEOF Then
                    clsBuffer.EOF_index = i
                    fBOF = False
                    Exit For
                End If
            End If
        Next

        clsBuffer.start_index = i + 1
    End Sub
    ''' <summary>
    ''' Copies the bytes between BOF and EOF, removes escape codes, and checks the CRC-CCITT
    ''' (initial value 65535) over the unescaped length. It then drops a copy of the sent frame and
    ''' returns a packet only for a matching response or a finished binary block.
    ''' </summary>
    Private Function IsReceivedFrameOK(ByVal clsBuffer As ClassReadBuffer, ByVal a_request As ClassCommRequest) As ClassLR5000Packet.ApplicationPacket
        Dim frame() As Byte
        Dim SizeOfCommand As Int32
        Dim tempPacket As ClassLR5000Packet.ApplicationPacket


        ' A frame with no bytes between its markers is rejected.
        If (clsBuffer.bytes_in_frame < 1) Then GoTo Pos_ReceivedOK
        ReDim frame(clsBuffer.bytes_in_frame - 1)   'Dimする配列要素数とバイト数は異なる
        Buffer.BlockCopy(clsBuffer.buffer, clsBuffer.BOF_index + 1, frame, 0, Buffer.ByteLength(frame))
        SizeOfCommand = ClassSendArgsLR5000.DeleteEscapeCode(frame, 0, clsBuffer.bytes_in_frame)    'BOF手前からEOF最後まで
        If (SizeOfCommand < 1) Then GoTo Pos_ReceivedOK

        If (ClassCRC_CCITT.IsFCS_OK(frame, 0, SizeOfCommand, 65535) = False) Then
            Debug.Print("{0} 異常フレーム(CRCエラー)", Now.ToString("HH:mm:ss.ff"))
            GoTo Pos_ReceivedOK
        End If

        'IsFCS_OK=ok
        Dim Cf As Boolean = True
        ' A frame whose size equals SendFrameBytes − 4, and whose raw bytes after the BOF equal
        ' sent bytes 2 through SendFrameBytes − 2, is taken as the sent frame itself and dropped.
        If (SendFrameBytes - 4 <> clsBuffer.bytes_in_frame) Then GoTo Pos2
        Dim i2 As Int32 = clsBuffer.BOF_index + 1
        For i As Int32 = 2 To SendFrameBytes - 2
            If (SendFrame(i) = clsBuffer.buffer(i2)) = False Then
                Cf = False
                Exit For
            End If
            i2 += 1
        Next
        If (Cf) Then GoTo Pos_ReceivedOK
Pos2:
        ' SizeOfCommand − 2 strips the two FCS bytes that the CRC check covered.
        tempPacket = New ClassLR5000Packet.ApplicationPacket(frame, SizeOfCommand - 2)  'FCSを除去

        'Broadcastを拾う
        Select Case tempPacket.PacketKind
            Case ClassLR5000Packet.ApplicationPacket.enumPacketKind.DeviceSearchResponse
                ' The mask clears the top two bits of the source address before the comparison.
                If (tempPacket.DS_DestinationAddress = (_sourceAddress And &H3FFFFFFF)) Then
                    Return tempPacket
                End If
            Case ClassLR5000Packet.ApplicationPacket.enumPacketKind.NormalCommandResponse
                ' A normal response is accepted only if its first data byte equals byte 5 of the
                ' last sent frame.
                If (SendFrame(5) = tempPacket.ApplicationData(0)) Then
                    Return tempPacket
                End If
            Case ClassLR5000Packet.ApplicationPacket.enumPacketKind.BinaryResponse
                ' Any binary response frame switches the request into binary mode. Once a binary error is
                ' set, further binary response frames are dropped.
                If (a_request.fBinaryMode = False) Then a_request.fBinaryMode = True
                If (a_request.fBinaryDataError) Then GoTo Pos_ReceivedOK
                ' A sequence break marks the request with fBinaryDataError. Because that check
                ' comes first, every later binary frame for the request is dropped.
                If (IsSequentialNumberOK(a_request.SequentialNumber, tempPacket.SequentialNumber) = False) Then
                    a_request.fBinaryDataError = True
                    GoTo Pos_ReceivedOK
                End If
                'シーケンシャル番号チェックOK
                If (tempPacket.BinaryResponseKind = ClassLR5000Packet.enumResponseKInd.OneOrLastFrame) Then
                    'データの切れ目のパケットを受信(最終or単一)
                    If (ReceivedBinaryDataBytes = 0) Then
                        '単一フレーム
                        Debug.Print("{0}単独フレームを受信", Now.ToString("HH:mm:ss.ff"))
                        tempPacket.BinaryResponseKind = ClassLR5000Packet.enumResponseKInd.OneOrLastFrame
                        Return tempPacket
                    Else
                        '複数フレームの場合の最終フレーム
                        Debug.Print("{0}分割 最終フレームを受信", Now.ToString("HH:mm:ss.ff"))
                        ' Guards the 1 MiB buffer. For example, with 1,048,000 bytes held, a final
                        ' frame of 1,000 bytes exceeds the 576 bytes left and sets
                        ' fBinaryDataError.
                        If (tempPacket.ApplicationData.Length > MAX_BINARY_DATA_BYTES - ReceivedBinaryDataBytes) Then
                            a_request.fBinaryDataError = True
                            GoTo Pos_ReceivedOK
                        End If
                        Buffer.BlockCopy(tempPacket.ApplicationData, 0, ReceivedBinaryData, ReceivedBinaryDataBytes, tempPacket.ApplicationData.Length)
                        ReceivedBinaryDataBytes += tempPacket.ApplicationData.Length
                        ' Header byte 2 takes the S byte of the final frame before the assembled
                        ' data is wrapped as one packet.
                        ReceivedBinaryData(2) = tempPacket.S_byte 'ファイルコマンド
                        tempPacket = Nothing
                        tempPacket = New ClassLR5000Packet.ApplicationPacket(ReceivedBinaryData, ReceivedBinaryDataBytes)
                        Return tempPacket
                    End If
                End If
                'データの途中経過=============================================================================================
                If (tempPacket.SequentialNumber = 0) Then
                    'データの先頭かつ複数フレームの場合の先頭フレーム
                    Debug.Print("{0}分割 先頭フレームを受信", Now.ToString("HH:mm:ss.ff"))
                    ReceivedBinaryData(0) = tempPacket.A_byte
                    ReceivedBinaryData(1) = tempPacket.C_byte
                    ReceivedBinaryData(2) = tempPacket.S_byte
                    ReceivedBinaryDataBytes = 3
                Else
                    '複数フレームの場合の真ん中のフレーム
                    Debug.Print("{0}分割フレームを受信", Now.ToString("HH:mm:ss.ff"))
                End If
                If (tempPacket.ApplicationData.Length > MAX_BINARY_DATA_BYTES - ReceivedBinaryDataBytes) Then
                    a_request.fBinaryDataError = True
                    GoTo Pos_ReceivedOK
                End If
                Buffer.BlockCopy(tempPacket.ApplicationData, 0, ReceivedBinaryData, ReceivedBinaryDataBytes, tempPacket.ApplicationData.Length)
                ReceivedBinaryDataBytes += tempPacket.ApplicationData.Length
                a_request.SequentialNumber = tempPacket.SequentialNumber
                Debug.Print("シーケンシャル番号={0} 受信バイト数={1}", tempPacket.SequentialNumber.ToString, tempPacket.ApplicationData.Length.ToString)

                ' fNeedAckResponse returns the block assembled so far, clears the count, and sets
                ' SequentialNumber to −1, so the next block must start at 0.
                If (tempPacket.fNeedAckResponse) Then
                    'フレームの区切り＝最大バイト数を越えたか
                    Debug.Print("{0}分割 一区切り受信", Now.ToString("HH:mm:ss.ff"))
                    ReceivedBinaryData(2) = tempPacket.S_byte 'ファイルコマンド
                    tempPacket = Nothing
                    tempPacket = New ClassLR5000Packet.ApplicationPacket(ReceivedBinaryData, ReceivedBinaryDataBytes)
                    a_request.SequentialNumber = -1 '継続チェックの場合次の最初は絶対必要
                    ReceivedBinaryDataBytes = 0
                    Return tempPacket
                Else
                    '次フレームの到着を待つ
                    'timeout延長
                    TimeoutTime = GetTimeoutTime()
                    Debug.Print("{0}タイムアウト時刻更新 {1}", Now.ToString("HH:mm:ss.ff"), TimeoutTime.ToLongTimeString)
                    GoTo Pos_ReceivedOK
                End If
        End Select
Pos_ReceivedOK:
        'データが不正なら
        fCE = False
        fBOF = False
        fEOF = False
        Return Nothing
    End Function
    ''' <summary>
    ''' Sequence numbers run 0–15 and wrap. After −1 or 15 only 0 is accepted, otherwise only the
    ''' next number. For example, 7→8 and 15→0 pass, while 7→9 fails.
    ''' </summary>
    Private Function IsSequentialNumberOK(ByVal last_num As Int32, ByVal next_num As Int32) As Boolean
        If last_num = -1 OrElse last_num = 15 Then
            If next_num = 0 Then Return True
        Else
            If (last_num + 1 = next_num) Then Return True
        End If
        Return False
    End Function
    ''' <summary>デバイス側FIFOにデータがあるか返します</summary>
    ''' <param name="a_bytesInQueue">残り個数</param>
    ''' <remarks>データがない場合Trueを返す</remarks>
    Private Function IsRXQueueEmpty(ByRef a_bytesInQueue As UInt32) As Boolean
        Dim QueueStatus As UInt32

        IsRXQueueEmpty = True
        ' Invalid handle, device I/O failure and invalid parameter throw, which the worker reports
        ' as DEVICE_ERROR. Any other result falls through to the status check.
        Select Case SI_CheckRXQueue(hUSBDevice, a_bytesInQueue, QueueStatus)
            Case SI_SUCCESS
            Case SI_INVALID_HANDLE, SI_DEVICE_IO_FAILED
                Debug.Print("SI_INVALID_HANDLE エラー")
                Throw New SystemException
            Case SI_INVALID_PARAMETER
                Debug.Print("SI_INVALID_PARAMETER エラー")
                Throw New SystemException
            Case Else
        End Select

        ' Data is reported only when the queue status is neither empty nor overrun and at least
        ' one byte waits.
        If (QueueStatus = SI_RX_OVERRUN) OrElse _
           ((QueueStatus = SI_RX_EMPTY) OrElse (a_bytesInQueue < 1)) Then
            Exit Function
        End If
        IsRXQueueEmpty = False
    End Function
End Class
