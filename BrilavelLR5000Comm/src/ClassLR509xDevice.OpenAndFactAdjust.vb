' Opens and closes one CP210x-bridged LR5000 device, and sends the factory commands for firmware
' transfer, adjustment mode and adjustment data. Open gets a handle with SI_Open and sets up the
' UART for an IrDA cable or for an LR5092. DeviceOpen then wraps that handle in a
' ClassLR509xDriver, subscribes to its completion event and starts the device-search thread. Close
' undoes this in reverse order. hUSBDevice and clsDriver are the shared state, so the expected
' order is New, Open, then commands, then Close. The command senders all build a packet with
' moduleMakePacket and hand it to CommRequestJob, syncSendJob or send_NormalCommand.
Imports Brilavel.LR5000.Lib
Imports Brilavel.LR5000.Lib.Define

Partial Friend Class ClassLR5000CommManager   'ClassLR5000CommManager デリゲートは途中ではいれない
    Partial Friend Class ClassLR509xDevice

#Region "変数定義"
        ''' <summary>
        ''' INVALID_HANDLE_VALUE marks the device as not open. Open returns early when the handle
        ''' holds anything else, and Open's failure path and DeviceClose both put this value back.
        ''' </summary>
        Private hUSBDevice As UInteger = INVALID_HANDLE_VALUE
        Private clsDeviceInfo As New ClassInfoCP210x

#Region "通信スレッド連携"
#End Region


#Region "Event用デリゲート定義"
        Friend Event Event_DriverRemoveLR5000 As Event_DriverRemoveLR5000EventHandler
        Friend Delegate Sub Event_DriverRemoveLR5000EventHandler(ByVal info As ClassLR5000Info.InfoLR5000Base)
#End Region

#Region "制御用変数"
        Friend iDeviceSearchEnabled As Integer = 1
        ''' <summary>
        ''' Ticks are 100 ns units, so 10,000,000 ticks is 1 s, which matches the 1000 ms in the
        ''' comment.
        ''' </summary>
        Private _DeviceSearchInterval_ticks As Long = 10000000                  '1000ms

        Private _DeviceSearchTimeout_ms As Integer = 1000                       '1000ms

        Private _keepAlive As Boolean = False                                   'GUI設定「LCPを強制的に有効にする」コントロールに管理

        Private _connectTime_ticks As Long = 0                                  '接続時刻
        Private _sendDisconnectTime_ticks As Long = 0                           '切断命令発行時刻
        Private _timeoutOccurredTime_ticks As Long = 0                          'タイムアウトとなった時刻
        ''' <summary>
        ''' In 100 ns ticks, 6,000,000,000 is 600 s, or 10 minutes.
        ''' </summary>
        Private _LR5000SleepStep2Time_ticks As Long = 6000000000L

        'CP2101ドライバの問題。デバイスがアンロードされてしまう場合があるらしい
        Private _disconnectJudgeTime_ticks_1 As Long = 5000L * 10000            'ここまでに未接続時、切断判定 100ns単位
        ''' <summary>
        ''' 10000 * 10000 = 100,000,000 ticks of 100 ns, or 10 s; the first threshold above works
        ''' out to 5 s.
        ''' </summary>
        Private _disconnectJudgeTime_ticks_2 As Long = 10000L * 10000           'ここまでにタイムアウトの場合、切断判定 100ns単位
        ''' <summary>
        ''' Also 10 s (100,000,000 ticks of 100 ns).
        ''' </summary>
        Private _keepAliveTime_ticks As Long = 10000L * 10000                   'ここまでに初期GET時間からかかった場合、切断判定ログ出力で再度GET 100ns単位
#End Region

#Region "画面状態"

#End Region
#End Region


