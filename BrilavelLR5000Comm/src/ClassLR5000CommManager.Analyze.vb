' Parsers that turn the ApplicationData bytes of one reply packet into a typed result for the
' caller, reporting success or failure through a CommStatus value. Most take the packet and a
' ByRef comm_status and return a boxed Object: a Boolean, a Single pair, an info or settings
' object, a date, a byte array, a string, or Nothing when the reply is rejected. Multi-byte fields
' are read with BitConverter, so they follow the host's byte order. AnalyzeLR5092ReceiveData picks
' a parser by masking the first payload byte and searching analyzeLR5092FunctionTable, whose
' entries are stFuncTable pairs. The record-data parsers are called once per packet, with
' fFirstPacket telling them whether a header must be skipped.
Imports Brilavel.LR5000.Lib
Imports System.Runtime.InteropServices
Imports System.Linq

Partial Friend Class ClassLR5000CommManager

#Region "Send/Receive Packet解析定義"

    ''' <summary>
    ''' Send/Receive Packet解析定義 構造体
    ''' </summary>
    ''' <remarks></remarks>
    Private Structure stFuncTable
        ''' <summary>
        ''' Compared by AnalyzeLR5092ReceiveData with the first payload byte after its two low bits
        ''' are cleared.
        ''' </summary>
        Dim command As Byte
        Dim func As Delegate_AnalyzeFunction

        ''' <summary>
        ''' The command enum is narrowed to a Byte when stored, so table entries can be compared
        ''' directly with packet bytes.
        ''' </summary>
        Sub New(ByVal a_command As ClassLR5000Packet.LR5000Command, ByVal a_func As Delegate_AnalyzeFunction)
            command = a_command
            func = a_func
        End Sub
    End Structure
#End Region

