' Tracks LR509x USB adapters found through the CP210x USB Express driver and the LR5000 units they
' report, and tells listeners through Event_ConnectLR5000 and Event_RemoveLR5000. GetNumNewDevices
' polls the driver and builds a fresh device list. It passes adapters whose serial no longer
' appears to RemoveDevice and opens new ones through AddDevice. Opened adapters call back into
' EventDeviceCommCompleted and EventDeviceConnectLR5000, which update infoLR5000BaseList and raise
' the same two events. Every loop over or change to DeviceList and infoLR5000BaseList holds that
' list's SyncRoot, because the polling thread and adapter callbacks share them. AnalyzeReceiveData
' sends general command responses, by command byte, to functions in analyzeFunctionTable, which
' share the signature of the three parsers at the end.
Option Strict Off
Option Explicit On

Imports Brilavel.LR5000.Lib
Partial Friend Class ClassLR5000CommManager

#Region "イベント"
    ''' <summary>
    ''' LR5000が接続された時の通知
    ''' </summary>
    ''' <remarks></remarks>
    Event Event_ConnectLR5000 As Event_ConnectLR5000EventHandler
    ''' <summary>
    ''' Handlers receive the info entries of the units just connected or updated, as built by
    ''' EventDeviceConnectLR5000.
    ''' </summary>
    Public Delegate Sub Event_ConnectLR5000EventHandler(ByVal infoLR5000 As List(Of ClassLR5000Info.InfoLR5000Base))

    ''' <summary>
    ''' LR5000が切断された時の通知
    ''' </summary>
    ''' <remarks></remarks>
    Event Event_RemoveLR5000 As Event_RemoveLR5000EventHandler
    ''' <summary>
    ''' Handlers receive one list holding every unit removed in a single pass, so a lost adapter and
    ''' all its child units arrive together.
    ''' </summary>
    Public Delegate Sub Event_RemoveLR5000EventHandler(ByVal infoLR5000 As List(Of ClassLR5000Info.InfoLR5000Base))
#End Region

#Region "変数宣言"
#End Region

