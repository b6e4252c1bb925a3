' Collects the logger's record listings and recording settings, and wraps single-shot commands for
' the unit memo, base settings, serial number, language and inspection steps.
' thread_RecvLR5092RecordInfo walks stored records in three levels: per-unit folders, then
' recording-start folders, then data files. thread_RecvLR5092_RAM_RecordInfo fetches one flat RAM
' list and groups it by recording start. Both threads report through the callback delegate held in
' a shared field, and both fetch each recording's settings through Recv_LR5092RecordSetting to
' compute per-file time counts. getLastDataDate reads the RAM grouping built by the RAM thread to
' bound a later file request.
Imports Brilavel.LR5000.Lib

Partial Class ClassLR5000CommManager

#Region "本体固有フォルダ"

    ''' <summary>
    ''' 本体固有フォルダとーダのコマンドを発行する機能を纏めたクラス
    ''' </summary>
    ''' <remarks></remarks>
    Partial Friend Class ClassLR509xDevice

        ''' <summary>
        ''' ロガー本体内の記録データの入ったフォルダ一覧取得スレッドメソッド
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub thread_RecvLR5092RecordInfo()

            ' One command object and one response list are reused for every query in this walk.
            ' res_rec is cleared before each reuse so that results from one level never mix into
            ' the next.
            Dim cmd_rec As New ClassLR5092.ClassLR5092_FirmRecDataInfo
            Dim res_rec As New List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo)
            Dim comm_status As ClassCommManager.CommStatus
            Dim rec_folder As ClassLR5092.ClassLR5092_FirmRecDataInfo
            Dim module_folder As ClassLR5092.ClassLR5092_FirmRecDataInfo

            Dim recData_module As ClassLR5000Info.InfoLR5092RecData
            Dim LR5092_settings As ClassLR5000Info.LR5000Settings
            Dim rec_data_list As ClassLR5092.ClassLR5092_FirmRecDataInfo

            Dim TimeOut As Integer
            Dim folder_count As Integer
            Dim min_num As Integer
            Dim max_num As Integer
            Dim folder_index As Integer
            Dim max_num2 As Integer
            Dim min_num2 As Integer
            Dim folder_index2 As Integer
            Dim rec_folder_info As ClassLR5092.ClassLR5092_FirmRecDataInfo

            ' folder_count stays 0 when no per-unit folder exists, so count mode reports 0 in that
            ' case. Otherwise it ends up either as the number of per-unit folders or as the total
            ' of record-start folders, depending on the flags checked below.
            folder_count = 0
            cmd_rec.SetCommand_GetModuleFolderList()

            'ロガー本体内の本体固有フォルダの一覧を取得
            TimeOut = 2000

            Debug.Print(Now.ToString("HH:mm:ss.ff") & " ロガー本体固有フォルダの一覧を取得")

            ' The shared query helper sends cmd_rec and fills res_rec. The last argument is False
            ' here, so the folder list is not requested in collected-time form, unlike the
            ' data-file list further down.
            comm_status = recv_LR5092RecDataInfoQuery_CommonJob(cmd_rec, res_rec, TimeOut, False)

            ' A failed transfer is reported to a registered callback with the error status and no
            ' payload, and the thread returns there.
            If comm_status <> ClassCommManager.CommStatus.COMM_OK Then
                Dim msg As String
                msg = Now.ToString("HH:mm:ss.ff") & " 送受信エラー " & comm_status.ToString
                Debug.Print(msg)

                If callBackFunc_RecvLR5092Info IsNot Nothing Then
                    callBackFunc_RecvLR5092Info(comm_status, Nothing)
                    Exit Sub
                End If
            End If

            'コマンド発行後キャンセルされていないか確認する
            If isCancelFunc_RecvLR5092Info() Then
                ' Cancellation is polled only after a query has completed, so a cancel request
                ' takes effect at the next query boundary and is reported as FORCE_STOP with no
                ' payload.
                callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.FORCE_STOP, Nothing)
                Exit Sub

            End If

            'ロガー本体内の記録データの入ったフォルダ一覧を格納する情報をクリアする
            lr5092SD_RecordDataInfo.Clear()

            'ロガー本体固有フォルダが無いなら
            'コマンドに対応する処理で失敗したことを通知
            If res_rec.Count = 0 Then

                ' With no per-unit folders, count mode reports COMM_OK with a count of 0 and list
                ' mode reports COMM_OK with Nothing. The caller tells them apart by the mode it
                ' asked for.
                If callBackFunc_RecvLR5092Info IsNot Nothing Then

                    If fGetFolderCount = False Then
                        'ロガーの本体固有フォルダの一覧取得中で無い場合
                        '終了
                        callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.COMM_OK, Nothing)
                    Else
                        '本体固有フォルダの個数を取得中
                        'フォルダ個数は0
                        callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.COMM_OK, folder_count)
                    End If
                    Exit Sub
                End If
            End If

            '各本体固有フォルダ毎に記録開始毎フォルダ、記録データファイルを
            '取得してリスト化

            'ロガー本体内の本体固有フォルダの一覧を入れる情報に追加
            For Each module_folder In res_rec
                ' lr5092SD_RecordDataInfo was cleared just before, so its entries line up index
                ' for index with res_rec. The loops below address the per-unit folders by that
                ' index.
                lr5092SD_RecordDataInfo.Add(module_folder)
            Next

            ' When both count flags are set, only the number of per-unit folders is wanted and no
            ' deeper query is sent. For example, three per-unit folders report 3 and the walk
            ' ends.
            If fGetFolderCount = True And fGetModuleFolderCount = True Then
                '本体固有フォルダの個数を取得中

                folder_count = res_rec.Count

                'フォルダの個数を通知する
                callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.COMM_OK, folder_count)

                Exit Sub
            End If

            min_num = 0
            ' max_num is Count - 1, so three per-unit folders give indices 0, 1 and 2. With zero
            ' folders max_num is -1 and the loop body never runs.
            max_num = lr5092SD_RecordDataInfo.Count - 1
            For folder_index = min_num To max_num

                'ロガーの本体固有フォルダの一覧を取得中

                'リストの一覧をクリアする
                res_rec.Clear()

                ' module_folder supplies the kind and serial number that identify this per-unit
                ' folder. Both the record-start folder query and the data-file query below use
                ' them.
                module_folder = lr5092SD_RecordDataInfo.ModuleFolderInfo(folder_index)

                '選択している本体固有フォルダ配下の記録開始毎フォルダのリストを取得するコマンドを設定
                cmd_rec.SetCommand_GetRecStartFolderList( _
                module_folder.ModuleKind, module_folder.SerialNumber)

                '記録開始毎フォルダのリストを取得
                Debug.Print(Now.ToString("HH:mm:ss.ff") & " 記録開始毎フォルダの一覧を取得")

                ' The result is the list of record-start folders under the selected per-unit
                ' folder, again without the collected-time flag.
                comm_status = recv_LR5092RecDataInfoQuery_CommonJob(cmd_rec, res_rec, TimeOut, False)

                If comm_status <> ClassCommManager.CommStatus.COMM_OK Then
                    Dim msg As String
                    msg = Now.ToString("HH:mm:ss.ff") & " 送受信エラー " & comm_status.ToString
                    Debug.Print(msg)

                    If callBackFunc_RecvLR5092Info IsNot Nothing Then
                        callBackFunc_RecvLR5092Info(comm_status, Nothing)
                        Exit Sub
                    End If
                End If

                'コマンド発行後キャンセルされていないか確認する
                If isCancelFunc_RecvLR5092Info() Then

                    callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.FORCE_STOP, Nothing)
                    Exit Sub
                End If

                ' In count mode without fGetModuleFolderCount, record-start folders are totalled
                ' over all per-unit folders, and no settings or files are fetched. For example,
                ' per-unit folders holding 3 and 2 give folder_count 5.
                If fGetFolderCount = True Then
                    '本体固有フォルダに含まれるフォルダ数取得中

                    folder_count += res_rec.Count
                Else
                    'ロガーの本体固有フォルダの記録開始毎フォルダの一覧を取得中

                    If res_rec.Count <= 0 Then
                        'フォルダが存在しないので処理を行わない
                        GoTo NEXT_FOR_FOLDER_INDEX
                    End If

                    '取得した記録開始毎フォルダのリストを本体固有フォルダに登録
                    For Each rec_folder In res_rec
                        ' Record-start folders are attached under the per-unit folder with the
                        ' same index. That node, ModuleFolderList(folder_index), is what the inner
                        ' loop walks.
                        lr5092SD_RecordDataInfo.ModuleFolderList(folder_index).Add(rec_folder)
                    Next

                    'このフォルダに存在する記録開始毎フォルダ内の記録データフォルダを取得する
                    min_num2 = 0
                    ' The bound comes from the node just filled, so it equals the number of
                    ' record-start folders returned for this per-unit folder.
                    max_num2 = lr5092SD_RecordDataInfo.ModuleFolderList(folder_index).Count - 1
                    For folder_index2 = min_num2 To max_num2

                        ' Fresh settings and record objects are created for each record-start
                        ' folder, so one recording's settings never carry into the next.
                        LR5092_settings = New ClassLR5000Info.LR5000Settings
                        recData_module = New ClassLR5000Info.InfoLR5092RecData

                        ' The first argument True selects the SD source for the settings file. The
                        ' record-start folder supplies kind, serial, record ID and start time, and
                        ' Tool.ToDate converts the start time to a Date.
                        rec_folder_info = lr5092SD_RecordDataInfo.ModuleFolderList(folder_index).RecStartFolderInfo(folder_index2)

                        'ロガーの本体固有フォルダの中で記録開始毎フォルダ内の記録設定ファイルの取得
                        comm_status = Recv_LR5092RecordSetting(True, _
                        rec_folder_info.ModuleKind, _
                        rec_folder_info.SerialNumber, _
                        rec_folder_info.RecID, Tool.ToDate(rec_folder_info.RecStartTime), LR5092_settings, recData_module)

                        rec_folder_info = Nothing

                        ' A settings failure is reported the same way as a transfer failure, and
                        ' files for this folder are not listed.
                        If comm_status <> ClassCommManager.CommStatus.COMM_OK Then
                            Dim msg As String
                            msg = Now.ToString("HH:mm:ss.ff") & " 送受信エラー " & comm_status.ToString
                            Debug.Print(msg)

                            If callBackFunc_RecvLR5092Info IsNot Nothing Then
                                callBackFunc_RecvLR5092Info(comm_status, Nothing)
                                Exit Sub
                            End If

                        End If

                        'リストの一覧をクリアする
                        res_rec.Clear()

                        'ロガーの本体固有フォルダ内の一覧で記録開始毎フォルダの中一覧を取得
                        rec_folder = lr5092SD_RecordDataInfo.ModuleFolderList(folder_index).RecStartFolderInfo(folder_index2)
                        'ロガー本体内の記録データファイルの一覧を取得する為のコマンドの設定
                        cmd_rec.SetCommand_GetRecDataFileList( _
                            module_folder.ModuleKind, _
                            module_folder.SerialNumber, _
                            rec_folder.RecID, _
                            rec_folder.RecStartTime, _
                            ClassLR5092.isLR5092SupportCollectedTime(_LR5092_FirmwareVersion))
                        ' The firmware-version check is passed both to the file-list command and
                        ' to the query helper. This keeps the request and the reply parsing in
                        ' agreement on whether collected time is included.
                        Debug.Print(Now.ToString("HH:mm:ss.ff") & " 記録データファイルの一覧を取得")

                        comm_status = recv_LR5092RecDataInfoQuery_CommonJob(cmd_rec, res_rec, TimeOut, ClassLR5092.isLR5092SupportCollectedTime(_LR5092_FirmwareVersion))

                        ' A file-list failure ends the walk, even when earlier folders were
                        ' already reported as partial results.
                        If comm_status <> ClassCommManager.CommStatus.COMM_OK Then

                            Dim msg As String
                            msg = Now.ToString("HH:mm:ss.ff") & " 送受信エラー " & comm_status.ToString
                            Debug.Print(msg)

                            If callBackFunc_RecvLR5092Info IsNot Nothing Then
                                callBackFunc_RecvLR5092Info(comm_status, Nothing)
                                Exit Sub
                            End If
                        End If

                        'コマンド発行後キャンセルされていないか確認する
                        If isCancelFunc_RecvLR5092Info() Then

                            callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.FORCE_STOP, Nothing)
                            Exit Sub
                        End If

                        ' A record-start folder whose file list comes back empty gets no settings
                        ' assigned and produces no progress callback.
                        If res_rec.Count > 0 Then

                            '記録データファイルの一覧をフォルダに設定
                            For Each rec_data_list In res_rec
                                ' The data files are stored under the record-start folder node at
                                ' folder_index2, inside the per-unit folder at folder_index.
                                lr5092SD_RecordDataInfo.ModuleFolderList(folder_index).RecStartFolderList(folder_index2).Add(rec_data_list)
                            Next

                            ' recData_module is reassigned to the record object exposed by the
                            ' folder node. The object created earlier served only as the output
                            ' target of the settings query, and the settings it produced remain in
                            ' LR5092_settings.
                            recData_module = lr5092SD_RecordDataInfo.ModuleFolderList(folder_index).RecStartFolderList(folder_index2).infoLR5092RecData

                            ' Attaching the settings here gives the caller the sampling interval
                            ' and other recording settings together with the file list.
                            recData_module.Setting = LR5092_settings

                            Dim idx As Integer

                            ' With no record entries the time-count pass is skipped, but the
                            ' progress report below is still sent.
                            If recData_module.InfoRecoedDataList.Count > 0 Then

                                Dim temp_data As ClassLR5000Info.InfoRecBase
                                Dim max As Integer
                                Dim min As Integer

                                min = 0
                                max = recData_module.InfoRecoedDataList.Count - 1
                                ' max is Count - 1, so every record entry is recalculated each
                                ' time this listing runs.
                                For idx = min To max
                                    'データ計算
                                    temp_data = recData_module.InfoRecoedDataList(idx)
                                    'サンプリング間隔
                                    temp_data.RecordTimeCount = Tool.CalcReocrdTimeCount(temp_data.FirstDataTime, temp_data.LastDataTime, LR5092_settings.IntervalSec)
                                    temp_data = Nothing
                                Next
                            End If

                            '記録データ一覧取得の進捗度を通知する
                            If callBackFunc_RecvLR5092Info IsNot Nothing Then
                                ' Each populated record-start folder is reported as RECEIVED_PART,
                                ' so the caller receives results one recording at a time before
                                ' the final COMM_OK.
                                callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.RECEIVED_PART, recData_module)
                            End If
                        End If
                    Next
                End If