#Region "インスタンス生成"
        ''' <summary>
        ''' Keeps the result of info.Clone rather than the caller's object. The firmware version
        ''' starts at -1, which later code treats as unknown. The two LR5092 record containers are
        ''' created only here, and DeviceClose sets them to Nothing.
        ''' </summary>
        Public Sub New(ByVal info As ClassInfoCP210x, ByVal a_sourceAddress As UInteger, ByVal a_clsManager As ClassLR5000CommManager)
            clsDeviceInfo = CType(info.Clone, ClassInfoCP210x)
            hUSBDevice = INVALID_HANDLE_VALUE
            _LoggerInfo = New ClassLR5000Info.InfoLR5000Base

            _LR509xKind = info.ConvCP210x2LR509xKind

            _sourceAddress = a_sourceAddress
            clsLR5000Manager = a_clsManager
            _keepAlive = clsLR5000Manager.KeepAlive
            _LR5092_FirmwareVersion = -1
            lr5092RAM_RecordDataInfoList = New List(Of ClassLR5092.ClassRecStartFolder)
            lr5092SD_RecordDataInfo = New ClassLR5092.ClassRecordDataInfo
        End Sub
        Public Sub Dispose()
        End Sub
#End Region

#Region "オープン関数"
        ''' <summary>
        ''' Returns True after a fresh open and setup, or at once if a handle is already held; in
        ''' that case the port is not set up again and a_sourceAddress is not used. A negative
        ''' device number, a failed SI_Open or a failed UART setup all end at the bottom, which
        ''' clears the handle and returns False.
        ''' </summary>
        Friend Function Open(ByVal a_sourceAddress As UInteger) As Boolean
            If CInt(clsDeviceInfo.iDeviceNumber) < 0 Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Device.Open, clsDeviceInfo.iDeviceNumberが-1")
            Else
                ' Already open: this returns True without reinitialising the port or creating the
                ' driver.
                If hUSBDevice <> INVALID_HANDLE_VALUE Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Device.Open, INVALID_HANDLE_VALUE")
                    Return True
                End If

                ' SI_Open writes the new handle into hUSBDevice; any status other than 0 counts as
                ' failure.
                LastStatus = SI_Open(CUInt(clsDeviceInfo.iDeviceNumber), hUSBDevice)

                If LastStatus <> 0 Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Device.Open, LastStatus = " & LastStatus.ToString)
                Else
                    ' The IrDA cable takes the latch and two-baud-rate sequence; every other kind
                    ' only gets a 250000 baud UART setup.
                    Dim ans As Boolean = False
                    '機器種別　IRDAケーブルの時
                    If CInt(_LR509xKind) = enumLR5000ModuleKind.IRDACable Then
                        'IrDAポートオープン
                        ans = InitIrDA()
                    Else
                        'USBポートオープン
                        ans = InitLR5092()
                    End If

                    ' On setup failure the handle is closed, and the chip is then reset through
                    ' the separate CP210x API so that a later Open starts from a reset device.
                    If Not ans Then
                        Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Device.Open, ans = FALSE")
                        SI_Close(hUSBDevice)
                        ' resetCP210x opens and closes its own handle in the same hUSBDevice
                        ' field; the assignment below then marks it invalid.
                        resetCP210x(clsDeviceInfo.iDeviceNumber)
                    Else
                        DeviceOpen(a_sourceAddress)
                        Return True
                    End If
                End If
            End If

            ' Every failure branch reaches this line, so a False result always leaves the handle
            ' invalid.
            hUSBDevice = INVALID_HANDLE_VALUE
            Return False
        End Function
        ''' <summary>
        ''' Counts the attached CP210x devices, opens the given index, resets it and closes it
        ''' again. It stops quietly if the count call throws or fails, or if the index is out of
        ''' range. For example, with devNum = 2 and a_devNumber = 2 it stops, because valid indexes
        ''' are 0 and 1. It returns nothing, so the caller cannot tell whether the reset happened.
        ''' </summary>
        Private Sub resetCP210x(ByVal a_devNumber As Integer)
            Dim devNum As Integer
            Dim SIStatus As Integer

            Try
                SIStatus = CP210x_GetNumDevices(devNum)
            Catch ex As Exception
                Debug.Print("CP210x_GetNumDevice Error :" & ex.Message)
                Exit Sub
            End Try
            If SIStatus <> SI_SUCCESS Then
                Debug.Print("CP210x_GetNumDevice Error " & Convert.ToString(SIStatus, 16))
                Exit Sub
            End If
            ' The device number is zero-based, so it must be below the count of attached devices.
            If devNum <= a_devNumber Then
                Debug.Print("resetCP210x : a_devNumber = " & a_devNumber.ToString & "devNum = " & devNum.ToString)
                Exit Sub
            End If
            ' Opens through the CP210x API, which puts a new value into the hUSBDevice field.
            SIStatus = CP210x_Open(CUInt(a_devNumber), hUSBDevice)
            If SIStatus <> SI_SUCCESS Then
                Debug.Print("CP210x_Open Error " & Convert.ToString(SIStatus, 16))
                Exit Sub
            End If
            ' Close runs whatever the reset status; both statuses are only printed.
            Dim reStatus As Integer = CP210x_Reset(hUSBDevice)
            SIStatus = CP210x_Close(hUSBDevice)
            Debug.Print("Reset status = " & Convert.ToString(reStatus, 16) & vbCrLf & "Close status = " & Convert.ToString(SIStatus, 16))
        End Sub
#End Region

#Region "クローズ関数"
        ''' <summary>
        ''' Does nothing unless a handle is held; DeviceClose also returns early when no driver
        ''' exists.
        ''' </summary>
        Friend Sub Close()
            If hUSBDevice = INVALID_HANDLE_VALUE Then Exit Sub

            DeviceClose()
        End Sub
#End Region

#Region "デバイスオープン関数"
        ''' <summary>
        ''' Creates the driver only when none exists yet and the handle is valid. The completion
        ''' handler is attached before the LR5092 ID query is sent. If the query fails,
        ''' _LR5092_FirmwareVersion stays -1, which the existing comment describes as unknown with
        ''' functions run unconditionally. The device-search thread is started last, after the
        ''' version is known.
        ''' </summary>
        Private Sub DeviceOpen(ByVal a_sourceAddress As UInteger)
            If clsDriver IsNot Nothing Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Device.DeviceOpen, clsDriver Is't Nothing")
            ElseIf hUSBDevice = INVALID_HANDLE_VALUE Then
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Device.DeviceOpen, hUSBDevice = INVALID_HANDLE_VALUE")
            Else
                clsDriver = New ClassLR509xDriver(hUSBDevice, _LR509xKind, a_sourceAddress)
                AddHandler clsDriver.Event_DriverCommCompleted, AddressOf EventRecvCompleted

                '接続時にファームバージョンを取得しておく
                If isLR5092 Then
                    Dim devInfo As New ClassLR5000Info.InfoLR5000Base()
                    Dim status As ClassCommManager.CommStatus
                    status = Recv_LR5092IDNQuery(devInfo, True, Nothing)
                    If status = ClassCommManager.CommStatus.COMM_OK Then
                        _LR5092_FirmwareVersion = devInfo.FirmwareVersion
                    Else
                        '_LR5092_FirmwareVersionが-1なら不明で無条件に機能動作
                        '動作した時にエラーログを取得して警告を出力
                    End If
                End If

                ThreadDeviceSearchStart()
            End If
        End Sub
