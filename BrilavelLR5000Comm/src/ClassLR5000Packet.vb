' Builds outgoing frames for a serial device link and decodes incoming ones. ClassLR5000Packet
' holds the command, record-ID and sub-command byte codes, the fixed-layout setting and adjustment
' records, and MakeSendPacket, which passes a payload to ClassSendArgsLR5000. That class writes a
' frame in this order: CE plus _BOF, the payload with each &H7D escaped, a two-byte check value,
' then CE plus _EOF. On receipt, ApplicationPacket takes bytes that begin at the A byte,
' classifies them from the A, C and S header bytes, and copies out the payload. The shared
' DeleteEscapeCode, IsCEBOF and IsCEEOF helpers let a caller find markers and undo escapes in a
' received stream.
#Region "Imports 宣言"

Imports Brilavel.LR5000
Imports System.Runtime.InteropServices
#End Region


Public Class ClassLR5000Packet

    ''' <summary>
    ''' Every value here has its low two bits clear, which NORMAL_COMMAND_MASK relies on. The
    ''' LR5092_ codes reuse LR5000 values; for example MonitorQuery and LR5092_LR5000SettingCommand
    ''' are both &amp;H30. The number alone therefore does not say which command is meant, and
    ''' Enum.ToString on such a value may return either name.
    ''' </summary>
    Public Enum LR5000Command As Byte       'Deviceに送る一般コマンド
        IDNQuery = &H0
        StatusQuery = &H4
        BatteryQuery = &HC

        TimeCommand = &H10
        TimeQuery = &H14
        SettingAllCommand = &H20
        SettingAllQuery = &H24

        MonitorQuery = &H30
        MeasQuery = &H34

        RecordStartCommand = &H40
        RecordStopCommand = &H44
        RecordInfoQuery = &H50
        RecordSettingQuery = &H54
        RecordDataQuery = &H58
        SetCollectedLastTime = &H5C


        FactInspectionCommand = &HC0
        FactReadMemory = &HC4
        FactMakeDummyData = &HCC
        ResetCommand = &HD0
        ClearRecoadDataCommand = &HD4
        LR5021DataQuery = &HD8

        'LR5092用コマンド 2014.02.20
        LR5092_LR5000SettingCommand = &H30
        LR5092_LR5000SettingQuery = &H34
        LR5092_SD_IDNQuery = &H8
        LR5092_LR5000StatusQuery = &HC
        LR5092_ModuleCommentCommand = &H20
        LR5092_ModuleCommentQuery = &H24
        LR5092_LR5000SettingClearCommand = &H3C
        LR5092_RecordInfoQuery = &H40
        LR5092_FileQuery = &H44
        LR5092_SettingCommand = &H80
        LR5092_SettingQuery = &H84
        LR5092_SetIrDATimeOutCommand = &H8C
        LR5092_SetIrDATimeOutCommand_ms = &H70       '2015.07.14 IrDATimeOutをms単位で指定
        LR5092_ClearAllDataCommand = &HD4
        Fact_LR5092FirmwareTrancCommand = &HE8
        Fact_LR5092InspectionCommand = &HC0
        Fact_LR5092SetSerialCommand = &HEC


        '調整用コマンド
        FactAdjustModeCommand = &HF0
        FactAdjustCommand = &HF8
        FactAdjustQuery = &HFC
        FactAdjustWriteDataCommand = &HF4


        'LR5092 工場出荷用コマンドの追加
        FactVersionupModeCommand = &HE0                         '05-22-2014
        FactFirmwareTransCommand = &HE4
        FactFirmwareTransCommand2 = &HE8

    End Enum

    ''' <summary>
    ''' Record IDs for a settings-all transfer. The ClassLR5000SetAllData_n classes below give the
    ''' 16-byte bodies for IDs 3, 4, 6, 10, 11 and 14.
    ''' </summary>
    Public Enum LR5000SetAllID As Byte
        'モジュールコメントデータ
        ModuleComment1 = &H0
        ModuleComment2 = &H1
        ModuleComment3 = &H2
        '  Alarm名称1～3
        'その他
        etcRecoedMode = &H3
        etcStartMethod = &H4
        'CH毎設定
        CH_etcChUse = &H6
        'CH毎コメント
        CH_Comment1 = &H7
        CH_Comment2 = &H8
        CH_Comment3 = &H9
        '  Wave名称1～3
        CH_Scaling1 = &HA
        CH_Scaling2 = &HB
        '単位等
        CH_strUnit1 = &HC
        CH_strUnit2 = &HD
        '次回設定用
        CH_etcAlarm = &HE
        SendEnd = &HFF
    End Enum

    Public Const LR5000SetAllID_CH2_Offset As Byte = 16
    ''' <summary>
    ''' Equals the marshalled size of ClassAdjustValue with Pack 1; the byte sum is given on that
    ''' class.
    ''' </summary>
    Public Const ADJUST_VALUE_SIZE As Integer = 128


    Private Class A_ControlAddress

        Public fCommand As Boolean

        Enum enumAddressKind
            NullAddress
            BRILAVEL_Address
            BroadcastAddress
        End Enum

        ''' <summary>
        ''' Only the top five bits decide. &amp;H00..&amp;H07 give NullAddress,
        ''' &amp;H80..&amp;H87 BRILAVEL_Address, and every other value BroadcastAddress.
        ''' </summary>
        Public Shared Function GetAddressKind(ByVal a As Byte) As enumAddressKind
            a = a And &HF8
            Select Case a
                Case &H0
                    Return enumAddressKind.NullAddress
                Case &H80
                    Return enumAddressKind.BRILAVEL_Address
                Case Else
                    Return enumAddressKind.BroadcastAddress
            End Select
        End Function


    End Class

    ''' <summary>
    ''' Clears the low two bits of a byte. None of the LR5000Command codes has those bits set, so
    ''' masking a code leaves it unchanged.
    ''' </summary>
    Private Const NORMAL_COMMAND_MASK As Byte = &HFC            '2014.04.28
    ''' <summary>
    ''' Positions of the A and C header bytes in the data given to ApplicationPacket. The S byte,
    ''' when present, follows at index 2.
    ''' </summary>
    Private Const INDEX_A As Integer = 0
    Private Const INDEX_C As Integer = 1

    Friend Enum NormalResponseKind As Byte
        OK = &H0
        NG = &H1
    End Enum
    ''' <summary>
    ''' Set by Analyze_NormalResponse for binary responses only, from bit &amp;H40 of the S byte.
    ''' </summary>
    Public Enum enumResponseKInd As Byte
        '2011.05.10 [S]
        OneOrLastFrame = 0                          'EOFがある場合とバイナリデータでも単体の場合
        ContinuousFrame = 1                         '連続データがある場合の処理区分
        '2011.05.10 [E]
    End Enum

    '2020.09.06
#Region "追加"
    ''' <summary>
    ''' With Pack 1 and fixed array lengths, the marshalled size is 2+2+2+4+4+64+32+16+2 = 128
    ''' bytes, which equals ADJUST_VALUE_SIZE. Field order and array lengths must not change while
    ''' the two are meant to match. The arrays are allocated at construction, so the string
    ''' properties work before any data is filled in.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Class ClassAdjustValue
        Public CheckSum As UInt16
        Public _CheckSum As UInt16
        Public ModuleKind As UInt16
        Public FilterValue As Single
        Public SerialNumber As UInt32
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=16)>
        Public AdjustValue() As Single = New Single(15) {}
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=16)>
        Public MonitorValue() As UInt16 = New UInt16(15) {}
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=8)>
        Public OffetValue() As UInt16 = New UInt16(7) {}
        Public reserve As UInt16


        ReadOnly Property strAdjustValues() As String
            Get
                ' A comma follows each of the 16 values, including the last. NaN is written out
                ' explicitly; other values use Single.ToString in the current culture.
                Dim s As String = ""
                For Each a As Single In Me.AdjustValue
                    If Single.IsNaN(a) Then
                        s = s & "NaN,"
                    Else
                        s = s & a.ToString & ","
                    End If
                Next
                Return s
            End Get
        End Property
        ReadOnly Property strMonitorValues() As String
            Get
                ' Same comma-terminated form as strAdjustValues, with 16 entries.
                Dim s As String = ""
                For Each a As UInt16 In Me.MonitorValue
                    s = s & a.ToString & ","
                Next
                Return s
            End Get
        End Property
        ReadOnly Property strOffset() As String
            Get
                ' Comma-terminated list of the 8 offset values.
                Dim s As String = ""
                For Each a As UInt16 In Me.OffetValue
                    s = s & a.ToString & ","
                Next
                Return s
            End Get
        End Property
    End Class

