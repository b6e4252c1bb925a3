' Handles factory-test commands, measurement and monitor value queries, and writing and reading a
' logger's full settings for an LR509x-family device. Every request is built as a packet by
' moduleMakePacket and then either exchanged at once through syncSendJob or queued through
' CommRequestJob. Synchronous paths send first, then parse RecvObj with a clsLR5000Manager
' analyzer and copy the result into a ByRef argument. Most exchanges first go through
' setLR5092Timeout, which pushes the wait time to the device when isLR5092 is set and adds one
' second to the local wait. Writing all settings follows a fixed order: time command, base-table
' commands, per-channel commands, the end command and, optionally, a record start.
Imports Brilavel.LR5000.Lib
Imports Brilavel.LR5000.Lib.Define
Imports Brilavel.LR5000.Comm.ClassLR5000Info
Imports Brilavel.LR5000.Comm.ClassLR5000Packet
Imports Brilavel.LR5000.Comm.ClassCommManager
Partial Friend Class ClassLR5000CommManager

    Partial Friend Class ClassLR509xDevice

#Region "ファクトリーテスト関連"

        ''' <summary>
        ''' LR5000にファクトリーテストコマンドを１バイトだけ送り返事を取得する   LRXX1/LR5011
        ''' </summary>
        ''' <param name="a_Command">送りたい検査コマンド</param>
        ''' <param name="obj">戻り値 </param>
        ''' <returns>通信の一連処理の結果を返す</returns>
        ''' <remarks>戻り値は、LCD_Start2 ならば、Boolean値を返してくる。　LR5001,LR5011ならば、float()が戻り値 </remarks>
        Public Function Send_LR5000FactInspectionCommand(ByVal a_Command As InspectionCommand, ByRef obj As Object) _
            As CommStatus

            Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactInspectionCommand, a_Command = " & a_Command.ToString)


            '変換用
            Dim C As enumInspectionSubCommand = enumInspectionSubCommand.Invalid_Command
            ' Reply wait in milliseconds for the exchange. FlushROM raises it to 10000 and every
            ' other one-byte command keeps 2000.
            Dim wait As Integer = 2000
            Dim stat As CommStatus


            ' Maps the public command to its one-byte sub-command code. Commands with an empty
            ' Case (Time_Command, Time_Query, LR5001_Query, LR5011_Query, Serial_Query, Reset)
            ' keep Invalid_Command and are sent to dedicated methods in the Else branch below.
            Select Case a_Command
                Case InspectionCommand.Start
                    C = enumInspectionSubCommand.Start
                Case InspectionCommand._End
                    C = enumInspectionSubCommand._End
                Case InspectionCommand.ROM
                    C = enumInspectionSubCommand.ROM
                Case InspectionCommand.FlushROM
                    C = enumInspectionSubCommand.FlushROM
                    wait = 10000
                Case InspectionCommand.LCD_Start1
                    C = enumInspectionSubCommand.LCD_Start1
                Case InspectionCommand.LCD_Start2
                    C = enumInspectionSubCommand.LCD_Start2
                Case InspectionCommand.LCD_End
                    C = enumInspectionSubCommand.LCD_End
                Case InspectionCommand.Key_Start
                    C = enumInspectionSubCommand.Key_Start
                Case InspectionCommand.Key_End
                    C = enumInspectionSubCommand.Key_End

                Case InspectionCommand.Time_Command
                Case InspectionCommand.Time_Query
                Case InspectionCommand.V_Query
                    C = enumInspectionSubCommand.V_Query
                Case InspectionCommand.LR5001_Query
                Case InspectionCommand.LR5011_Query

                Case InspectionCommand.Sensor_ON
                    C = enumInspectionSubCommand.Sensor_ON
                Case InspectionCommand.Sensor_OFF
                    C = enumInspectionSubCommand.Sensor_OFF

                Case InspectionCommand.Serial_Query

                Case InspectionCommand.Magnet_Query
                    C = enumInspectionSubCommand.Magnet_Query
                Case InspectionCommand.PreHeat_Start
                    C = enumInspectionSubCommand.PreHeat_Start
                Case InspectionCommand.PreHeat_Stop
                    C = enumInspectionSubCommand.PreHeat_Stop
                Case InspectionCommand.Alarm_Start
                    C = enumInspectionSubCommand.Alarm_Start
                Case InspectionCommand.Alarm_Stop
                    C = enumInspectionSubCommand.Alarm_Stop
                Case InspectionCommand.Reset
                Case InspectionCommand.Flush_Control
                    C = enumInspectionSubCommand.Flush_Control
            End Select

            '1バイトだけのコマンドは　
            'Start _End ROM FlushROM LCD_Start1 LCD_Start2 LCD_End V_Query Key_Start Key_End Alarm_Start 
            'Alarm_Stop PreHeat_Start PreHeat_Stop Sensor_ON Sensor_OFF Magnet_Query Flush_Control=3

            Dim Send As ClassSendArgsLR5000
            ' A mapped command is framed by MakeFactInspectionCommand as a single sub-command
            ' byte, and its reply is decoded by AnalyzeInspectionCommand.
            If C <> enumInspectionSubCommand.Invalid_Command Then
                Send = moduleMakePacket.MakeFactInspectionCommand(CByte(C), False)

                ' _End is queued through CommRequestJob in synchronous mode with CallBackFunction
                ' as the completion handler, and that status is returned at once. No reply is
                ' analysed and obj is left as the caller passed it.
                If C = enumInspectionSubCommand._End Then
                    Return Me.CommRequestJob(Send, True, _
                        New ClassCommManager.Delegate_CommCompleted(AddressOf CallBackFunction), Nothing, wait)
                End If

                ' Synchronous exchange. On any failure its status goes straight back to the caller
                ' and obj is untouched.
                stat = Me.syncSendJob(Send, wait)
                If stat <> CommStatus.COMM_OK Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & "Send_LR5000FactInspectionCommand, syncSendJob status = " & stat.ToString)
                    Return stat
                End If
                ' The analyzer returns the decoded value and also reports its own status through
                ' stat. A Nothing result becomes FORMAT_ERROR, while a non-OK stat is passed
                ' through as it stands.
                Dim retObj As Object = clsLR5000Manager.AnalyzeInspectionCommand(RecvObj, stat)
                If retObj Is Nothing Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & "Send_LR5000FactInspectionCommand, retObj Is Nothing")
                    Return CommStatus.FORMAT_ERROR
                End If
                If stat <> CommStatus.COMM_OK Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & "Send_LR5000FactInspectionCommand, Analyze status = " & stat.ToString)
                    Return stat
                End If
                ' obj is assigned only after both the exchange and the analysis succeed.
                obj = retObj


            Else
                '特別扱い
                Select Case a_Command
                    ' Sends a time command with a default-constructed DateTime in synchronous
                    ' mode. obj only reports success as True or False, and the returned stat
                    ' carries the real status.
                    Case InspectionCommand.Time_Command
                        Dim automatic As Boolean = False
                        stat = Send_LR5000TimeCommand(New DateTime, True, Nothing, clsLR5000Manager, False, False)
                        If stat = CommStatus.COMM_OK Then
                            automatic = True
                        Else
                            Debug.Print(Now.ToString("HH:mm:ss.ff") & "Send_LR5000FactInspectionCommand, Time_Command status = " & stat.ToString)
                        End If
                        obj = automatic

                    ' obj receives SyncTime even when the query failed, so a caller must check the
                    ' returned status before using the time.
                    Case InspectionCommand.Time_Query
                        Dim SyncTime As DateTime
                        stat = Recv_LR5000TimeQuery(SyncTime, True, Nothing, False)
                        Debug.Print(Now.ToString("HH:mm:ss.ff") & "Send_LR5000FactInspectionCommand, Time_Query status = " & stat.ToString)
                        obj = SyncTime

                    ' Both model queries use the same two-channel measurement request. obj becomes
                    ' a two-element Single array, CH1 then CH2, which holds NaN in both slots when
                    ' the reply cannot be parsed.
                    Case InspectionCommand.LR5001_Query, InspectionCommand.LR5011_Query
                        Dim meas(1) As Single
                        stat = Recv_LR5000MeasValue(meas, True, Nothing)
                        Debug.Print(Now.ToString("HH:mm:ss.ff") & "Send_LR5000FactInspectionCommand, LR5001_LR5011_Query status = " & stat.ToString)
                        obj = meas

                    ' Reads the identification block and passes back only its serial number. obj
                    ' is 0 when the query does not return COMM_OK.
                    Case InspectionCommand.Serial_Query
                        Dim tmpID As New ClassLR5000Info.InfoLR5000Base
                        stat = Recv_LR5000IDNQuery(tmpID, True, Nothing)
                        Debug.Print(Now.ToString("HH:mm:ss.ff") & "Send_LR5000FactInspectionCommand, Serial_Query status = " & stat.ToString)
                        Dim SerialNumber As Integer = 0
                        If stat = CommStatus.COMM_OK Then SerialNumber = tmpID.SerialNumber
                        obj = SerialNumber

                    ' obj is True only when the reset command returned COMM_OK, and the returned
                    ' stat gives the exact result.
                    Case InspectionCommand.Reset
                        Dim automatic As Boolean = False
                        stat = Send_LR5000ResetCommand(True, Nothing, False)
                        Debug.Print(Now.ToString("HH:mm:ss.ff") & "Send_LR5000FactInspectionCommand, Reset status = " & stat.ToString)
                        If stat = CommStatus.COMM_OK Then
                            automatic = True
                        End If
                        obj = automatic

                End Select

            End If

            ' For the special commands, stat is whatever status the delegated method returned.
            Return stat

        End Function

        ''' <summary>
        ''' LR5000にファクトリーテストコマンドを１バイトだけ送る   LCD_Segment
        ''' </summary>
        ''' <param name="a_Command">送りたい検査コマンド</param>
        ''' <param name="a_SegmentNumber">blink tableのindex</param>
        ''' <param name="a_ONOFF"></param>
        ''' <param name="obj">戻り値 </param>
        ''' <returns>通信の一連処理の結果を返す</returns>
        ''' <remarks>戻り値は、LCD_Start2 ならば、Boolean値を返してくる。　LR5001,LR5011ならば、float()が戻り値 </remarks>
        Public Function Send_LR5000FactInspectionCommand(ByVal a_Command As InspectionCommand, _
            ByVal a_SegmentNumber As Byte, ByVal a_ONOFF As Byte, ByRef obj As Object) As CommStatus

            Dim C As enumInspectionSubCommand
            Dim Send As ClassSendArgsLR5000
            Dim wait As Integer
            ' Starts as FORMAT_ERROR so that each argument check below can return it directly
            ' without sending anything.
            Dim stat As CommStatus = CommStatus.FORMAT_ERROR
            Dim retObj As Object

            'エラーチェック
            If a_Command <> InspectionCommand.LCD_Segment Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactInspectionCommand LCD_Segment, コマンドが違う")
                Return stat
            End If
            ' Valid segment indexes are 0 to 95, which is 96 entries. For example, 96 is refused
            ' and nothing is sent.
            If a_SegmentNumber > 95 Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactInspectionCommand LCD_Segment, a_SegmentNumberが96以上")
                Return stat
            End If
            ' Only 0 and 1 are accepted for the on/off byte. A value such as 2 is refused before
            ' any packet is built.
            If a_ONOFF <> 0 And a_ONOFF <> 1 Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactInspectionCommand LCD_Segment, a_ONOFFがおかしい")
                Return stat
            End If

            'コマンド作成
            C = enumInspectionSubCommand.LCD_Segment
            ' Uses the same sub-command framing as the one-byte overload, with the segment index
            ' and on/off byte passed as extra parameters.
            Send = moduleMakePacket.MakeFactInspectionCommand(CByte(C), a_SegmentNumber, a_ONOFF, False)
            wait = 2000

            '通信
            stat = Me.syncSendJob(Send, wait)

            'エラーチェック
            If stat <> CommStatus.COMM_OK Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactInspectionCommand LCD_Segment, syncSendJobのstatus = " & stat.ToString)
                Return stat
            End If

            '分析
            retObj = clsLR5000Manager.AnalyzeInspectionCommand(RecvObj, stat)
            ' Any analyzer failure is reported as FORMAT_ERROR. The one-byte overload instead
            ' passes the analyzer's own non-OK status through.
            If retObj Is Nothing OrElse stat <> CommStatus.COMM_OK Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactInspectionCommand LCD_Segment, Analyze異常 ,status = " & stat.ToString)
                Return CommStatus.FORMAT_ERROR
            End If

            ' obj is set only after a successful exchange and analysis.
            obj = retObj

        End Function

        ''' <summary>
        ''' ファクトリーテスト用機能　フラッシュの読み出し
        ''' </summary>
        ''' <param name="a_startAddress">読み出したい先頭のアドレス</param>
        ''' <param name="a_getBytes">何バイト読み出すか</param>
        ''' <param name="a_CallBackFunction">コールバック関数</param>
        ''' <param name="a_IsCancelFunction">キャンセル関数</param>
        ''' <param name="a_fLR5092">LR5092とある程度過去モデル部分を使うときTrue(1回目)</param>
        ''' <returns>通信の一連処理の結果を返す</returns>
        ''' <remarks></remarks>
        Public Function Recv_LR5000FactReadMemory(ByVal a_startAddress As UInt32, _
          ByVal a_getBytes As UInt32, ByVal a_CallBackFunction As Delegate_CommCompleted, _
          ByVal a_IsCancelFunction As Delegate_IsCancelFunction, Optional ByVal a_fLR5092 As Boolean = False) As CommStatus

            Dim Send As ClassSendArgsLR5000
            Dim Status As CommStatus
            Dim wait As Integer

            Try
                ' The packet builder also receives the device's own isLR5092 flag. Any exception
                ' it throws becomes FORMAT_ERROR and nothing is queued.
                Send = moduleMakePacket.MakeFactReadMemoryQuery(a_startAddress, a_getBytes, Me.isLR5092)
            Catch ex As Exception
                Status = CommStatus.FORMAT_ERROR
                Return Status
            End Try

            wait = 2000
            ' Always queued with the sync flag False. The read result is delivered through
            ' a_CallBackFunction, and a_IsCancelFunction is handed to the job.
            Status = Me.CommRequestJob(Send, False, a_CallBackFunction, a_IsCancelFunction, wait)

            Return Status

        End Function

        ''' <summary>
        ''' CH設定アンマッチ復旧用のダミーデータをLR5000へ送る　ファクトリーテストDLL
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Send_LR5000FactMakeDummyData() As CommStatus

            Dim Send As ClassSendArgsLR5000
            Dim Status As CommStatus
            Dim wait As Integer

            Try
                ' Any exception while building or marking the packet returns FORMAT_ERROR before
                ' anything is queued.
                Send = moduleMakePacket.MakeFactMakeDummyData(False)
                Send.SendOnly = True
            Catch ex As Exception
                Status = CommStatus.FORMAT_ERROR
                Return Status
            End Try

            ' 120000 ms, two minutes, is the longest reply wait in this class, against 2000 for
            ' ordinary commands.
            wait = 120000
            ' Queued in synchronous mode with neither a callback nor a cancel function, and the
            ' job's status is returned directly.
            Status = Me.CommRequestJob(Send, True, Nothing, Nothing, wait)

            Return Status

        End Function