#End Region

#Region "デバイスクローズ関数"
        ''' <summary>
        ''' Tears down in this order: search thread, driver, SI handle, event handler, record
        ''' containers. The handle is set back to invalid right after SI_Close, so Close and Open
        ''' see the device as closed.
        ''' </summary>
        Private Sub DeviceClose()
            If clsDriver Is Nothing Then Exit Sub
            Debug.Print("{0} DeviceClose : スレッド停止指示", Now.ToString("HH:mm:ss.ff"))
            ' The search thread is stopped first, so it is no longer running when the driver and
            ' handle are released below.
            ThreadDeviceSearchStop()

            Debug.Print("{0} DeviceClose : Driver Close", Now.ToString("HH:mm:ss.ff"))
            clsDriver.Close()

            Debug.Print("{0} DeviceClose : SI_Close", Now.ToString("HH:mm:ss.ff"))
            SI_Close(hUSBDevice)
            hUSBDevice = INVALID_HANDLE_VALUE

            RemoveHandler clsDriver.Event_DriverCommCompleted, AddressOf EventRecvCompleted

            Me.lr5092RAM_RecordDataInfoList = Nothing
            Me.lr5092SD_RecordDataInfo = Nothing
            Debug.Print("{0} DeviceClose : 完了", Now.ToString("HH:mm:ss.ff"))
        End Sub
#End Region

#Region "デバイス接続制御"
        ''' <summary>
        ''' Matches when the number equals the CP210x serial string converted with CInt, or the
        ''' logger's own serial number. A serial string that cannot be converted makes CInt throw
        ''' instead of returning False.
        ''' </summary>
        Friend Function IsSerialExist(ByVal a_iSerialNumber As Integer) As Boolean
            If a_iSerialNumber = CInt(clsDeviceInfo.strSerialNumber) Then Return True
            If Me.LoggerSerialNumber = a_iSerialNumber Then Return True
            Debug.Print(Now.ToString("HH:mm:ss.ff") & ",IsSerialExist,製造番号が一致しない," & clsDeviceInfo.strSerialNumber)
            Return False
        End Function