#Region "Send/Receive Packet解析関数"
    ''' <summary>
    ''' PacketData解析関数　アクノリッジを含む通常コマンドの応答
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function analyzeNormalCommandResponse( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
            ByRef comm_status As ClassCommManager.CommStatus) As Object
        '---応答確認---
        If packet.ApplicationData.Length <> 2 Then
            '想定できないので、エラー
            Debug.Print(Now.ToString("HH:mm:ss.ff") & _
                        ",analyzeNormalCommandResponse, FORMAT_ERROR")

            ' Any reply that is not exactly two bytes is rejected here; False is returned boxed
            ' as Object, not Nothing.
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
            Return False '通信に失敗
        End If

        ' Byte 1 carries the device's result code; any nonzero value means the device refused the
        ' command.
        If packet.ApplicationData(1) <> 0 Then
            '想定できないので、エラー
            Debug.Print(Now.ToString("HH:mm:ss.ff") & _
                        ",analyzeNormalCommandResponse, RECEIVE_ERROR_STATUS")
            '失敗は持ち上げり
            comm_status = ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS
            Return False
        End If

        ' Only a two-byte reply whose byte 1 is zero gets here.
        comm_status = ClassCommManager.CommStatus.COMM_OK
        Return True '通信に成功
    End Function

    ''' <summary>
    ''' LR5000 計測値モニタ応答を解析
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function analyzeMoniQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
            ByRef comm_status As ClassCommManager.CommStatus) As Object
        '---パケットの形式チェック---
        If packet Is Nothing OrElse _
            packet.ApplicationData.Length <> 9 Then
            ' Nothing is returned rather than an array, so callers must check comm_status before
            ' casting the result.
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
            Return Nothing
        End If

        '---応答形式の解析---
        Dim rtn() As Single = New Single(1) {}
        Try
            ' With the length fixed at 9, both offsets are in range; NaN stands in for a value
            ' that could not be converted, so the second value is still returned.
            rtn(0) = BitConverter.ToSingle(packet.ApplicationData, 1)
        Catch ex As Exception
            rtn(0) = Single.NaN
        End Try
        Try
            rtn(1) = BitConverter.ToSingle(packet.ApplicationData, 5)
        Catch ex As Exception
            rtn(1) = Single.NaN
        End Try

        Return rtn
    End Function

    ''' <summary>
    ''' LR5000　*IDN?の応答
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function analyzeIDNQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
            ByRef comm_status As ClassCommManager.CommStatus) As Object
        '---パケットの形式チェック---
        If packet Is Nothing OrElse _
            packet.ApplicationData.Length <> 8 Then
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
            Return Nothing
        End If

        '---応答形式の解析---
        Dim idn As New ClassLR5000Info.InfoLR5000Base
        ' The 8-byte layout is one leading byte, the module kind at byte 1, a 4-byte serial number
        ' at bytes 2 to 5 and a 2-byte firmware version at bytes 6 and 7.
        idn.ModuleKind = packet.ApplicationData(1)
        idn.SerialNumber = BitConverter.ToInt32(packet.ApplicationData, 2)
        idn.FirmwareVersion = BitConverter.ToInt16(packet.ApplicationData, 6)

        Return idn
    End Function
    ''' <summary>
    ''' LR5000 日時設定確認コマンドを解析
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function analyzeTimeQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
            ByRef comm_status As ClassCommManager.CommStatus) As Object
        '---パケットの形式チェック---
        If packet Is Nothing OrElse _
            packet.ApplicationData.Length <> 5 Then
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
            Return Nothing
        End If

        '---応答形式の解析---
        Dim sec As UInt32
        Try
            ' Bytes 1 to 4 hold the date and time as an unsigned seconds count that is passed to
            ' Tool.ToDate.
            sec = BitConverter.ToUInt32(packet.ApplicationData, 1)
        Catch ex As Exception
            sec = 0
        End Try

        ' A count of zero, read or substituted by the Catch, is rejected as a format error instead
        ' of being converted.
        If sec = 0 Then
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
            Return Nothing
        End If

        Return Tool.ToDate(sec)
    End Function


    '=========================記録設定は→ClassLR5000Setting.ClassRecordSetting.vb 

    ''' <summary>
    ''' LR5000　記録データクエリを解析する
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeRecDataQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
           ByVal fFirstPacket As Boolean, _
           ByRef comm_status As ClassCommManager.CommStatus) As Object
        '初期化
        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        ' Unlike most parsers here, failures return an empty ClassRecvedRecordData rather than
        ' Nothing, so comm_status is the only sign of success.
        Dim iCnt As Integer
        ' Only the first packet of a transfer carries this 16-byte header, whose first four bytes
        ' hold the recording start time.
        Dim iHeadOffset As Integer = 16 '先頭部のバイト数
        Dim iDataSize As Integer
        Dim rtn As New ClassLR5000Info.ClassRecvedRecordData

        '---パケットの形式チェック---
        If packet.PacketKind <> ClassLR5000Packet.ApplicationPacket.enumPacketKind.BinaryResponse Then
            Return rtn
        End If
        '偶数であること
        If packet.ApplicationData.Length Mod 2 <> 0 Then
            ' Samples are 2-byte values, so an odd length cannot be split into whole samples.
            Return rtn
        End If
        '先頭パケットはヘッダー部分を含むことを確認する
        If fFirstPacket Then
            If packet.ApplicationData.Length < iHeadOffset Then
                Return rtn
            End If
        End If

        '---応答形式の解析---
        '先頭ブロックは記録開始時間を取得する
        If fFirstPacket Then
            rtn.FirstDataDate_uInt = BitConverter.ToUInt32(packet.ApplicationData, 0)
            rtn.FirstDataDate = Tool.ToDate(rtn.FirstDataDate_uInt)

            '先頭パケットでDataNothingの場合は、ヘッダーのみになり、測定値は１つもない
            If packet.ApplicationData.Length = iHeadOffset Then
                ' A first packet of exactly 16 bytes is a header with no measurements, which still
                ' counts as success.
                comm_status = ClassCommManager.CommStatus.COMM_OK
                Return rtn
            End If
        Else
            ' Later packets carry samples only, so decoding starts at byte 0.
            iHeadOffset = 0
        End If

        iDataSize = 2    '測定値のサイズ（通常は測定値One）
        ' For a first packet of 20 bytes this gives (20 - 16) \ 2 = 2 samples, read from offsets
        ' 16 and 18; a later 6-byte packet gives 3 samples at offsets 0, 2 and 4.
        iCnt = ((packet.ApplicationData.Length) - iHeadOffset) \ iDataSize

        ' A later packet with an empty payload gives iCnt = 0, and ReDim to -1 makes an empty
        ' array rather than an error.
        ReDim rtn.RecordData(iCnt - 1)
        For I As Integer = 0 To iCnt - 1
            rtn.RecordData(I) = BitConverter.ToInt16( _
                                packet.ApplicationData, iHeadOffset + I * 2)
        Next

        comm_status = ClassCommManager.CommStatus.COMM_OK
        Return rtn
    End Function

    ''' <summary>
    ''' ファクトチェックコマンドの解析
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeFactReadMemoryQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
           ByRef comm_status As ClassCommManager.CommStatus) As Object
        ' Failures return this empty array rather than Nothing.
        Dim bRtnBuff() As Byte = New Byte() {}
        '初期化
        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR

        '---パケットの形式チェック---
        If packet.PacketKind <> ClassLR5000Packet.ApplicationPacket.enumPacketKind.BinaryResponse Then
            Return bRtnBuff
        End If

        ' The whole payload, including its first byte, is copied so the caller gets its own array;
        ' an empty payload yields a zero-length array with COMM_OK.
        ReDim bRtnBuff(packet.ApplicationData.Length - 1)
        Buffer.BlockCopy(packet.ApplicationData, 0, bRtnBuff, 0, bRtnBuff.Length)

        comm_status = ClassCommManager.CommStatus.COMM_OK
        Return bRtnBuff
    End Function

    ''' <summary>
    ''' LR5000　ステータス問合せの応答
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function analyzeStatusQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
            ByRef comm_status As ClassCommManager.CommStatus) As Object
        '初期化
        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR

        '---パケットの形式チェック---
        If packet Is Nothing OrElse _
            packet.ApplicationData.Length <> 2 Then
            Return Nothing
        End If

        ' Both a two-byte length and the normal response kind are required before the status byte
        ' is trusted.
        If packet.PacketKind <> ClassLR5000Packet.ApplicationPacket.enumPacketKind.NormalCommandResponse Then
            Return Nothing
        End If

        comm_status = ClassCommManager.CommStatus.COMM_OK

        '---応答形式の解析---
        Dim rtn_status As ClassLR5000Info.enumLR5000Status

        ' Byte 1 is converted to the enum without a range check, so a value the enum does not name
        ' still comes back as COMM_OK.
        rtn_status = packet.ApplicationData(1)
        Return rtn_status
    End Function
    ''' <summary>
    ''' バッテリ残量問合せの応答
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function analyzeBatteryQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
            ByRef comm_status As ClassCommManager.CommStatus) As Object
        '初期化
        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR

        '---パケットの形式チェック---
        If packet Is Nothing OrElse _
            packet.ApplicationData.Length <> 2 Then
            Return Nothing
        End If

        ' Same checks as the status query: two bytes and the normal response kind.
        If packet.PacketKind <> ClassLR5000Packet.ApplicationPacket.enumPacketKind.NormalCommandResponse Then
            Return Nothing
        End If

        comm_status = ClassCommManager.CommStatus.COMM_OK

        '---応答形式の解析---
        Return packet.ApplicationData(1)
    End Function
    ''' <summary>
    ''' LR5000　記録情報問合せ 応答解析
    ''' </summary>
    ''' <param name="packet">応答パケット</param>
    ''' <returns>解析結果 Objectの場合 InfoRecBase</returns>
    ''' <remarks></remarks>
    Private Function analyzeRecordInfoQuery(ByVal packet As ClassLR5000Packet.ApplicationPacket, _
        ByRef comm_status As ClassCommManager.CommStatus) As Object
        '初期化
        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR

        '---パケットの形式チェック---
        If packet Is Nothing OrElse _
            packet.ApplicationData.Length <> 26 Then
            ' 26 bytes is one leading byte, the record ID at byte 1 and six 4-byte unsigned values
            ' at offsets 2, 6, 10, 14, 18 and 22.
            Return Nothing
        End If

        If packet.PacketKind <> ClassLR5000Packet.ApplicationPacket.enumPacketKind.NormalCommandResponse Then
            Return Nothing
        End If

        Dim rtnInfoRecBase As New ClassLR5000Info.InfoRecBase()
        With rtnInfoRecBase
            .RecordID = packet.ApplicationData(1)
            ' A record ID of zero means no record, so the time fields are zeroed instead of being
            ' read from the packet.
            If .RecordID <> 0 Then
                .StartTime = BitConverter.ToUInt32(packet.ApplicationData, 2)
                .FirstDataTime = BitConverter.ToUInt32(packet.ApplicationData, 6)
                .LastDataTime = BitConverter.ToUInt32(packet.ApplicationData, 10)
                .RecordTimeCount = BitConverter.ToUInt32(packet.ApplicationData, 14)
                .CollectedID = BitConverter.ToUInt32(packet.ApplicationData, 18)
                .CollectedLastTime = BitConverter.ToUInt32(packet.ApplicationData, 22)
            Else
                .StartTime = 0
                .FirstDataTime = 0
                .LastDataTime = 0
                .RecordTimeCount = 0
                .CollectedID = 0
                .CollectedLastTime = 0
            End If
        End With

        comm_status = ClassCommManager.CommStatus.COMM_OK

        Return rtnInfoRecBase
    End Function

    ''' <summary>
    ''' 記録設定読込
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeRecordSettingQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
           ByRef comm_status As ClassCommManager.CommStatus) As Object

        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        If packet Is Nothing Then
            Return Nothing
        End If

        ' An empty payload means the device holds no record setting; this returns Nothing with
        ' COMM_OK, so callers must tell that apart from Nothing with FORMAT_ERROR.
        If packet.ApplicationData.Length = 0 Then
            comm_status = ClassCommManager.CommStatus.COMM_OK
            Return Nothing
        End If
        ' Only two payload sizes are accepted, 192 and 306 bytes, which differ by 114.
        If packet.ApplicationData.Length <> 192 And _
            packet.ApplicationData.Length <> 306 Then
            Return Nothing
        End If

        Dim setting As New ClassLR5000Info.LR5000Settings
        ' The settings object is returned even when the import fails, with comm_status set to
        ' FORMAT_ERROR.
        If setting.ImportFromRecordHeaderPacket(packet.ApplicationData) Then
            comm_status = ClassCommManager.CommStatus.COMM_OK
        Else
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        End If
        Return setting
    End Function

    ''' <summary>
    ''' 計測設定を一括取得
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <param name="a_moduleKind">モジュール種類 LR5000　LR5092</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeSetAllQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
           ByVal a_moduleKind As Define.enumLR5000ModuleKind, _
           ByRef comm_status As ClassCommManager.CommStatus) As Object

        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        If packet Is Nothing OrElse _
            (packet.ApplicationData.Length <> 174 And _
            packet.ApplicationData.Length <> 288) Then
            Return Nothing
        End If

        Dim set_all As New ClassLR5000Info.LR5000Settings
        ' The object is initialised for the caller's module kind before the bytes are imported
        ' into it; the accepted sizes, 174 and 288, again differ by 114.
        set_all.Init(a_moduleKind)
        ' As with the record setting, the object is returned whether or not the import succeeded.
        If set_all.ImportFromAllSettingPacket(packet.ApplicationData) Then
            comm_status = ClassCommManager.CommStatus.COMM_OK
        Else
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        End If
        Return set_all
    End Function

    ''' <summary>
    ''' インスペクションコマンドの応答を解析する
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeInspectionCommand( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
           ByRef comm_status As ClassCommManager.CommStatus) As Object
        ' The result is True when byte 2 is zero, meaning the device accepted the sub-command.
        Dim rBoolean As Boolean
        '初期化
        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR

        ' Byte 1 echoes the sub-command and byte 2 holds its result, so the reply must be at
        ' least 3 bytes.
        Select Case CType(packet.ApplicationData(1), ClassLR5000Packet.enumInspectionSubCommand)
            ' The range follows the enum's numeric order, so any sub-command valued from Start
            ' through Alarm_Stop is accepted.
            Case ClassLR5000Packet.enumInspectionSubCommand.Start To ClassLR5000Packet.enumInspectionSubCommand.Alarm_Stop
                comm_status = ClassCommManager.CommStatus.COMM_OK
                rBoolean = (packet.ApplicationData(2) = 0)
                Return rBoolean
            ' An unknown sub-command leaves comm_status at FORMAT_ERROR.
            Case Else
                Debug.Print(Now.ToString("HH:mm:ss.ff") & _
                            ",AnalyzeInspectionCommand,ここは通らないはず")
                Return Nothing
        End Select
    End Function