#Region "内部でのみ使用するFunction"
    ''' <summary>
    ''' 新たに認識されたUSBの数を返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNumNewDevices(ByVal connectDevices As List(Of ClassInfoCP210x)) As Integer
        'CP210xUSBドライバ　を使う
        Dim numDevices As Integer                   '現在認識しているデバイス数
        ' GetNumNewDevices returns how many adapters were newly opened in this call and refills
        ' connectDevices with just those adapters. When the driver reports no devices or throws,
        ' it returns numDevices itself (0 or -1) and treats every known adapter as disconnected.
        Dim _RET_COMM As Int32
        Dim num As Integer = 0                      '新たに接続されたUSBの数
        Dim disconnectdev As New List(Of Integer)   '切断されたデバイス
        Try
            ' SI_GetNumDevices writes the device count into numDevices by reference and returns a
            ' status code.
            _RET_COMM = ModuleUSBExpress.SI_GetNumDevices(numDevices)
        Catch ex As Exception
            ' A driver exception forces a count of -1, so the branch below removes all known
            ' adapters and the method returns -1; the status value set here matches no case of the
            ' Select.
            numDevices = -1
            _RET_COMM = 256
        End Try
        Select Case _RET_COMM
            Case ModuleUSBExpress.SI_DEVICE_NOT_FOUND
                ' A not-found status counts as zero devices, so the method returns 0 and every
                ' known adapter is dropped.
                numDevices = 0
            Case -1
                numDevices = -1
        End Select
        If numDevices < 1 Then
            num = numDevices
            If DeviceList.Count > 0 Then
                '認識しているデバイスはすべて切断として登録
                SyncLock CType(DeviceList, ICollection).SyncRoot
                    For i_dev As Integer = 0 To DeviceList.Count - 1
                        ' Serial strings are turned into Integers because RemoveDevice matches
                        ' serials by number.
                        disconnectdev.Add(CInt(DeviceList.Item(i_dev).DeviceInfo.strSerialNumber))
                    Next i_dev
                End SyncLock

                If disconnectdev.Count > 0 Then
                    '切断されていたら
                    Dim store_info As New List(Of ClassLR5000Info.InfoLR5000Base)

                    For Each re As Integer In disconnectdev
                        ' RemoveDevice gives Nothing when no info entry matched, but it still
                        ' closes and drops the adapter itself, so only the event payload depends
                        ' on this result.
                        Dim infoTemp As List(Of ClassLR5000Info.InfoLR5000Base) = RemoveDevice(re)
                        If Not infoTemp Is Nothing Then
                            If infoTemp.Count > 0 Then
                                store_info.AddRange(infoTemp)
                            End If
                        End If
                    Next

                    If store_info.Count > 0 Then
                        Debug.Print("{0} ClassLR5000CommManager(GetNumNewDevices)がRemoveイベントを発行", Now.ToString("HH:mm:ss.ff"))
                        RaiseEvent Event_RemoveLR5000(store_info)
                    End If
                End If
            End If
        Else
            Dim DevList As New List(Of ClassInfoCP210x)
            ' Device indices run from 0 to numDevices - 1. GetProductString rethrows driver
            ' failures, and any exception ends the scan while keeping the devices already read.
            For jk As Integer = 0 To numDevices - 1
                Try
                    Dim devTemp As New ClassInfoCP210x
                    devTemp.strVID = GetProductString(jk, ModuleUSBExpress.SI_RETURN_VID)
                    ' The VID compare ignores case. A matching VID also needs the LR5091 or LR5092
                    ' PID, or the device is skipped.
                    If String.Compare(devTemp.strVID, ClassInfoCP210x.STR_VID_BRILAVEL, True) = 0 Then
                        devTemp.strPID = GetProductString(jk, ModuleUSBExpress.SI_RETURN_PID)
                        Select Case String.Compare(devTemp.strPID, ClassInfoCP210x.STR_PID_LR5091, True) = 0 OrElse String.Compare(devTemp.strPID, ClassInfoCP210x.STR_PID_LR5092, True) = 0
                            Case True
                                devTemp.iDeviceNumber = jk
                                devTemp.strSerialNumber = GetProductString(jk, ModuleUSBExpress.SI_RETURN_SERIAL_NUMBER)
                                devTemp.strDescription = GetProductString(jk, ModuleUSBExpress.SI_RETURN_DESCRIPTION)
                                devTemp.strLinkName = GetProductString(jk, ModuleUSBExpress.SI_RETURN_LINK_NAME)
                                DevList.Add(devTemp)
                        End Select
                    Else
                        ' A device whose VID does not match is still listed, tagged with the
                        ' LR5091 PID and read in the same way.
                        devTemp.strPID = ClassInfoCP210x.STR_PID_LR5091
                        devTemp.iDeviceNumber = jk
                        devTemp.strSerialNumber = GetProductString(jk, ModuleUSBExpress.SI_RETURN_SERIAL_NUMBER)
                        devTemp.strDescription = GetProductString(jk, ModuleUSBExpress.SI_RETURN_DESCRIPTION)
                        devTemp.strLinkName = GetProductString(jk, ModuleUSBExpress.SI_RETURN_LINK_NAME)
                        DevList.Add(devTemp)
                    End If
                Catch ex As Exception
                    Exit For
                End Try
            Next jk

            If DeviceList.Count > 0 Then
                Dim str_serialNumber As String
                Dim count1, count2 As Integer
                SyncLock CType(DeviceList, ICollection).SyncRoot
                    ' Known adapters are walked from the end. When the inner loop finds no match
                    ' it runs to completion, leaving count2 equal to DevList.Count. For example,
                    ' with two scanned devices and no match, count2 ends at 2 and the serial is
                    ' marked disconnected.
                    For count1 = DeviceList.Count - 1 To 0 Step -1
                        '既に認識してるデバイスをサーチ
                        str_serialNumber = DeviceList.Item(count1).DeviceInfo.strSerialNumber
                        For count2 = 0 To DevList.Count - 1
                            Select Case str_serialNumber = DevList.Item(count2).strSerialNumber
                                Case True
                                    Exit For
                            End Select
                        Next count2

                        Select Case count2 = DevList.Count
                            Case True
                                '認識されていない場合は切断として登録　接続済みの物に限る
                                disconnectdev.Add(CInt(str_serialNumber))
                        End Select
                    Next count1
                End SyncLock

                ' Same collection of removed units as in the no-device branch, but only for
                ' adapters missing from this scan.
                If disconnectdev.Count > 0 Then
                    '切断されていたら
                    Dim store_info As New List(Of ClassLR5000Info.InfoLR5000Base)

                    For Each re As Integer In disconnectdev
                        Dim infoTemp As List(Of ClassLR5000Info.InfoLR5000Base) = RemoveDevice(re)
                        If Not infoTemp Is Nothing Then
                            If infoTemp.Count > 0 Then
                                store_info.AddRange(infoTemp)
                            End If
                        End If
                    Next

                    If store_info.Count > 0 Then
                        Debug.Print("{0} ClassLR5000CommManager(GetNumNewDevices)がRemoveイベントを発行", Now.ToString("HH:mm:ss.ff"))
                        RaiseEvent Event_RemoveLR5000(store_info)
                    End If
                End If

            End If

            ' Cleared here so the caller's list holds only adapters opened in this call, never
            ' leftovers from an earlier poll.
            connectDevices.Clear()
            Dim jg As Integer
            Dim OTHER_CONNECT As Boolean = False
            ' isExist stays True only when the scanned serial is not yet in DeviceList; serials
            ' already in the list are left alone.
            For jk As Integer = DevList.Count - 1 To 0 Step -1
                Dim isExist As Boolean = True
                SyncLock CType(DeviceList, ICollection).SyncRoot
                    For jg = 0 To DeviceList.Count - 1
                        If DevList.Item(jk).strSerialNumber = DeviceList.Item(jg).DeviceInfo.strSerialNumber Then
                            isExist = False 'すでに　認識している　デバイス
                            Exit For
                        End If
                    Next jg
                End SyncLock
                If isExist = True Then
                    '他ソフトで接続済のデバイス
                    If OTHER_CONNECT = False Then
                        ' OTHER_CONNECT limits the 1100 ms wait to the first LR5092 adapter
                        ' in one call, however many are found.
                        If DevList.Item(jk).ConvCP210x2LR509xKind = Define.enumLR5000ModuleKind.LR5092 Then
                            'LR5092の場合スリープ
                            OTHER_CONNECT = True
                            Threading.Thread.Sleep(1100)
                        End If
                    End If

                    ' Only adapters whose Open succeeds are added and counted. A failed one stays
                    ' out of DeviceList, so the next poll sees it as new and tries again. Example:
                    ' DeviceList holds A, the scan finds A and B, and B opens, so the method
                    ' returns 1 with connectDevices = [B].
                    If AddDevice(DevList.Item(jk)) Then
                        connectDevices.Add(DevList.Item(jk))
                        num = num + 1
                    End If
                End If

            Next jk

            DevList.Clear()
            DevList = Nothing
        End If

        Return num
    End Function

    ''' <summary>
    ''' 新たなデバイスを追加する
    ''' </summary>
    ''' <param name="infoCP210x"></param>
    ''' <remarks></remarks>
    Private Function AddDevice(ByVal infoCP210x As ClassInfoCP210x) As Boolean
        ' AddDevice gives the adapter the source address and this manager. The handlers are wired
        ' and the adapter listed only after Open succeeds, in one locked step, so DeviceList never
        ' holds an adapter without its handlers. A failed Open disposes the adapter and returns
        ' False.
        Dim device As New ClassLR509xDevice(infoCP210x, Me._sourceAddress, Me)

        Select Case device.Open(Me._sourceAddress)
            Case True
                '接続開始
                SyncLock CType(DeviceList, ICollection).SyncRoot
                    ' RemoveDevice detaches these same two handlers when the adapter is dropped.
                    AddHandler device.Event_CommCompleted, AddressOf EventDeviceCommCompleted
                    AddHandler device.Event_DriverConnectLR5000, AddressOf EventDeviceConnectLR5000
                    DeviceList.Add(device)
                End SyncLock

                Return True
            Case Else
                device.Dispose()
                device = Nothing
                Return False
        End Select
    End Function

    ''' <summary>
    ''' デバイスを取り除く
    ''' </summary>
    ''' <param name="remove_serial_number">取り除くシリアル番号</param>
    ''' <remarks></remarks>
    Private Function RemoveDevice(ByVal remove_serial_number As Integer) As List(Of ClassLR5000Info.InfoLR5000Base)
        ' RemoveDevice works in two phases. First it clones and removes every info entry whose own
        ' or parent serial matches. Then it closes, unhooks and removes the matching adapter. A
        ' single serial can therefore remove an adapter together with all units reported under it.
        Dim dev_remove As New List(Of ClassLR5000Info.InfoLR5000Base)
        Debug.Print("{0} RemoveDevice : 削除指示 {1}", Now.ToString("HH:mm:ss.ff"), remove_serial_number.ToString)

        Dim infoTemp As ClassLR5000Info.InfoLR5000Base
        SyncLock CType(Me.infoLR5000BaseList, ICollection).SyncRoot
            ' The loop runs backward, so removing an entry does not shift the items still to be
            ' visited.
            For i_inf As Integer = Me.infoLR5000BaseList.Count - 1 To 0 Step -1
                infoTemp = Me.infoLR5000BaseList.Item(i_inf)
                If infoTemp.Parent_SerialNumber = remove_serial_number Or infoTemp.SerialNumber = remove_serial_number Then
                    dev_remove.Add(infoTemp.Clone)
                    Debug.Print("{0} RemoveDevice : 削除 {1}", Now.ToString("HH:mm:ss.ff"), infoTemp.Parent_SerialNumber.ToString)
                    Me.infoLR5000BaseList.Remove(infoTemp)
                End If
            Next i_inf
        End SyncLock
        Debug.Print("{0} RemoveDevice : DeviceList削除", Now.ToString("HH:mm:ss.ff"))
        SyncLock CType(DeviceList, ICollection).SyncRoot
            ' Also backward for the same reason. Each adapter's string serial is converted to
            ' match the Integer argument.
            For i_inf As Integer = DeviceList.Count - 1 To 0 Step -1
                If CInt(DeviceList.Item(i_inf).DeviceInfo.strSerialNumber) = remove_serial_number Then
                    Debug.Print("{0} RemoveDevice : DeviceList削除 {1}", Now.ToString("HH:mm:ss.ff"), DeviceList.Item(i_inf).DeviceInfo.strSerialNumber)
                    DeviceList.Item(i_inf).Close()
                    RemoveHandler DeviceList.Item(i_inf).Event_CommCompleted, AddressOf EventDeviceCommCompleted
                    RemoveHandler DeviceList.Item(i_inf).Event_DriverConnectLR5000, AddressOf EventDeviceConnectLR5000
                    DeviceList.RemoveAt(i_inf)
                End If
            Next i_inf
        End SyncLock

        ' Nothing rather than an empty list marks "no info entries removed"; each caller checks
        ' for both.
        If dev_remove.Count = 0 Then
            Return Nothing
        Else
            Return dev_remove
        End If
    End Function

    ''' <summary>
    ''' LR5000が接続いている時trueを返す
    ''' </summary>
    ''' <param name="a_strSerialNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function IsLR5000Exist(ByVal a_strSerialNumber As String) As Boolean
        Dim retBln As Boolean = False
        ' The string overload converts with CInt and then runs the same scan as the Int32
        ' overload. Only SerialNumber is compared, so a serial known only as a parent gives False.
        Dim iLSn As Integer = CInt(a_strSerialNumber)
        Dim infoTemp As ClassLR5000Info.InfoLR5000Base
        SyncLock CType(Me.infoLR5000BaseList, ICollection).SyncRoot
            For Each infoTemp In Me.infoLR5000BaseList
                If infoTemp.SerialNumber = iLSn Then
                    retBln = True
                    Exit For
                End If
            Next
        End SyncLock
        Return retBln
    End Function

    Friend Function IsLR5000Exist(ByVal a_iSerialNumber As Int32) As Boolean
        Dim retBln As Boolean = False
        Dim infoTemp As ClassLR5000Info.InfoLR5000Base
        SyncLock CType(Me.infoLR5000BaseList, ICollection).SyncRoot
            For Each infoTemp In Me.infoLR5000BaseList
                If infoTemp.SerialNumber = a_iSerialNumber Then
                    retBln = True
                    Exit For
                End If
            Next
        End SyncLock
        Return retBln
    End Function

    ''' <summary>
    ''' GetLR509xDevice with a_fForce ignores the serial and returns the first listed adapter, or
    ''' Nothing when none is open. Otherwise it looks up the unit's info entry and asks each adapter
    ''' IsSerialExist for the parent serial, or for the unit's own serial when the parent is 0.
    ''' Example: a unit 1234 whose parent is 5678 is looked up as 5678.
    ''' </summary>
    Friend Function GetLR509xDevice(ByVal a_iSerialNumber As Int32, Optional ByVal a_fForce As Boolean = False) As ClassLR509xDevice
        Dim iPSN As Integer
        Dim retCls As ClassLR509xDevice = Nothing
        Dim infoTemp As ClassLR5000Info.InfoLR5000Base

        If a_fForce Then
            SyncLock CType(DeviceList, ICollection).SyncRoot
                If Me.DeviceList.Count > 0 Then
                    retCls = (Me.DeviceList.Item(0))
                End If
            End SyncLock
            Return retCls
        End If

        Dim blnHit As Boolean = False
        SyncLock CType(Me.infoLR5000BaseList, ICollection).SyncRoot
            For Each infoTemp In Me.infoLR5000BaseList
                If infoTemp.SerialNumber = a_iSerialNumber Then
                    If infoTemp.Parent_SerialNumber <> 0 Then
                        iPSN = infoTemp.Parent_SerialNumber
                    Else
                        iPSN = a_iSerialNumber
                    End If
                    blnHit = True
                    Exit For
                End If
            Next
        End SyncLock

        ' A serial with no info entry returns Nothing without looking at DeviceList.
        If Not blnHit Then
            Return retCls
        End If

        Dim clsTemp As ClassLR509xDevice
        SyncLock CType(DeviceList, ICollection).SyncRoot
            For Each clsTemp In DeviceList
                If clsTemp.IsSerialExist(iPSN) Then
                    retCls = clsTemp
                    Exit For
                End If
            Next
        End SyncLock

        Return retCls
    End Function

    ''' <summary>
    ''' 指定したデバイスの製品情報文字列を取得する
    ''' </summary>
    ''' <param name="devNum"></param>
    ''' <param name="flag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetProductString(ByVal devNum As Integer, ByVal flag As Integer) As String
        'CP210xUSBドライバ　を使う
        Dim buf As Byte() = New Byte(ModuleUSBExpress.SI_MAX_DEVICE_STRLEN) {}
        ' The buffer has SI_MAX_DEVICE_STRLEN + 1 bytes, since the VB array bound is the upper
        ' index. buf(0) is passed so the driver writes the string starting at the buffer's first
        ' byte.
        Dim _RET_COMM As Int32

        Try
            ' flag is one of the SI_RETURN_ constants and selects the string.
            _RET_COMM = ModuleUSBExpress.SI_GetProductString(devNum, buf(0), flag)

            Dim fg_err As Boolean
            ' Only SI_DEVICE_NOT_FOUND and SI_INVALID_PARAMETER count as failure and give
            ' Nothing; any other code is treated as success.
            Select Case _RET_COMM
                Case ModuleUSBExpress.SI_DEVICE_NOT_FOUND
                    fg_err = True
                Case ModuleUSBExpress.SI_INVALID_PARAMETER
                    fg_err = True
                Case Else
                    fg_err = False
            End Select

            If fg_err Then
                Return Nothing
            Else
                Return ConvBytes2String(buf)
            End If
        Catch ex As Exception
            ' Every exception is replaced by a plain Exception; GetNumNewDevices catches it and
            ' stops its scan.
            Throw New Exception()
        End Try
    End Function

    ''' <summary>
    ''' バイト列を文字列に変換する
    ''' </summary>
    ''' <param name="buf"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvBytes2String(ByVal buf As Byte()) As String
        ' The loop counts bytes up to the first zero, so i is the string length. Example: bytes
        ' 'A','B',0 give i = 2 and the result "AB". A zero first byte gives an empty string.
        Dim i As Integer = 0
        While buf(i) <> 0
            i = i + 1
        End While

        Try
            If buf(0) = &H0 Then
                Return ""
            Else
                Return System.Text.Encoding.ASCII.GetString(buf, 0, i)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

#Region "通信イベント"
    ''' <summary>
    ''' 通信の終了したイベントを受ける
    ''' </summary>
    ''' <param name="logger_serial">発行した機器のシリアル番号</param>
    ''' <param name="status">通信結果のステータス</param>
    ''' <remarks></remarks>
    Private Sub EventDeviceCommCompleted(ByVal logger_serial As Integer, ByVal status As ClassCommManager.CommStatus)
        ' Only status 3 with a positive serial removes anything. Statuses 2 and 5, and any status
        ' not listed, leave the lists unchanged and raise no event.
        Dim disconnectLr5000 As New List(Of ClassLR5000Info.InfoLR5000Base)
        Select Case status
            Case 2, 5
                '接続継続の場合何もしない
            Case 3
                '切断する
                If logger_serial > 0 Then
                    ' RemoveDevice matches both SerialNumber and Parent_SerialNumber, so an
                    ' adapter serial here also removes the units under it.
                    Dim infoTemp As List(Of ClassLR5000Info.InfoLR5000Base) = RemoveDevice(logger_serial)
                    If Not infoTemp Is Nothing Then
                        If infoTemp.Count > 0 Then
                            disconnectLr5000.AddRange(infoTemp)
                        End If
                    End If
                Else
                    '機器から切断ではなくLinkからの切断の場合

                End If
        End Select

        ' Listeners are told only when at least one info entry was actually removed.
        If Not disconnectLr5000 Is Nothing AndAlso disconnectLr5000.Count > 0 Then
            Debug.Print("{0} ClassLR5000CommManager(EventDeviceCommCompleted)がRemoveイベントを発行", Now.ToString("HH:mm:ss.ff"))
            RaiseEvent Event_RemoveLR5000(disconnectLr5000)
        End If
    End Sub

    ''' <summary>
    ''' LR5000が接続できたことを通知するイベント
    ''' </summary>
    ''' <param name="a_info"></param>
    ''' <remarks></remarks>
    Private Sub EventDeviceConnectLR5000(ByVal a_info As ClassLR5000Info.InfoLR5000Base)
        ' EventDeviceConnectLR5000 looks for an entry with the same Parent_SerialNumber. If it
        ' finds one, it clones the old state into dev_remove and overwrites that entry's fields in
        ' place. Exit For limits this to one entry. Example: an entry with parent 10 and serial 1
        ' meets a_info with parent 10 and serial 2. A Remove event carries the serial 1 clone, a
        ' Connect event carries a_info, and the stored entry now has serial 2.
        Dim dev_setting As New List(Of ClassLR5000Info.InfoLR5000Base)
        Dim dev_remove As New List(Of ClassLR5000Info.InfoLR5000Base)
        SyncLock CType(Me.infoLR5000BaseList, ICollection).SyncRoot
            For i_inf As Integer = Me.infoLR5000BaseList.Count - 1 To 0 Step -1
                If Me.infoLR5000BaseList.Item(i_inf).Parent_SerialNumber = a_info.Parent_SerialNumber Then
                    dev_remove.Add(Me.infoLR5000BaseList.Item(i_inf).Clone)
                    Me.infoLR5000BaseList.Item(i_inf).SerialNumber = a_info.SerialNumber
                    Me.infoLR5000BaseList.Item(i_inf).ModuleKind = a_info.ModuleKind
                    Me.infoLR5000BaseList.Item(i_inf).ModuleComment = a_info.ModuleComment
                    Me.infoLR5000BaseList.Item(i_inf).FirmwareVersion = a_info.FirmwareVersion
                    ' dev_setting receives a_info itself, not the updated stored entry, so Connect
                    ' listeners get the incoming object.
                    dev_setting.Add(a_info)
                    Exit For
                End If
            Next
        End SyncLock
        ' With no entry under the same parent, a_info is appended and becomes the stored entry
        ' itself.
        If dev_setting.Count < 1 Then
            SyncLock CType(Me.infoLR5000BaseList, ICollection).SyncRoot
                Me.infoLR5000BaseList.Add(a_info)
            End SyncLock
            dev_setting.Add(a_info)
        End If

        ' Remove is raised before Connect, so listeners drop the old unit's state before they see
        ' its replacement.
        If dev_remove.Count > 0 Then
            RaiseEvent Event_RemoveLR5000(dev_remove)
        End If
        Debug.Print("{0} ClassLR5000CommManagerがConnectイベントを発行", Now.ToString("HH:mm:ss.ff"))
        RaiseEvent Event_ConnectLR5000(dev_setting)
    End Sub
