' Builds the byte frames sent to LR5000 and LR5092 units, each returned as a ClassSendArgsLR5000
' carrying a command type and a SendOnly flag. Most builders fill a small array whose byte 0 is an
' LR5000Command code and pass it to makeNormalCommand. That function ORs a rolling 0-3 counter
' into byte 0 and puts a three-byte header in front, and the header's first byte depends on
' fLR5092. Device search, disconnect and acknowledge frames are built whole without that path.
' Settings writes split LR5000Settings into 18-byte sub-packets keyed by a sub-id in byte 1, and
' two delegate tables at the end list those builders in sub-id order. Text fields go through
' convString2Bytes, which encodes them as Shift_JIS and pads them with zeros.
Imports Brilavel.LR5000.Lib
Imports Brilavel.LR5000.Comm.ClassLR5000Packet

Module moduleMakePacket

#Region "DeviceSearch"

    ''' <summary> デバイスサーチ用の最大アドレス </summary>
    Public Const DS_BROADCAST_ADDRESS As UInt32 = &HFFFFFFFFUI

    ''' <summary> アドレスマスク </summary>
    Public Const DS_ADDRESS_MASK As UInt32 = &H3FFFFFFFUI

    ''' <summary>
    ''' デバイスサーチコマンドを作成する.
    ''' </summary>
    ''' <param name="source_address">DevicerSearchは, ""の時に返信され, また同時にターゲットの設定を行う. エラーなどユーザーのミスの時は1を渡すべし. (適当なマジックナンバーを入れてます)</param>
    ''' <returns></returns>
    Public Function MakeDeviceSearchCommand(ByVal source_address As UInt32) As Comm.ClassSendArgsLR5000
        ' Builds a 10-byte device search frame by hand rather than through makeNormalCommand, so
        ' it has no three-byte header and does not advance the shared rolling counter; the send
        ' object is created with room for 20 bytes.
        Dim send_packet As New ClassSendArgsLR5000(20)
        send_packet.CommandType = ClassLR5000Packet.enumCommandType.DeviceSearch_Command

        Dim tmp_packet(0 To 10 - 1) As Byte

        ' Bytes 0 and 1 are a fixed lead-in; bytes 2-5 hold the source address and bytes 6-9 the
        ' destination.
        tmp_packet(0) = &HFF
        tmp_packet(1) = &H93

        Dim source_byte(0 To 3) As Byte
        ' The mask keeps the low 30 bits and the OR then forces the top bit on, so the stored
        ' source always has bit 31 set and bit 30 clear; source_address 1 becomes &H80000001,
        ' which BitConverter lays out as 01 00 00 80 on a little-endian machine.
        source_address = source_address And DS_ADDRESS_MASK
        source_address = source_address Or &H80000000UI
        source_byte = BitConverter.GetBytes(source_address)
        Buffer.BlockCopy(source_byte, 0, tmp_packet, 2, 4)

        Dim destination_byte(0 To 3) As Byte
        ' The destination is the all-ones broadcast constant, so bytes 6-9 are FF FF FF FF
        ' whatever the source.
        destination_byte = BitConverter.GetBytes(DS_BROADCAST_ADDRESS)
        Buffer.BlockCopy(destination_byte, 0, tmp_packet, 6, 4)

        send_packet.SetSendData(tmp_packet, tmp_packet.Length)

        Return send_packet
    End Function

#End Region

#Region "Base Class"

    Public Function MakeDisconnectCommand(ByVal source_address As UInt32, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        ' Disconnect is two bytes: the same first byte makeNormalCommand uses in its header (&H51
        ' for LR5092, &H49 otherwise) followed by &H53, with no counter and no command byte.
        Dim packetImage As Byte() = {CByte(IIf(fLR5092, &H51, &H49)), &H53}
        Dim send_packet As New ClassSendArgsLR5000(packetImage.Length)
        send_packet.CommandType = Comm.ClassLR5000Packet.enumCommandType.Disconnect

        send_packet.SetSendData(packetImage, packetImage.Length)
        ' Marked send-only, unlike the acknowledge packet below, which keeps SendOnly False.
        send_packet.SendOnly = True
        Return send_packet
    End Function

    ''' <summary>
    ''' アクノレッジパケット作成.
    ''' ACKパケットは, 局番を発行して一回だけ使用するので, ACKの応答には1が常に返ってくる.
    ''' </summary>
    ''' <returns></returns>
    Public Function MakeAcknowledgePacket(Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000

        ' The acknowledge image is three bytes built directly, so it takes no rolling counter;
        ' only byte 0 differs between the branches, &H50 for LR5092 and &H48 otherwise, one less
        ' than the first header byte of a normal command.
        Dim packetImage As Byte() = New Byte(0 To 3 - 1) {}
        If fLR5092 = True Then
            packetImage(0) = &H50
            packetImage(1) = &H3 '&H3 = "0000 0011" (局番=00, ブリッジ識別=0, 再送=0, ACK=ON, )
            packetImage(2) = &H50
        Else
            packetImage(0) = &H48
            packetImage(1) = &H3 '&H3 = "0000 0011" (局番=00, ブリッジ識別=0, 再送=0, ACK=ON, )
            packetImage(2) = &H50
        End If

        Dim send_packet As New Comm.ClassSendArgsLR5000(packetImage.Length)
        send_packet.CommandType = Comm.ClassLR5000Packet.enumCommandType.Normal_Command
        send_packet.SetSendData(packetImage, packetImage.Length)
        ' SendOnly stays False, so this packet is marked as expecting a response.
        send_packet.SendOnly = False

        Return send_packet

    End Function

    ''' <summary>
    ''' 通常コマンド生成.
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Private Function makeNormalCommand(ByVal data As Byte(), ByVal fLR5092 As Boolean) As Comm.ClassSendArgsLR5000
        ' Static keeps this counter alive across all calls in the module, so every normal-command
        ' builder shares one sequence 0,1,2,3,0,...; two consecutive calls from different builders
        ' get consecutive numbers.
        Static a_number As Byte = 0

        ' The counter is ORed into the caller's array in place, merging with whatever the command
        ' byte already holds in its two low bits; the caller's array is changed, which is why
        ' builders pass a fresh array each time. For command &H20 with counter 2, byte 0 becomes
        ' &H22.
        data(0) = CByte(data(0) Or a_number)

        ' The increment comes after stamping, so the first command built carries 0; after 3 the
        ' counter wraps to 0 and stays inside two bits.
        a_number += 1
        If a_number > 3 Then a_number = 0

        Dim send_packet As New Comm.ClassSendArgsLR5000(data.Length)
        send_packet.CommandType = Comm.ClassLR5000Packet.enumCommandType.Normal_Command

        ' The full frame is three header bytes followed by the payload, so a 1-byte query becomes
        ' a 4-byte frame and an 18-byte settings sub-packet becomes 21 bytes.
        Dim FullPacket(0 To data.Length + 3 - 1) As Byte
        ' Header byte 0 selects the unit type: &H51 when fLR5092 is True, &H49 otherwise; bytes 1
        ' and 2 are the same for both.
        FullPacket(0) = CByte(IIf(fLR5092, &H51, &H49))
        FullPacket(1) = &H13 '&H13 = "0001 0011" (局番=00, ブリッジ識別=1, 再送=0, ACK=ON, )
        FullPacket(2) = &H80

        Buffer.BlockCopy(data, 0, FullPacket, 3, data.Length)

        ' The whole frame, header included, is handed to SetSendData; SendOnly is not touched
        ' here, and callers that need a particular value set it afterwards.
        send_packet.SetSendData(FullPacket, FullPacket.Length)

        Return send_packet
    End Function

#End Region

#Region "マニュファクチャー 工場調整コマンド"

    ''' <summary>
    ''' 工場調整モード設定コマンド作成
    ''' </summary>
    ''' <param name="mode"></param>
    ''' <returns></returns>
    Public Function MakeFactAdjustModeCommand(ByVal mode As Byte, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        ' Two bytes: command code, then the mode value.
        Dim tmp_packet(0 To 2 - 1) As Byte
        tmp_packet(0) = LR5000Command.FactAdjustModeCommand
        tmp_packet(1) = mode

        Dim send_packet As Comm.ClassSendArgsLR5000 = makeNormalCommand(tmp_packet, fLR5092)
        ' Mode 2 alone is marked send-only; for other modes SendOnly is left as makeNormalCommand
        ' produced it.
        If mode = 2 Then send_packet.SendOnly = True

        Return send_packet
    End Function

    ''' <summary>
    ''' 工場調整コマンド作成
    ''' </summary>
    ''' <param name="AdjustNumber"></param>
    ''' <param name="AdjustData"></param>
    ''' <returns></returns>
    Public Function MakeFactAdjustCommand(ByVal AdjustNumber As Byte, ByVal AdjustData As Object, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        ' Six bytes: command, adjustment number, then up to four value bytes at offsets 2-5.
        Dim tmp_packet(0 To 6 - 1) As Byte
        tmp_packet(0) = LR5000Command.FactAdjustCommand
        tmp_packet(1) = AdjustNumber

        Dim data(0 To 4 - 1) As Byte
        ' The boxed value's runtime type picks the encoding: Single and UInt32 give four bytes,
        ' UInt16 gives two and leaves offsets 4-5 zero, so UInt16 &H1234 becomes 34 12 00 00 on a
        ' little-endian machine; any other type, such as Integer, reaches the Throw, and Nothing
        ' fails at GetType before any branch.
        If AdjustData.GetType Is GetType(Single) Then
            data = BitConverter.GetBytes(CSng(AdjustData))
        ElseIf AdjustData.GetType Is GetType(UInt32) Then
            data = BitConverter.GetBytes(CUInt(AdjustData))
        ElseIf AdjustData.GetType Is GetType(UInt16) Then
            data = BitConverter.GetBytes(CUShort(AdjustData))
        Else
            Throw New SystemException '予期しないタイプ！！
        End If

        ' data.Length is used rather than 4 so the two-byte UInt16 result is copied without
        ' reading past its end.
        Buffer.BlockCopy(data, 0, tmp_packet, 2, data.Length)

        Dim send_packet As Comm.ClassSendArgsLR5000 = makeNormalCommand(tmp_packet, fLR5092)
        send_packet.SendOnly = False

        Return send_packet
    End Function

    ''' <summary>
    ''' 工場調整情報取得クエリ作成
    ''' </summary>
    ''' <returns></returns>
    Public Function MakeFactAdjustQuery(Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.FactAdjustQuery

        Dim send_packet As Comm.ClassSendArgsLR5000 = makeNormalCommand(tmp_packet, fLR5092)
        send_packet.SendOnly = False

        Return send_packet
    End Function

    ''' <summary>
    ''' バージョンアップモード設定コマンド
    ''' </summary>
    ''' <param name="mode"></param>
    ''' <returns></returns>
    Public Function MakeFactVersionupModeCommand(ByVal mode As Byte, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 2 - 1) As Byte
        tmp_packet(0) = LR5000Command.FactVersionupModeCommand
        tmp_packet(1) = mode

        Dim send_packet As Comm.ClassSendArgsLR5000 = makeNormalCommand(tmp_packet, fLR5092)
        If mode = 2 Then send_packet.SendOnly = True

        Return send_packet
    End Function

    ''' <summary>
    ''' ファームの転送用のコマンドを作成する.
    ''' </summary>
    ''' <param name="data"></param>
    ''' <param name="fSendBaseFirm"></param>
    ''' <returns></returns>
    Public Function MakeFactTransFirmwareCommand(ByVal data As Byte(), ByVal fSendBaseFirm As Boolean, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        ' The payload is shifted one byte right so byte 0 can hold the transfer command; the
        ' caller's data array is left untouched because makeNormalCommand stamps its counter into
        ' this new array.
        Dim send_data(0 To data.Length + 1 - 1) As Byte
        ' fSendBaseFirm chooses the second firmware-transfer code; otherwise the plain transfer
        ' code is used, and the rest of the frame is identical.
        If fSendBaseFirm Then
            send_data(0) = LR5000Command.FactFirmwareTransCommand2
        Else
            send_data(0) = LR5000Command.FactFirmwareTransCommand
        End If

        Buffer.BlockCopy(data, 0, send_data, 1, data.Length)

        Return makeNormalCommand(send_data, fLR5092)
    End Function

    '''<summary> ダミーデータ作成コマンド </summary>
    Public Function MakeFactMakeDummyData(Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim command(0 To 1 - 1) As Byte
        command(0) = LR5000Command.FactMakeDummyData
        Dim packet As Comm.ClassSendArgsLR5000 = makeNormalCommand(command, fLR5092)
        Return packet
    End Function

#Region "A/D変換器調整データ書込み"

    ''' <summary>
    ''' A/D変換器調整データ書込みコマンド.
    ''' </summary>
    ''' <param name="id">0～7の数字.</param>
    ''' <param name="data">128バイトのデータ</param>
    ''' <returns></returns>
    Public Function MakeFactAdjustWriteData(ByVal id As Byte, ByVal data As Byte(), Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000

        Dim er1 As Integer
        ' Any id above 7, or data that is not exactly 128 bytes, makes the method return Nothing
        ' instead of a packet, so callers must test the result before sending.
        If id >= 0 AndAlso id <= 7 Then er1 = 0 Else er1 = 1
        If er1 <> 0 Then Return Nothing
        If (data.Length <> 128) Then Return Nothing

        Dim tmp_packet(0 To 18 - 1) As Byte
        tmp_packet(0) = LR5000Command.FactAdjustWriteDataCommand
        tmp_packet(1) = id

        ' Each call sends one 16-byte slice of the 128-byte table chosen by id, so ids 0-7 cover
        ' it exactly; id 3 copies bytes 48-63 into packet offsets 2-17.
        Buffer.BlockCopy(data, id * 16, tmp_packet, 2, 16)

        Dim send_packet As Comm.ClassSendArgsLR5000 = makeNormalCommand(tmp_packet, fLR5092)

        Return send_packet
    End Function

#End Region

    Public Function MakeFactInspectionCommand(ByVal a_ID As Byte, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 2 - 1) As Byte
        ' The single-argument inspection uses a different command code for LR5092 than for LR5000,
        ' on top of the different header byte.
        If fLR5092 Then
            tmp_packet(0) = LR5000Command.Fact_LR5092InspectionCommand
        Else
            tmp_packet(0) = LR5000Command.FactInspectionCommand
        End If
        tmp_packet(1) = a_ID

        Dim send_packet As Comm.ClassSendArgsLR5000 = makeNormalCommand(tmp_packet, fLR5092)

        ' An ID of &HFF marks the packet send-only; any other ID marks it as expecting a reply.
        If a_ID = &HFF Then
            send_packet.SendOnly = True
        Else
            send_packet.SendOnly = False
        End If

        Return send_packet
    End Function

    ''' <summary>
    ''' This overload always uses the LR5000 inspection code, even when fLR5092 is True, adds a
    ''' segment number and an on/off byte after the ID, and leaves SendOnly as makeNormalCommand set
    ''' it.
    ''' </summary>
    Public Function MakeFactInspectionCommand(ByVal a_ID As Byte, ByVal a_SegmentNumber As Byte, ByVal a_ONOFF As Byte, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 4 - 1) As Byte
        tmp_packet(0) = LR5000Command.FactInspectionCommand
        tmp_packet(1) = a_ID
        tmp_packet(2) = a_SegmentNumber
        tmp_packet(3) = a_ONOFF

        Dim send_packet As Comm.ClassSendArgsLR5000 = makeNormalCommand(tmp_packet, fLR5092)

        Return send_packet
    End Function

    Public Function MakeFactReadMemoryQuery(ByVal a_startAddress As UInt32, ByVal a_readBytes As UInt32, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        ' Nine bytes: command, four-byte start address at offsets 1-4, four-byte count at offsets
        ' 5-8, both in BitConverter byte order.
        Dim tmp_packet(0 To 9 - 1) As Byte
        tmp_packet(0) = LR5000Command.FactReadMemory

        Dim address_byte() As Byte = BitConverter.GetBytes(a_startAddress)
        Buffer.BlockCopy(address_byte, 0, tmp_packet, 1, address_byte.Length)

        Dim bytes_byte() As Byte = BitConverter.GetBytes(a_readBytes)
        Buffer.BlockCopy(bytes_byte, 0, tmp_packet, 5, bytes_byte.Length)

        Dim send_packet As Comm.ClassSendArgsLR5000 = makeNormalCommand(tmp_packet, fLR5092)
        send_packet.SendOnly = False

        Return send_packet
    End Function

#End Region

#Region "DM operations"

    ''' <summary>
    ''' LR5000の全てのコマンドクエリパケットを作成する.
    ''' </summary>
    ''' <returns></returns>
    Public Function MakeLR5000SetAllQuery(Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.SettingAllQuery

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary>モジュールコメント設定コマンドを作る.</summary>
    ''' <param name="setting"></param>
    ''' <returns></returns>
    Public Function makeLR5000SetAll_ModuleComment1(ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        ' Module comment sub-ids 0, 1 and 2 each carry one slice of the same encoded comment, so
        ' all three are needed for the whole text to be written.
        Return makeLR5000SetAllCommand_SubModuleComment(0, setting, fLR5092)
    End Function

    Public Function makeLR5000SetAll_ModuleComment2(ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        Return makeLR5000SetAllCommand_SubModuleComment(1, setting, fLR5092)
    End Function

    Public Function makeLR5000SetAll_ModuleComment3(ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        Return makeLR5000SetAllCommand_SubModuleComment(2, setting, fLR5092)
    End Function

    ''' <summary>
    '''   LR5000Settingから, モジュールコメントのコマンドを作る.
    ''' </summary>
    ''' <param name="a_id"></param>
    ''' <param name="setting"></param>
    ''' <returns></returns>
    Private Function makeLR5000SetAllCommand_SubModuleComment(ByVal a_id As Byte, ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000

        ' The comment is laid out as three 16-byte lines, but only 16 + 16 + 10 = 42 bytes are
        ' ever sent.
        Const OneLine_size As Integer = 16
        Const LastPacket_size As Integer = 10 '最後のパケットのコメントサイズは"10"固定.

        ' convString2Bytes pads to at least 48 bytes, which keeps every slice below inside the
        ' array even for empty or short text; longer text is not cut there, and anything past byte
        ' 42 is never copied.
        Dim src_comment As Byte() = convString2Bytes(setting.ModuleComment, OneLine_size, 3)

        ' An 18-byte packet: command, sub-id, and 16 text bytes; for the last slice only 10 are
        ' filled and offsets 12-17 stay zero.
        Dim tmp_packet(0 To OneLine_size + 2 - 1) As Byte
        tmp_packet(0) = LR5000Command.SettingAllCommand
        tmp_packet(1) = a_id

        Dim start_index As Integer
        Dim length As Integer = OneLine_size
        ' The sub-id picks the slice: id 0 copies encoded bytes 0-15, id 1 bytes 16-31, id 2 bytes
        ' 32-41; any other id falls to the else branch, which copies the first 16 bytes since
        ' length keeps its initial value.
        Select Case a_id
            Case 0
                start_index = 0
                length = OneLine_size
            Case 1
                start_index = OneLine_size
                length = OneLine_size
            Case 2
                start_index = OneLine_size * 2
                length = LastPacket_size
            Case Else
                start_index = &H0
        End Select
        System.Buffer.BlockCopy(src_comment, start_index, tmp_packet, 2, length)

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary>
    '''   文字列をバイト列に変換する.
    '''   バイト数が満たなければ, 0を後にうめる.
    ''' </summary>
    ''' <param name="comment">文字列</param>
    ''' <param name="one_paket_bytes">バイト列のサイズのユニット. 全部のサイズは, (one_paket_bytes * packet_num)となる.</param>
    ''' <param name="packet_num">パケット数. </param>
    ''' <returns>バイト列</returns>
    Private Function convString2Bytes(ByVal comment As String, ByVal one_paket_bytes As Integer, ByVal packet_num As Integer) As Byte()

        '全部のサイズは, 16 * 3 = 48バイトとなる.(配列のカウントは47). 
        Dim full_size As Integer = one_paket_bytes * packet_num

        ' With one_paket_bytes 16 and packet_num 3, the target size is 48 bytes.
        Dim src_buf() As Byte
        Dim sjis As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        ' Null or empty text yields an all-zero buffer of the full size, so callers can slice it
        ' without checking its length.
        If String.IsNullOrEmpty(comment) Then
            ReDim src_buf(0 To full_size - 1)
        Else
            src_buf = sjis.GetBytes(comment) 'バイト配列に変換する.
            ' ReDim Preserve keeps the encoded bytes and zero-fills the tail; text whose encoding
            ' already reaches the full size or more is returned at its own length, so callers must
            ' bound what they copy.
            If src_buf.Length < full_size Then
                ReDim Preserve src_buf(0 To full_size - 1)
            End If
        End If

        sjis = Nothing

        Return src_buf

    End Function

    ''' <summary>その他データ(移すべき?)を書き込むコマンドを作る.</summary>
    ''' <returns></returns>
    Private Function makeLR5000SetAll_etcRecoedMode(ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        ' Sub-id 3 carries the recording-mode settings in offsets 2-6; offsets 7-17 are sent as
        ' zeros.
        Dim tmp_packet(0 To 18 - 1) As Byte
        tmp_packet(0) = LR5000Command.SettingAllCommand
        tmp_packet(1) = &H3

        With setting
            tmp_packet(2) = .Firm_RecordMode
            tmp_packet(3) = .Firm_RecordMemory
            tmp_packet(4) = .Firm_Interval
            tmp_packet(5) = .Firm_AutoDispOff
            tmp_packet(6) = .Firm_SaveTime
        End With

        Return makeNormalCommand(tmp_packet, fLR5092)

    End Function

    Private Function makeLR5000SetAll_etcStartMethod(ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        ' Sub-id 4 carries the start method: three one-byte flags at offsets 2-4, start time from
        ' 5, stop time from 9, and the start-command byte at 13; offsets 14-17 stay zero.
        Dim tmp_packet(0 To 18 - 1) As Byte
        tmp_packet(0) = LR5000Command.SettingAllCommand
        tmp_packet(1) = &H4

        With setting
            tmp_packet(2) = .Firm_RecordStartMethod
            tmp_packet(3) = .Firm_SaveStopTimeData
            tmp_packet(4) = .Firm_StopTimeEnabled

            Dim param() As Byte = New Byte(0 To 4 - 1) {}

            ' param.Length, not a fixed 4, is copied, so this layout holds only while each time
            ' value converts to four bytes.
            param = BitConverter.GetBytes(.RecStartTime)
            System.Buffer.BlockCopy(param, 0, tmp_packet, 5, param.Length)

            param = BitConverter.GetBytes(.RecStopTime)
            System.Buffer.BlockCopy(param, 0, tmp_packet, 9, param.Length)

            tmp_packet(13) = .Firm_RecordStartCommand
        End With
        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

#Region "CHUse等設定"

    ''' <summary>
    ''' CH設定コマンドを作る.(量程と使用/不使用 をまとめている.)
    ''' </summary>
    ''' <param name="ch"></param>
    ''' <param name="setting"></param>
    ''' <returns></returns>
    Public Function makeLR5000SetAll_CH_etcChUse(ByVal ch As Integer, ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 18 - 1) As Byte
        tmp_packet(0) = LR5000Command.SettingAllCommand
        ' Sub-id 6 goes to channel 0 and 6 + &H10 = 22 to any other ch value, so ch 1 and ch 5
        ' both address the second channel; all the per-channel builders below add &H10 by the same
        ' rule.
        tmp_packet(1) = CByte(6 + CByte(IIf(ch = 0, 0, &H10))) 'CH1:6,CH2:22

        Dim temp_chsetting As ClassLR5000Info.CHSetting
        If ch = 0 Then
            temp_chsetting = setting.CH1
        Else
            temp_chsetting = setting.CH2
        End If

        With temp_chsetting
            ' Offsets 2-4 hold the enabled flag, the ConvRangePC2Firm result and the
            ' ConvFirmFilterAndPreheat result; setADExpEtc then fills offsets 5-7.
            tmp_packet(2) = .Firm_Enabled

            tmp_packet(3) = setting.ConvRangePC2Firm(temp_chsetting)

            tmp_packet(4) = setting.ConvFirmFilterAndPreheat(temp_chsetting)

            setADExpEtc(tmp_packet, 5, setting.ModuleKind, temp_chsetting)

        End With

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary>
    ''' Writes three consecutive bytes from a_index: AD exponent, display decimal point and display
    ''' exponent, each narrowed to a byte by the Tool helpers.
    ''' </summary>
    Private Sub setADExpEtc(ByRef buf() As Byte, ByVal a_index As Integer, _
                             ByVal a_moduleKind As Integer, _
                             ByRef a_ch_setting As ClassLR5000Info.CHSetting)


        '量程情報を得るために, 一度初期化しないとならない.
        a_ch_setting.InitRangeSetting(a_moduleKind, a_ch_setting.Range)

        ' a_index + 2 must stay inside buf; called with 5 on an 18-byte packet, the writes land at
        ' offsets 5, 6 and 7.
        buf(a_index) = Tool.Sbyte2Byte(a_ch_setting.AD_Exp)
        buf(a_index + 1) = Tool.Integer2Byte(a_ch_setting.DispDP_Point)
        buf(a_index + 2) = Tool.Sbyte2Byte(a_ch_setting.DispExp)

    End Sub

#End Region

#Region "CHコメント設定"
    Public Function makeLR5000SetAll_CH_Comment1(ByVal ch As Integer, ByVal setting As ClassLR5000Info.LR5000Settings) As ClassSendArgsLR5000
        ' Channel comment slices use sub-ids 7, 8 and 9 for channel 0 and 23, 24 and 25 otherwise;
        ' these public wrappers always pass False, so the frames get the &H49 header.
        Return makeLR5000SetAll_Sub_CH_Comment(ch, 7, setting, False)
    End Function

    Public Function makeLR5000SetAll_CH_Comment2(ByVal ch As Integer, ByVal setting As ClassLR5000Info.LR5000Settings) As ClassSendArgsLR5000
        Return makeLR5000SetAll_Sub_CH_Comment(ch, 8, setting, False)
    End Function

    Public Function makeLR5000SetAll_CH_Comment3(ByVal ch As Integer, ByVal setting As ClassLR5000Info.LR5000Settings) As ClassSendArgsLR5000
        Return makeLR5000SetAll_Sub_CH_Comment(ch, 9, setting, False)
    End Function


    Private Function makeLR5000SetAll_Sub_CH_Comment(ByVal ch As Integer, ByVal a_id As Byte, ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000

        Const OneLine_size As Integer = 16
        Const LastPacket_size As Integer = 10 '最後のパケットのコメントサイズは"10"固定.


        ' The channel's comment is encoded to at least 48 bytes and sliced 16/16/10 exactly like
        ' the module comment, so 42 bytes reach the device per channel.
        Dim comment As String = CType(IIf(ch = 0, setting.CH1_Comment, setting.CH2_Comment), String)
        Dim src_comment() As Byte = convString2Bytes(comment, OneLine_size, 3)
        Dim tmp_packet(0 To OneLine_size + 2 - 1) As Byte
        tmp_packet(0) = LR5000Command.SettingAllCommand
        ' &H10 is added only to the byte written here; the Select below works on a_id itself, so
        ' a_id - 7 gives slice 0, 1 or 2 for either channel.
        tmp_packet(1) = CByte(a_id + CByte(IIf(ch = 0, 0, CByte(&H10))))

        Dim start_index As Integer
        Dim length As Integer = OneLine_size

        Select Case CInt(a_id - 7)
            Case 0
                start_index = 0
                length = OneLine_size
            Case 1
                start_index = OneLine_size
                length = OneLine_size
            Case 2
                start_index = OneLine_size * 2
                length = LastPacket_size
            Case Else
                start_index = &H0
        End Select
        System.Buffer.BlockCopy(src_comment, start_index, tmp_packet, 2, length)

        Return makeNormalCommand(tmp_packet, fLR5092)

    End Function

#End Region

#Region "スケーリング"
    Public Function makeLR5000SetAll_CH_Scaling1(ByVal ch As Integer, ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        Dim tmp_packet(0 To 18 - 1) As Byte
        tmp_packet(0) = LR5000Command.SettingAllCommand
        ' This yields 10 for ch 0 and 26 for any other channel.
        tmp_packet(1) = CByte(10 + CByte(IIf(ch = 0, 0, &H10))) 'CH1:6,CH2:22

        Dim param() As Byte = New Byte(0 To 4 - 1) {}

        Dim temp_chsetting As ClassLR5000Info.CHSetting
        temp_chsetting = CType(IIf(ch = 0, setting.CH1, setting.CH2), ClassLR5000Info.CHSetting)

        ' Four one-byte scaling flags at offsets 2-5, then A at 6-9 and B_abs at 10-13; exactly
        ' four bytes are taken from each GetBytes result, and offsets 14-17 stay zero.
        With temp_chsetting
            tmp_packet(2) = .Scaling.Firm_Enabled
            tmp_packet(3) = .Scaling.Firm_DpPoint
            tmp_packet(4) = .Scaling.Firm_Exp
            tmp_packet(5) = .Scaling.Firm_ImputMethod

            param = BitConverter.GetBytes(.Scaling.A)
            System.Buffer.BlockCopy(param, 0, tmp_packet, 6, 4)

            param = BitConverter.GetBytes(.Scaling.B_abs)
            System.Buffer.BlockCopy(param, 0, tmp_packet, 10, 4)

        End With

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    Public Function makeLR5000SetAll_CH_Scaling2(ByVal ch As Integer, ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        ' Sub-id 11 or 27 carries four four-byte values (source 1, destination 1, source 2,
        ' destination 2) at offsets 2, 6, 10 and 14, which fills the 18-byte packet exactly.
        Dim tmp_packet(0 To 18 - 1) As Byte
        Dim param() As Byte = New Byte(0 To 4 - 1) {}
        tmp_packet(0) = LR5000Command.SettingAllCommand
        tmp_packet(1) = CByte(11 + CByte(IIf(ch = 0, 0, &H10)))  'CH1:6,CH2:22

        Dim temp_chsetting As ClassLR5000Info.CHSetting
        temp_chsetting = CType(IIf(ch = 0, setting.CH1, setting.CH2), ClassLR5000Info.CHSetting)

        param = BitConverter.GetBytes(temp_chsetting.Scaling.SourceData1)
        System.Buffer.BlockCopy(param, 0, tmp_packet, 2, 4)

        param = BitConverter.GetBytes(temp_chsetting.Scaling.DestinationData1)
        System.Buffer.BlockCopy(param, 0, tmp_packet, 6, 4)

        param = BitConverter.GetBytes(temp_chsetting.Scaling.SourceData2)
        System.Buffer.BlockCopy(param, 0, tmp_packet, 10, 4)

        param = BitConverter.GetBytes(temp_chsetting.Scaling.DestinationData2)
        System.Buffer.BlockCopy(param, 0, tmp_packet, 14, 4)

        Return makeNormalCommand(tmp_packet, fLR5092)

    End Function

    ''' <summary>単位名称1を設定するコマンドを作成する.</summary>
    ''' <param name="setting"></param>
    ''' <returns></returns>
    Public Function makeLR5000SetAll_CH_strUnit1(ByVal ch As Integer, ByVal setting As ClassLR5000Info.LR5000Settings) As ClassSendArgsLR5000
        ' Unit names use sub-ids 12 and 13, or 28 and 29 for the second channel, always with the
        ' LR5000 header.
        Return makeLR5000SetAll_Sub_CH_strUnit(ch, 12, setting, False)
    End Function

    ''' <summary>単位名称2を設定するコマンドを作成する.</summary>
    ''' <param name="setting"></param>
    ''' <returns></returns>
    Public Function makeLR5000SetAll_CH_strUnit2(ByVal ch As Integer, ByVal setting As ClassLR5000Info.LR5000Settings) As ClassSendArgsLR5000
        Return makeLR5000SetAll_Sub_CH_strUnit(ch, 13, setting, False)
    End Function

    ''' <summary>
    '''  単位名称を設定するコマンドを作成する.
    ''' </summary>
    ''' <param name="ch"></param>
    ''' <param name="a_id"></param>
    ''' <param name="setting"></param>
    ''' <returns></returns>
    Private Function makeLR5000SetAll_Sub_CH_strUnit(ByVal ch As Integer, ByVal a_id As Byte, ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000

        ' The unit string is padded to 32 bytes, but only 22 are sent: slice 0 copies bytes 0-15,
        ' and slice 1 copies 22 - 16 = 6 bytes, 16-21, into offsets 2-7, leaving offsets 8-17
        ' zero.
        Dim Unit As String = CType(IIf(ch = 0, setting.CH1.Scaling.UnitString, setting.CH2.Scaling.UnitString), String)

        Dim OneLine_size As Integer = 16

        Dim src_comment() As Byte = convString2Bytes(Unit, OneLine_size, 2)

        Dim tmp_packet(0 To OneLine_size + 2 - 1) As Byte
        tmp_packet(0) = LR5000Command.SettingAllCommand
        tmp_packet(1) = CByte(a_id + CByte(IIf(ch = 0, 0, &H10)))

        Dim start_index As Integer
        Dim length As Integer = OneLine_size

        ' a_id - 12 selects the slice; any other id falls back to the first 16 bytes.
        Select Case CInt(a_id - 12)
            Case 0
                start_index = 0
                length = OneLine_size
            Case 1
                start_index = OneLine_size
                length = 22 - OneLine_size
            Case Else
                start_index = &H0
        End Select
        System.Buffer.BlockCopy(src_comment, start_index, tmp_packet, 2, length)

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

#End Region

#Region "アラームの設定"

    ''' <summary>
    '''   アラームの設定.
    ''' </summary>
    ''' <param name="ch"></param>
    ''' <param name="setting"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function makeLR5000SetAll_CH_etcAlarm(ByVal ch As Integer, ByVal setting As ClassLR5000Info.LR5000Settings, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        Dim tmp_packet(0 To 18 - 1) As Byte
        tmp_packet(0) = LR5000Command.SettingAllCommand
        ' This yields 14 for ch 0 and 30 for any other channel.
        tmp_packet(1) = CByte(14 + CByte(IIf(ch = 0, 0, &H10)))  'CH1:6,CH2:22

        ' CalcAlarmInternalData runs before any alarm field is read, so the bytes below reflect
        ' the setting as it stands after that call.
        setting.CalcAlarmInternalData()

        Dim temp_chsetting As ClassLR5000Info.CHSetting
        temp_chsetting = CType(IIf(ch = 0, setting.CH1, setting.CH2), ClassLR5000Info.CHSetting)


        With temp_chsetting
            tmp_packet(2) = .Alarm.Firm_Enabled
            tmp_packet(3) = .Alarm.Firm_EnabledHiLo
            tmp_packet(4) = .Alarm.Firm_Poler
            ' Output is forced True before Firm_Output is read, so when the alarm is enabled byte
            ' 5 no longer follows the stored Output value.
            If .Alarm.Enabled = True Then .Alarm.Output = True 'アラーム-出力-コメントメニューで, UIとは異なり, "ON/OFF＞に関わらず "PLot setting"になるから
            tmp_packet(5) = .Alarm.Firm_Output


            Dim param() As Byte
            ' Only the first two bytes of each AD value are copied, into offsets 6-7 and 8-9; the
            ' two Single limits then take offsets 10-13 and 14-17, filling the packet.
            param = BitConverter.GetBytes(.Alarm._LoADData)
            System.Buffer.BlockCopy(param, 0, tmp_packet, 6, 2)

            param = BitConverter.GetBytes(.Alarm._HiADData)
            System.Buffer.BlockCopy(param, 0, tmp_packet, 8, 2)

            Dim LoLimit As Single = .Firm_AlarmLoLimit
            Dim HiLimit As Single = .Firm_AlarmHiLimit

            param = New Byte(0 To 4 - 1) {}
            param = BitConverter.GetBytes(LoLimit)
            System.Buffer.BlockCopy(param, 0, tmp_packet, 10, 4)

            param = BitConverter.GetBytes(HiLimit)
            System.Buffer.BlockCopy(param, 0, tmp_packet, 14, 4)
        End With

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

#End Region

    ''' <summary>
    '''   スペシャルコマンド22:ラージインプットの終了コマンド.
    ''' </summary>
    ''' <returns></returns>
    Public Function MakeLR5000SetAll_End(Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        ' The end frame is command &H20 with a trailing &HFF; the rolling counter is ORed into
        ' &H20 like any other command, and a new array literal is built on each call, so the
        ' stamping never builds up across calls.
        Dim packetImage As Byte() = {&H20, &HFF}
        Return makeNormalCommand(packetImage, fLR5092)
    End Function

    '''<summary> ３．２５．２．３　測定データ（リアルタイム測定）取得クエリ </summary>
    Public Function MakeLR5000MoniQuery(Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.MonitorQuery

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary>リアルタイム測定. 測定データ取得クエリ.</summary>
    ''' <returns></returns>
    Public Function MakeLR5000MeasQuery(Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.MeasQuery

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary>時刻設定コマンドを作る.</summary>
    ''' <param name="new_time"></param>
    ''' <returns></returns>
    Public Function MakeLR5000TimeCommand(ByVal new_time As Date, Optional ByVal fLR5092 As Boolean = False, Optional ByVal fSendToLR5092 As Boolean = False) As ClassSendArgsLR5000
        Dim tmp_packet(0 To 5 - 1) As Byte
        tmp_packet(0) = LR5000Command.TimeCommand

        ' Date.MinValue, the value of an unset Date, is taken as a request for the current local
        ' time.
        If new_time = Date.MinValue Then
            new_time = Now
        End If
        Dim time As UInt32 = Tool.To2300Time(new_time)

        ' 一秒遅らせた方が良い.
        If Not fSendToLR5092 Then
            time += 1UI
        End If

        Dim time_byte() As Byte
        time_byte = BitConverter.GetBytes(time)
        ' The converted time fills offsets 1-4 after the command byte, five bytes in all.
        Buffer.BlockCopy(time_byte, 0, tmp_packet, 1, time_byte.Length)
        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary>LR5000の現在時刻を取得する.</summary>
    ''' <returns></returns>
    Public Function MakeLR5000TimeQuery(Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.TimeQuery

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    Public Function MakeLR5000IDNQuery(Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.IDNQuery

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    Public Function MakeLR5000StatusQuery(Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.StatusQuery

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary> バッテリ信号値クエリ </summary>
    Public Function MakeLR5000BatteryQuery(Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.BatteryQuery

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    Public Function MakeLR5000RecordStartCommand(Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.RecordStartCommand
        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    Public Function MakeLR5000RecordStopCommand(Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.RecordStopCommand
        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    Public Function MakeLR5000DataClearCommand(Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.ClearRecoadDataCommand
        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary>ユーザー(IR)から取得したデータの情報を得るコマンドを作成する.</summary>
    ''' <param name="a_bank"></param>
    ''' <returns></returns>
    Public Function MakeLR5000RecordInfoQuery(ByVal a_bank As Byte, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        ' Two bytes: command and bank number.
        Dim tmp_packet(0 To 2 - 1) As Byte
        tmp_packet(0) = LR5000Command.RecordInfoQuery
        tmp_packet(1) = a_bank
        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary> ２８．７．２．３　記録設定クエリ（全項目） </summary>
    Public Function MakeLR5000RecordSettingQuery(ByVal a_recID As Byte, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        Dim tmp_packet(0 To 2 - 1) As Byte
        tmp_packet(0) = LR5000Command.RecordSettingQuery
        tmp_packet(1) = a_recID
        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary> ２８．７．２．１　記録（収集）設定コマンド（全設定） </summary>
    Public Function MakeLR5000SetCollectIDCommand(ByVal a_recID As Byte, ByVal a_CollectID As UInt32, ByVal a_lastTime As UInt32, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        ' Ten bytes: command, record ID, collect ID at offsets 2-5 and last time at offsets 6-9.
        Dim tmp_packet(0 To 10 - 1) As Byte
        tmp_packet(0) = LR5000Command.SetCollectedLastTime
        tmp_packet(1) = a_recID
        Dim data() As Byte = BitConverter.GetBytes(a_CollectID)
        Buffer.BlockCopy(data, 0, tmp_packet, 2, data.Length)
        data = BitConverter.GetBytes(a_lastTime)
        Buffer.BlockCopy(data, 0, tmp_packet, 6, data.Length)

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

    ''' <summary>リセットコマンド</summary>
    ''' <returns></returns>
    Public Function MakeLR5000ResetCommand(Optional ByVal fLR5092 As Boolean = False) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.ResetCommand
        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function

#Region "Record Data"

    ''' <summary> ２８．１４．２．３　記録データ取得クエリ（ID指定）</summary>
    Public Function MakeLR5000RecDataQuery(ByVal a_recID As Byte, ByVal start_time As Date, ByVal end_time As Date, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        ' Both dates go through Tool.To2300Time and the UInt32 overload builds the frame, so only
        ' one normal command and one counter step result.
        Dim start As UInt32 = Tool.To2300Time(start_time)
        Dim last As UInt32 = Tool.To2300Time(end_time)
        Return MakeLR5000RecDataQuery(a_recID, start, last, fLR5092)

    End Function

    ''' <summary> ２８．１４．２．３　記録データ取得クエリ（ID指定）</summary>
    Public Function MakeLR5000RecDataQuery(ByVal a_recID As Byte, ByVal start_time As UInt32, ByVal end_time As UInt32, Optional ByVal fLR5092 As Boolean = False) As ClassSendArgsLR5000
        ' Ten bytes: command, record ID, start time at offsets 2-5, end time at offsets 6-9.
        Dim tmp_packet(0 To 10 - 1) As Byte
        tmp_packet(0) = LR5000Command.RecordDataQuery
        tmp_packet(1) = a_recID

        Dim start() As Byte = BitConverter.GetBytes(start_time)
        Buffer.BlockCopy(start, 0, tmp_packet, 2, start.Length)

        Dim lastTime() As Byte = BitConverter.GetBytes(end_time)
        Buffer.BlockCopy(lastTime, 0, tmp_packet, 6, lastTime.Length)

        Return makeNormalCommand(tmp_packet, fLR5092)
    End Function
#End Region

    ''' <summary>LR5021データ取得クエリ 工場調整モード</summary>
    ''' <returns></returns>
    Public Function MakeLR5000FactLR5021DataQuery() As ClassSendArgsLR5000

        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5021DataQuery
        ' Always built with the LR5000 header, since False is passed regardless of the attached
        ' unit.
        Return makeNormalCommand(tmp_packet, False)
    End Function

#End Region

#Region "LR5092用アプリケーション基本設定"

    ''' <summary> LR5092→LR5000にコマンドを送る. ステータス要求コマンド </summary>
    Public Function MakeLR5092_LR5000StatusQuery() As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_LR5000StatusQuery
        ' All the builders in this region pass True, so these frames always start with &H51.
        Return makeNormalCommand(tmp_packet, True)
    End Function

    ''' <summary> LR5000全設定更新 書込コマンド 本体とインスペクションデータを取得する. </summary>
    ''' <param name="a_setting"></param>
    ''' <returns></returns>
    Public Function MakeLR5092_LR5000SettingCommand(ByRef a_number As Byte, ByVal a_setting As ClassLR5000Info.LR5000Settings) As Comm.ClassSendArgsLR5000
        Dim tmp_bytes() As Byte = New Byte() {}
        ' ConvLR5000Settings2Bytes fills tmp_bytes through its ByRef argument; on any status other
        ' than COMM_OK an empty ClassSendArgsLR5000 comes back and the rolling counter is not
        ' advanced.
        Dim res As Comm.ClassCommManager.CommStatus = Comm.ClassLR5092.ConvLR5000Settings2Bytes(a_setting, tmp_bytes)
        If res <> ClassCommManager.CommStatus.COMM_OK Then
            Return New Comm.ClassSendArgsLR5000
        End If

        ' Command, slot number, then the serialized settings, so the frame length follows
        ' tmp_bytes.
        Dim tmp_packet(0 To tmp_bytes.Length + 2 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_LR5000SettingCommand
        tmp_packet(1) = a_number
        Buffer.BlockCopy(tmp_bytes, 0, tmp_packet, 2, tmp_bytes.Length)

        Return makeNormalCommand(tmp_packet, True)
    End Function

    ''' <summary> LR5000全設定更新 削除コマンド </summary>
    ''' <returns></returns>
    Public Function MakeLR5092_DeleteLR5000SettingCommand(ByVal a_number As Byte) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 2 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_LR5000SettingClearCommand
        tmp_packet(1) = a_number
        Return makeNormalCommand(tmp_packet, True)

    End Function

    ''' <summary> LR5092→LR5000全設定更新取得 取得することによって,設定を更新する. </summary>
    ''' <param name="a_number"></param>
    ''' <returns></returns>
    Public Function MakeLR5092_LR5000SettingQuery(ByVal a_number As Byte) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 2 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_LR5000SettingQuery
        tmp_packet(1) = a_number
        Return makeNormalCommand(tmp_packet, True)
    End Function

    ''' <summary> SD情報コマンド </summary>
    Public Function MakeLR5092_SDStatusQuery() As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_SD_IDNQuery
        Return makeNormalCommand(tmp_packet, True)
    End Function


    ''' <summary> モジュールに記載する名称の設定(39 × 1行) </summary>
    ''' <param name="a_comment"></param>
    ''' <returns></returns>
    Public Function MakeLR5092_ModuleCommentCommand(ByVal a_comment As String) As ClassSendArgsLR5000
        ' The command byte is followed by 42 bytes of Shift_JIS text, 43 in all; the copy length
        ' comes from the packet size, so longer text is cut at 42 bytes and shorter text is
        ' zero-padded by convString2Bytes.
        Const OneLine_size As Integer = 42   '39行分 nullがある.
        Dim src_comment() As Byte = convString2Bytes(a_comment, OneLine_size, 1)

        Dim tmp_packet(0 To OneLine_size + 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_ModuleCommentCommand
        Buffer.BlockCopy(src_comment, 0, tmp_packet, 1, tmp_packet.Length - 1)

        Return makeNormalCommand(tmp_packet, True)

    End Function

    ''' <summary> モジュールに記載する名称の取得. </summary>
    ''' <returns></returns>
    Public Function MakeLR5092_ModuleCommentQuery() As ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_ModuleCommentQuery
        Return makeNormalCommand(tmp_packet, True)
    End Function


    ''' <summary> IR端末に記録されたデータの情報取得する. </summary>
    ''' <param name="a_clsLR5092RecDataInfo"></param>
    ''' <returns></returns>
    Public Function MakeLR5092_RecDataInfoQuery(ByVal a_clsLR5092RecDataInfo As ClassLR5092.ClassLR5092_FirmRecDataInfo) As ClassSendArgsLR5000
        ' Twenty-one bytes: the command, then whatever Conv2Packet writes from offset 1, which
        ' leaves it 20 bytes.
        Dim tmp_packet(0 To 21 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_RecordInfoQuery
        a_clsLR5092RecDataInfo.Conv2Packet(tmp_packet, 1)

        Return makeNormalCommand(tmp_packet, True)
    End Function

    ''' <summary> IRの記録データ転送コマンド(ファイル作成) </summary>
    ''' <param name="a_clsLR5092RecDataInfo"></param>
    ''' <returns></returns>
    Public Function MakeLR5092_FileQuery(ByVal a_clsLR5092RecDataInfo As ClassLR5092.ClassLR5092_FirmRecDataInfo) As ClassSendArgsLR5000
        ' Same 21-byte layout as the info query, differing only in the command code.
        Dim tmp_packet(0 To 21 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_FileQuery
        a_clsLR5092RecDataInfo.Conv2Packet(tmp_packet, 1)
        Return makeNormalCommand(tmp_packet, True)
    End Function

    ''' <summary>IrDAタイムアウト長設定 設定</summary>
    ''' <param name="a_timeout_ms"></param>
    ''' <returns></returns>
    Public Function MakeLR5092_SetIrDATimeout_ms(ByVal a_timeout_ms As Integer) As Comm.ClassSendArgsLR5000
        Dim tmp_packet(0 To 5 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_SetIrDATimeOutCommand_ms
        ' An Integer always converts to four bytes, filling offsets 1-4.
        Dim calc() As Byte = BitConverter.GetBytes(a_timeout_ms)

        Buffer.BlockCopy(calc, 0, tmp_packet, 1, 4)

        Return makeNormalCommand(tmp_packet, True)
    End Function

    ''' <summary>LR5021記録形式選択</summary>
    ''' <param name="a_baseSetting"></param>
    ''' <returns></returns>
    Public Function MakeLR5092_BaseSettingCommand(ByVal a_baseSetting As ClassLR5000Info.LR5092BaseSetting) As ClassSendArgsLR5000
        ' Nine bytes: command, the fixed UInt32 13 at offsets 1-4, and four bytes of
        ' ConvPacketParameter at offsets 5-8.
        Dim tmp_packet(0 To 9 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_SettingCommand
        Dim parameter_byte_num As UInt32 = 13
        Dim num() As Byte = BitConverter.GetBytes(parameter_byte_num)
        Buffer.BlockCopy(num, 0, tmp_packet, 1, 4)

        num = BitConverter.GetBytes(a_baseSetting.ConvPacketParameter)
        Buffer.BlockCopy(num, 0, tmp_packet, 5, 4)

        Return makeNormalCommand(tmp_packet, True)

    End Function

    ''' <summary>LR5021記録形式選択取得</summary>
    ''' <returns></returns>
    Public Function MakeLR5092_BaseSettingQuery() As ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_SettingQuery
        Return makeNormalCommand(tmp_packet, True)
    End Function

    ''' <summary> LR5092がSDから取得できるすべてのデータを削除する </summary>
    Public Function MakeLR5092_ClearAllDataCommand() As ClassSendArgsLR5000
        Dim tmp_packet(0 To 1 - 1) As Byte
        tmp_packet(0) = LR5000Command.LR5092_ClearAllDataCommand
        Return makeNormalCommand(tmp_packet, True)
    End Function


#End Region

#Region "LR5092 Manufacture"

    ''' <summary>LR5092の固有ID(シリアル番号)を書き込む.</summary>
    ''' <returns></returns>
    Public Function MakeFact_LR5092_SerialNumberCommand(ByVal a_serialNumber As Integer, ByVal a_Japanese As Boolean) As ClassSendArgsLR5000
        ' Six bytes: command, the four-byte serial at offsets 1-4, and a language byte that is 0
        ' when a_Japanese is True and 1 otherwise.
        Dim tmp_packet(0 To 6 - 1) As Byte
        tmp_packet(0) = LR5000Command.Fact_LR5092SetSerialCommand
        Dim num() As Byte = BitConverter.GetBytes(a_serialNumber)
        Buffer.BlockCopy(num, 0, tmp_packet, 1, 4)
        tmp_packet(5) = CByte(IIf(a_Japanese, &H0, &H1))
        Return makeNormalCommand(tmp_packet, True)
    End Function

#End Region


    Public TableSetAllCommandFunction_Base As Delegate_MakeSetAllCommand() = _
    New Delegate_MakeSetAllCommand() {AddressOf makeLR5000SetAll_ModuleComment1, AddressOf makeLR5000SetAll_ModuleComment2, AddressOf makeLR5000SetAll_ModuleComment3, AddressOf makeLR5000SetAll_etcRecoedMode, _
                                      AddressOf makeLR5000SetAll_etcStartMethod}

    ''' <summary>
    ''' Index i builds sub-id 6 + i for channel 0, plus &amp;H10 otherwise: 0 channel use, 1-3
    ''' comments, 4-5 scaling, 6-7 unit names, 8 alarm; index 8 on the second channel gives 6 + 8 +
    ''' 16 = 30.
    ''' </summary>
    Public TableSetAllCommandFunction_CH As Delegate_MakeSetAllCommand_CH() = _
    New Delegate_MakeSetAllCommand_CH() {AddressOf makeLR5000SetAll_CH_etcChUse, AddressOf makeLR5000SetAll_CH_Comment1, AddressOf makeLR5000SetAll_CH_Comment2, AddressOf makeLR5000SetAll_CH_Comment3, _
                                         AddressOf makeLR5000SetAll_CH_Scaling1, AddressOf makeLR5000SetAll_CH_Scaling2, AddressOf makeLR5000SetAll_CH_strUnit1, AddressOf makeLR5000SetAll_CH_strUnit2, _
                                         AddressOf makeLR5000SetAll_CH_etcAlarm}

    ''' <summary>
    ''' Neither delegate signature has an LR5092 flag, so no such flag is passed when builders are
    ''' called through these tables.
    ''' </summary>
    Public Delegate Function Delegate_MakeSetAllCommand(ByVal setting As ClassLR5000Info.LR5000Settings) As ClassSendArgsLR5000

    Public Delegate Function Delegate_MakeSetAllCommand_CH(ByVal ch As Integer, ByVal setting As ClassLR5000Info.LR5000Settings) As ClassSendArgsLR5000

End Module