#End Region

#Region "IrDA初期化コマンド"
        ''' <summary>
        ''' Sets up the IrDA cable in steps. It sets the UART to 9600 baud and writes a series of
        ''' latch values with 1 ms pauses. It sends the single byte 6 while latch 2 is set, clears
        ''' it, then switches to 115200 baud. Any step that returns a nonzero status or writes zero
        ''' bytes leaves the function with False.
        ''' </summary>
        Private Function InitIrDA() As Boolean
            Dim proc As Integer
            Dim data As Byte
            Dim stat As Integer

            If hUSBDevice = INVALID_HANDLE_VALUE Then
                Return False
            End If

            ' Setting the function's return value to False first means each Exit Function below
            ' reports failure.
            InitIrDA = False

            If Not InitUART(9600) Then
                Return False
            End If

            stat = SI_WriteLatch(hUSBDevice, 3, &H0)
            If stat <> 0 Then
                Exit Function
            End If

            ' Latch 1 is set to 1 and, after a 1 ms sleep, back to 0, which gives a short pulse.
            stat = SI_WriteLatch(hUSBDevice, 1, 1)
            If stat <> 0 Then
                Exit Function
            End If
            Threading.Thread.Sleep(1)

            stat = SI_WriteLatch(hUSBDevice, 1, 0)
            If stat <> 0 Then
                Exit Function
            End If

            stat = SI_WriteLatch(hUSBDevice, 2, 2)
            If stat <> 0 Then
                Exit Function
            End If
            Threading.Thread.Sleep(1)

            data = CByte(&H6)
            ' proc receives the number of bytes written. A status of 0 with zero bytes written is
            ' still treated as failure.
            stat = SI_Write(hUSBDevice, data, 1, proc, 0)
            If (proc = 0) OrElse (stat <> 0) Then
                Exit Function
            Else
                Threading.Thread.Sleep(1)
            End If

            stat = SI_WriteLatch(hUSBDevice, 2, 0)
            If stat <> 0 Then
                Exit Function
            End If

            ' The single byte above is sent at 9600 baud; only after that does the port move to
            ' 115200 baud for normal traffic.
            If Not InitUART(115200) Then
                Exit Function
            End If

            ' Success is reported from here on; the status of this last latch write does not
            ' change the result.
            stat = SI_WriteLatch(hUSBDevice, 4, 0)

            InitIrDA = True
        End Function
#End Region