' The GoTo above jumps here for per-unit folders with no record-start folders, moving straight to
' the next per-unit folder.
NEXT_FOR_FOLDER_INDEX:
            Next

            ' Count mode sends the accumulated total. List mode sends Nothing, because the records
            ' already went out in the RECEIVED_PART calls and remain in lr5092SD_RecordDataInfo.
            If callBackFunc_RecvLR5092Info IsNot Nothing Then
                If fGetFolderCount = False Then
                    'ロガーの本体固有フォルダの一覧取得中で無い場合
                    '終了
                    callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.COMM_OK, Nothing)
                Else
                    '本体固有フォルダの個数を取得中
                    callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.COMM_OK, folder_count)
                End If
            End If

        End Sub

#Region "スレッド処理"



        ''' <summary>
        ''' ロガー(LR5092)本体内の記録データフォルダ一覧を取得するスレッドを開始するメソッド（RAM)
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ThreadStartRAM(ByVal a_callbackFunc As ClassCommManager.Delegate_CommCompleted, ByVal a_cancelFunc As ClassCommManager.Delegate_IsCancelFunction)

            ' The thread entry point takes no arguments, so the delegates are handed to it through
            ' these fields before the thread starts. The worker reads them for every report.
            callBackFunc_RecvLR5092Info = a_callbackFunc
            isCancelFunc_RecvLR5092Info = a_cancelFunc

            ' スレッド終了要求フラグをクリア
            System.Threading.Thread.VolatileWrite(fThreadEnd_RecvLR5092Info, 0)
            ' スレッド生成・開始
            threadObj_RecvLR5092Info = New Threading.Thread(AddressOf Me.thread_RecvLR5092_RAM_RecordInfo)

            ' The name identifies the worker in a debugger's thread list. Start runs
            ' thread_RecvLR5092_RAM_RecordInfo on the new thread and returns immediately.
            With threadObj_RecvLR5092Info
                .Name = "Thread_RecvLR5092RecordInfo"
                .Start()
            End With
        End Sub

        ''' <summary>
        ''' ロガー(LR5092)本体内の記録データフォルダ一覧を取得するスレッドを終了するメソッド（RAM)
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ThreadStopRAM(ByVal a_callbackFunc As ClassCommManager.Delegate_CommCompleted, ByVal a_cancelFunc As ClassCommManager.Delegate_IsCancelFunction)

            ' Sets the end-request flag, then blocks the calling thread until the worker reaches
            ' Stopped. threadObj_RecvLR5092Info must already hold a thread, so ThreadStartRAM has
            ' to run first.
            Dim state As System.Threading.ThreadState

            ' スレッド終了要求フラグを立てる
            System.Threading.Thread.VolatileWrite(fThreadEnd_RecvLR5092Info, 1)

            ' スレッドが終了するまで待機
            While (True)
                ' The loop keeps exiting only on the exact Stopped state. Any other state,
                ' including a background or wait state, keeps it polling.
                state = System.Threading.Thread.VolatileRead(threadObj_RecvLR5092Info.ThreadState)
                If state = Threading.ThreadState.Stopped Then
                    Exit While
                End If

                ' Pending UI work is pumped through Tool.MyDoEvents on each pass, so a calling
                ' window keeps responding while the loop waits.
                Tool.MyDoEvents()

            End While
        End Sub

        ''' <summary>
        ''' ロガー(LR5092)本体内の記録データフォルダ一覧を取得するスレッドのメソッド
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub thread_RecvLR5092_RAM_RecordInfo()

            ' RAM records come back as one flat list from a single query, so grouping by recording
            ' start happens in this method rather than on the device.
            Dim cmd_Info As New ClassLR5092.ClassLR5092_FirmRecDataInfo
            Dim res_Info As New List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo)
            Dim comm_status As ClassCommManager.CommStatus
            Dim timeOut As Integer

            ' The collected-time check is applied both when building the command and when parsing
            ' the reply, as in the SD file-list query.
            cmd_Info.SetCommand_RAM_GetRecDataList(ClassLR5092.isLR5092SupportCollectedTime(_LR5092_FirmwareVersion))
            'ロガー本体内の記録データ一覧をを取得
            timeOut = 2000

            Debug.Print(Now.ToString("HH:mm:ss.ff") & " RAMの記録データ一覧を取得")

            comm_status = recv_LR5092RecDataInfoQuery_CommonJob(cmd_Info, res_Info, timeOut, ClassLR5092.isLR5092SupportCollectedTime(_LR5092_FirmwareVersion))

            ' On a transfer failure a registered callback receives the status with no payload, and
            ' the previous RAM grouping is left untouched because the clearing step comes after
            ' this check.
            If comm_status <> ClassCommManager.CommStatus.COMM_OK Then

                Dim msg As String
                msg = Now.ToString("HH:mm:ss.ff") & " 送受信エラー " & comm_status.ToString
                Debug.Print(msg)

                If callBackFunc_RecvLR5092Info IsNot Nothing Then
                    callBackFunc_RecvLR5092Info(comm_status, Nothing)
                    Exit Sub
                End If

            End If

            'フォルダ一覧を格納する情報をクリアする
            lr5092RAM_RecordDataInfoList.Clear()

            ' An empty RAM list is reported as COMM_OK with Nothing rather than as an empty
            ' collection.
            If res_Info.Count = 0 Then
                'フォルダがない場合は失敗扱い

                If callBackFunc_RecvLR5092Info IsNot Nothing Then
                    callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.COMM_OK, Nothing)
                    Exit Sub
                End If

            End If


            '記録開始毎に分ける
            For Each rec_info As ClassLR5092.ClassLR5092_FirmRecDataInfo In res_Info

                Dim isAdd As Boolean

                isAdd = True

                '現在ある記録開始毎フォルダ単位で比較し基本情報が同じもにデータを追加する
                If lr5092RAM_RecordDataInfoList.Count = 0 Then
                    '初めての追加の時

                    isAdd = True
                Else
                    'データを追加するべきフォルダがあるか？

                    isAdd = True

                    ' Every existing group is tested, and a record that matches several groups by
                    ' BasicInfoEqual is added to each of them. isAdd only decides whether a new
                    ' group is also created. For example, if A1 and A2 compare equal and B1 does
                    ' not, the pass yields two groups: the first holds A1 then A2, the second
                    ' holds B1.
                    For Each item In lr5092RAM_RecordDataInfoList

                        '基本情報が同じで当てはまるデータがある場合
                        If item.BasicInfoEqual(rec_info) = True Then
                            '当てはまるデータの場合そのデータにデータを設定する

                            item.AddForRAM(rec_info)

                            '追加したので新しいフォルダを追加すべきでない
                            isAdd = False

                        End If

                    Next

                End If

                ' A new group is seeded from the record's basic info by the constructor and then
                ' receives the record through Add. Later members are added through AddForRAM
                ' instead.
                If isAdd = True Then
                    '新しいデータのフォルダを追加するべき場合

                    Dim newData As New ClassLR5092.ClassRecStartFolder(rec_info)

                    '基本情報からフォルダ情報が同じでないので新しくフォルダを追加
                    newData.Add(rec_info)

                    'フォルダ情報を追加
                    lr5092RAM_RecordDataInfoList.Add(newData)

                End If

            Next

            ' Collects one record object per group, in the order the groups were created.
            Dim recDataList As New List(Of ClassLR5000Info.InfoLR5092RecData)

            For Each item In lr5092RAM_RecordDataInfoList

                Dim LR5092_settings As ClassLR5000Info.LR5000Settings
                Dim recData_module As ClassLR5000Info.InfoLR5092RecData

                LR5092_settings = New ClassLR5000Info.LR5000Settings
                recData_module = New ClassLR5000Info.InfoLR5092RecData

                ' False selects the RAM source for the settings file. The group's recording-start
                ' folder supplies kind, serial, record ID and start time.
                comm_status = Recv_LR5092RecordSetting(False, item.RecStartFolder.ModuleKind, item.RecStartFolder.SerialNumber, _
                item.RecStartFolder.RecID, Tool.ToDate(item.RecStartFolder.RecStartTime), LR5092_settings, recData_module)

                ' A settings failure for any group ends the thread, and no list is delivered for
                ' the groups that were already processed.
                If comm_status <> ClassCommManager.CommStatus.COMM_OK Then
                    Dim msg As String
                    msg = Now.ToString("HH:mm:ss.ff") & " 送受信エラー " & comm_status.ToString
                    Debug.Print(msg)

                    If callBackFunc_RecvLR5092Info IsNot Nothing Then
                        callBackFunc_RecvLR5092Info(comm_status, Nothing)
                        Exit Sub
                    End If

                End If

                ' The time counts and settings are written onto the record object the group
                ' exposes, and that same object is added to recDataList.
                Dim temp_LR5092Data As ClassLR5000Info.InfoLR5092RecData = item.infoLR5092RecData

                ' Each entry's count comes from its first and last data times and this group's
                ' interval in seconds.
                For Each temp_data In temp_LR5092Data.InfoRecoedDataList
                    'データ計算
                    temp_data.RecordTimeCount = Tool.CalcReocrdTimeCount(temp_data.FirstDataTime, temp_data.LastDataTime, LR5092_settings.IntervalSec)
                Next

                temp_LR5092Data.Setting = LR5092_settings
                recDataList.Add(temp_LR5092Data)

            Next

            ' All groups are delivered together in a single COMM_OK call, unlike the SD walk's
            ' per-folder RECEIVED_PART reports.
            If callBackFunc_RecvLR5092Info IsNot Nothing Then
                callBackFunc_RecvLR5092Info(ClassCommManager.CommStatus.COMM_OK, recDataList)
            End If

        End Sub