#End Region

#Region "受信データ解析Function"
    ''' <summary>
    ''' パケットデータを解析する
    ''' </summary>
    ''' <param name="packet">パケットデータ</param>
    ''' <param name="comm_status">通信結果の格納場所</param>
    ''' <returns>解析したデータの入ったオブジェクト(Nothing = 失敗)</returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeReceiveData(ByVal packet As ClassLR5000Packet.ApplicationPacket, ByRef comm_status As ClassCommManager.CommStatus) As Object
        'パケットのアプリケーションデータを解析して各機能に分ける
        If packet Is Nothing Then
            Debug.Print(Now.ToString("HH:mm:ss.ff") & ",AnalyzeReceiveData,packet is Nothing")            'UNITTEST
            ' A missing packet is reported as FORMAT_ERROR. Empty application data, on the next
            ' line, returns Nothing but leaves comm_status as the caller set it.
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
            Return Nothing
        End If

        If packet.ApplicationData.Length < 1 Then Return Nothing

        Select Case packet.PacketKind
            Case ClassLR5000Packet.ApplicationPacket.enumPacketKind.NormalCommandResponse
                'ジェネラルコマンドの応答
                Dim cmdGeneral As Byte = packet.ApplicationData(0) And &HFCUI
                For Each funcItem As stFuncTable In Me.analyzeFunctionTable
                    If funcItem.command = cmdGeneral Then
                        ' The first table entry with a matching command handles the packet, and
                        ' its result and comm_status pass straight back. With no match the method
                        ' returns Nothing and comm_status is untouched.
                        Return funcItem.func(packet, comm_status)
                    End If
                Next
            ' Binary responses are not parsed here and fall through to Nothing.
            Case ClassLR5000Packet.ApplicationPacket.enumPacketKind.BinaryResponse
                'ロガーからのメモリーデータ

        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' [0x28 0x**] 0x00がエラーじゃ無いとき渡す
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function analyzeFactAdjustModeCommand(ByVal packet As ClassLR5000Packet.ApplicationPacket, ByRef comm_status As ClassCommManager.CommStatus) As Object
        ' Anything but exactly two bytes ends as FORMAT_ERROR, and a nonzero second byte as
        ' RECEIVE_ERROR_STATUS.
        If packet.ApplicationData.Length <> 2 Then
            Debug.Print(Now.ToString("HH:mm:ss.ff") & ",analyzeFactAdjustModeCommand,FORMAT_ERROR")            'UNITTEST
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        ElseIf packet.ApplicationData(1) <> &H0 Then
            Debug.Print(Now.ToString("HH:mm:ss.ff") & ",analyzeFactAdjustModeCommand,RECEIVE_ERROR_STATUS")            'UNITTEST
            comm_status = ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS
        Else
            comm_status = ClassCommManager.CommStatus.COMM_OK
        End If
        Debug.Print(Now.ToString("HH:mm:ss.ff") & ",analyzeFactAdjustModeCommand,")            'UNITTEST
        ' The status enum value itself is the returned object, so callers get the same result from
        ' the return value and from comm_status.
        Return comm_status
    End Function

    ''' <summary>
    ''' [0x28 0x04]　補正値並び
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function analyzeFactAdjustQuery(ByVal packet As ClassLR5000Packet.ApplicationPacket, ByRef comm_status As ClassCommManager.CommStatus) As Object
        '補正値並び
        If packet.ApplicationData.Length < 131 Then
            ' At least 131 bytes are needed because 128 bytes are copied starting at offset 3. Any
            ' bytes after that are ignored.
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
            Return Nothing
        End If
        Dim buf As IntPtr
        Dim obj As Object
        Dim ret_data As ClassLR5000Packet.ClassAdjustValue
        obj = GetType(ClassLR5000Packet.ClassAdjustValue)
        buf = Runtime.InteropServices.Marshal.AllocHGlobal(128)
        ' The 128 bytes go into unmanaged memory so PtrToStructure can fill ClassAdjustValue using
        ' its declared marshalling layout. The buffer is freed once the managed copy exists.
        Runtime.InteropServices.Marshal.Copy(packet.ApplicationData, 3, buf, 128)
        obj = Runtime.InteropServices.Marshal.PtrToStructure(buf, GetType(ClassLR5000Packet.ClassAdjustValue))
        ret_data = CType(obj, ClassLR5000Packet.ClassAdjustValue)
        Runtime.InteropServices.Marshal.FreeHGlobal(buf)
        obj = Nothing
        comm_status = ClassCommManager.CommStatus.COMM_OK
        Return ret_data
    End Function

    ''' <summary>
    ''' [0x30],[0x32-2] 温湿度
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function analyzeFactLR5021DataQuery(ByVal packet As ClassLR5000Packet.ApplicationPacket, ByRef comm_status As ClassCommManager.CommStatus) As Object
        ' The length must be exactly 13: one leading byte and three 4-byte Singles at offsets 1, 5
        ' and 9 (1 + 3 × 4 = 13).
        If Not packet.ApplicationData.Length = 13 Then
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
            Return Nothing
        End If
        Dim flData(2) As Single
        Try
            ' BitConverter reads in the running machine's byte order.
            flData(0) = BitConverter.ToSingle(packet.ApplicationData, 1)
            flData(1) = BitConverter.ToSingle(packet.ApplicationData, 5)
            flData(2) = BitConverter.ToSingle(packet.ApplicationData, 9)
            comm_status = ClassCommManager.CommStatus.COMM_OK
        Catch ex As Exception
            ' On a conversion failure all three values become NaN, and the array is still returned
            ' together with FORMAT_ERROR.
            flData(0) = Single.NaN : flData(1) = Single.NaN : flData(2) = Single.NaN
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        End Try
        Return flData
    End Function
#End Region
End Class