#Region "LR5092初期化コマンド"
        ''' <summary>
        ''' The LR5092 path needs no latch sequence, only the UART at 250000 baud.
        ''' </summary>
        Private Function InitLR5092() As Boolean
            Return InitUART(250000)
        End Function
#End Region

#Region "UART初期化コマンド"
        ''' <summary>
        ''' Applies the baud rate, line control, flow control and timeouts in that order, and stops
        ''' with False at the first nonzero status. It also returns False when no handle is open.
        ''' </summary>
        Private Function InitUART(ByVal _baudRate As Integer) As Boolean
            Dim stat As Integer

            If hUSBDevice = INVALID_HANDLE_VALUE Then
                Return False
            End If

            stat = SI_SetBaudRate(hUSBDevice, _baudRate)
            If stat <> 0 Then
                Return False
            End If
            stat = SI_SetLineControl(hUSBDevice, &H801)
            If stat <> 0 Then
                Return False
            End If

            stat = SI_SetFlowControl(hUSBDevice, 0, 1, 1, 0, 0, 0)
            If stat <> 0 Then
                Return False
            End If
            ' SI_SetTimeouts takes no handle; its arguments are the read and write timeouts in
            ' milliseconds.
            stat = SI_SetTimeouts(1000, 2000)
            If stat <> 0 Then
                Return False
            End If

            Return True
        End Function
#End Region

#Region "デバイスコマンド送信"

#Region "  機器識別用 送信データ作成、送信"
        ''' <summary>
        ''' LR5000ファームベースアップモードコマンドを送信する
        ''' </summary>
        ''' <param name="a_mode">enumCommandTypeLR5000ProgramMode、トグルスイッチに対応</param>
        ''' <param name="a_fSync"></param>
        Public Function Send_LR5000FactVerupModeCommand(ByVal a_mode As Byte, _
                                            ByVal a_fSync As Boolean, _
                                            ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, _
                                            ByVal a_IsCancelFunction As ClassCommManager.Delegate_IsCancelFunction, _
                                            Optional ByVal a_fLR5092 As Boolean = False _
                                            ) As ClassCommManager.CommStatus
            ' A packet-builder exception becomes FORMAT_ERROR before anything is sent.
            Dim CmdArgs As ClassSendArgsLR5000
            Try
                CmdArgs = moduleMakePacket.MakeFactVersionupModeCommand(a_mode, a_fLR5092)
            Catch ex As Exception
                Return ClassCommManager.CommStatus.FORMAT_ERROR
            End Try
            ' BASE mode is marked send-only, so CommRequestJob does not wait for a reply to this
            ' command.
            If a_mode = enumProgramMode.BASE Then
                CmdArgs.SendOnly = True
            End If

            ' Uses a 20000 ms timeout, ten times the 2000 ms used for each firmware-transfer
            ' packet.
            Send_LR5000FactVerupModeCommand = Me.CommRequestJob(CmdArgs, a_fSync, a_CallBackFunction, a_IsCancelFunction, 20000)
        End Function
#End Region

#Region "  ファームウェア転送コマンド送信"
        ''' <summary>
        ''' LR5000転送用ファームウェア転送モードコマンドを送信する
        ''' </summary>
        ''' <param name="data">ファームウエア転送データ</param>
        ''' <param name="fSendBaseFirm">送信ベースファームウエア設定、LR5000MAINはFalse、LR5000BASEはTrue</param>
        ''' <param name="a_fSync"></param>
        Public Function Send_LR5000FactTransFirmwareCommand(ByVal data As Byte(), _
                                                            ByVal fSendBaseFirm As Boolean, _
                                                            ByVal a_fSync As Boolean, _
                                                            ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, _
                                                            ByVal a_IsCancelFunction As ClassCommManager.Delegate_IsCancelFunction, _
                                                            Optional ByVal a_fLR5092 As Boolean = False _
                                                            ) As ClassCommManager.CommStatus
            Dim CmdArgs As ClassSendArgsLR5000
            Try
                ' A builder exception, for example on unusable firmware data, is reported as
                ' FORMAT_ERROR without sending.
                CmdArgs = moduleMakePacket.MakeFactTransFirmwareCommand(data, fSendBaseFirm, a_fLR5092)
            Catch ex As Exception
                Return ClassCommManager.CommStatus.FORMAT_ERROR
            End Try

            ' Each firmware block gets a 2000 ms timeout.
            Send_LR5000FactTransFirmwareCommand = Me.CommRequestJob(CmdArgs, _
                                                                    a_fSync, _
                                                                    a_CallBackFunction, _
                                                                    a_IsCancelFunction, _
                                                                    2000)
        End Function
#End Region

