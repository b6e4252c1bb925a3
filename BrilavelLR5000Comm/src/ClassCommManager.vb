Option Explicit On
Option Strict On

Imports Brilavel.LR5000.Lib

Public Class ClassCommManager
    ''' <summary>
    ''' Driver that owns the device list and every per-device command object. It is created in
    ''' StartManager and set to Nothing in StopManager, so it is non-Nothing only while the polling
    ''' thread exists.
    ''' </summary>
    Private clsLR5000Manager As ClassLR5000CommManager

#Region " 定義 "
    ''' <summary>
    ''' Underlying type is Byte with implicit values 0 to 10. COMM_OK is 0, which is also the value
    ''' of an unset CommStatus.
    ''' </summary>
    Public Enum CommStatus As Byte
        COMM_OK
        RECEIVED_PART
        DEVICE_ERROR
        TIMEOUT
        FORCE_STOP
        API_ERROR
        DUPULICATE_ERROR
        NOT_EXIST
        FORMAT_ERROR
        RECEIVE_ERROR_STATUS
        COMMAND_RECEIVED
    End Enum

    ''' <summary>
    ''' Callback type that each asynchronous wrapper hands to the device object unchanged. The
    ''' NOT_EXIST early returns in this class return before the device object is reached and do not
    ''' invoke it.
    ''' </summary>
    Public Delegate Sub Delegate_CommCompleted(ByVal status As CommStatus, ByVal args As Object)
    ''' <summary>
    ''' Cancel predicate forwarded as is to the long-running transfers. Recv_LR5000FactMemory passes
    ''' Nothing in its place, so its read has no cancel hook.
    ''' </summary>
    Public Delegate Function Delegate_IsCancelFunction() As Boolean

    ''' <summary>
    ''' Members up to Alarm_Stop take consecutive implicit values from 0 (Alarm_Stop is 35).
    ''' Inserting one shifts every later implicit value, while LR5092_End and Reset stay fixed at
    ''' 255 and 256.
    ''' </summary>
    Public Enum InspectionCommand As Integer
        ''' <summary>
        ''' Passed straight to the device object's inspection methods. The numeric value of each
        ''' member is what crosses that boundary, so reordering members changes what is sent.
        ''' </summary>
        Start
        _End
        ROM
        FlushROM
        LCD_Start1
        LCD_Start2
        LCD_End
        Key_Start
        Key_End
        Time_Command
        Time_Query
        V_Query
        LR5001_Query
        LR5011_Query
        Sensor_ON
        Sensor_OFF
        Serial_Query
        Magnet_Query
        PreHeat_Start
        PreHeat_Stop
        LCD_Segment
        Flush_Control
        '============ LR5092 LR5000異常連死確認　追加分 ============'
        LR5092_Start
        LR5092_ROM      'フラッシュROM
        LR5092_FLASH
        LR5092_LCD_White
        LR5092_LCD_Black
        LR5092_LCD_Check
        LR5092_LCD_Normal
        LR5092_Key_Start
        LR5092_Key_Stop
        LR5092_SDCard
        LR5092_BackLight_ON
        LR5092_BackLight_OFF
        Alarm_Start       'アラームスタート
        Alarm_Stop        'アラーム停止
        LR5092_End = 255
        Reset = 256
    End Enum

    ''' <summary>
    ''' Kind of a completion that EventRecvCompleted compares with the driver's CommStatus. A
    ''' device-search request that ends in TIMEOUT raises no completion notice.
    ''' </summary>
    Public Enum enumCommInvokeKind As Byte
        ''' <summary>
        ''' TIMEOUT is the fourth member of CommStatus, so cikNotifyEvent has the value 3.
        ''' </summary>
        cikNotifyEvent = CommStatus.TIMEOUT
    End Enum
#End Region


#Region "Event発生"
    ''' <summary>
    ''' Raised by Receive_EventConnectLR5000 after the local list has been updated, carrying the
    ''' list object received from the driver.
    ''' </summary>
    Public Event Event_ConnectLR5000(ByVal infoLR5000 As List(Of ClassLR5000Info.InfoLR5000Base))
    ''' <summary>
    ''' Raised twice over: once by Receive_EventConnectLR5000 with clones of replaced entries, and
    ''' once by Receive_EventRemoveLR5000 with the driver's own list.
    ''' </summary>
    Public Event Event_RemoveLR5000(ByVal infoLR5000 As List(Of ClassLR5000Info.InfoLR5000Base))
#End Region


    ''' <summary>
    ''' Pure mapping from status to a fixed Japanese message. It reads no fields and has no side
    ''' effects beyond the debug trace, so any thread may call it.
    ''' </summary>
    Public Function GetErrorMessage(ByVal a_commStatus As CommStatus) As String
        Debug.Print(DateAndTime.Now.ToString("HH:mm:ss.ff") & ",GetErrorMessage:CommStatus = " & a_commStatus.ToString)
        Dim msg As String
        ' COMMAND_RECEIVED has no case of its own and gets the Case Else text.
        Select Case a_commStatus
            Case CommStatus.COMM_OK
                msg = "送受信成功"
            Case CommStatus.RECEIVED_PART
                msg = "バイナリデータの一部を受信成功"
            Case CommStatus.DEVICE_ERROR
                msg = "デバイス エラー発生"
            Case CommStatus.TIMEOUT
                msg = "受信タイムアウト発生"
            Case CommStatus.FORCE_STOP
                msg = "送受信を中止"
            Case CommStatus.API_ERROR
                msg = "APIレベルのエラー発生"
            Case CommStatus.DUPULICATE_ERROR
                msg = "他のコマンド実行中のため、送受信不可"
            Case CommStatus.NOT_EXIST
                msg = "指定された送信相手が存在しない"
            Case CommStatus.FORMAT_ERROR
                msg = "コマンド又は応答データのフォーマットエラー"
            Case CommStatus.RECEIVE_ERROR_STATUS
                msg = "機器からエラー応答"
            Case Else
                msg = "未定義のエラー発生"
        End Select
        Return msg
    End Function
    Private _ErrorMessage As String = ""

    ''' <summary>
    ''' Public field read by getLR509x on every lookup and handed to GetLR509xDevice, so a change
    ''' affects the next command.
    ''' </summary>
    Public fForceSend As Boolean = False


