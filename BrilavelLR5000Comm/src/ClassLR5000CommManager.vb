' Manages a set of LR509x devices from one object. The constructor builds two tables that pair
' LR5000 command codes with response-analysis methods, seeds a 32-bit source address, and starts a
' background thread. That thread polls once a second. It removes devices whose DeviceErrorOccurred
' flag is set and raises Event_RemoveLR5000 with their info, then asks GetNumNewDevices for newly
' found CP210x entries and raises Event_ConnectLR5000 for those of the LR5092 kind.
' infoLR5000BaseList is shared between that thread and callers, so in this file every read and
' write of it takes its SyncRoot lock, and the properties hand out copies rather than the list
' itself.
Imports Brilavel.LR5000.Lib
Imports System.Threading

''' <summary>
''' LR5000通信ライブラリを集約する（当面の間はLR5092 , LR5001のみ）
''' </summary>
''' <remarks></remarks>
Partial Class ClassLR5000CommManager

    ''' <summary>
    ''' パケットを受信した時発生するイベント
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event Event_ReceiveCompleted As Event_ReceiveCompletedEventHandler
    ''' <summary>
    ''' Handlers of Event_ReceiveCompleted get the received ApplicationPacket as their only
    ''' argument.
    ''' </summary>
    Friend Delegate Sub Event_ReceiveCompletedEventHandler(ByVal packet As ClassLR5000Packet.ApplicationPacket)

    ''' <summary>
    ''' Device objects owned by this manager; the polling thread checks them for errors, and Close
    ''' closes each one.
    ''' </summary>
    Private DeviceList As List(Of ClassLR509xDevice)
    ''' <summary>
    ''' Info records of connected devices, filled by the polling thread and read by the properties
    ''' below; always lock its ICollection.SyncRoot before touching it.
    ''' </summary>
    Friend infoLR5000BaseList As List(Of ClassLR5000Info.InfoLR5000Base)
    ''' <summary>
    ''' Starting source address, set once in the constructor from the clock.
    ''' </summary>
    Private _sourceAddress As UInt32
    ''' <summary>
    ''' Last KeepAlive value set; the setter also pushes it to every device currently in DeviceList.
    ''' </summary>
    Private fKeepAlive As Boolean
    ''' <summary>
    ''' The polling thread created in ThreadStart; ThreadStop waits on its ThreadState.
    ''' </summary>
    Private threadObj As Thread
    ''' <summary>スレッドの終了</summary>
    ''' <remarks></remarks>
    Private fThreadEnd As Integer
    ''' <summary>解析関数テーブル（DefFunctionsへのポインタを配列にしたもの）</summary>
    ''' <remarks></remarks>
    Private analyzeFunctionTable() As stFuncTable
    ''' <summary>
    ''' Second dispatch table, pairing command codes with analyzer methods for LR5092 responses; it
    ''' holds a different set of entries from analyzeFunctionTable.
    ''' </summary>
    Private analyzeLR5092FunctionTable() As stFuncTable

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ''--- 解析関数テーブルの作成(LR5001)
        analyzeFunctionTable = New stFuncTable() _
        {New stFuncTable(ClassLR5000Packet.LR5000Command.IDNQuery, AddressOf analyzeIDNQuery) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.MonitorQuery, AddressOf analyzeMoniQuery) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.MeasQuery, AddressOf analyzeMoniQuery) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.TimeCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.TimeQuery, AddressOf analyzeTimeQuery) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.StatusQuery, AddressOf analyzeStatusQuery) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.BatteryQuery, AddressOf analyzeBatteryQuery) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.SettingAllCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.RecordStartCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.RecordStopCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.RecordInfoQuery, AddressOf analyzeRecordInfoQuery) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.ClearRecoadDataCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.SetCollectedLastTime, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.ResetCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.MonitorQuery, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.FactAdjustModeCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.FactAdjustCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.FactAdjustQuery, AddressOf analyzeFactAdjustQuery) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.FactAdjustWriteDataCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.FactVersionupModeCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.FactFirmwareTransCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.Fact_LR5092FirmwareTrancCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.LR5021DataQuery, AddressOf analyzeFactLR5021DataQuery)}

        ''--- 解析関数テーブルの作成(LR5092)
        analyzeLR5092FunctionTable = New stFuncTable() _
            {New stFuncTable(ClassLR5000Packet.LR5000Command.MonitorQuery, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.LR5092_LR5000SettingClearCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.LR5092_SettingCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.LR5092_SD_IDNQuery, AddressOf AnalyzeLR5092_SDStatusQuery) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.SettingAllCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.LR5092_SetIrDATimeOutCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.LR5092_SetIrDATimeOutCommand_ms, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.ClearRecoadDataCommand, AddressOf analyzeNormalCommandResponse) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.IDNQuery, AddressOf analyzeIDNQuery) _
            , New stFuncTable(ClassLR5000Packet.LR5000Command.FactInspectionCommand, AddressOf AnalyzeLR5092_FactInspectionCommand)}

        ' The lists must exist before ThreadStart below, because the polling thread reads
        ' DeviceList and writes infoLR5000BaseList as soon as it runs.
        DeviceList = New List(Of ClassLR509xDevice)
        infoLR5000BaseList = New List(Of ClassLR5000Info.InfoLR5000Base)

        ''--- UInt32型の初期SoureAddressを作成
        Dim b As Byte()
        ' Takes the bytes of the current tick count, so each manager starts from a clock-dependent
        ' address.
        b = BitConverter.GetBytes(Now.Ticks)
        ' Builds the UInt32 from the first four bytes of that byte array.
        _sourceAddress = BitConverter.ToUInt32(b, 0)
        ' A start value equal to UInt32.MaxValue is moved down to MaxValue - 2, so the initial
        ' address is never the maximum.
        If _sourceAddress = UInt32.MaxValue Then
            _sourceAddress -= 2UI
        End If
        ' Starts polling last, after both tables and lists are ready.
        ThreadStart()
    End Sub

    ''' <summary>
    ''' すべてのLR5000を解放する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        ' Stops the polling thread before closing devices, so that it cannot remove or inspect a
        ' device while it is being closed.
        ThreadStop()
        For Each device As ClassLR509xDevice In DeviceList
            device.Close()
        Next
    End Sub

    ''' <summary>
    ''' LR5000の個数を返す
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property DeviceCount() As Integer
        Get
            ' Locks the same SyncRoot the polling thread uses when it adds entries, so the count
            ' is read consistently.
            SyncLock DirectCast(infoLR5000BaseList, ICollection).SyncRoot
                Return infoLR5000BaseList.Count
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' LR5000のListを返す（リスト自体はコピー，中身はcloneした物を返す）
    ''' </summary>
    Friend ReadOnly Property LR5000List() As List(Of ClassLR5000Info.InfoLR5000Base)
        Get
            ' A new list is returned, so callers can enumerate it without holding the lock.
            Dim _list As New List(Of ClassLR5000Info.InfoLR5000Base)
            SyncLock DirectCast(infoLR5000BaseList, ICollection).SyncRoot
                For Each info As ClassLR5000Info.InfoLR5000Base In infoLR5000BaseList
                    ' Each entry is a Clone, so changes made by the caller do not reach the shared
                    ' records.
                    _list.Add(info.Clone)
                Next
            End SyncLock
            ' Returned after the lock is released; later connects or removals do not show up in
            ' this snapshot.
            Return _list
        End Get
    End Property
    ''' <summary>
    ''' LR5000の SerialNumber を返す
    ''' </summary>
    ''' <remarks></remarks>
    Friend ReadOnly Property SerialNumber() As List(Of String)
        Get
            ' Snapshot of the serial numbers as strings, in the same order as infoLR5000BaseList.
            Dim _list As New List(Of String)
            SyncLock DirectCast(infoLR5000BaseList, ICollection).SyncRoot
                For Each info As ClassLR5000Info.InfoLR5000Base In infoLR5000BaseList
                    ' SerialNumber is stored as a number and converted to text here.
                    _list.Add(info.SerialNumber.ToString)
                Next
            End SyncLock
            Return _list
        End Get
    End Property

    ''' <summary>
    ''' The getter always reports True whatever was last set; only the setter has an effect.
    ''' </summary>
    Friend Property DeviceSearchEnabled() As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
            ''--- 保有している全てのLR5000のデバイス検索の設定を変える
            Try
                ' Locks DeviceList so the set of devices cannot change while the flag is written.
                SyncLock DirectCast(DeviceList, ICollection).SyncRoot
                    ' Exit Property inside SyncLock still releases the lock; with no devices
                    ' nothing is written.
                    If DeviceList.Count = 0 Then Exit Property
                    For i As Integer = DeviceList.Count - 1 To 0 Step -1
                        ' Writes 1 for True and 0 for False into each device's
                        ' iDeviceSearchEnabled with VolatileWrite so other threads see the change;
                        ' any exception is swallowed by the Catch below.
                        Thread.VolatileWrite(DeviceList(i).iDeviceSearchEnabled, CInt(IIf(value, 1, 0)))
                    Next
                End SyncLock
            Catch ex As Exception

            End Try
        End Set
    End Property
    ''' <summary>
    ''' Setting this stores the value and applies it to every device in DeviceList at that moment.
    ''' </summary>
    Friend Property KeepAlive As Boolean
        Get
            Return fKeepAlive
        End Get
        Set(ByVal value As Boolean)
            fKeepAlive = value

            ''--- 印加中の全てのLR5000のKeepAlive設定を変える
            SyncLock DirectCast(DeviceList, ICollection).SyncRoot
                For Each device As ClassLR509xDevice In DeviceList
                    ' The setter has no Try, so an exception from a device here propagates to the
                    ' caller.
                    device.KeepAlive = value
                Next
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' スレッド開始 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ThreadStart()
        ''--- 一度停止を解除してやらないとスレッドが実行されない
        Thread.VolatileWrite(fThreadEnd, 0)

        ' The thread runs Thread_CheckDeviceExist until fThreadEnd becomes non-zero.
        threadObj = New Thread(AddressOf Thread_CheckDeviceExist)
        With threadObj
            .Name = "ThreadCheckDeviceExist"
            ' fThreadEnd was cleared to 0 just above, before Start, so the loop does not exit on
            ' its first check.
            .Start()
        End With
    End Sub

    ''' <summary>
    ''' スレッド停止
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ThreadStop()
        ''--- 停止フラグを立てる
        Thread.VolatileWrite(fThreadEnd, 1)

        ''--- 停止するまで待つ
        Do While CType(Thread.VolatileRead(threadObj.ThreadState), Threading.ThreadState) <> Threading.ThreadState.Stopped
            ''--- より正常に近い状態で終了させるため（とはいっても，一瞬)
            [Lib].Tool.MyDoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' LR5000の有無を検出し，イベントを発生させるスレッド本体<br/>
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Thread_CheckDeviceExist()
        ' Polling period in milliseconds; ThreadStop may therefore wait up to about this long for
        ' the thread to notice the stop flag.
        Dim d_interval As Integer = 1000
        ''--- スレッドループ
        Do
            ''--- スレッドの停止処理
            If Thread.VolatileRead(fThreadEnd) Then
                ' A non-zero fThreadEnd, set by ThreadStop, converts to True and ends the loop.
                Debug.Print("{0} Thread_CheckDeviceExist を終了", Now.ToString("HH:mm:ss.ff"))
                Exit Do
            End If

            ''--- LR5000の消失検出
            If DeviceList.Count > 0 Then
                ' Collects the info of every device removed in this pass, so one remove event
                ' covers them all.
                Dim categoryList As New List(Of ClassLR5000Info.InfoLR5000Base)

                ' Any exception, for example a serial number string that CInt cannot convert, ends
                ' the scan for this pass only; devices already collected are still reported below.
                Try
                    ' Walks backwards so that, if RemoveDevice shrinks DeviceList, the indices
                    ' still to be visited stay valid.
                    For i As Integer = DeviceList.Count - 1 To 0 Step -1
                        If DeviceList(i).DeviceErrorOccurred Then
                            Debug.Print("{0} Thread_CheckDeviceExist : デバイスを削除するところ", Now.ToString("HH:mm:ss.ff"))
                            ' RemoveDevice is keyed by the serial number converted to Integer and
                            ' returns the info records it dropped, or Nothing.
                            Dim categoryListTemp As List(Of ClassLR5000Info.InfoLR5000Base) = _
                                RemoveDevice(CInt(DeviceList(i).DeviceInfo.strSerialNumber))
                            ' Nothing or an empty result adds nothing, so no event is raised for
                            ' it.
                            If Not categoryListTemp Is Nothing Then
                                If categoryListTemp.Count > 0 Then
                                    categoryList.AddRange(categoryListTemp)
                                End If
                            End If
                            Debug.Print("{0} Thread_CheckDeviceExist : デバイスを削除", Now.ToString("HH:mm:ss.ff"))
                        End If
                    Next
                Catch ex As Exception
                End Try

                ''--- 検出結果のイベント発火
                ''     種別ごとに1度ずつに分けて発火する

                If categoryList.Count > 0 Then
                    Debug.Print("{0} ClassLR5000CommManagerがRemoveイベントを発行", Now.ToString("HH:mm:ss.ff"))
                    ' Raised from the polling thread, so handlers run on that thread, not the
                    ' caller's thread.
                    RaiseEvent Event_RemoveLR5000(categoryList)
                End If
            End If

            ''--- LR5000の新規検出
            Dim src_infoList As New List(Of ClassInfoCP210x)
            ' GetNumNewDevices fills src_infoList with newly found CP210x entries and returns how
            ' many there are.
            If GetNumNewDevices(src_infoList) > 0 Then
                Dim categoryList As New List(Of ClassLR5000Info.InfoLR5000Base)
                Dim infoLR5000Base As ClassLR5000Info.InfoLR5000Base
                Debug.Print("{0} Thread_CheckDeviceExist : 新しいデバイスを追加 " & src_infoList.Count.ToString & "個", Now.ToString("HH:mm:ss.ff"))
                For i As Integer = 0 To src_infoList.Count - 1 Step 1
                    infoLR5000Base = New ClassLR5000Info.InfoLR5000Base
                    With src_infoList(i)
                        ' Converts the CP210x entry to an LR509x module kind and stores it as
                        ' Integer.
                        infoLR5000Base.ModuleKind = CInt(src_infoList(i).ConvCP210x2LR509xKind)
                        ' The serial number string must be numeric; CInt throws otherwise, and
                        ' this block has no Try.
                        infoLR5000Base.SerialNumber = CInt(src_infoList(i).strSerialNumber)
                    End With
                    ' Only the LR5092 kind is recorded and reported; other kinds fall through to
                    ' Case Else and are dropped for this pass.
                    Select Case infoLR5000Base.ModuleKind
                        Case Define.enumLR5000ModuleKind.LR5092
                            categoryList.Add(infoLR5000Base)
                            ''--- 見つかったデバイスはコレクションに保存
                            SyncLock DirectCast(infoLR5000BaseList, ICollection).SyncRoot
                                ' Added under the same lock the properties use, so readers never
                                ' see the list while it is changing.
                                infoLR5000BaseList.Add(infoLR5000Base)
                            End SyncLock
                        Case Else
                            '' do nothing
                    End Select
                Next

                If categoryList.Count > 0 Then
                    Debug.Print("{0} ClassLR5000CommManagerがConnectイベントを発行", Now.ToString("HH:mm:ss.ff"))
                    ' One connect event carries every LR5092 found in this pass; it is skipped
                    ' when none were found.
                    RaiseEvent Event_ConnectLR5000(categoryList)
                End If
            End If
            ' Sleeps between passes.
            Thread.Sleep(d_interval)
        Loop
    End Sub
End Class