#End Region


#Region "Privateメンバ"

#End Region

#Region "インタフェースメソッド"

    '2020.09.05
#Region "追加"
    ''' <summary>
    ''' Sub-command bytes for the LR5000 inspection command. The contiguous range is
    ''' &amp;H00..&amp;H11; &amp;HFE and &amp;HFF sit apart from it.
    ''' </summary>
    Public Enum enumInspectionSubCommand As Byte
        Start = &H0
        ROM = &H1
        FlushROM = &H2
        LCD_Start1 = &H3
        LCD_Start2 = &H4
        LCD_End = &H5
        Key_Start = &H6
        Key_End = &H7
        V_Query = &H8
        Sensor_ON = &H9
        Sensor_OFF = &HA
        Magnet_Query = &HB
        PreHeat_Start = &HC
        PreHeat_Stop = &HD
        LCD_Segment = &HE
        Flush_Control = &HF
        Alarm_Start = &H10
        Alarm_Stop = &H11
        Invalid_Command = &HFE

        _End = &HFF
    End Enum

    '2014.06.02
    Public Enum enumLR5092InspectionSubCommand As Byte
        ''' <summary>
        ''' Sub-command bytes for the LR5092 inspection command. The contiguous range is
        ''' &amp;H00..&amp;H0B, with &amp;HFE and &amp;HFF apart from it.
        ''' </summary>
        LR5092_Start = &H0
        LR5092_ROM = &H1
        LR5092_FlashCheck = &H2
        LR5092_LCD_Black = &H3
        LR5092_LCD_White = &H4
        LR5092_LCD_Check = &H5
        LR5092_LCD_Normal = &H6
        LR5092_Key_Start = &H7
        LR5092_Key_Stop = &H8
        LR5092_SDCard = &H9
        LR5092_BackLight_ON = &HA
        LR5092_BackLight_OFF = &HB
        Invalid_Command = &HFE
        LR5092_End = &HFF
    End Enum