#Region "  調整用ワークエリアモードコマンド送信"
        ''' <summary>
        ''' The synchronous path sends with syncSendJob and parses the reply in RecvObj through the
        ''' manager. The reply must parse to a Boolean: True gives COMM_OK, and False, no data or a
        ''' failed parse gives RECEIVE_ERROR_STATUS. A non-Boolean reply gives FORMAT_ERROR. The
        ''' asynchronous path goes through CommRequestJob.
        ''' </summary>
        Public Function Send_LR5000FactAdjustModeCommand(ByVal a_mode As Byte, _
                                            ByVal a_fSync As Boolean, _
                                            ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, _
                                            ByVal a_IsCancelFunction As ClassCommManager.Delegate_IsCancelFunction, _
                                            Optional ByVal a_fLR5092 As Boolean = False _
                                            ) As ClassCommManager.CommStatus
            Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactAdjustModeCommand, 開始, a_mode = " & a_mode.ToString)
            Dim CmdArgs As ClassSendArgsLR5000
            Try
                CmdArgs = moduleMakePacket.MakeFactAdjustModeCommand(a_mode, a_fLR5092)
            Catch ex As Exception
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactAdjustModeCommand," & ex.Message)
                Return ClassCommManager.CommStatus.FORMAT_ERROR
            End Try

            Dim timeoutDefault As Integer = DEFAULT_TIMEOUT_MS

            If a_fSync Then
                Dim status_ As ClassCommManager.CommStatus = syncSendJob(CmdArgs, timeoutDefault)
                ' In BASE mode no reply comes: the send status is returned before any reply is analysed.
                If status_ <> ClassCommManager.CommStatus.COMM_OK OrElse a_mode = enumProgramMode.BASE Then Return status_
                ' RecvObj holds the reply from syncSendJob; status_ is checked again after the
                ' parse.
                Dim Data As Object = clsLR5000Manager.AnalyzeReceiveData(CType(RecvObj, ClassLR5000Packet.ApplicationPacket), status_)

                If status_ <> ClassCommManager.CommStatus.COMM_OK OrElse Data Is Nothing Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactAdjustModeCommand," & status_.ToString)
                    Return ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS
                End If
                If Data.GetType IsNot GetType(Boolean) Then
                    Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactAdjustModeCommand,FORMAT_ERROR")
                    Return ClassCommManager.CommStatus.FORMAT_ERROR
                End If
                ' IIf returns an Object, so the chosen status is cast to Byte and returned as
                ' CommStatus; for example, Data = True returns COMM_OK.
                Return CType(IIf(CBool(Data), ClassCommManager.CommStatus.COMM_OK, ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS), Byte)
            End If
            ' Only reached when a_fSync is False, so CommRequestJob queues the job and the
            ' callback gets the result.
            Send_LR5000FactAdjustModeCommand = CommRequestJob(CmdArgs, a_fSync, a_CallBackFunction, Nothing, timeoutDefault)
        End Function
#End Region

#Region "  調整用ワークエリアライトコマンド送信"
        ''' <summary>
        ''' LR5000調整用ワークエリア調整データライトコマンドを送信する
        ''' </summary>
        ''' <param name="a_AdjustNumber">調整種別</param>
        ''' <param name="a_AdjustData">調整データ</param>
        ''' <param name="a_fSync"></param>
        Public Function Send_LR5000FactAdjustCommand(ByVal a_AdjustNumber As Byte, _
                                                                ByVal a_AdjustData As Object, _
                                                                ByVal a_fSync As Boolean, _
                                                                ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, _
                                                                ByVal a_IsCancelFunction As ClassCommManager.Delegate_IsCancelFunction, _
                                                                Optional ByVal a_fLR5092 As Boolean = False _
                                                                ) As ClassCommManager.CommStatus
            Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactAdjustCommand, 開始")

            Dim CmdArgs As ClassSendArgsLR5000
            Try
                CmdArgs = moduleMakePacket.MakeFactAdjustCommand(a_AdjustNumber, a_AdjustData, a_fLR5092)
            Catch ex As Exception
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactAdjustCommand," & ex.Message)
                Return ClassCommManager.CommStatus.FORMAT_ERROR
            End Try

            Dim timeoutDefault As Integer = DEFAULT_TIMEOUT_MS

            ' send_NormalCommand takes the sync flag and callback itself, so this method adds no
            ' reply checking of its own.
            Send_LR5000FactAdjustCommand = send_NormalCommand(CmdArgs, timeoutDefault, a_fSync, a_CallBackFunction)
        End Function
#End Region