#End Region


        ''' <summary>
        ''' LR5092 記録データファイル一覧取得
        ''' </summary>
        ''' <param name="a_SDCard">SDカードか本体内か</param>
        ''' <param name="a_ModuleKind">モジュール種類</param>
        ''' <param name="a_LR5000SerialNumber">シリアル番号</param>
        ''' <param name="a_recID">記録開始時に発行された一意の値</param>
        ''' <param name="a_recordStartTime">記録時間</param>
        ''' <param name="a_startTime">読込を開始する年月日時分秒を示すユニコードTime情報</param>
        ''' <param name="a_CallBackFunction">コールバック関数</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Recv_LR5092RecordData(ByVal a_SDCard As Boolean, ByVal a_ModuleKind As Integer, ByVal a_LR5000SerialNumber As Integer, ByVal a_recID As Integer, ByVal a_recordStartTime As Date, ByVal a_startTime As Date, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, ByVal a_CancelFunction As ClassCommManager.Delegate_IsCancelFunction) As ClassCommManager.CommStatus
            ' Builds a data-file request covering a_startTime up to the end time chosen by
            ' getLastDataDate. Dates are converted by Tool.To2300Time and the record ID by
            ' Tool.Integer2Byte, and the caller's delegates are passed on to CommRequestJob.
            Dim cmd As New ClassLR5092.ClassLR5092_FirmRecDataInfo
            Dim sendCommand As ClassSendArgsLR5000
            Dim TimeOut As Integer

            Dim lastDate As Date

            ' For an SD request, or a RAM file not found in the cached grouping, the end time is
            ' the current time, so the range runs from a_startTime to now.
            lastDate = getLastDataDate(a_SDCard, a_ModuleKind, a_LR5000SerialNumber, a_recID, a_recordStartTime, a_startTime)

            cmd.SetCommand_GetRecFile(a_SDCard, a_ModuleKind, a_LR5000SerialNumber, Tool.Integer2Byte(a_recID), Tool.To2300Time(a_recordStartTime), Tool.To2300Time(a_startTime), Tool.To2300Time(lastDate))

            sendCommand = moduleMakePacket.MakeLR5092_FileQuery(cmd)

            TimeOut = 2000

            ' False is passed here, whereas the inspection end command passes True. The status
            ' returned is whatever CommRequestJob reports.
            Return CommRequestJob(sendCommand, False, a_CallBackFunction, a_CancelFunction, TimeOut)
        End Function


        ''' <summary>
        ''' Finds the group whose kind, serial number, record ID and converted start time all equal
        ''' the arguments. Inside it, finds the file whose first data time equals a_startTime
        ''' exactly and returns that file's last data time. For example, a file with first time T1
        ''' and last time T2, requested with T1, yields T2; a start time one second after T1 matches
        ''' nothing and yields the current time.
        ''' </summary>
        Private Function getLastDataDate(ByVal a_SDCard As Boolean, ByVal a_ModuleKind As Integer, ByVal a_LR5000SerialNumber As Integer, ByVal a_recID As Integer, ByVal a_recordStartTime As Date, ByVal a_startTime As Date) As Date

            'すでに取得した記録ファイル一覧に特定の記録ファイルがあればその最終値の時間を返す。
            'なければ現在日時を返す
            'もし検索してる内容がRAM上(a_SDCardがFalse)なら、すでに取得済み一覧を参照する。

            If a_SDCard = True Then
                ' SD requests never consult the RAM grouping.
                Return Now
            End If

            'すでに取得した記録ファイル一覧情報(lr5092RAM_RecordDataInfoList)が存在しなければ、現在の時間を返す？
            If Me.lr5092RAM_RecordDataInfoList Is Nothing Then
                Return Now
            End If


            ' ret keeps the current time unless a matching file is found.
            Dim ret As DateTime = Now

            '記録開始毎フォルダのTime/ID/Kindが求めていたものと一致すれば進む
            '   その中の記録ファイル情報を順に見て、Firstが求めていたものと一致すれば、Lastの時刻を返す。
            '求めていた記録ファイルがみつからなければ、現在時刻を返す。

            For Each lr5092RAM_RecordDataInfo In Me.lr5092RAM_RecordDataInfoList

                With lr5092RAM_RecordDataInfo

                    If (.RecStartFolder.ModuleKind = a_ModuleKind) _
                      AndAlso (.RecStartFolder.SerialNumber = a_LR5000SerialNumber) _
                      AndAlso (.RecStartFolder.RecID = a_recID) _
                      AndAlso (Tool.ToDate(.RecStartFolder.RecStartTime) = a_recordStartTime) _
                      Then

                        ' Exit For leaves only this file loop, and the group loop continues. If a
                        ' later group also matches, its file overwrites ret, so the last match
                        ' wins.
                        For Each item In .RecDataFileList

                            Dim firstDate As Date = Tool.ToDate(item.FirstDataTime)

                            '本体内のRAM情報もしくはSDカード情報がコマンドと一致したら
                            If firstDate = a_startTime Then

                                ret = Tool.ToDate(item.LastDataTime)

                                'コピーの時間を渡す
                                Exit For

                            End If

                        Next

                    End If

                End With

            Next

            Return ret

        End Function


        '----------INIファイル用----------

        ''' <summary>
        ''' LR5092 記録設定取得
        ''' </summary>
        ''' <remarks></remarks>
        Public Function Recv_LR5092RecordSetting(ByVal a_SDCard As Boolean, ByVal a_ModuleKind As Integer, ByVal a_LR5000SerialNumber As Integer, ByVal a_recID As Integer, ByVal a_recordStartTime As Date, ByRef setting As ClassLR5000Info.LR5000Settings, ByRef info_lr5092_rec_data As ClassLR5000Info.InfoLR5092RecData) As ClassCommManager.CommStatus
            ' Synchronous call: the settings-file query is sent through syncSendJob and the reply
            ' in RecvObj is parsed into the two ByRef objects. The parse relies on RecvObj holding
            ' this command's reply at that moment, and the callers in this file pass freshly
            ' created instances.
            Dim cmd As New ClassLR5092.ClassLR5092_FirmRecDataInfo
            Dim sendCommand As ClassSendArgsLR5000

            cmd.SetCommand_GetSetFile(a_SDCard, a_ModuleKind, a_LR5000SerialNumber, Tool.Integer2Byte(a_recID), Tool.To2300Time(a_recordStartTime))

            sendCommand = moduleMakePacket.MakeLR5092_FileQuery(cmd)

            Dim timeOut As Integer = 2000

            Dim stat As ClassCommManager.CommStatus
            ' データ送受信
            stat = syncSendJob(sendCommand, timeOut)

            If stat <> ClassCommManager.CommStatus.COMM_OK Then
                Return stat
            End If

            ' A parse status other than COMM_OK is returned unchanged, so callers see exactly the
            ' same codes as from the transfer.
            stat = clsLR5000Manager.AnalyzeLR5092_RecSettingQuery(RecvObj, setting, info_lr5092_rec_data)


            If stat <> ClassCommManager.CommStatus.COMM_OK Then
                Return stat
            End If
            Return ClassCommManager.CommStatus.COMM_OK

        End Function

        ''' <summary>
        ''' LR5092 本体メモの設定
        ''' </summary>
        ''' <param name="a_ModuleComment">設定する本体メモ </param>
        ''' <remarks></remarks>
        Public Function Send_LR5092Comment(ByVal a_ModuleComment As String) As ClassCommManager.CommStatus

            ' Uses a one-second timeout. The memo text goes into the packet through
            ' MakeLR5092_ModuleCommentCommand, and the generic send path returns the result.
            Dim sendCommand As ClassSendArgsLR5000
            Dim timeOut As Integer
            ' コマンドを作成
            timeOut = 1000
            sendCommand = moduleMakePacket.MakeLR5092_ModuleCommentCommand(a_ModuleComment)
            Return send_LR5092NormalCommand(sendCommand, timeOut, True, Nothing)

        End Function

        ''' <summary>
        ''' LR5092 本体メモの取得
        ''' </summary>
        ''' <param name="moduleComment">設定されている本体メモ</param>
        ''' <remarks></remarks>
        Public Function Recv_LR5092Comment(ByRef moduleComment As String) As ClassCommManager.CommStatus

            ' Synchronous query, with the comment parsed from RecvObj after syncSendJob returns.
            Dim sendCommand As ClassSendArgsLR5000
            Dim timeOut As Integer
            'データを取得する
            Dim stat As ClassCommManager.CommStatus
            'データを取得するコマンドを作成
            timeOut = 1000
            sendCommand = moduleMakePacket.MakeLR5092_ModuleCommentQuery()
            ' データ送受信
            stat = syncSendJob(sendCommand, timeOut)

            If stat <> ClassCommManager.CommStatus.COMM_OK Then
                Return stat
            End If
            'データ解析
            Dim obj As Object = clsLR5000Manager.AnalyzeLR5092_ModuleComment(RecvObj, stat)
            ' If the parser returns COMM_OK with no object, the method also returns COMM_OK but
            ' leaves moduleComment unchanged.
            If stat <> ClassCommManager.CommStatus.COMM_OK OrElse obj Is Nothing Then
                Return stat
            End If

            ' 型搬送情報が一致しない
            If obj.GetType IsNot GetType(String) Then
                ' A reply that parses to anything other than a String is rejected as FORMAT_ERROR
                ' rather than converted.
                Return ClassCommManager.CommStatus.FORMAT_ERROR
            End If

            ' obj is known to be a String at this point, so the late-bound assignment cannot fail
            ' on type.
            moduleComment = obj


            Return ClassCommManager.CommStatus.COMM_OK

        End Function

        ''' <summary>
        ''' LR5092 基本設定の送信
        ''' </summary>
        ''' <param name="a_baseSetting"></param>
        ''' <remarks></remarks>
        Public Function Send_LR5092BaseSetting(ByVal a_baseSetting As ClassLR5000Info.LR5092BaseSetting) As ClassCommManager.CommStatus

            Dim sendCommand As ClassSendArgsLR5000
            Dim timeOut As Integer

            ' コマンドを作成
            timeOut = 1000
            ' The whole base-setting object is packed by MakeLR5092_BaseSettingCommand and sent
            ' with a one-second timeout.
            sendCommand = moduleMakePacket.MakeLR5092_BaseSettingCommand(a_baseSetting)

            Return send_LR5092NormalCommand(sendCommand, timeOut, True, Nothing)

        End Function
        ''' <summary>
        ''' LR5092 基本設定の受信
        ''' </summary>
        ''' <param name="BaseSetting"></param>
        ''' <remarks></remarks>
        Public Function Recv_LR5092BaseSetting(ByRef BaseSetting As ClassLR5000Info.LR5092BaseSetting) As ClassCommManager.CommStatus

            Dim sendCommand As ClassSendArgsLR5000
            Dim timeOut As Integer
            ' データを取得する
            Dim stat As ClassCommManager.CommStatus
            ' データを取得するコマンドを作成
            timeOut = 1000
            sendCommand = moduleMakePacket.MakeLR5092_BaseSettingQuery()

            ' データ送受信
            Dim obj As System.Object
            stat = syncSendJob(sendCommand, timeOut)
            If stat <> ClassCommManager.CommStatus.COMM_OK Then

                Return stat
            End If
            ' データ解析
            obj = clsLR5000Manager.AnalyzeLR5092_BaseSettingQuery(RecvObj, stat)
            ' As with the comment query, a COMM_OK parse that yields no object returns COMM_OK and
            ' leaves BaseSetting as it was.
            If stat <> ClassCommManager.CommStatus.COMM_OK OrElse obj Is Nothing Then
                Return stat
            End If
            ' The type check is exact, so a subclass of LR5092BaseSetting would also be rejected
            ' as FORMAT_ERROR.
            If obj.GetType IsNot GetType(ClassLR5000Info.LR5092BaseSetting) Then
                Return ClassCommManager.CommStatus.FORMAT_ERROR
            End If

            BaseSetting = obj
            Return ClassCommManager.CommStatus.COMM_OK

        End Function

        ''' <summary>
        ''' LR5092 シリアル番号設定
        ''' </summary>
        ''' <param name="a_LR5092SerialNumber">シリアル番号(4bytes)</param>
        ''' <param name="a_Japanese">日本向けならTrue,海外用ならFalse</param>
        ''' <remarks></remarks>
        Public Function Send_LR5092FactSerialNumber(ByVal a_LR5092SerialNumber As Integer, ByVal a_Japanese As Boolean) As ClassCommManager.CommStatus

            Dim cmdPacket As ClassSendArgsLR5000
            ' コマンドを作成

            Dim timeOut As Integer = 2000

            ' The serial number and the market flag a_Japanese both go into one factory command.
            cmdPacket = moduleMakePacket.MakeFact_LR5092_SerialNumberCommand(a_LR5092SerialNumber, a_Japanese)

            Dim res As ClassCommManager.CommStatus = syncSendJob(cmdPacket, timeOut)

            ' Success here means that no reply arrived: TIMEOUT becomes COMM_OK, a received reply
            ' becomes RECEIVE_ERROR_STATUS, and any other status passes through unchanged.
            If res = ClassCommManager.CommStatus.TIMEOUT Then
                Return ClassCommManager.CommStatus.COMM_OK
            Else
                If res = ClassCommManager.CommStatus.COMM_OK Then
                    Return ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS
                End If
                Return res
            End If

        End Function

        ''' <summary>
        ''' LR5092 シリアル番号取得
        ''' </summary>
        ''' <param name="LR5092SerialNumber">LR5092のシリアル番号(4bytes)が返ってくる</param>
        ''' <remarks></remarks>
        Public Function Recv_LR5092FactSerialNumber(ByRef LR5092SerialNumber As Integer) As ClassCommManager.CommStatus

            ' The output is reset first, so every failure leaves LR5092SerialNumber at 0.
            LR5092SerialNumber = 0

            Dim BaseInfo As New ClassLR5000Info.InfoLR5000Base
            Dim stat As ClassCommManager.CommStatus = _
                Me.Recv_LR5092IDNQuery(BaseInfo, True, Nothing)
            If stat <> ClassCommManager.CommStatus.COMM_OK Then
                'Errorならば戻る
                Return stat
            Else
                LR5092SerialNumber = BaseInfo.SerialNumber
                Return stat
            End If
        End Function

        ''' <summary>
        ''' LR5092 測定画面の言語表示取得
        ''' </summary>
        ''' <param name="IsJapanese">LR5092の本体言語設定があればを返す。</param>
        ''' <remarks></remarks>
        Public Function Recv_LR5092FactLanguage(ByRef IsJapanese As Boolean) As ClassCommManager.CommStatus

            ' The language flag is read from the base settings. On failure IsJapanese is left as
            ' the caller supplied it.
            Dim BaseSetting As New ClassLR5000Info.LR5092BaseSetting
            Dim stat As ClassCommManager.CommStatus = _
                Me.Recv_LR5092BaseSetting(BaseSetting)
            If stat <> ClassCommManager.CommStatus.COMM_OK Then
                'Errorならば戻る
                Return stat
            Else
                IsJapanese = BaseSetting.Japanese
                Return ClassCommManager.CommStatus.COMM_OK
            End If

        End Function

        ''' <summary>
        ''' LR5092検査用コマンド送信
        ''' </summary>
        ''' <param name="a_Command">機能コード(1byte)の機能に対応してロガーに要求を送信する</param>
        ''' <remarks></remarks>
        Public Function Send_LR5092FactInspectionCommand(ByVal a_Command As ClassCommManager.InspectionCommand) As ClassCommManager.CommStatus

            Dim subCommand As ClassLR5000Packet.enumLR5092InspectionSubCommand
            Dim timeOut As Integer = 2000
            ' Starting from Invalid_Command means an InspectionCommand value without a matching
            ' Case falls through to the final branch. The default timeout is 2 s, raised to 10 s
            ' for the ROM, flash and SD card checks.
            subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.Invalid_Command

            Select Case a_Command
                Case ClassCommManager.InspectionCommand.LR5092_Start
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_Start

                Case ClassCommManager.InspectionCommand.LR5092_ROM
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_ROM
                    timeOut = 10000

                Case ClassCommManager.InspectionCommand.LR5092_FLASH
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_FlashCheck
                    timeOut = 10000

                Case ClassCommManager.InspectionCommand.LR5092_LCD_White
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_LCD_White

                Case ClassCommManager.InspectionCommand.LR5092_LCD_Black
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_LCD_Black

                Case ClassCommManager.InspectionCommand.LR5092_LCD_Check
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_LCD_Check

                Case ClassCommManager.InspectionCommand.LR5092_LCD_Normal
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_LCD_Normal

                Case ClassCommManager.InspectionCommand.LR5092_Key_Start
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_Key_Start

                Case ClassCommManager.InspectionCommand.LR5092_Key_Stop
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_Key_Stop

                Case ClassCommManager.InspectionCommand.LR5092_SDCard
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_SDCard
                    timeOut = 10000

                Case ClassCommManager.InspectionCommand.LR5092_BackLight_ON
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_BackLight_ON

                Case ClassCommManager.InspectionCommand.LR5092_BackLight_OFF
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_BackLight_OFF

                Case ClassCommManager.InspectionCommand.LR5092_End
                    subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_End

            End Select


            If subCommand <> ClassLR5000Packet.enumLR5092InspectionSubCommand.Invalid_Command Then
                Dim cmd As ClassSendArgsLR5000
                cmd = moduleMakePacket.MakeFactInspectionCommand(subCommand, True)
                ' The end command goes through CommRequestJob with this class's CallBackFunction.
                ' Every other mapped command uses the normal send path with its own timeout.
                If subCommand = ClassLR5000Packet.enumLR5092InspectionSubCommand.LR5092_End Then
                    Return CommRequestJob(cmd, True, AddressOf Me.CallBackFunction, Nothing, timeOut)
                Else
                    Return send_LR5092NormalCommand(cmd, timeOut, True, Nothing)
                End If
            Else
                ' Unmapped commands send nothing and return 0 converted to CommStatus.
                Return 0
            End If

        End Function

        ''' <summary>
        ''' LR5092 本体固有フォルダ一覧取得.Version2101まで
        ''' </summary>
        ''' <param name="rec_info_list">取得結果を返す</param>
        ''' <remarks></remarks>
        Public Function test_Recv_LR5092RecModuleList(ByRef rec_info_list As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo)) As ClassCommManager.CommStatus


            ' Sends the same per-unit folder list query as the first step of the SD walk, but
            ' synchronously, returning the entries in the caller's list instead of through a
            ' callback.
            Dim cmd As New ClassLR5092.ClassLR5092_FirmRecDataInfo

            cmd.SetCommand_GetModuleFolderList()

            Dim timeOut As Integer = 2000

            Return recv_LR5092RecDataInfoQuery_CommonJob(cmd, rec_info_list, timeOut, False)

        End Function


    End Class
#End Region

End Class