#Region "LR5092固有部分"

    ''' <summary>
    ''' LR5092問合せ後の LR5000接続状態取り出し
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="connectStatus">接続状態</param>
    ''' <param name="serialNumber">シリアルナンバー</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeLR5092_LR5000StatusQuery(
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
            ByRef connectStatus As Integer, _
            ByRef serialNumber As Integer) As ClassCommManager.CommStatus

        ' The status is returned directly instead of through a ByRef argument, and on failure both
        ' outputs keep the caller's values.
        If packet Is Nothing OrElse _
            packet.ApplicationData.Length <> 6 Then
            Return ClassCommManager.CommStatus.FORMAT_ERROR
        End If

        ' Byte 1 is the connection state and bytes 2 to 5 hold the serial number.
        connectStatus = packet.ApplicationData(1)
        serialNumber = BitConverter.ToUInt32(packet.ApplicationData, 2)

        Return ClassCommManager.CommStatus.COMM_OK
    End Function

    ''' <summary>
    ''' LR5092 連携中のLR5000からのデータ
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeLR5092ReceiveData( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
           ByRef comm_status As ClassCommManager.CommStatus) As Object
        If packet Is Nothing Then
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
            Return Nothing
        End If

        If packet.ApplicationData.Length < 1 Then
            Return Nothing
        End If

        If packet.PacketKind = ClassLR5000Packet.ApplicationPacket.enumPacketKind.NormalCommandResponse Then
            ' Clearing the two low bits maps related command codes to one table key; for example,
            ' &H53 becomes &H50.
            Dim a_command As Byte = packet.ApplicationData(0) And &HFC
            Dim cnt As Integer
            ' The table is searched in order and the first matching entry's parser produces the
            ' result and sets comm_status.
            For cnt = 0 To analyzeLR5092FunctionTable.Length - 1
                If analyzeLR5092FunctionTable(cnt).command = a_command Then
                    Return analyzeLR5092FunctionTable(cnt).func(packet, comm_status)
                End If
            Next
        ElseIf packet.PacketKind = ClassLR5000Packet.ApplicationPacket.enumPacketKind.BinaryResponse Then
            '未対応
        End If
        ' Binary responses and commands with no matching entry end here with Nothing.
        Return Nothing
    End Function


    ''' <summary>
    ''' LR5000　設定問合せの応答を解析する(LR5092)
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeLR5092_LR5000SettingQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
           ByRef comm_status As ClassCommManager.CommStatus) As Object

        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        If packet Is Nothing Then
            Return Nothing
        End If

        ' A payload of only the leading byte means there is no setting; this gives Nothing with
        ' COMM_OK.
        If packet.ApplicationData.Length = 1 Then
            comm_status = ClassCommManager.CommStatus.COMM_OK
            Return Nothing
        End If
        ' The size check excludes the leading byte, so whole payloads of 207 or 321 bytes are
        ' accepted.
        If (packet.ApplicationData.Length - 1) <> 206 And _
            (packet.ApplicationData.Length - 1) <> 320 Then
            Return Nothing
        End If

        Dim setting As New ClassLR5000Info.LR5000Settings
        ' The module kind at byte 17 selects how the settings object is initialised before the
        ' settings body is read.
        setting.ModuleKind = packet.ApplicationData(17)
        setting.Init(setting.ModuleKind)

        ' The settings body is read from offset 33; byte 18 is consulted only when that import
        ' succeeds.
        If setting.ImportFromLR5092SettingFile(packet.ApplicationData, 33) Then
            ' A zero in byte 18 turns comment sending on; any other value turns it off.
            If packet.ApplicationData(18) = 0 Then
                setting.LR5092_SendComment = True
            Else
                setting.LR5092_SendComment = False
            End If

            comm_status = ClassCommManager.CommStatus.COMM_OK
        Else
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        End If
        Return setting
    End Function
    ''' <summary>
    ''' SDカードステータス問合せの応答(LR5092)
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeLR5092_SDStatusQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
            ByRef comm_status As ClassCommManager.CommStatus) As Object
        '初期化
        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR

        '---パケットの形式チェック---
        If packet Is Nothing OrElse _
            packet.ApplicationData.Length <> 18 Then
            ' Exactly 18 bytes are required, although only byte 1 is decoded.
            Return Nothing
        End If

        If packet.PacketKind <> ClassLR5000Packet.ApplicationPacket.enumPacketKind.NormalCommandResponse Then
            Return Nothing
        End If

        comm_status = ClassCommManager.CommStatus.COMM_OK

        '---応答形式の解析---
        Dim rtn_status As ClassLR5000Info.enumSDCardStatus = packet.ApplicationData(1)
        Return rtn_status
    End Function

    ''' <summary>
    ''' LR5092の機器メモ読込応答を解析する
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeLR5092_ModuleComment( _
        ByVal packet As ClassLR5000Packet.ApplicationPacket, _
        ByRef comm_status As ClassCommManager.CommStatus) As Object
        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        If packet Is Nothing OrElse _
            packet.ApplicationData.Length <> 43 Then
            Return Nothing
        End If

        If packet.PacketKind <> ClassLR5000Packet.ApplicationPacket.enumPacketKind.NormalCommandResponse Then
            Return Nothing
        End If

        comm_status = ClassCommManager.CommStatus.COMM_OK

        ' The comment takes bytes 1 to 42; together with the leading byte this is the required
        ' 43-byte length.
        Dim rtn_comment As String = Tool.ConvSJISBytes2String( _
                                        packet.ApplicationData, 1, _
                                        42)

        Return rtn_comment
    End Function


    ''' <summary>
    ''' LR5092の記録データ情報読込応答を解析する
    ''' </summary>
    ''' <param name="packetList"></param>
    ''' <param name="infoList">解析結果</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeLR5092_RecDataInfoQuery( _
        ByVal packetList As List(Of ClassLR5000Packet.ApplicationPacket), _
        ByRef infoList As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo), _
            ByVal a_ex_format As Boolean) As ClassCommManager.CommStatus

        ' The list is created if needed and cleared first, so a caller never sees entries from an
        ' earlier call.
        If infoList Is Nothing Then
            infoList = New List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo)
        End If
        infoList.Clear()

        If packetList Is Nothing Then
            Return ClassCommManager.CommStatus.FORMAT_ERROR
        End If
        If packetList.Count = 0 Then
            Return ClassCommManager.CommStatus.FORMAT_ERROR
        End If
        ' A single empty packet means the device has no record data info, which counts as success
        ' with an empty list.
        If packetList.Count = 1 And packetList(0).ApplicationData.Length = 0 Then
            '記録データ情報なし
            Return ClassCommManager.CommStatus.COMM_OK
        End If

        Dim data_size As Integer = 0
        Dim packet As ClassLR5000Packet.ApplicationPacket
        For Each packet In packetList
            data_size = data_size + packet.ApplicationData.Length
        Next

        ' All payloads are joined in order into one buffer, because an entry can be split across
        ' packet boundaries.
        Dim allData(data_size - 1) As Byte
        Dim from_ptr As Integer = 0
        For Each packet In packetList
            Buffer.BlockCopy(packet.ApplicationData, 0, allData, from_ptr, packet.ApplicationData.Length)
            from_ptr = from_ptr + packet.ApplicationData.Length
        Next
        ' Each entry is 20 bytes in the normal format and 24 in the extended one.
        Dim rec_data_info_size As Integer = 20
        If a_ex_format Then
            rec_data_info_size = 24
        End If
        ' Several empty packets give a total of 0 bytes, which is rejected here; 60 bytes in total
        ' passes as three 20-byte entries but fails the extended check, because 60 Mod 24 = 12.
        If allData.Length < rec_data_info_size Then
            Return ClassCommManager.CommStatus.FORMAT_ERROR
        End If
        If (allData.Length Mod rec_data_info_size) <> 0 Then
            Return ClassCommManager.CommStatus.FORMAT_ERROR
        End If

        Dim s_ptr As Integer = 0
        Do Until s_ptr >= allData.Length
            Dim data_info As New ClassLR5092.ClassLR5092_FirmRecDataInfo
            ' ImportFromPacket returns the number of bytes it consumed, and the pointer moves on
            ' by that amount; a return of 0 stops the loop with an error, but entries already
            ' added stay in infoList.
            Dim I As Integer = data_info.ImportFromPacket(allData, s_ptr, a_ex_format)
            If I = 0 Then
                Return ClassCommManager.CommStatus.FORMAT_ERROR
            End If
            infoList.Add(data_info)
            s_ptr = s_ptr + I
        Loop

        Return ClassCommManager.CommStatus.COMM_OK
    End Function

    ''' <summary>
    ''' LR5092 記録データクエリを解析する
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeLR5092_RecDataQuery( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
           ByVal fFirstPacket As Boolean, _
           ByRef comm_status As ClassCommManager.CommStatus) As Object
        '初期化
        comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
        Dim iCnt As Integer
        ' The LR5092 header is 32 bytes, and the recording start time is at offset 16 rather than
        ' at 0.
        Dim iHeadOffset As Integer = 32 '先頭部のバイト数

        Dim iDataSize As Integer
        Dim rtn As New ClassLR5000Info.ClassRecvedRecordData

        '---パケットの形式チェック---
        If packet.PacketKind <> ClassLR5000Packet.ApplicationPacket.enumPacketKind.BinaryResponse Then
            Return rtn
        End If
        '偶数であること
        If packet.ApplicationData.Length Mod 2 <> 0 Then
            Return rtn
        End If
        '先頭パケットはヘッダー部分を含むことを確認する
        If fFirstPacket Then
            If packet.ApplicationData.Length < iHeadOffset Then
                Return rtn
            End If
        End If

        '---応答形式の解析---
        '先頭ブロックは記録開始時間を取得する
        If fFirstPacket Then
            rtn.FirstDataDate_uInt = BitConverter.ToUInt32(packet.ApplicationData, 16)
            rtn.FirstDataDate = Tool.ToDate(rtn.FirstDataDate_uInt)

            '先頭パケットでDataNothingの場合は、ヘッダーのみになり、測定値は１つもない
            If packet.ApplicationData.Length = iHeadOffset Then
                comm_status = ClassCommManager.CommStatus.COMM_OK
                Return rtn
            End If
        Else
            iHeadOffset = 0
        End If

        iDataSize = 2    '測定値のサイズ（通常は測定値One）
        ' For a first packet of 36 bytes this gives (36 - 32) \ 2 = 2 samples, at offsets 32 and
        ' 34.
        iCnt = ((packet.ApplicationData.Length) - iHeadOffset) \ iDataSize

        ReDim rtn.RecordData(iCnt - 1)
        For I As Integer = 0 To iCnt - 1
            rtn.RecordData(I) = BitConverter.ToInt16( _
                                packet.ApplicationData, iHeadOffset + I * 2)
        Next

        comm_status = ClassCommManager.CommStatus.COMM_OK
        Return rtn
    End Function

    ''' <summary>
    ''' LR5092の記録設定、時間軸情報読込応答を解析する
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="setting"></param>
    ''' <param name="recDataInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeLR5092_RecSettingQuery( _
        ByVal packet As ClassLR5000Packet.ApplicationPacket, _
        ByRef setting As ClassLR5000Info.LR5000Settings, _
        ByRef recDataInfo As ClassLR5000Info.InfoLR5092RecData _
            ) As ClassCommManager.CommStatus

        Dim rtn As ClassCommManager.CommStatus = ClassCommManager.CommStatus.FORMAT_ERROR

        ' Unlike the other parsers, a missing packet is reported as COMM_OK, and setting and
        ' recDataInfo are left untouched.
        If packet Is Nothing Then
            Return ClassCommManager.CommStatus.COMM_OK
        End If

        ' The accepted sizes, 224 and 338 bytes, differ by 114 like the other paired sizes.
        If packet.ApplicationData.Length <> 224 And _
            packet.ApplicationData.Length <> 338 Then
            Return rtn
        End If

        ' The whole payload from offset 0 is handed over, and the converter's own status becomes
        ' this method's result.
        rtn = ClassLR5092.ConvRecSettingFile2Class( _
                    packet.ApplicationData, 0, _
                    setting, recDataInfo)

        Return rtn
    End Function
    ''' <summary>
    ''' LR5092の RECベース設定応答を解析する
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeLR5092_BaseSettingQuery( _
        ByVal packet As ClassLR5000Packet.ApplicationPacket, _
        ByRef comm_status As ClassCommManager.CommStatus) As Object

        Dim rtn As ClassCommManager.CommStatus = ClassCommManager.CommStatus.FORMAT_ERROR

        If packet Is Nothing Then
            comm_status = rtn
            Return Nothing
        End If

        If packet.ApplicationData.Length <> 5 Then
            comm_status = rtn
            Return Nothing
        End If

        Dim base As New ClassLR5000Info.LR5092BaseSetting
        ' The four bytes after the leading byte are decoded; once the length is 5, the status is
        ' COMM_OK.
        base.ImportPacket(packet.ApplicationData, 1)

        comm_status = ClassCommManager.CommStatus.COMM_OK
        Return base
    End Function

    ''' <summary>
    ''' ファクトインスペクションコマンド（前半・後半）の応答を解析する
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <param name="comm_status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AnalyzeLR5092_FactInspectionCommand( _
           ByVal packet As ClassLR5000Packet.ApplicationPacket, _
           ByRef comm_status As ClassCommManager.CommStatus) As Object
        '---応答確認---
        If packet.ApplicationData.Length <> 3 Then
            comm_status = ClassCommManager.CommStatus.FORMAT_ERROR
            Return False '通信に失敗
        End If

        ' Any nonzero result byte means the device rejected the command.
        If packet.ApplicationData(2) <> 0 Then
            '応答されたので失敗
            comm_status = ClassCommManager.CommStatus.RECEIVE_ERROR_STATUS
            Return False
        End If

        comm_status = ClassCommManager.CommStatus.COMM_OK
        Return True '通信に成功
    End Function

#End Region

#End Region
End Class