#End Region


    ''' <summary>
    ''' Stored only in ClassSendArgsLR5000.CommandType. The frame bytes built by SetSendData do not
    ''' depend on it.
    ''' </summary>
    Public Enum enumCommandType As Byte     '上位Protocolとのやりとり用Type
        DeviceSearch_Command = &H0
        DeviceSearch_Response = &H1
        Disconnect = &H2
        Normal_Command = &H3
        Normal_Response = &H4
        Binary_Command = &H5
        Binary_Response = &H6
        Fact_Command = &H7
        Fact_Response = &H8
        Invalid_Command = &H9
    End Enum

    ''' <summary>
    ''' Returns Nothing when data holds fewer than len bytes, so callers must check. Otherwise only
    ''' the first len bytes are framed. The buffer of (len+4)*2 bytes covers the worst case where
    ''' every payload and check byte is &amp;H7D: for len 3 that is 2 (start) + 6 + 4 + 2 (end) =
    ''' 14.
    ''' </summary>
    Friend Function MakeSendPacket(ByVal command_type As enumCommandType, ByVal data() As Byte, ByVal len As Integer, ByVal source_address As Integer) As ClassSendArgsLR5000
        If data.Length < len Then
            Return Nothing
        Else
            Dim args As New ClassSendArgsLR5000(len)
            args.CommandType = command_type
            args.SetSendData(data, len)
            Return args
        End If
    End Function

#Region "各レコードを表すクラス"
    ''' <summary>
    ''' GetBytes always returns 16 bytes: the five settings at 0..4 and zeros at 5..15. The dummy
    ''' array affects only the marshalled size, not GetBytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Class ClassLR5000SetAllData_3        '無線設定ID=3のレコードデータ
        Public RecordMode As Byte
        Public Onetime As Byte
        Public Interval As Byte
        Public AutoDispOff As Byte
        Public Preheat As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=11)>
        Public dummy() As Single = New Single(10) {}

        Public Function GetBytes() As Byte()
            Dim Bytes(15) As Byte
            Bytes(0) = RecordMode
            Bytes(1) = Onetime
            Bytes(2) = Interval
            Bytes(3) = AutoDispOff
            Bytes(4) = Preheat
            Return Bytes
        End Function
    End Class

    ''' <summary>
    ''' GetBytes layout: flags at 0..2, StartTime at 3..6, StopTime at 7..10 (both in BitConverter's
    ''' host byte order, little-endian on x86), SendAndRecordStart at 11, zeros at 12..15. The two
    ''' 32-bit values sit at unaligned offsets and are copied byte by byte.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Class ClassLR5000SetAllData_4        '無線設定ID=4のレコードデータ
        Public StartMethod As Byte
        Public SaveStopTimeData As Byte
        Public ReserveStopTime As Byte
        Public StartTime As UInt32
        Public StopTime As UInt32
        Public SendAndRecordStart As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=4)>
        Public dummy() As Single = New Single(3) {}

        Public Function GetBytes() As Byte()
            Dim Bytes(15) As Byte
            Bytes(0) = StartMethod
            Bytes(1) = SaveStopTimeData
            Bytes(2) = ReserveStopTime
            Dim dum() As Byte = BitConverter.GetBytes(StartTime)
            Array.Copy(dum, 0, Bytes, 3, 4)
            dum = BitConverter.GetBytes(StopTime)
            Array.Copy(dum, 0, Bytes, 7, 4)
            Bytes(11) = SendAndRecordStart
            Return Bytes
        End Function
    End Class

    ''' <summary>
    ''' GetBytes writes three bytes, then 13 zero bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Class ClassLR5000SetAllData_6
        Public CH_Use As Byte
        Public Range As Byte
        Public Filter As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=13)>
        Public dummy() As Single = New Single(12) {}

        Public Function GetBytes() As Byte()
            Dim Bytes(15) As Byte
            Bytes(0) = CH_Use
            Bytes(1) = Range
            Bytes(2) = Filter
            Return Bytes
        End Function

    End Class

    ''' <summary>
    ''' Seven one-byte fields fill 0..6, ScalingA fills 7..10 and ScalingB fills 11..14. Byte 15
    ''' stays zero.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Class ClassLR5000SetAllData_10       'IDが10のレコード定義
        Public AD_Exp As Byte
        Public DPPosition As Byte
        Public SubUnitExp As Byte
        Public Scaling As Byte
        Public ScalingDPPosition As Byte
        Public ScalingSubUnitExp As Byte
        Public ScalingInputMethod As Byte
        Public ScalingA As Single
        Public ScalingB As Single
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=2)>
        Public dummy() As Single = New Single(1) {}

        Public Function GetBytes() As Byte()
            Dim Bytes(15) As Byte
            Bytes(0) = AD_Exp
            Bytes(1) = DPPosition
            Bytes(2) = SubUnitExp
            Bytes(3) = Scaling
            Bytes(4) = ScalingDPPosition
            Bytes(5) = ScalingSubUnitExp
            Bytes(6) = ScalingInputMethod
            Dim dum() As Byte = BitConverter.GetBytes(ScalingA)
            Array.Copy(dum, 0, Bytes, 7, 4)
            dum = BitConverter.GetBytes(ScalingB)
            Array.Copy(dum, 0, Bytes, 11, 4)
            Return Bytes
        End Function

    End Class

    ''' <summary>
    ''' The four Singles fill the 16 bytes exactly: X1 at 0..3, Y1 at 4..7, X2 at 8..11, Y2 at
    ''' 12..15.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Class ClassLR5000SetAllData_11
        Public ScalingX1 As Single
        Public ScalingY1 As Single
        Public ScalingX2 As Single
        Public ScalingY2 As Single

        Public Function GetBytes() As Byte()
            Dim Bytes(15) As Byte
            Dim dum() As Byte = BitConverter.GetBytes(ScalingX1)
            Array.Copy(dum, 0, Bytes, 0, 4)
            dum = BitConverter.GetBytes(ScalingY1)
            Array.Copy(dum, 0, Bytes, 4, 4)
            dum = BitConverter.GetBytes(ScalingX2)
            Array.Copy(dum, 0, Bytes, 8, 4)
            dum = BitConverter.GetBytes(ScalingY2)
            Array.Copy(dum, 0, Bytes, 12, 4)
            Return Bytes
        End Function

    End Class
    ''' <summary>
    ''' Four flag bytes, then the Short AD limits at 4..5 and 6..7, then the Single input values at
    ''' 8..11 and 12..15. No padding byte is left over.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Class ClassLR5000SetAllData_14                           'ID=14(アラームデータ） BRILAVEL SCPI Version.1.3
        Public Alarm As Byte
        Public AlarmEnable As Byte
        Public AlarmPolar As Byte
        Public AlarmOutput As Byte
        Public AlarmLoADValue As Short          ' AD値
        Public AlarmHiADValue As Short          ' AD値
        Public AlarmLoInputValue As Single      ' 換算値
        Public AlarmHiInputValue As Single      ' 換算値

        Public Function GetBytes() As Byte()
            Dim Bytes(15) As Byte
            Bytes(0) = Alarm
            Bytes(1) = AlarmEnable
            Bytes(2) = AlarmPolar
            Bytes(3) = AlarmOutput
            Dim temp() As Byte = BitConverter.GetBytes(AlarmLoADValue)
            Array.Copy(temp, 0, Bytes, 4, 2)
            temp = BitConverter.GetBytes(AlarmHiADValue)
            Array.Copy(temp, 0, Bytes, 6, 2)
            temp = BitConverter.GetBytes(AlarmLoInputValue)
            Array.Copy(temp, 0, Bytes, 8, 4)
            temp = BitConverter.GetBytes(AlarmHiInputValue)
            Array.Copy(temp, 0, Bytes, 12, 4)
            Return Bytes
        End Function

    End Class

