' Describes one USB serial adapter, with its device number, serial number, description, link name,
' VID and PID, and works out which LR509x module is attached from those identifiers.
' ClassLR509xDevice keeps the state used to talk to an LR509x: the driver, the owning comm
' manager, logger information, receive-completion flags, device-search thread state and LR5092
' record-info state. Its properties are thin views over that state, so clsDriver and _LoggerInfo
' must be assigned before the properties that read through them are used.
Imports Brilavel.LR5000.Lib
Imports System.Threading

Partial Friend Class ClassLR5000CommManager

    Friend Class ClassInfoCP210x
        Implements ICloneable

        Public iDeviceNumber As Integer
        Public strSerialNumber As String
        Public strDescription As String
        Public strLinkName As String
        Public strVID As String
        Public strPID As String

        Public Sub New()
            ' -1 marks a device number that has not been assigned, and the empty strings keep the
            ' comparisons below from meeting Nothing.
            iDeviceNumber = -1
            strSerialNumber = ""
            strDescription = ""
            strLinkName = ""
            strVID = ""
            strPID = ""
        End Sub

        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' All fields are Integers or immutable Strings, so this shallow copy shares nothing
            ' that can change.
            Return Me.MemberwiseClone
        End Function

        Friend Const STR_VID_BRILAVEL As String = "108F"
        Friend Const STR_PID_LR5091 As String = "5091"
        Friend Const STR_PID_LR5092 As String = "5092"

        ''' <summary>
        ''' Newer adapters are recognised by VID and PID; older ones share an ID pair and are told
        ''' apart by the serial number.
        ''' </summary>
        Public Function ConvCP210x2LR509xKind() As Define.enumLR5000ModuleKind
            '旧LR5091 VID:10C4 プロダクトID:EA80 シリアル番号 10000番以降    
            '旧LR5092 VID:10C4 プロダクトID:EA80 シリアル番号 00→ゼロパディング "00yyyy"
            '新LR5091 VID:108F プロダクトID:5091 シリアル番号(自由)
            '新LR5092 VID:108F プロダクトID:5092 シリアル番号(自由)
            If String.Compare(strVID, STR_VID_BRILAVEL, True) = 0 Then
                ' VID and PID are compared case-insensitively, and a matching VID with an unknown
                ' PID falls through to the serial-number rule.
                If String.Compare(strPID, STR_PID_LR5091, True) = 0 Then
                    Return Define.enumLR5000ModuleKind.LR5091
                ElseIf String.Compare(strPID, STR_PID_LR5092, True) = 0 Then
                    Return Define.enumLR5000ModuleKind.LR5092
                End If
            End If
            ' CInt throws on a non-numeric serial. "010234" gives 10234 and maps to LR5091;
            ' "000150" gives 150 and maps to LR5092; "000050" gives 50 and maps to LR5091; exactly
            ' 10000 maps to LR5092.
            If CInt(strSerialNumber) > 10000 Then
                Return Define.enumLR5000ModuleKind.LR5091
            ElseIf CInt(strSerialNumber) > 100 Then
                '00から始まる場合100以降と解釈する、5記録データを取り込める前提
                Return Define.enumLR5000ModuleKind.LR5092
            Else
                Return Define.enumLR5000ModuleKind.LR5091
            End If
        End Function
    End Class

    ''' <summary>
    ''' LR509xと通信するために必要な機能をもつクラス
    ''' </summary>
    ''' <remarks></remarks>
    Partial Friend Class ClassLR509xDevice