#End Region


        ''' <summary>
        ''' When the device's isLR5092 flag is set, it first sends the current wait to the device
        ''' through Send_LR5092SetIrDATimeout_ms and then lengthens the caller's wait by 1000 ms.
        ''' For example, 2000 goes to the device and the local wait becomes 3000. For other devices
        ''' wait_ms is left alone and COMM_OK is returned.
        ''' </summary>
        Private Function setLR5092Timeout(ByRef wait_ms As Integer, ByVal a_isLR5092 As Boolean) As CommStatus

            If isLR5092 Then
                Dim stat As CommStatus = Send_LR5092SetIrDATimeout_ms(wait_ms)
                ' A failed timeout push is returned as it stands and wait_ms keeps its original
                ' value.
                If stat <> CommStatus.COMM_OK Then
                    Return stat
                End If
                wait_ms += 1000
            End If

            Return CommStatus.COMM_OK

        End Function

        ''' <summary>
        ''' モニタリング用　計測値要求をLR5000へ送る
        ''' </summary>
        ''' <param name="moni">戻り値　CH1→ CH2→</param>
        ''' <param name="a_fSync">a_fSync：同期(True)／非同期(False)</param>
        ''' <param name="a_CallBackFunction">非同期時に通信完了、失敗時に呼び出されるCallBack関数を指定する。
        ''' 同期時、引数はありません。</param>
        ''' <returns>通信の一連処理の結果を返す</returns>
        Public Function Recv_LR5000MonitorValue(ByRef moni() As Single, ByVal a_fSync As Boolean, _
                                               ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus

            Dim wait As Integer = 2000
            ' The timeout push happens before the sync/async split, so queued requests also use
            ' the lengthened wait.
            Dim Status0 As CommStatus = setLR5092Timeout(wait, Me.isLR5092)
            If Status0 <> CommStatus.COMM_OK Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Recv_LR5000MonitorValue, status0 = " & Status0.ToString)
                Return Status0
            End If

            Dim Send As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000MoniQuery(False)
            Dim Status As CommStatus
            Dim retObj As Object

            ' Synchronous path. Every branch returns inside it, so the CommRequestJob call below
            ' runs only for asynchronous requests.
            If a_fSync Then
                '同期処理

                Status = Me.syncSendJob(Send, wait)
                If Status <> CommStatus.COMM_OK Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Recv_LR5000MonitorValue, syncSendJob, status = " & Status.ToString)
                    Return Status
                End If

                ' moni is reallocated to two zeroed elements before parsing, so the NaN fallback
                ' always has slots to write whatever array the caller passed.
                ReDim moni(1)
                ' Parses RecvObj after the exchange and reports the parse result through Status.
                retObj = clsLR5000Manager.AnalyzeReceiveData(RecvObj, Status)
                If Status <> CommStatus.COMM_OK OrElse retObj Is Nothing Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Recv_LR5000MonitorValue, Analyze異常, status = " & Status.ToString)
                    moni(0) = Single.NaN
                    moni(1) = Single.NaN
                    Return Status
                End If

                ' The analyzer returns Object. Anything other than a Single array is a format
                ' error, and moni then keeps the zeros from the ReDim.
                If retObj.GetType Is GetType(Single()) = False Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Recv_LR5000MonitorValue, Analyze ObjectのTypeが違う")
                    Return CommStatus.FORMAT_ERROR
                End If

                '格納
                Dim temp As Single() = CType(retObj, Single())
                ' Exactly two values are expected, CH1 then CH2. Any other count is a format error
                ' and leaves moni zeroed.
                If temp.Length <> 2 Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Recv_LR5000MonitorValue, Analyze Objectの数が違う")
                    Return CommStatus.FORMAT_ERROR
                End If
                For i As Integer = 0 To 1
                    moni(i) = temp(i)
                Next

                Return CommStatus.COMM_OK

            End If

            ' Reached only when a_fSync is False. The request is queued with a_CallBackFunction,
            ' and moni is not touched here.
            Return Me.CommRequestJob(Send, a_fSync, a_CallBackFunction, Nothing, wait)

        End Function

        ''' <summary>
        ''' 計測値要求をLR5000へ送る
        ''' </summary>
        ''' <param name="meas">戻り値　CH1→ CH2→</param>
        ''' <param name="a_fSync">a_fSync：同期(True)／非同期(False)</param>
        ''' <param name="a_CallBackFunction">非同期時に通信完了、失敗時に呼び出されるCallBack関数を指定する。
        ''' 同期時、引数はありません。</param>
        ''' <returns>通信の一連処理の結果を返す</returns>
        Public Function Recv_LR5000MeasValue(ByRef meas() As Single, ByVal a_fSync As Boolean, _
                                               ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus

            ' Follows the same flow as Recv_LR5000MonitorValue, but builds the measurement query
            ' packet and prints no debug output.
            Dim wait As Integer = 2000
            Dim Status0 As CommStatus = setLR5092Timeout(wait, Me.isLR5092)
            If Status0 <> CommStatus.COMM_OK Then
                Return Status0
            End If

            Dim Send As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000MeasQuery(False)
            Dim Status As CommStatus
            Dim retObj As Object

            If a_fSync Then
                '同期処理

                Status = Me.syncSendJob(Send, wait)
                If Status <> CommStatus.COMM_OK Then
                    Return Status
                End If

                ' Zeroed two-element array for CH1 and CH2, created before parsing so that the NaN
                ' fallback below can always be written.
                ReDim meas(1)
                retObj = clsLR5000Manager.AnalyzeReceiveData(RecvObj, Status)
                If Status <> CommStatus.COMM_OK OrElse retObj Is Nothing Then
                    meas(0) = Single.NaN
                    meas(1) = Single.NaN
                    Return Status
                End If

                ' A non-Single() result leaves meas as the zeros from the ReDim.
                If retObj.GetType Is GetType(Single()) = False Then
                    Return CommStatus.FORMAT_ERROR
                End If

                '格納
                Dim temp As Single() = CType(retObj, Single())
                If temp.Length <> 2 Then
                    Return CommStatus.FORMAT_ERROR
                End If
                For i As Integer = 0 To 1
                    meas(i) = temp(i)
                Next

                Return CommStatus.COMM_OK

            End If

            ' Asynchronous path only. The values reach the caller through a_CallBackFunction.
            Return Me.CommRequestJob(Send, a_fSync, a_CallBackFunction, Nothing, wait)

        End Function

#Region "全設定関連"

        ''' <summary>
        ''' Writes a complete LR5000Settings to the logger one packet at a time, each through the
        ''' synchronous send_LR5000AllSetting_Sub. The first packet that fails stops the sequence
        ''' and its status is returned.
        ''' </summary>
        Public Function Send_LR5000AllSetting(ByVal setting As LR5000Settings) As CommStatus

            Const error_message As String = "Send_LR5000AllSetting : "
            ' The channel check is only a Debug.Assert, so in release builds a mismatched channel
            ' setup is still sent.
            checkCHUseSettingIsOK(setting, error_message)

            Dim Status As CommStatus = CommStatus.TIMEOUT

            '####  7/25(TUE)学習設定時間のコマンドを実行するために2つのコマンドを実行する必用が出ました。
            Status = Send_LR5000TimeCommand(New DateTime, True, Nothing, clsLR5000Manager, False, False)
            ' The time command must succeed before any setting packet is written.
            If Status <> CommStatus.COMM_OK Then
                Return Status
            End If

            Dim Send As ClassSendArgsLR5000
            ' Pause in milliseconds before each channel command, before the end command and before
            ' the optional record start.
            Dim b_wait_ms As Integer = 10
            Dim i, j As Integer

            Dim p_Send_LR5000AllSettingFunc As moduleMakePacket.Delegate_MakeSetAllCommand
            Dim p_Send_LR5000AllSettingFunc_CH As moduleMakePacket.Delegate_MakeSetAllCommand_CH

            ' Placeholder only: each loop pass replaces it with the packet the table builder
            ' returns.
            Send = New ClassSendArgsLR5000()

            ' Each entry of the base table builds one packet from the whole setting. Exit For
            ' leaves the loop on the first failure and the check after the loop returns that
            ' status.
            For i = 0 To moduleMakePacket.TableSetAllCommandFunction_Base.Length - 1
                p_Send_LR5000AllSettingFunc = moduleMakePacket.TableSetAllCommandFunction_Base(i)
                Send = p_Send_LR5000AllSettingFunc(setting)
                Status = Send_LR5000AllSetting_Sub(Send)
                If Status <> CommStatus.COMM_OK Then
                    Exit For    '※外scope Exit For
                End If
            Next
            If Status <> CommStatus.COMM_OK Then Return Status

            '1CHしかないモジュールはCH1の設定をCH2にコピー　LR5092/6
            If setting.ModuleKind = enumLR5000ModuleKind.LR5092_6 Then
                ' LR5092/6 has one channel, so its CH1 filter is copied into CH2 before the
                ' channel tables build their packets.
                setting.CH2.Filter = setting.CH1.Filter
            End If

            'CH1→ CH2→
            j = 0
            ' j is the channel index: pass 0 writes CH1. A second pass with j = 1 runs only when
            ' GetCHCount reports 2 channels for the connected logger's module kind from
            ' _LoggerInfo, not the setting's ModuleKind. A one-channel kind leaves after pass 0.
            Do
                For i = 0 To moduleMakePacket.TableSetAllCommandFunction_CH.Length - 1
                    System.Threading.Thread.Sleep(b_wait_ms)
                    p_Send_LR5000AllSettingFunc_CH = moduleMakePacket.TableSetAllCommandFunction_CH(i)
                    ' Each channel-table builder receives the channel index and the whole setting,
                    ' so the same table serves CH1 and CH2.
                    Send = p_Send_LR5000AllSettingFunc_CH(j, setting)
                    Status = Send_LR5000AllSetting_Sub(Send)
                    If Status <> CommStatus.COMM_OK Then
                        Exit For    '※外scope Exit For
                    End If
                Next
                If Status <> CommStatus.COMM_OK Then Return Status

                'CH分ループ
                If j = 0 Then
                    If Define.GetCHCount(CType(_LoggerInfo.ModuleKind, enumLR5000ModuleKind)) = 2 Then
                        j = 1
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop


            System.Threading.Thread.Sleep(b_wait_ms)
            ' The end command closes the settings sequence, and its failure is returned before any
            ' record start is tried.
            Send = moduleMakePacket.MakeLR5000SetAll_End(False)
            Status = Send_LR5000AllSetting_Sub(Send)
            'LRの仕様が変わったからと言って、1回目のsetAllで、スタートしない仕様になった
            If Status <> CommStatus.COMM_OK Then Return Status
            '仕様変更LRは２度目のsetAllでロガースタートを行う。
            If setting.RecStartMethod = 1 Then
                System.Threading.Thread.Sleep(b_wait_ms)
                ' The record start's status becomes the method's result. For other RecStartMethod
                ' values, the end command's status is returned instead.
                Status = Send_LR5000RecordStartCommand(True, Nothing)
            End If

            Return Status

        End Function

        ''' <summary>
        ''' Compares the channel enable flags with the connected module kind and raises a debug
        ''' assertion carrying both flags when they conflict. It changes nothing and has no effect
        ''' outside debug builds.
        ''' </summary>
        Private Sub checkCHUseSettingIsOK(ByVal a_setting As LR5000Settings, ByVal error_message As String)

            Dim fOK As Boolean = True

            ' error_message is ByVal, so the appended CH1/CH2 state stays local to the assertion
            ' text.
            error_message &= " CH1 = " & CStr(IIf(a_setting.CH1.Enabled, "Enable.", "Disable."))
            error_message &= " CH2 = " & CStr(IIf(a_setting.CH2.Enabled, "Enable.", "Disable."))

            ' The rule is chosen by the connected logger's LoggerInfo.ModuleKind, not by the
            ' ModuleKind stored in the setting.
            Select Case LoggerInfo.ModuleKind
                Case enumLR5000ModuleKind.Unknown
                    '機種不明のときはチェックしない
                    Exit Sub

                ' LR5098_ requires both channels enabled. Disabling either one fails the check.
                Case enumLR5000ModuleKind.LR5098_
                    '5098はどちらも使わないのは許されない
                    If a_setting.CH1.Enabled = False OrElse a_setting.CH2.Enabled = False Then
                        fOK = False
                    End If

                ' No channel combination is checked for these two kinds.
                Case enumLR5000ModuleKind.LR5000_, enumLR5000ModuleKind.LR5092_6
                    'LR5000(102)はCH2がおかしい

                Case Else
                    'その他はCH1を使わずにCH2だけ使うことはできない
                    If a_setting.CH1.Enabled = False And a_setting.CH2.Enabled = True Then
                        ' For all remaining kinds, CH2 enabled with CH1 disabled is the only
                        ' combination that fails. Both channels off passes.
                        fOK = False
                    End If
            End Select

            Debug.Assert(fOK, "CH使用する/しない の設定がおかしい", error_message)

        End Sub

        ''' <summary>
        ''' Sends one settings packet as a synchronous normal command. It first repeats the LR5092
        ''' timeout push, so every packet in the sequence gets its own push and a 3000 ms local wait
        ''' on LR5092.
        ''' </summary>
        Private Function send_LR5000AllSetting_Sub(ByVal packet As ClassSendArgsLR5000) As CommStatus

            Dim Status As CommStatus

            Dim wait As Integer = 2000
            Status = setLR5092Timeout(wait, Me.isLR5092)
            If Status <> CommStatus.COMM_OK Then Return Status

            ' Sync flag True with no callback, so the status returned is that of this single
            ' exchange.
            Return send_NormalCommand(packet, wait, True, Nothing)

        End Function

        '条件を限定してデバイス検索からコールされる関数　LR5000,LR5092/6,LR5011/5DG
        Private Function Recv_LR5000AllSettingForDeviceSearch(ByRef setting As LR5000Settings, _
            ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus

            ' Same read as Recv_LR5000AllSetting, except that the channel-setting assertion is not
            ' run on the result.
            Dim wait As Integer = 2000
            Dim Status0 As CommStatus = setLR5092Timeout(wait, Me.isLR5092)
            If Status0 <> CommStatus.COMM_OK Then Return Status0

            Dim Send As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000SetAllQuery(False)
            Dim Status As CommStatus
            Dim retObj As Object

            If a_fSync Then

                Status = Me.syncSendJob(Send, wait)
                If Status <> CommStatus.COMM_OK Then
                    Return Status
                End If

                ' How the settings reply is parsed depends on the module kind held in _LoggerInfo.
                retObj = clsLR5000Manager.AnalyzeSetAllQuery(RecvObj, _LoggerInfo.ModuleKind, Status)
                If Status <> CommStatus.COMM_OK Then
                    ' setting is cleared to Nothing on a parse failure, but it is left unchanged
                    ' when the result has the wrong type.
                    setting = Nothing
                    Return Status
                End If

                If retObj Is Nothing OrElse retObj.GetType Is GetType(LR5000Settings) = False Then
                    Return CommStatus.FORMAT_ERROR
                End If

                ' The serial number is filled in from LoggerInfo rather than from the settings
                ' reply.
                setting = CType(retObj, LR5000Settings)

                'シリアルコード取得
                setting.SerialNumber = LoggerInfo.SerialNumber

                Return CommStatus.COMM_OK

            End If

            ' Asynchronous path only: the parsed settings are not copied into setting here.
            Return Me.CommRequestJob(Send, a_fSync, a_CallBackFunction, Nothing, wait)

        End Function

        ''' <summary>
        ''' Reads the logger's full settings with the SetAll query. In synchronous mode it returns
        ''' them through setting, with the serial number taken from LoggerInfo; in asynchronous mode
        ''' the request is only queued.
        ''' </summary>
        Public Function Recv_LR5000AllSetting(ByRef setting As LR5000Settings, _
                                               ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus

            Dim wait As Integer = 2000
            Dim Status0 As CommStatus = setLR5092Timeout(wait, Me.isLR5092)
            If Status0 <> CommStatus.COMM_OK Then Return Status0

            Dim Send As ClassSendArgsLR5000 = moduleMakePacket.MakeLR5000SetAllQuery(False)
            Dim Status As CommStatus
            Dim retObj As Object

            If a_fSync Then

                Status = Me.syncSendJob(Send, wait)
                If Status <> CommStatus.COMM_OK Then
                    Return Status
                End If

                ' The module kind from _LoggerInfo selects how the reply is decoded. A non-OK
                ' status clears setting before it is returned.
                retObj = clsLR5000Manager.AnalyzeSetAllQuery(RecvObj, _LoggerInfo.ModuleKind, Status)
                If Status <> CommStatus.COMM_OK Then
                    setting = Nothing
                    Return Status
                End If

                ' A Nothing or non-LR5000Settings result is a format error and leaves the caller's
                ' setting as it was.
                If retObj Is Nothing OrElse retObj.GetType Is GetType(LR5000Settings) = False Then
                    Return CommStatus.FORMAT_ERROR
                End If

                setting = CType(retObj, LR5000Settings)

                'シリアルコード取得
                setting.SerialNumber = LoggerInfo.SerialNumber

                Const error_message As String = "Recv_LR5000AllSetting : "
                ' Runs the debug-only channel consistency assertion on the settings just read. It
                ' does not change the returned status.
                checkCHUseSettingIsOK(setting, error_message)

                Return CommStatus.COMM_OK

            End If

            ' Reached only for asynchronous requests. The result goes to a_CallBackFunction and
            ' setting is not assigned.
            Return Me.CommRequestJob(Send, a_fSync, a_CallBackFunction, Nothing, wait)

        End Function

#End Region

    End Class

End Class