#Region "391x制御まわり"
    Private threadObj As Threading.Thread

    ''' <summary>
    ''' Integer rather than Boolean because Thread.VolatileRead and VolatileWrite have Integer
    ''' overloads. 0 means keep running, 1 means stop.
    ''' </summary>
    Private fThreadEnd As Integer       'スレッド修了指示フラグ

    '391xIFクラス
    Private cls391x As New Class391x

    ''' <summary>
    ''' Passed with fWatchCOMPort and WatchCOMNumber to cls391x.CheckConnected391x on each adapter
    ''' check in Thread_Main.
    ''' </summary>
    Private fWatchUSB391x As Boolean    '391xUSBの接続を監視するかどうか
    Private fWatchCOMPort As Boolean    '391xCOMを使うかどうか
    Private WatchCOMNumber As Integer   '391xCOMのCOM番号
    Private AppPath As String = ""      'アプリケーション格納フォルダ

    ''' <summary>
    ''' Set by the constructor and by AutoStart391x. When False, Thread_Main skips the adapter check
    ''' entirely and holds its counter at 0.
    ''' </summary>
    Private fCUAutoStart As Boolean     '391x自動起動を行うかどうか
    ''' <summary>
    ''' CUExeName is built from this name, so changing it changes both the name passed to
    ''' WakeupProcessWindow and the executable file started.
    ''' </summary>
    Private CUProcessName As String = "CU3913j"
    ''' <summary>
    ''' Evaluated once, when the instance is constructed, from the initial CUProcessName. Assigning
    ''' CUProcessName later would not change this name.
    ''' </summary>
    Private CUExeName As String = CUProcessName & ".exe"
    ''' <summary>
    ''' Built once in New. StartCU passes it on each call together with CUProcessName.
    ''' </summary>
    Private CUFilePath As String        '起動するCUのファイルパス
    Private clsCU As ExternalApp        'CU起動用のユーティリティクラス

    ''' <summary>
    ''' This flag and the other watch settings below are read by the polling thread on each pass
    ''' without a lock. A change made here is therefore seen at the adapter check after the next one
    ''' is due.
    ''' </summary>
    Public Property Watch391xUSBEnabled() As Boolean
        Get
            Return fWatchUSB391x
        End Get
        Set(ByVal Value As Boolean)
            fWatchUSB391x = Value
        End Set
    End Property
    Public Property WatchCOMPortEnabled() As Boolean
        Get
            Return fWatchCOMPort
        End Get
        Set(ByVal Value As Boolean)
            fWatchCOMPort = Value
        End Set
    End Property
    Public Property COM_Number() As Integer
        Get
            Return WatchCOMNumber
        End Get
        Set(ByVal Value As Integer)
            WatchCOMNumber = Value
        End Set
    End Property
    Public Property AutoStart391x() As Boolean
        Get
            Return fCUAutoStart
        End Get
        Set(ByVal Value As Boolean)
            fCUAutoStart = Value
        End Set
    End Property
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
    End Property