#Region "@Member"
        Private clsDriver As ClassLR509xDriver
        Private clsLR5000Manager As ClassLR5000CommManager                  'クラスCommManager定義
        Private LastStatus As Integer

        Private _LR509xKind As Define.enumLR5000ModuleKind                  '機器の種類LR5000 LR5092
        Private _LoggerInfo As ClassLR5000Info.InfoLR5000Base              'ロガーの情報（データ取得時）
        ''' <summary>
        ''' Upper limit, in milliseconds, on polling for a reply before giving up.
        ''' </summary>
        Private Const DEFAULT_TIMEOUT_MS As Integer = 5000                  'デフォルトの受信ポーリング時の最大待ち時間 5000

        '受信用
        Private RecvObj As Object                                           '非同期受信完了時のObject
        ''' <summary>
        ''' Set when an asynchronous receive finishes; RecvObj holds the result.
        ''' </summary>
        Private iRecvCompleted As Integer                                   '受信完了フラグ
        Private _sourceAddress As UInt32                                    '応答を返すデバイス（Loggerなど）
        ''' <summary>
        ''' Kept so that an LR5091-01 can be recognised from the LR5092 firmware version.
        ''' </summary>
        Private _LR5092_FirmwareVersion As Integer                          'LR5091-01を認識するために、LR5092のファームウェアバージョンを記録させる

        '-------------------デバイスサーチ------------------
        Private commRequest_CommStatus As Byte

        Private RecvObjForDeviceSearch As Object                 '非同期受信完了時のObject
        Private iRecvCompletedForDeviceSearch As Integer         '受信完了フラグ

        ''' <summary>
        ''' 1 ms is 10,000 intervals of 100 ns, the unit used by TimeSpan and DateTime ticks.
        ''' </summary>
        Private Const msec2_100nsec As Long = 10 * 1000                    ' ミリ秒を100ナノ秒に換算
        Private threadDeviceSearchObj As System.Threading.Thread
        Private fThreadDeviceSearchEnd As Integer                           'デバイスサーチスレッド終了フラグ

        '---------LR509X---------

        '------------------------------------------------------------
        '           LR5092関連
        '------------------------------------------------------------
        Private lr5092RAM_RecordDataInfoList As List(Of ClassLR5092.ClassRecStartFolder)
        Private lr5092SD_RecordDataInfo As ClassLR5092.ClassRecordDataInfo                   'SD用の記録データ情報
        Private threadObj_RecvLR5092Info As Thread                          'FACスレッド
        Private fThreadEnd_RecvLR5092Info As Integer                        'FACスレッド終了
        Private callBackFunc_RecvLR5092Info As ClassCommManager.Delegate_CommCompleted
        Private isCancelFunc_RecvLR5092Info As ClassCommManager.Delegate_IsCancelFunction
        Private fGetFolderCount As Boolean
        Private fGetModuleFolderCount As Boolean
        Private LR5092RecDataInfoPacketList As List(Of ClassLR5000Packet.ApplicationPacket)
        Private LR5092RecDataInfoQueryStatus As ClassCommManager.CommStatus
        Private iLR5092InfoRecvCompleted As Integer                       '受信完了フラグ
#End Region

#Region "@Property"

        ''' <summary>
        ''' Reads and writes go through _LoggerInfo, so it must already refer to an object.
        ''' </summary>
        Friend Property LoggerSerialNumber() As Integer
            Get
                Return _LoggerInfo.SerialNumber
            End Get
            Set(ByVal value As Integer)
                _LoggerInfo.SerialNumber = value
            End Set
        End Property

        Friend ReadOnly Property LoggerInfo() As ClassLR5000Info.InfoLR5000Base
            Get
                Return _LoggerInfo
            End Get
        End Property

        Friend ReadOnly Property LR509xKind() As Define.enumLR5000ModuleKind
            Get
                Return _LR509xKind
            End Get
        End Property

        Friend ReadOnly Property DeviceInfo() As ClassInfoCP210x
            Get
                Return clsDeviceInfo
            End Get
        End Property
        Friend ReadOnly Property DeviceErrorOccurred As Boolean
            Get
                ' The driver signals an error with a nonzero counter rather than a Boolean.
                Return clsDriver.iDeviceErrorOccurred <> 0
            End Get
        End Property
        Private ReadOnly Property isLR5092 As Boolean
            Get
                Return _LR509xKind = Define.enumLR5000ModuleKind.LR5092
            End Get
        End Property

        Friend ReadOnly Property LR5092_FirmwareVersion() As Integer
            Get
                Return _LR5092_FirmwareVersion
            End Get
        End Property

        ''' <summary>
        ''' Passed straight through from the driver's write-and-read timing, in microseconds.
        ''' </summary>
        Public ReadOnly Property WriteReadTime_us() As Long
            Get
                Return clsDriver.WriteReadTime_us
            End Get
        End Property
#End Region


    End Class

End Class