#End Region
#End Region

    ''' <summary>
    ''' Decodes one received frame passed to the constructor, starting at the A byte. Read
    ''' PacketKind first; the other fields only mean something for the kind found. DS_ addresses
    ''' apply to device search, ApplicationData to commands and responses, and SequentialNumber,
    ''' BinaryResponseKind and fNeedAckResponse to binary responses.
    ''' </summary>
    Friend Class ApplicationPacket
        Public Enum ConnectionAddressKind As Byte
            NULL_Address            'は、無通信状態
            LR5000                  '別のデバイス
            LR509x
            BroadCast               'ブロードキャストを表す
        End Enum
        ''' <summary>
        ''' Compared with the A byte after its lowest bit is cleared. So &amp;H49 and &amp;H48 both
        ''' map to LR5000, &amp;H51 and &amp;H50 to LR509x, and &amp;HFF and &amp;HFE to BroadCast.
        ''' </summary>
        Public Const CONNECT_ADDRESS_NULL As Byte = &H0       '無通信の場合のA Byte
        Public Const CONNECT_ADDRESS_LR5000 As Byte = &H48    '他のデバイスの場合のA Byte
        Public Const CONNECT_ADDRESS_LR509x As Byte = &H50    'LR509xの場合のA Byte
        Public Const CONNECT_ADDRESS_BROADCAST As Byte = &HFE  'Broadcastの場合のA Byte
        '#### アプリケーションが解析する通信データ ########################################
        Public ConnectionAddress As ConnectionAddressKind   '接続先アドレスが
        Public PacketKind As enumPacketKind
        Public ApplicationData() As Byte                    'アプリケーション用データ
        Public BinaryResponseKind As enumResponseKInd = enumResponseKInd.OneOrLastFrame       'ACK用のデータ
        Public SequentialNumber As Short                    '連続カウント
        ''' <summary>
        ''' Set only for a continuous binary response whose sequence number has reached &amp;HF.
        ''' </summary>
        Public fNeedAckResponse As Boolean                  '追加データ取得のためのACK要求
        '#### BRILAVEL_SCPIデータ #########################################
        Public A_byte As Byte
        Public C_byte As Byte
        Public S_byte As Byte
        '#### DeviceSearch用 ###########################################
        Public DS_SourceAddress As UInt32
        Public DS_DestinationAddress As UInt32

        Public Enum enumPacketKind      'packetの種類を表す
            DeviseSearchCommad          'デバイスサーチコマンド
            DeviceSearchResponse        'デバイスサーチレスポンス
            NormalCommand               '一般コマンド
            NormalCommandResponse       '一般コマンドのレスポンス
            BinaryCommand               'バイナリコマンド
            BinaryResponse              'バイナリレスポンス
            DisconnectCommand           '切断コマンド
            Acknowledge                 '追加データ取得のためのコマンド
            InvalidValue                '無効
        End Enum

        '*******************************************************************************************************
        Private Const A_NULL_ADDRESS As Byte = &H0

        ''' <summary>
        ''' Each odd A value marks a command and the even value one below it marks the matching
        ''' response. ConnectionAddress ignores this bit, but PacketKind decoding compares exact
        ''' values.
        ''' </summary>
        Private Const A_BRILAVEL_COMMAND As Byte = &H49
        Private Const A_BRILAVEL_RESPONSE As Byte = &H48

        Private Const A_LR5092_COMMAND As Byte = &H51
        Private Const A_LR5092_RESPONSE As Byte = &H50

        Private Const A_BROADCAST_COMMAND As Byte = &HFF            'BROADCASTの場合のコマンド
        Private Const A_BROADCAST_RESPONSE As Byte = &HFE           'BROADCASTの場合のレスポンス

        Private Const C_DEVICE_SEARCH_COMMAND As Byte = &H93        'DeviceSearchCommand
        Private Const C_DEVICE_SEARCH_RESPONSE As Byte = &H63      'DeviceSearchResponse
        Private Const C_NORMAL_COMMAND As Byte = &H13               '一般コマンド (Group Aが0x48)
        Private Const C_NORMAL_RESPONSE As Byte = &H3               'レスポンスの場合のC Byte
        Private Const C_DISCONNECT_COMMAND As Byte = &H53           '切断要求

        ''' <summary>
        ''' S_COMMAND selects a normal command or response whose payload starts after the S byte.
        ''' Any other S value is decoded as binary.
        ''' </summary>
        Private Const S_COMMAND As Byte = &H80                      'バイナリレスポンスの場合 (XXXXYYYYの XXXXが8)
        Private Const S_BINARY As Byte = &H40                       'コマンドデータが、バイナリの場合のS Byte
        Private Const S_ACK As Byte = &H50                          '追加データ要求

        ''' <summary>
        ''' Starts as InvalidValue with an empty payload, so a frame that matches no rule stays
        ''' invalid.
        ''' </summary>
        Public Sub New()
            fNeedAckResponse = False
            PacketKind = enumPacketKind.InvalidValue
            ReDim ApplicationData(-1)
        End Sub
        ''' <summary>
        ''' If analysis ends as InvalidValue, the payload is cleared again. ApplicationData is only
        ''' filled on the paths that also set PacketKind.
        ''' </summary>
        Public Sub New(ByVal data() As Byte, ByVal len As Integer)
            fNeedAckResponse = False
            PacketKind = enumPacketKind.InvalidValue
            ReDim ApplicationData(-1)
            AnalyzeApplicationPacket(data, len)
            If PacketKind = enumPacketKind.InvalidValue Then
                ReDim ApplicationData(-1)
            End If
        End Sub

        Private Sub AnalyzeApplicationPacket(ByVal data() As Byte, ByVal len As Integer)
            ' A frame shorter than the A and C bytes, or a len beyond the array, leaves the packet
            ' invalid.
            If len < 2 OrElse len > data.Length Then Exit Sub
            '###### 1バイト目の解析 A byte ###########################################
            Dim byte_a As Byte
            ' Clearing bit 0 folds command and response A bytes together: &H51 and &H50 both give
            ' &H50.
            byte_a = data(0) And &HFE           'D1を0にする
            Select Case byte_a
                Case CONNECT_ADDRESS_NULL '00が無通信
                    ConnectionAddress = ConnectionAddressKind.NULL_Address
                Case CONNECT_ADDRESS_LR5000
                    ConnectionAddress = ConnectionAddressKind.LR5000
                Case CONNECT_ADDRESS_LR509x
                    ConnectionAddress = ConnectionAddressKind.LR509x
                Case CONNECT_ADDRESS_BROADCAST
                    ConnectionAddress = ConnectionAddressKind.BroadCast
                Case Else
                    ' Exits before A_byte and C_byte are stored, so on a new instance they remain
                    ' zero.
                    Exit Sub            'その他はエラー
            End Select
            '&H48と&H50の場合を分ける'
            '####### 下位がA byteの解析　###########################################
            'Responseの場合は、A byteからはコマンド種別の判定はできないので
            'C Byteから判定する必要あり
            A_byte = data(INDEX_A)
            C_byte = data(INDEX_C)
            ' With only two bytes, S_byte keeps its default of zero. That matches neither
            ' S_COMMAND nor S_ACK, so a two-byte normal command is taken as binary.
            If len > 2 Then S_byte = data(2)

            '####### C byteの解析 ##################################################
            If A_byte = A_BRILAVEL_COMMAND And C_byte = C_DISCONNECT_COMMAND Then
                '######ユーザー切断要求
                PacketKind = enumPacketKind.DisconnectCommand
            Else
                'レスポンスはC byteのみ
                If A_byte = A_BRILAVEL_RESPONSE And C_byte = C_NORMAL_RESPONSE And S_byte = S_ACK Then
                    ' The ACK test runs before the normal-response branch. An ACK frame (A &H48, C
                    ' &H03, S &H50) would otherwise reach Analyze_NormalResponse and be decoded as
                    ' a binary response, since &H50 is not S_COMMAND.
                    PacketKind = enumPacketKind.Acknowledge
                Else         '
                    'コントロールアドレスとCで判定できない区分を判定する
                    If A_byte = A_BROADCAST_COMMAND And C_byte = C_DEVICE_SEARCH_COMMAND Then
                        ' Broadcast commands and responses both go to Analyze_DeviceSearch, which
                        ' tells them apart by the C byte.
                        Analyze_DeviceSearch(data, len)
                    ElseIf A_byte = A_BROADCAST_RESPONSE And C_byte = C_DEVICE_SEARCH_RESPONSE Then
                        Analyze_DeviceSearch(data, len)
                    Else
                        ' Normal commands are accepted with either command A byte, and responses
                        ' with either response A byte. Any other A/C pair falls through and stays
                        ' InvalidValue.
                        If (A_byte = A_BRILAVEL_COMMAND Or A_byte = A_LR5092_COMMAND) And C_byte = C_NORMAL_COMMAND Then
                            Analyze_NormalCommand(data, len)
                        ElseIf (A_byte = A_BRILAVEL_RESPONSE Or A_byte = A_LR5092_RESPONSE) And C_byte = C_NORMAL_RESPONSE Then
                            Analyze_NormalResponse(data, len)
                        End If
                    End If
                End If
            End If
        End Sub
        Private Sub Analyze_DeviceSearch(ByVal data() As Byte, ByVal len As Integer)

            ' A device search frame must be exactly 10 bytes: A, C, then two 4-byte addresses. Any
            ' other length leaves the packet invalid.
            If len <> 10 OrElse data.Length < 10 Then Exit Sub
            If data(INDEX_C) = C_DEVICE_SEARCH_COMMAND Then
                PacketKind = enumPacketKind.DeviseSearchCommad
            Else
                PacketKind = enumPacketKind.DeviceSearchResponse
            End If
            ' BitConverter reads each address in host byte order from offsets 2 and 6.
            DS_SourceAddress = BitConverter.ToUInt32(data, 2)
            ' The top two bits are cleared unless the value is all ones, which is kept whole. For
            ' example, &HC0000001 becomes &H00000001, while &HFFFFFFFF stays as it is.
            If DS_SourceAddress <> &HFFFFFFFFUI Then DS_SourceAddress = DS_SourceAddress And &H3FFFFFFFUI
            DS_DestinationAddress = BitConverter.ToUInt32(data, 6)
            If DS_DestinationAddress <> &HFFFFFFFFUI Then DS_DestinationAddress = DS_DestinationAddress And &H3FFFFFFFUI
        End Sub
        Private Sub Analyze_NormalCommand(ByVal data() As Byte, ByVal len As Integer)

            If len < 4 Then ReDim ApplicationData(-1)     'データのないコマンドの場合は無効

            If S_byte = S_COMMAND Then
                ' PacketKind is set before the copy, so a copy that throws leaves the kind in
                ' place with an empty payload.
                PacketKind = enumPacketKind.NormalCommand
            Else
                PacketKind = enumPacketKind.BinaryCommand
            End If
            Try
                Dim index As Integer
                ' With S_COMMAND the payload starts after A, C and S; otherwise the S position
                ' already belongs to the payload. For len 6, a normal command yields data(3..5) (3
                ' bytes) and a binary command yields data(2..5) (4 bytes). IIf returns Object,
                ' which is converted back to Integer here.
                index = IIf(S_byte = S_COMMAND, 3, 2)                           '(2013.12.13)
                ReDim ApplicationData(len - index - 1)
                Array.Copy(data, index, ApplicationData, 0, len - index)

            Catch ex As Exception
                ReDim ApplicationData(-1)
            End Try
        End Sub
        Private Sub Analyze_NormalResponse(ByVal data() As Byte, ByVal len As Integer)

            If len < 4 Then ReDim ApplicationData(-1)     'データのないコマンドの場合は無効


            If S_byte = S_COMMAND Then
                PacketKind = enumPacketKind.NormalCommandResponse
            Else
                PacketKind = enumPacketKind.BinaryResponse
            End If
            Try
                Dim index As Integer
                index = 3
                ' Responses always skip three header bytes, so the S byte is never part of the
                ' payload. For len 3 the ReDim bound is -1, giving an empty array.
                ReDim ApplicationData(len - index - 1)
                Array.Copy(data, index, ApplicationData, 0, len - index)

                If PacketKind <> enumPacketKind.BinaryResponse Then Exit Sub
                ' The low nibble is a frame counter from 0 to 15, and bit &H40 marks a single or
                ' last frame. S = &H4F gives sequence 15, last frame, no ACK. S = &H0F gives
                ' sequence 15 on a continuous frame, so fNeedAckResponse is set; earlier
                ' continuous frames leave it False.
                SequentialNumber = S_byte And &HF
                If (S_byte And &H40) = &H40 Then
                    BinaryResponseKind = enumResponseKInd.OneOrLastFrame
                Else
                    BinaryResponseKind = enumResponseKInd.ContinuousFrame
                    If SequentialNumber = &HF Then
                        fNeedAckResponse = True
                    End If
                End If

            Catch ex As Exception
                ReDim ApplicationData(-1)
            End Try
        End Sub

        Public ReadOnly Property isLR5092Response() As Boolean
            Get
                ' Compares the raw A byte, so only the response value &H50 counts; the command
                ' value &H51 returns False.
                Return A_byte = &H50
            End Get
        End Property
    End Class