#End Region

    ' プロパティ
    Public ReadOnly Property DeviceList() As List(Of ClassLR5000Info.InfoLR5000Base)
        Get
            ' Reads the driver's list, not the _listLR5000 kept by the connect and remove
            ' handlers, so the two lists can differ while those handlers run.
            Return clsLR5000Manager.infoLR5000BaseList
        End Get
    End Property

    ' プロパティ
    Public Property DeviceSearchEnabled() As Boolean
        Get
            Return clsLR5000Manager.DeviceSearchEnabled
        End Get
        Set(ByVal Value As Boolean)
            clsLR5000Manager.DeviceSearchEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns -1 when no device matches the serial; otherwise the value WriteReadTime_us holds.
    ''' </summary>
    Public Function GetWriteReadTime(ByVal a_iSerialNumber As Integer) As Long
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        ' Lookup goes through getLR509x, so the current value of fForceSend affects which device,
        ' if any, is returned.
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then
            Return -1
        End If

        Return lr509x.WriteReadTime_us
    End Function

    Public Function IsLR5000Exist(ByVal a_strSerialNumber As String) As Boolean
        ' Delegates the string form of the serial number to the driver unchanged. The Integer
        ' overload below instead scans the list itself.
        Return clsLR5000Manager.IsLR5000Exist(a_strSerialNumber)
    End Function

    '指定されたシリアル番号のデバイスがリストにあるかどうか
    Public Function IsLR5000Exist(ByVal a_iSerialNumber As Integer) As Boolean
        ' Scans clsLR5000Manager's list, not the _listLR5000 kept by the event handlers, and takes
        ' no lock.
        Dim infoLR5000List As List(Of ClassLR5000Info.InfoLR5000Base)
        infoLR5000List = clsLR5000Manager.infoLR5000BaseList
        Dim fExist As Boolean = False
        For Each infoLR5000 As ClassLR5000Info.InfoLR5000Base In infoLR5000List
            ' Comparison is on SerialNumber only. The first match ends the scan, and an empty list
            ' returns False.
            If infoLR5000.SerialNumber = a_iSerialNumber Then
                fExist = True
                Exit For
            End If
        Next
        Return fExist
    End Function

    ' LR5000のキープアライブ送信設定。キープアライブは既定でON
    Public Property KeepAlive() As Boolean
        Get
            Return clsLR5000Manager.KeepAlive
        End Get
        Set(ByVal Value As Boolean)
            clsLR5000Manager.KeepAlive = Value
        End Set
    End Property


    'シリアル番号に対応するLR5000オブジェクトを返す
    Private Function getLR509x(ByVal a_iSerialNumber As Integer) As ClassLR5000CommManager.ClassLR509xDevice
        ' 指定されたシリアル番号のLR5000を取得
        Return clsLR5000Manager.GetLR509xDevice(a_iSerialNumber, fForceSend)
    End Function


#Region "LR5000共通コマンドの送信処理"

    Public Function Send_LR5000RecordStartStop(ByVal a_iSerialNumber As Integer, ByVal a_fStart As Boolean, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        ' Every device wrapper in this class opens with this same lookup. A missing device yields
        ' NOT_EXIST at once, with nothing sent and no callback.
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        If a_fStart Then
            ' a_fStart selects the start command when True and the stop command when False. Both
            ' receive the same sync flag and callback.
            Return lr509x.Send_LR5000RecordStartCommand(a_fSync, a_CallBackFunction)
        Else
            Return lr509x.Send_LR5000RecordStopCommand(a_fSync, a_CallBackFunction)
        End If
    End Function

    Public Function Send_LR5000ResetCommand(ByVal a_iSerialNumber As Integer, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST

        ' Example: a request for serial 100 that resolves to a device whose LoggerSerialNumber is
        ' 100 passes False. If the resolved device reports LoggerSerialNumber 200, True is passed.
        Return lr509x.Send_LR5000ResetCommand(a_fSync, a_CallBackFunction, Not (a_iSerialNumber = lr509x.LoggerSerialNumber))
    End Function

    Public Function Send_LR5000ClearRecordData(ByVal a_iSerialNumber As Integer, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' Same device resolution and same serial comparison as the reset command, applied to the
        ' data clear command.
        Return lr509x.Send_LR5000DataClearCommand(a_fSync, a_CallBackFunction, Not (a_iSerialNumber = lr509x.LoggerSerialNumber))
    End Function

#End Region

#Region "LR5000製造用コマンド"

#Region "Send"

#Region "調整モード"
    Public Function Send_LR5000FactAdjustModeCommand(ByVal a_mode As Byte, ByVal a_iSerialNumber As Integer, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted, ByVal a_IsCancelFunction As Delegate_IsCancelFunction) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' The trailing argument is a fixed False in all the LR5000 factory wrappers, unlike the
        ' record, reset and clock commands that derive it from LoggerSerialNumber.
        Return lr509x.Send_LR5000FactAdjustModeCommand(a_mode, a_fSync, a_CallBackFunction, a_IsCancelFunction, False)
    End Function
#End Region

#Region "調整値20080526"
    Public Function Send_LR5000FactAdjustCommand(ByVal a_AdjustNumber As Byte, ByVal a_AdjustData As Object, ByVal a_iSerialNumber As Integer, _
                                                ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted, ByVal a_IsCancelFunction As Delegate_IsCancelFunction) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST

        ' a_AdjustData travels as Object with no check here. Its shape is whatever the device
        ' object accepts for a_AdjustNumber.
        Return lr509x.Send_LR5000FactAdjustCommand(a_AdjustNumber, a_AdjustData, a_fSync, a_CallBackFunction, a_IsCancelFunction, False)
    End Function
    Public Function Send_LR5000FactAdjustQuery(ByVal a_iSerialNumber As Integer, _
                                               ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted, ByVal a_IsCancelFunction As Delegate_IsCancelFunction) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' Query counterpart of the adjust command. It takes no adjust number and returns only the
        ' status, with any data delivered through the callback path.
        Return lr509x.Send_LR5000FactAdjustQuery(a_fSync, a_CallBackFunction, a_IsCancelFunction, False)
    End Function
#End Region

#Region "ファームver up"
    Public Function Send_LR5000FactVerupModeCommand(ByVal a_mode As Byte, ByVal a_iSerialNumber As Integer, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted, ByVal a_IsCancelFunction As Delegate_IsCancelFunction) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' a_mode goes through as a raw Byte. No range is checked in this class.
        Return lr509x.Send_LR5000FactVerupModeCommand(a_mode, a_fSync, a_CallBackFunction, a_IsCancelFunction, False)
    End Function
    Public Function Send_LR5000FactTransFirmwareCommand(ByVal data() As Byte, ByVal fSendBaseFirm As Boolean, ByVal a_iSerialNumber As Integer, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted, ByVal a_IsCancelFunction As Delegate_IsCancelFunction) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' The firmware array and fSendBaseFirm are forwarded unchanged, with a fixed False as the
        ' last argument, like the other factory commands.
        Return lr509x.Send_LR5000FactTransFirmwareCommand(data, fSendBaseFirm, a_fSync, a_CallBackFunction, a_IsCancelFunction, False)
    End Function
#End Region

#Region "検査モード"

    Public Function Send_LR5000FactInspectionCommand(ByVal a_Command As InspectionCommand, ByVal a_SegmentNumber As Byte, ByVal a_ONOFF As Byte, ByRef obj As Object, ByVal a_iSerialNumber As Integer) As CommStatus
        ' KeepAlive is switched on before the device lookup, so it stays on even when NOT_EXIST is
        ' returned. The overload below does the same.
        KeepAlive = True
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' obj is ByRef, so whatever the device object assigns to it is written back into the
        ' caller's variable.
        Return lr509x.Send_LR5000FactInspectionCommand(a_Command, a_SegmentNumber, a_ONOFF, obj)
    End Function
    Public Function Send_LR5000FactInspectionCommand(ByVal a_Command As InspectionCommand, ByRef obj As Object, ByVal a_iSerialNumber As Integer) As CommStatus
        KeepAlive = True
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' Overload without segment and on/off bytes. It switches KeepAlive on in the same way and
        ' forwards only the command and the ByRef result.
        Return lr509x.Send_LR5000FactInspectionCommand(a_Command, obj)
    End Function
#End Region

#End Region

#Region "Recv"

    Public Function Recv_LR5000FactMemory(ByVal a_startAddress As UInt32, ByVal a_readBytes As UInt32, ByVal a_iSerialNumber As Integer, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' There is no sync flag in this signature. The address and byte count go through as
        ' UInt32, and Nothing is passed as the cancel predicate, so the read cannot be cancelled
        ' by the caller.
        Return lr509x.Recv_LR5000FactReadMemory(a_startAddress, a_readBytes, a_CallBackFunction, Nothing, False)

    End Function

    Public Function Send_LR5000FactMakeDummyData(ByVal a_iSerialNumber As Integer) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' Takes no callback or sync flag. The returned status is the only result the caller gets.
        Return lr509x.Send_LR5000FactMakeDummyData()
    End Function

    Public Function Recv_LR5000FactAdjustData(ByVal a_iSerialNumber As Integer, ByRef obj As Object) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' obj is filled by the device object through the ByRef parameter. The fixed False matches
        ' the other factory wrappers.
        Return lr509x.Recv_LR5000FactAdjustData(obj, False)
    End Function

    Public Function Send_LR5000FactAdjustWriteData(ByVal a_iSerialNumber As Integer, ByVal a_id As Byte, ByVal a_adjustData() As Byte) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' a_id and the byte array are forwarded as they are, so array length and id range are left
        ' to the device object.
        Return lr509x.Send_LR5000FactAdjustWriteData(a_id, a_adjustData, False)
    End Function

#End Region


#End Region

#Region "LR5000標準コマンドの送信処理"

#Region "Send"

    ' Clock Set Command
    Public Function Send_LR5000Clock(ByVal a_iSerialNumber As Integer, ByVal NewDate As DateTime, _
                                     ByVal a_fSync As Boolean, _
                                     ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus

        ' Resolved with the direct getLR509x call rather than Me.getLR509x, which in VB is the
        ' same method.
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice = getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then
            Return CommStatus.NOT_EXIST
        End If

        ' Stays False for every module kind other than LR5092, and for an LR5092 reached through
        ' some other serial.
        Dim fSendToLR5092 As Boolean = False
        ' fSendToLR5092 is True only for an LR5092 addressed by its own serial number. The operator is
        ' And, not AndAlso, so CInt(strSerialNumber) runs for every device kind and throws
        ' InvalidCastException if that string is not numeric.
        If CInt(lr509x.LR509xKind) = CInt(Define.enumLR5000ModuleKind.LR5092) And CInt(lr509x.DeviceInfo.strSerialNumber) = a_iSerialNumber Then
            fSendToLR5092 = True
        End If
        ' The last-but-one argument is True when the requested serial differs from
        ' LoggerSerialNumber. Reset, data clear and clock query compute it the same way.
        Return lr509x.Send_LR5000TimeCommand(NewDate, a_fSync, a_CallBackFunction, clsLR5000Manager, Not (a_iSerialNumber = lr509x.LoggerSerialNumber), fSendToLR5092)
    End Function

#End Region

#Region "Recv"

    Public Function Recv_LR5000Clock(ByVal a_iSerialNumber As Integer, ByRef ModuleDate As DateTime, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' ModuleDate is ByRef, so in a synchronous call the time read by the device object lands
        ' in the caller's variable.
        Return lr509x.Recv_LR5000TimeQuery(ModuleDate, a_fSync, a_CallBackFunction, Not (a_iSerialNumber = lr509x.LoggerSerialNumber))
    End Function

    ' IDN?コマンドの送信処理
    Public Function Recv_LR5000IDNQuery(ByVal a_iSerialNumber As Integer, ByRef info_Lr5000Base As ClassLR5000Info.InfoLR5000Base, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' info_Lr5000Base is replaced through ByRef by the device object. No serial comparison is
        ' passed for this query.
        Return lr509x.Recv_LR5000IDNQuery(info_Lr5000Base, a_fSync, a_CallBackFunction)
    End Function

    ' xBQコマンドの送信処理
    Public Function Recv_LR5000BatteryQuery(ByVal a_iSerialNumber As Integer, ByRef battery_status As Byte, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' battery_status is written back through ByRef. Its meaning is defined by the device
        ' object, not here.
        Return lr509x.Recv_LR5000BatteryQuery(battery_status, a_fSync, a_CallBackFunction)
    End Function

    Public Function Send_LR5000AllSetting(ByVal a_iSerialNumber As Integer, ByVal setting As ClassLR5000Info.LR5000Settings) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' Device search is turned off for the whole transfer and then set to True whatever it was
        ' before. An exception from the send leaves it off.
        Me.DeviceSearchEnabled = False
        ' Runs with no sync flag or callback, so the whole transfer completes inside this call
        ' while device search is off.
        Dim result As CommStatus = lr509x.Send_LR5000AllSetting(setting)
        Me.DeviceSearchEnabled = True
        Return result
    End Function

    'Set All Command
    Public Function Recv_LR5000AllSetting(ByVal a_iSerialNumber As Integer, ByRef setting As ClassLR5000Info.LR5000Settings, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' Read counterpart of Send_LR5000AllSetting. It leaves DeviceSearchEnabled untouched.
        Return lr509x.Recv_LR5000AllSetting(setting, a_fSync, a_CallBackFunction)
    End Function

    'レコーディングステータスの取得
    Public Function Recv_LR5000RecordStatus(ByVal a_iSerialNumber As Integer, ByRef recordStatus As ClassLR5000Info.enumRecStatus, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST

        ' The device method takes the sync flag before the ByRef status, which is the reverse of
        ' this wrapper's parameter order.
        Return lr509x.Recv_LR5000RecordStatus(a_fSync, recordStatus, a_CallBackFunction)
    End Function

    ''LR5021の測定データを得る
    Public Function Recv_LR5000FactLR5021Data(ByVal a_iSerialNumber As Integer, ByRef MeasData() As Single) As CommStatus
        ' デバイスを取得
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' MeasData is ByRef, so the device object may hand back a new array of any length.
        Return lr509x.Recv_LR5000FactLR5021Data(MeasData)
    End Function

    Public Function Recv_LR5000RecordDataInfo(ByVal a_iSerialNumber As Integer, ByRef recInfo As ClassLR5000Info.InfoLR5000RecData, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' Forwards to the record info query, with recInfo filled through ByRef.
        Return lr509x.Recv_LR5000RecordInfoQuery(recInfo, a_fSync, a_CallBackFunction)
    End Function

    Public Function Recv_LR5000RecordDataSetting(ByVal a_iSerialNumber As Integer, ByVal a_recID As Integer, ByRef recSetting As ClassLR5000Info.LR5000Settings, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' CByte throws OverflowException for a_recID outside 0 to 255.
        Return lr509x.Recv_LR5000RecordSettingQuery(CByte(a_recID), recSetting, a_fSync, a_CallBackFunction)
    End Function

    ' Get Record Data Command
    Public Function Recv_LR5000RecoadData(ByVal a_iSerialNumber As Integer, _
                                   ByVal a_recID As Integer, _
                                   ByVal a_startTime As DateTime, _
                                   ByVal a_endTime As DateTime, _
                                   ByVal a_fSync As Boolean, _
                                   ByVal a_CallBackFunction As Delegate_CommCompleted, _
                                   ByVal a_CancelFunction As Delegate_IsCancelFunction) As CommStatus
        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST
        ' a_recID is forwarded as Integer here, with no narrowing, unlike the record setting
        ' query, which converts it to Byte first.
        Return lr509xObject.Recv_LR5000RecordData(a_recID, a_startTime, a_endTime, a_fSync, a_CallBackFunction, a_CancelFunction)
    End Function

    Public Function Send_LR5000CollectedLastTime(ByVal a_iSerialNumber As Integer, ByVal a_recID As Byte, ByVal a_collectedLastTime As Integer, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' CUInt throws OverflowException when a_collectedLastTime is negative.
        Return lr509x.Send_LR5000CollectedLastTime(a_recID, CUInt(a_collectedLastTime), a_fSync, a_CallBackFunction)
    End Function

    Public Function Start_ReceiveInfoLR5092RecData(ByVal SerialNumber As Integer) As Boolean
        Return False
    End Function

    Public Function Recv_InfoLR5092RecData(ByVal SerialNumber As Integer) As List(Of ClassLR5000Info.InfoLR5000RecData)
        Return Nothing
    End Function

    Public Function Recv_LR5000MonitorValue(ByVal a_iSerialNumber As Integer, ByRef moni() As Single, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        Dim lr509x As ClassLR5000CommManager.ClassLR509xDevice
        lr509x = Me.getLR509x(a_iSerialNumber)
        If lr509x Is Nothing Then Return CommStatus.NOT_EXIST
        ' moni is written back through ByRef.
        Return lr509x.Recv_LR5000MonitorValue(moni, a_fSync, a_CallBackFunction)
    End Function

#Region "データ解析関数への橋渡し"
    'データ解析関数「AnalyzeReceiveData」を呼び出し、結果を返す
    Public Function AnalyzeReceiveData(ByVal a_recvData As Object, ByRef status As CommStatus) As Object
        ' A Nothing packet yields FORMAT_ERROR and Nothing without calling the manager. Any other
        ' object must be a ClassLR5000Packet.ApplicationPacket or CType throws
        ' InvalidCastException. The other Analyze wrappers follow the same rule.
        If a_recvData Is Nothing Then
            status = CommStatus.FORMAT_ERROR
            Return Nothing
        End If
        ' Forwards the packet and the ByRef status. The driver decides the returned object and the
        ' final status value.
        Return clsLR5000Manager.AnalyzeReceiveData(CType(a_recvData, ClassLR5000Packet.ApplicationPacket), status)
    End Function

    'データ解析関数「AnalyzeRecDataQuery」を呼び出し、結果を返す
    Public Function AnalyzeRecDataQuery(ByVal a_recvData As Object, ByVal fFirstPacket As Boolean, ByRef status As CommStatus) As Object
        If a_recvData Is Nothing Then
            status = CommStatus.FORMAT_ERROR
            Return Nothing
        End If
        ' fFirstPacket is forwarded so the driver can treat the first packet of a transfer
        ' differently from the rest.
        Return clsLR5000Manager.AnalyzeRecDataQuery(CType(a_recvData, ClassLR5000Packet.ApplicationPacket), fFirstPacket, status)
    End Function

    'データ解析関数「AnalyzeSetAllQuery」を呼び出し、結果を返す
    Public Function AnalyzeLR5000SettingQuery(ByVal a_recvData As Object, ByVal a_moduleKind As Integer, ByRef status As CommStatus) As Object
        If a_recvData Is Nothing Then
            status = CommStatus.FORMAT_ERROR
            Return Nothing
        End If
        ' a_moduleKind is cast to Define.enumLR5000ModuleKind without a range check.
        Return clsLR5000Manager.AnalyzeSetAllQuery(CType(a_recvData, ClassLR5000Packet.ApplicationPacket), CType(a_moduleKind, Define.enumLR5000ModuleKind), status)
    End Function

    'データ解析関数「AnalyzeFactReadMemoryQuery」を呼び出し、結果を返す
    Public Function AnalyzeLR5000FactReadMemoryQuery(ByVal a_recvData As Object, ByRef status As CommStatus) As Object
        If a_recvData Is Nothing Then
            status = CommStatus.FORMAT_ERROR
            Return Nothing
        End If
        ' Same guard and cast as AnalyzeReceiveData, for the factory memory read reply.
        Return clsLR5000Manager.AnalyzeFactReadMemoryQuery(CType(a_recvData, ClassLR5000Packet.ApplicationPacket), status)
    End Function

#End Region
#End Region

#End Region

#Region "クラス"

#Region "ClassCommManager"
    ''' <summary>
    ''' With AppPath "App" the utility path becomes "App\CU\CU3913j.exe". _listLR5000 is created
    ''' here, before any event handler can lock on it.
    ''' </summary>
    Public Sub New(ByVal a_AppPath As String, ByVal a_CUAutoStart As Boolean)
        ' Only fields are set here. No thread starts and clsLR5000Manager is not created until
        ' StartManager.
        AppPath = a_AppPath
        fCUAutoStart = a_CUAutoStart
        CUFilePath = IO.Path.Combine(AppPath & "\CU", CUExeName)
        ' The ExternalApp instance is built from the same path that StartCU later passes to
        ' WakeupProcessWindow.
        clsCU = New ExternalApp(CUFilePath)
        _listLR5000 = New List(Of ClassLR5000Info.InfoLR5000Base)
    End Sub

    ''' <summary>
    ''' A second call while the thread exists does nothing. clsLR5000Manager exists only between
    ''' StartManager and StopManager. DeviceList, DeviceSearchEnabled, KeepAlive and every device
    ''' command dereference it and fail with NullReferenceException outside that window.
    ''' </summary>
    Public Sub StartManager()
        If Not (threadObj Is Nothing) Then Exit Sub

        ' 送受信用スレッドの起動
        Threading.Thread.VolatileWrite(fThreadEnd, 0)
        ' Thread_Main uses only the 391x fields and never clsLR5000Manager, so starting the thread
        ' before the driver exists does not affect it.
        threadObj = New Threading.Thread(AddressOf Thread_Main)
        With threadObj
            ' A thread name only, for debugging. The thread is not marked as background.
            .Name = "ThreadCheckDevice"
            .Start()
        End With

        clsLR5000Manager = New ClassLR5000CommManager
        ' Subscribed after construction, so any connect or remove event the driver raises before
        ' these AddHandler calls does not reach this object.
        AddHandler clsLR5000Manager.Event_ConnectLR5000, AddressOf Receive_EventConnectLR5000
        AddHandler clsLR5000Manager.Event_RemoveLR5000, AddressOf Receive_EventRemoveLR5000
    End Sub

    ''' <summary>
    ''' Handlers are detached before Close, so no connect or remove event reaches this object while
    ''' the manager shuts down.
    ''' </summary>
    Public Sub StopManager()
        If threadObj Is Nothing Then Exit Sub
        ' Removal is in the reverse order of StartManager's AddHandler calls. Either order has the
        ' same effect.
        RemoveHandler clsLR5000Manager.Event_RemoveLR5000, AddressOf Receive_EventRemoveLR5000
        RemoveHandler clsLR5000Manager.Event_ConnectLR5000, AddressOf Receive_EventConnectLR5000
        ' The driver is closed and dropped before the polling thread is told to stop. The thread
        ' does not use it, so this order does not matter to the thread.
        clsLR5000Manager.Close()
        clsLR5000Manager = Nothing

        'スレッド終了を指示。スレッドが確実に存在しないことがわかるまで待機
        Threading.Thread.VolatileWrite(fThreadEnd, 1)
        ' Blocks the caller until the thread reports Stopped, calling Tool.MyDoEvents on each
        ' pass. The polling thread leaves its loop after its current sleep of up to 100 ms plus
        ' any adapter check or StartCU in progress.
        While True
            ' Only the exact Stopped value ends the wait. Each other state keeps the caller
            ' polling.
            If CType(Threading.Thread.VolatileRead(CType(threadObj.ThreadState, Integer)), Threading.ThreadState) = Threading.ThreadState.Stopped Then Exit While
            Tool.MyDoEvents()
        End While
        ' Clearing the reference lets StartManager create a new thread later.
        threadObj = Nothing
    End Sub

    ''' <summary>
    ''' Polling loop for the adapter. With fSleepMS = 100, WaitCount = 3000 \ 100 = 30, so the check
    ''' runs on the first pass and then every 30 passes, about 3 s plus the time each pass takes.
    ''' </summary>
    Private Sub Thread_Main()
        Dim counter As Integer = 0
        Dim fSleepMS As Integer = 100
        ' The backslash is integer division. With fSleepMS set to 300, WaitCount becomes 10, which
        ' keeps the period near 3 s.
        Dim WaitCount As Integer = CInt(3000 \ fSleepMS)
        ' The loop ends only through fThreadEnd. VolatileRead makes the 1 written by StopManager
        ' visible here without a lock.
        While Threading.Thread.VolatileRead(fThreadEnd) = 0
            ' fCUAutoStart and the watch settings are read on each pass without locking, so
            ' property changes take effect from the next pass.
            If fCUAutoStart Then
                '初めに実行したら、3秒待ってから再度実行するようにしないと、
                'メインスレッドがIDN発行をはじめる1秒前位から競合するらしい
                If (counter = 0 OrElse counter >= WaitCount) Then
                    '391xがあればCUを起動する
                    If cls391x.CheckConnected391x(fWatchUSB391x, fWatchCOMPort, WatchCOMNumber) > 0 Then
                        ' Runs on the polling thread, so a slow WakeupProcessWindow delays both
                        ' the next pass and a StopManager that is waiting for this thread.
                        StartCU(False)
                    End If
                    ' Resetting to 0 and then incrementing to 1 keeps the period at 30 passes.
                    ' counter is not 0 again until auto start is switched off.
                    If counter >= WaitCount Then
                        counter = 0
                    End If
                End If
                counter += 1
            Else
                ' With auto start off the counter stays at 0, so turning it on triggers a check on
                ' the very next pass.
                counter = 0
            End If
            ' Called on the worker thread, not the UI thread, before each 100 ms sleep.
            Tool.MyDoEvents()
            Threading.Thread.Sleep(fSleepMS)
        End While
    End Sub

    ''' <summary>
    ''' Reconciles the locally held list with a connect notification. An entry whose
    ''' Parent_SerialNumber matches a new device is cloned before its fields are overwritten. The
    ''' Remove event below therefore carries the old identity, while the list entry keeps its object
    ''' reference and takes the new values.
    ''' </summary>
    Private Sub Receive_EventConnectLR5000(ByVal deviceInfo As List(Of ClassLR5000Info.InfoLR5000Base))
        Debug.Print(DateAndTime.Now.ToString("HH:mm:ss.ff") & ",ClassCommManager:Receive_EventConnectLR5000")
        Dim i_listLR5092 As New List(Of ClassLR5000Info.InfoLR5000Base)
        ' Receives clones of held entries taken just before their fields are overwritten. It
        ' becomes the payload of the Remove event.
        Dim i_listLR5000 As List(Of ClassLR5000Info.InfoLR5000Base)
        i_listLR5000 = New List(Of ClassLR5000Info.InfoLR5000Base)
        Dim info_LR5000_main As ClassLR5000Info.InfoLR5000Base
        Dim info_LR5000_new As ClassLR5000Info.InfoLR5000Base
        ' All access to _listLR5000 locks this same SyncRoot object.
        SyncLock CType(_listLR5000, ICollection).SyncRoot
            '"メインプロセスが保有しているものなら"
            For Each info_LR5000_main In _listLR5000
                ' Starts True for each held entry and turns False once any incoming entry shares
                ' its Parent_SerialNumber.
                Dim add_new_info As Boolean = True
                For Each info_LR5000_new In deviceInfo
                    ' If several new entries share one parent serial, one clone is taken per match
                    ' and the fields of the last match remain.
                    If info_LR5000_main.Parent_SerialNumber = info_LR5000_new.Parent_SerialNumber Then
                        '同じSerialNamberか？
                        '最新情報を得るため、メインプロセスふうかする前にコピー

                        i_listLR5000.Add(info_LR5000_main.Clone())


                        '最新情報に更新
                        info_LR5000_main.SerialNumber = info_LR5000_new.SerialNumber
                        ' Only SerialNumber, ModuleKind, ModuleComment and FirmwareVersion are
                        ' copied. Every other field of the held entry keeps its value.
                        info_LR5000_main.ModuleKind = info_LR5000_new.ModuleKind
                        info_LR5000_main.ModuleComment = info_LR5000_new.ModuleComment
                        info_LR5000_main.FirmwareVersion = info_LR5000_new.FirmwareVersion
                        add_new_info = False
                    End If
                Next
                If add_new_info = True Then
                    i_listLR5092.Add(info_LR5000_main)
                End If
            Next        'Lr5092ForEach
        End SyncLock
        ' Both events are raised outside the SyncLock, so handlers never run while the list lock
        ' is held. Subscribers see Remove for replaced entries before Connect.
        If i_listLR5000.Count > 0 Then
            ' The clones are new objects, so subscribers receive the state before the update even
            ' though the held entries were modified in place.
            RaiseEvent Event_RemoveLR5000(i_listLR5000)
        End If
        ' Adding takes a second lock after the Remove event, so another handler can change the
        ' list between the two locked sections.
        If i_listLR5092.Count > 0 Then
            ' Same SyncRoot as the first section and as the remove handler, so these additions
            ' cannot interleave with a removal.
            SyncLock CType(_listLR5000, ICollection).SyncRoot
                For Each info_LR5000_new In i_listLR5092
                    _listLR5000.Add(info_LR5000_new)
                    Debug.Print(DateAndTime.Now.ToString("HH:mm:ss.ff") & ",ClassCommManager:デバイス追加 " & info_LR5000_new.ModuleKind.ToString & "," & info_LR5000_new.SerialNumber.ToString)
                Next
            End SyncLock
        End If
        ' Uses the format-string overload of Debug.Print, which fills the time into the
        ' placeholder.
        Debug.Print("{0} ClassCommManagerがConnectイベントを発行", DateAndTime.Now.ToString("HH:mm:ss.ff"))
        ' The list passed on is the one received from clsLR5000Manager, not a copy.
        RaiseEvent Event_ConnectLR5000(deviceInfo)
    End Sub
    ''' <summary>
    ''' Removes at most one entry per serial number in deviceInfo, the one nearest the end of
    ''' _listLR5000. A serial held twice keeps its earlier entry.
    ''' </summary>
    Private Sub Receive_EventRemoveLR5000(ByVal deviceInfo As List(Of ClassLR5000Info.InfoLR5000Base))
        Debug.Print(DateAndTime.Now.ToString("HH:mm:ss.ff") & ",ClassCommManager:Receive_EventRemoveLR5000")

        Dim info As ClassLR5000Info.InfoLR5000Base
        Dim i As Integer
        ' Same lock object as the connect handler. While a removal runs, a connect update on
        ' another thread waits here.
        SyncLock CType(_listLR5000, ICollection).SyncRoot
            ' deviceInfo(0) is read here, so in a debug build an empty deviceInfo throws before
            ' anything is removed. Debug.Print and its arguments are compiled out of release
            ' builds.
            Debug.Print("{0} _listLR5000.Count={1}, Serial={2}, deviceInfoの数={3}", DateAndTime.Now.ToString("HH:mm:ss.ff"), _listLR5000.Count.ToString, deviceInfo(0).SerialNumber.ToString, deviceInfo.Count.ToString)
            For Each info In deviceInfo
                'Removeは逆順にしないとうまくいかない
                For i = _listLR5000.Count - 1 To 0 Step -1
                    ' Example: the list holds A(serial 1), B(serial 2), C(serial 1) and the
                    ' removal asks for serial 1. The scan starts at C, removes it and stops, so A
                    ' and B remain.
                    If _listLR5000(i).SerialNumber = info.SerialNumber Then
                        Debug.Print(DateAndTime.Now.ToString("HH:mm:ss.ff") & ",ClassCommManager:デバイス削除 " & _listLR5000(i).ModuleKind.ToString & "," & _listLR5000(i).SerialNumber.ToString)
                        _listLR5000.RemoveAt(i)
                        Exit For
                    End If
                Next
            Next
        End SyncLock
        Debug.Print("{0} ClassCommManagerがRemoveイベントを発行", DateAndTime.Now.ToString("HH:mm:ss.ff"))
        ' Raised with the driver's list whether or not any local entry matched, and outside the
        ' lock.
        RaiseEvent Event_RemoveLR5000(deviceInfo)

    End Sub

    ''' <summary>
    ''' Called from the polling thread, not from the thread that created this object.
    ''' </summary>
    Private Sub StartCU(ByVal fWait As Boolean)
        ' Hands the CU process name, the executable path built in New and a fixed argument string
        ' to the ExternalApp utility. That utility decides whether to bring an existing window
        ' forward or to start the file.
        ExternalApp.WakeupProcessWindow(CUProcessName, CUFilePath, "/LR5000")
    End Sub
#End Region


    ''' <summary>
    ''' Local mirror of the connected devices. It is read and written only by the two event
    ''' handlers, always under the lock on its SyncRoot.
    ''' </summary>
    Private _listLR5000 As List(Of ClassLR5000Info.InfoLR5000Base)


#End Region

#Region "LR5092ステータスコマンド"

    Public Function Recv_LR5092_LR5000Status(ByVal a_iSerialNumber As Integer, ByRef LR5000_Status As Integer, ByRef LR5000_SerialNumber As Integer) As CommStatus
        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' Both outputs are ByRef, so the status and the LR5000 serial reported through the LR5092
        ' come back in the caller's variables.
        Return lr509xObject.Recv_LR5092_LR5000Status(LR5000_Status, LR5000_SerialNumber)
    End Function

#End Region

#Region "LR5092設定コマンド"

    Public Function Recv_LR5092_LR5000Setting(ByVal a_iSerialNumber As Integer, ByVal a_SettingNumber As Integer, ByRef setting As ClassLR5000Info.LR5000Settings, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' a_SettingNumber goes through as Integer. The valid range is defined by the device
        ' object.
        Return lr509xObject.Recv_LR5092_LR5000Setting(a_SettingNumber, setting, a_fSync, a_CallBackFunction)
    End Function

    Public Function Send_LR5092_LR5000Setting(ByVal a_iSerialNumber As Integer, ByVal a_SettingNumber As Integer, ByVal a_setting As ClassLR5000Info.LR5000Settings, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus

        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' Write counterpart of Recv_LR5092_LR5000Setting, taking the same setting number and a
        ' settings object passed by value.
        Return lr509xObject.Send_LR5092_LR5000Setting(a_SettingNumber, a_setting, a_fSync, a_CallBackFunction)
    End Function

    Public Function Recv_LR5092SDCardStatus(ByVal a_iSerialNumber As Integer, ByRef status As ClassLR5000Info.enumSDCardStatus, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' The SD card status is written back through ByRef as a ClassLR5000Info.enumSDCardStatus
        ' value.
        Return lr509xObject.Recv_LR5092SDCardStatus(status, a_fSync, a_CallBackFunction)

    End Function

    Public Function Recv_LR5092_LR5000SettingCount(ByVal a_iSerialNumber As Integer, ByRef count As Integer, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' count is written back through ByRef. The sync flag and callback are forwarded unchanged.
        Return lr509xObject.Recv_LR5092_LR5000SettingCount(count, a_fSync, a_CallBackFunction)
    End Function

    Public Function Send_LR5092_DeleteAllLR5000Setting(ByVal a_iSerialNumber As Integer, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted) As CommStatus
        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' Takes no setting number, so it applies to all settings held by the resolved device.
        Return lr509xObject.Send_LR5092_DeleteAllLR5000Setting(a_fSync, a_CallBackFunction)
    End Function

    'LR5092記録データコマンド
    Public Function Recv_LR5092RecordDataInfo(ByVal a_iSerialNumber As Integer, ByVal a_SDCard As Boolean, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted, ByVal a_CancelFunction As Delegate_IsCancelFunction) As CommStatus
        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' a_SDCard is forwarded unchanged, with the cancel predicate, so the transfer can be
        ' stopped by the caller.
        Return lr509xObject.Recv_LR5092RecordDataInfo(a_SDCard, a_fSync, a_CallBackFunction, a_CancelFunction)
    End Function

    'LR5092記録データフォルダカウントコマンド
    Public Function Recv_LR5092RecordDataFolderCount(ByVal a_iSerialNumber As Integer, ByVal a_fGetModuleFolderCount As Boolean, ByVal a_CallBackFunction As Delegate_CommCompleted, ByVal a_CancelFunction As Delegate_IsCancelFunction) As CommStatus
        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' Unlike most LR5092 reads this one takes no sync flag. Only the callback and cancel
        ' predicate are forwarded.
        Return lr509xObject.Recv_LR5092RecordDataFolderCount(a_fGetModuleFolderCount, a_CallBackFunction, a_CancelFunction)
    End Function

    'LR5092レコードデータコマンド
    Public Function Recv_LR5092RecordData(ByVal a_iSerialNumber As Integer, ByVal a_SDCard As Boolean, _
                                          ByVal a_ModuleKind As Integer, ByVal a_LR5000SerialNumber As Integer, _
                                          ByVal a_recID As Integer, ByVal a_recordStartTime As DateTime, ByVal a_startTime As DateTime, _
                                          ByVal a_CallBackFunction As Delegate_CommCompleted, ByVal a_CancelFunction As Delegate_IsCancelFunction) As CommStatus
        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' Module kind and LR5000 serial stay Integer here, and a_recID is not narrowed. The
        ' recording start and start times are forwarded together.
        Return lr509xObject.Recv_LR5092RecordData(a_SDCard, a_ModuleKind, a_LR5000SerialNumber, a_recID, a_recordStartTime, a_startTime, a_CallBackFunction, a_CancelFunction)
    End Function

    'LR5092レコード設定コマンド
    Public Function Recv_LR5092RecordSetting(ByVal a_iSerialNumber As Integer, ByVal a_SDCard As Boolean, ByVal a_ModuleKind As Integer, ByVal a_LR5000SerialNumber As Integer, _
                                          ByVal a_recID As Integer, ByVal a_recordStartTime As DateTime, ByRef setting As ClassLR5000Info.LR5000Settings, ByRef info_lr5092_rec_data As ClassLR5000Info.InfoLR5092RecData) As CommStatus
        ' ハンドルを取得
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' Both the settings and the LR5092 record information come back through ByRef in one
        ' synchronous call, with no callback.
        Return lr509xObject.Recv_LR5092RecordSetting(a_SDCard, a_ModuleKind, a_LR5000SerialNumber, a_recID, a_recordStartTime, setting, info_lr5092_rec_data)
    End Function

#End Region

#Region "LR5092製造用コマンド"
    'LR5092製造用　コメントコマンド
    Public Function Send_LR5092Comment(ByVal a_iSerialNumber As Integer, ByVal a_ModuleComment As String) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' The comment string is forwarded as is, so its length and character limits are checked
        ' only by the device object.
        Return lr509xObject.Send_LR5092Comment(a_ModuleComment)
    End Function
    'LR5092製造用　コメントコマンド
    Public Function Recv_LR5092Comment(ByVal a_iSerialNumber As Integer, ByRef ModuleComment As String) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' ModuleComment is written back through ByRef.
        Return lr509xObject.Recv_LR5092Comment(ModuleComment)
    End Function

#Region "基本設定"
    Public Function Send_LR5092BaseSetting(ByVal a_iSerialNumber As Integer, ByVal a_baseSetting As ClassLR5000Info.LR5092BaseSetting) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' Synchronous with no callback. The returned status is the whole result.
        Return lr509xObject.Send_LR5092BaseSetting(a_baseSetting)
    End Function
    Public Function Recv_LR5092BaseSetting(ByVal a_iSerialNumber As Integer, ByRef BaseSetting As ClassLR5000Info.LR5092BaseSetting) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' BaseSetting is replaced through ByRef by the device object.
        Return lr509xObject.Recv_LR5092BaseSetting(BaseSetting)
    End Function
#End Region

    'LR5092内部の全てのLR5000データ、記録データ、設定を消去するコマンド
    Public Function Send_LR5092ClearAllData(ByVal a_iSerialNumber As Integer) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' Takes no argument besides the device serial. The whole effect happens in the device
        ' object, and only the status is returned.
        Return lr509xObject.Send_LR5092ClearAllData()
    End Function

    Public Function Send_LR5092FactSerialNumber(ByVal a_iDeviceSerialNumber As Integer, _
                                                ByVal a_LR5092SerialNumber As Integer, ByVal a_Japanese As Boolean) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        ' a_iDeviceSerialNumber selects the device. The separate a_LR5092SerialNumber is the value
        ' being sent to it.
        lr509xObject = Me.getLR509x(a_iDeviceSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' a_Japanese is forwarded with the serial number in the same command.
        Return lr509xObject.Send_LR5092FactSerialNumber(a_LR5092SerialNumber, a_Japanese)
    End Function

    Public Function Recv_LR5092FactSerialNumber(ByVal a_iDeviceSerialNumber As Integer, ByRef LR5092SerialNumber As Integer) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iDeviceSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' LR5092SerialNumber is written back through ByRef.
        Return lr509xObject.Recv_LR5092FactSerialNumber(LR5092SerialNumber)
    End Function

    Public Function Recv_LR5092FactLanguage(ByVal a_iSerialNumber As Integer, ByRef IsJapanese As Boolean) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' IsJapanese is written back through ByRef.
        Return lr509xObject.Recv_LR5092FactLanguage(IsJapanese)
    End Function
#End Region

#Region "LR5092製造用検査モードコマンド"
    Public Function Send_LR5092FactInspectionCommand(ByVal a_Command As InspectionCommand, ByVal a_iSerialNumber As Integer) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' Unlike the LR5000 inspection wrappers, this one leaves KeepAlive as it is and returns no
        ' data object.
        Return lr509xObject.Send_LR5092FactInspectionCommand(a_Command)

    End Function


#End Region

#Region "テストコマンド"
    Public Function test_Recv_LR5092RecModuleList(ByVal a_iSerialNumber As Integer, ByRef rec_inf_list As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo)) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST
        ' rec_inf_list is ByRef, so the device object may replace the caller's list.
        Return lr509xObject.test_Recv_LR5092RecModuleList(rec_inf_list)
    End Function

    Public Function test_Recv_LR5092RecStartList(ByVal a_iSerialNumber As Integer, ByVal a_info As ClassLR5092.ClassLR5092_FirmRecDataInfo, _
                                       ByRef rec_info_list As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo)) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST
        ' a_info selects the record entry, and the matching start list comes back through
        ' rec_info_list.
        Return lr509xObject.test_Recv_LR5092RecStartList(a_info, rec_info_list)
    End Function

    Public Function test_Recv_LR5092RecFileList(ByVal a_iSerialNumber As Integer, ByVal a_info As ClassLR5092.ClassLR5092_FirmRecDataInfo, _
                                       ByRef rec_info_list As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo)) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST
        ' Same pattern as the start list query, returning the file list for the given record
        ' entry.
        Return lr509xObject.test_Recv_LR5092RecFileList(a_info, rec_info_list)
    End Function

    Public Function test_Send_LR5092SetIrDATimeout_ms(ByVal a_iSerialNumber As Integer, ByVal a_timeout_ms As Integer) As CommStatus
        Dim lr509xObject As ClassLR5000CommManager.ClassLR509xDevice
        lr509xObject = Me.getLR509x(a_iSerialNumber)
        If lr509xObject Is Nothing Then Return CommStatus.NOT_EXIST

        ' The timeout in milliseconds is forwarded as an Integer, with no range check in this
        ' class.
        Return lr509xObject.Send_LR5092SetIrDATimeout_ms(a_timeout_ms)
    End Function

#End Region

#Region "データ解析関数への橋渡し"
    Public Function AnalyzeLR5092_RecDataQuery(ByVal a_recvData As Object, ByVal fFirstPacket As Boolean, ByRef status As CommStatus) As Object
        If a_recvData Is Nothing Then
            status = CommStatus.FORMAT_ERROR
            Return Nothing
        Else
            ' Same Nothing guard and cast as the LR5000 analyze wrappers, written as If-Else.
            Return clsLR5000Manager.AnalyzeLR5092_RecDataQuery(CType(a_recvData, ClassLR5000Packet.ApplicationPacket), fFirstPacket, status)
        End If
    End Function


#End Region

End Class