#Region "  調整用ワークエリアリードコマンド読出し(C3 00)"
        ''' <summary>
        ''' LR5000調整用ワークエリア調整データ読出しコマンドを送信する
        ''' </summary>
        ''' <param name="a_fSync"></param>
        Public Function Send_LR5000FactAdjustQuery(ByVal a_fSync As Boolean, _
                                                                ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, _
                                                                ByVal a_IsCancelFunction As ClassCommManager.Delegate_IsCancelFunction, _
                                                                Optional ByVal a_fLR5092 As Boolean = False
                                                                ) As ClassCommManager.CommStatus
            Dim CmdArgs As ClassSendArgsLR5000
            Try
                CmdArgs = moduleMakePacket.MakeFactAdjustQuery(a_fLR5092)
            Catch ex As Exception
                Debug.Print(Now.ToString("HH:mm:ss.ff") & ",Send_LR5000FactAdjustQuery," & ex.Message)
                Return ClassCommManager.CommStatus.FORMAT_ERROR
            End Try

            ' Uses the default timeout, unlike Recv_LR5000FactAdjustData, which asks for the same
            ' data with 2000 ms.
            Send_LR5000FactAdjustQuery = CommRequestJob(CmdArgs, a_fSync, a_CallBackFunction, a_IsCancelFunction, DEFAULT_TIMEOUT_MS)
        End Function
#End Region

#Region "  調整用ワークエリアリード受信(C3 00)"
        ''' <summary>
        ''' LR5000調整用ワークエリア調整データ読出しコマンドを受信する
        ''' </summary>
        ''' <param name="obj"></param>
        Public Function Recv_LR5000FactAdjustData(ByRef obj As Object, Optional ByVal a_fLR5092 As Boolean = False) As ClassCommManager.CommStatus
            ' Always synchronous with a 2000 ms timeout. The reply must be exactly 131 bytes, and
            ' the first 3 are dropped, so obj gets a 128-byte array. Builder exceptions are not
            ' caught here, so they reach the caller instead of becoming FORMAT_ERROR.
            Dim timeoutTemp As Integer = 2000

            Dim CmdArgs As ClassSendArgsLR5000 = moduleMakePacket.MakeFactAdjustQuery(a_fLR5092)

            Dim status_ As ClassCommManager.CommStatus = syncSendJob(CmdArgs, timeoutTemp)
            If status_ <> ClassCommManager.CommStatus.COMM_OK Then Return status_
            Dim pkt As ClassLR5000Packet.ApplicationPacket = CType(RecvObj, ClassLR5000Packet.ApplicationPacket)
            If pkt.ApplicationData.Length <> 131 Then Return ClassCommManager.CommStatus.FORMAT_ERROR

            Dim FactAdjustData As Byte() = Nothing

            ' The upper bound is 131 - 3 - 1 = 127, giving 128 elements for the bytes after the
            ' 3-byte header.
            ReDim FactAdjustData(pkt.ApplicationData.Length - 3 - 1)
            Buffer.BlockCopy(pkt.ApplicationData, 3, FactAdjustData, 0, pkt.ApplicationData.Length - 3)
            obj = FactAdjustData

            Return ClassCommManager.CommStatus.COMM_OK
        End Function
#End Region

#Region "  調整用ラインタッチコマンド送信(WAFER再転送)"
        ''' <summary>
        ''' A builder result of Nothing is reported as FORMAT_ERROR. Otherwise the data is sent
        ''' synchronously with no callback and a 2000 ms timeout.
        ''' </summary>
        Public Function Send_LR5000FactAdjustWriteData(ByVal a_id As Byte, ByVal a_adjustData As Byte(), Optional ByVal a_fLR5092 As Boolean = False) As ClassCommManager.CommStatus
            Dim timeoutTemp As Integer = 2000

            Dim CmdArgs As ClassSendArgsLR5000 = moduleMakePacket.MakeFactAdjustWriteData(a_id, a_adjustData, a_fLR5092)
            If CmdArgs Is Nothing Then Return ClassCommManager.CommStatus.FORMAT_ERROR

            Return send_NormalCommand(CmdArgs, timeoutTemp, True, Nothing)
        End Function
#End Region

#End Region

#Region "デバイスコマンド受信"
#End Region

    End Class

End Class