End Class

''' <summary>
''' Holds one outgoing frame in SendData, with SendBytes as its used length. The buffer can be
''' larger than the frame, so only SendData(0) to SendData(SendBytes - 1) form the frame.
''' </summary>
Friend Class ClassSendArgsLR5000
    Private Const MAX_BUFFER_SIZE As Integer = 8192

    ''' <summary>
    ''' SetBOF and SetEOF write CE followed by _BOF or _EOF, and a payload &amp;H7D is sent as CE
    ''' then _CE. Because every escaped CE is followed by &amp;H5D, a CE followed by &amp;HE0 or
    ''' &amp;HE1 in a frame can only be a marker.
    ''' </summary>
    Private Const BOF As Byte = &HC0
    Private Const EOF As Byte = &HC1
    Private Const CE As Byte = &H7D

    Private Const _BOF As Byte = &HE0
    Private Const _EOF As Byte = &HE1
    Private Const _CE As Byte = &H5D

    Public CommandType As ClassLR5000Packet.enumCommandType
    Public SendData() As Byte           '送信データBuffer

    ''' <summary>
    ''' Next write position in SendData. SetBOF resets it to 2, and after SetEOF it equals the full
    ''' frame length.
    ''' </summary>
    Public SendBytes As UShort          '有効データバイト数

    Public SendOnly As Boolean          '短いコマンドの場合OKで送信完了
    Public RecvBufSize As Integer                                 '2015.08.20
    ''' <summary>
    ''' Unescaped copy of the payload given to SetSendData.
    ''' </summary>
    Public ApplicationData() As Byte

    Public Sub New()
        ' ReDim takes an upper bound, so this default buffer holds MAX_BUFFER_SIZE + 1 bytes.
        RecvBufSize = MAX_BUFFER_SIZE
        ReDim SendData(RecvBufSize)
    End Sub
    Public Sub New(ByVal len As Integer)
        RecvBufSize = MAX_BUFFER_SIZE
        ' Sized for the worst case: len payload bytes and two check bytes all escaped to two bytes
        ' each, plus the two 2-byte markers, giving (len+4)*2.
        ReDim SendData((len + 4) * 2 - 1)

    End Sub
    'データに基づきPacketの作成 Version 8,0 2009.05.11
    Public Sub SetSendData(ByVal data() As Byte, ByVal len As Integer)

        ' A len below 1 clears SendData, SendBytes and ApplicationData and writes no frame.
        ' Otherwise the steps must run in order: SetBOF resets SendBytes to 2, the payload is
        ' escaped after it, the check value follows, and SetEOF closes the frame. The check value
        ' comes from ClassCRC_CCITT.CalcFCS, seeded with &HFFFF, over the raw bytes before
        ' escaping.
        Dim CheckSum As UShort
        If len < 1 Then
            ReDim SendData(-1)
            SendBytes = 0
            ReDim ApplicationData(-1)
            Exit Sub
        Else
            ReDim ApplicationData(len - 1)
            Buffer.BlockCopy(data, 0, ApplicationData, 0, len)
        End If
        SetBOF()

        CheckSum = ClassCRC_CCITT.CalcFCS(data, 0, len, &HFFFF)

        For i As Integer = 0 To len - 1
            SendBytes = AddEscapeCode(data(i), SendData, SendBytes)
        Next
        SetFCS(CheckSum)
        SetEOF()
    End Sub
    Public Sub SetReceiveData(ByVal data() As Byte, ByVal len As UShort)     '

        ' Wraps data unchanged between the two markers, with no escaping and no check value, in an
        ' array of exactly len + 4 bytes. SetBOF sets SendBytes to 2, and adding len makes SetEOF
        ' write at index len + 2.
        ReDim SendData(4 + len - 1)
        SetBOF()
        Buffer.BlockCopy(data, 0, SendData, 2, len)
        SendBytes += len
        SetEOF()
    End Sub


    'エスケープコードを戻す
    '       入力：in_data; 変換前のデータ。
    '             start；　開始インデックス
    '       　　　len; 変換前のデータの長さ
    '       　出力：変換前のデータの中のStart ～lenまでの範囲で5Dをデーエスケープし、
    '               有効データ長を返す
    '               5Dが切れ目にあってデーエスケープできなくも最後までデータの長さに
    '               カウントするので返された長さの最後のバイトが５D になることがある
    '　　　　　 in_dataを上書きするので返されたサイズで有効なデータとして抽出しなければならない
    Friend Shared Function DeleteEscapeCode(ByVal in_data() As Byte, ByVal start As Integer, ByVal len As Integer) As Integer
        ' Reads and writes from index 0, compacting in place. Each CE followed by _CE becomes one
        ' CE and the read index skips the _CE; any other byte, including a CE followed by a marker
        ' byte, is copied unchanged. Example: 41 7D 5D 42 becomes 41 7D 42 and 3 is returned.
        ' Bytes past the returned count are stale.
        Dim out_index As Integer = 0

        For in_index As Integer = 0 To len - 1
            If (in_data(in_index) = CE) Then
                If (in_data(in_index + 1) = _CE) Then
                    ' Changing the For variable inside the loop makes the next pass skip the
                    ' consumed _CE byte.
                    in_index = in_index + 1
                    in_data(in_index) = CE    '&H5D -> &H7D
                End If
            End If
            in_data(out_index) = in_data(in_index)
            out_index = out_index + 1
        Next
        Return out_index

    End Function

    'Original　Ver 1.1 15.07.20
    Friend Shared Function IsCEBOF(ByVal data() As Byte) As Boolean
        ' Any exception, such as an array shorter than two bytes, is swallowed and gives False.
        Dim ret As Boolean = False       'データサイズ以上でも無限ループしない20101124

        Try
            If data(0) = CE And data(1) = BOF Then ret = True
        Catch ex As Exception

        End Try
        Return ret
    End Function

    'Original　Ver 1.1 15.07.01
    Friend Shared Function IsCE(ByVal data As Byte) As Boolean
        Return data = CE
    End Function
    'Original　Ver 1.1 15.07.01
    Friend Shared Function IsBOF(ByVal data As Byte) As Boolean
        ' IsBOF and IsEOF test only the byte that follows CE in a marker, so the caller must check
        ' the preceding CE separately, for example with IsCE.
        Return data = _BOF
    End Function
    'Original　Ver 1.1 15.07.01
    Friend Shared Function IsEOF(ByVal data As Byte) As Boolean
        Return data = _EOF
    End Function

    ''' <summary>
    ''' Scans data(start) through data(len - 2) for CE immediately followed by _EOF, and returns the
    ''' index of that CE or -1. Here len works as an end index, not a count. Example: 41 7D E1 with
    ''' start 0 and len 3 returns 1. An index past the array is swallowed and gives -1 unless a
    ''' match was found first.
    ''' </summary>
    Friend Shared Function IsCEEOF(ByVal data() As Byte, ByVal start As Integer, ByVal len As Integer) As Integer
        Dim idx As Integer

        Dim fdetect As Boolean = False
        Try
            For idx = start To len - 2
                If data(idx) = CE Then
                    If data(idx + 1) = _EOF Then
                        fdetect = True
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        Return IIf(fdetect, idx, -1)
    End Function

    Private Sub SetBOF()
        SendData(0) = CE
        SendData(1) = _BOF
        SendBytes = 2
    End Sub
    Private Sub SetFCS(ByVal fcs As UShort)
        ' The low byte goes first, then the high byte, each escaped like payload. For example,
        ' &H127D is written as 7D 5D 12.
        SendBytes = AddEscapeCode(fcs And &HFF, SendData, SendBytes)
        SendBytes = AddEscapeCode((fcs \ &H100) And &HFF, SendData, SendBytes)
    End Sub
    Private Sub SetEOF()
        ' Markers are written without escaping. Afterwards SendBytes is the full frame length to
        ' transmit.
        SendData(SendBytes) = CE
        SendData(SendBytes + 1) = _EOF
        SendBytes += 2
    End Sub
    'データをエスケープする
    '入力: in_data; Byte単位のデータを順に流し込む
    '      out_data; エスケープした後のデータを格納するBuffer.
    '                データ(&H7D was added by &H5D in_data) の場合は&H7D &H5Dに変えてbufferに格納される
    '         out_index; out_dataへ現在書き込んでいる位置を格納する
    '                    in_data すべてをout_dataに収めるためには 1.1倍の
    '                    サイズがあれば十分です
    '出力：　out_data : エスケープしたデータが追加される
    '      out_index() 次に書き込むINDEX番号
    Private Function AddEscapeCode(ByVal in_data As Byte, ByVal out_data() As Byte,
                              ByVal out_index As Integer) As UShort

        ' Only CE (&H7D) is escaped, into CE then _CE; every other value, including &HE0 and &HE1,
        ' is copied as is. The function returns the next write index, which must be passed into
        ' the next call. Each call can write two bytes, so the buffer must have room for that.
        If (in_data = CE) Then
            out_data(out_index) = CE
            out_index = out_index + 1
            out_data(out_index) = _CE
        Else
            out_data(out_index) = in_data
        End If
        out_index = out_index + 1
        Return out_index
    End Function

End Class
