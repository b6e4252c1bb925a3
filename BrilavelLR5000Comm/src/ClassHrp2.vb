' Loads a recording project described by an .hrp2 text file and the per-logger binary settings
' files kept beside it. The path constructor calls init(path), which parses the comma-separated
' .hrp2 file into a classHrp2Info holding one classLoggerInfo per logger. For each logger it then
' builds a settings file name from its serial number and record ID, reads that file through
' classHrp2ModuleIniFile and classMeasItemInfo, and copies the channel settings into the logger's
' MeasSettings and RecInfo. If any stage fails, the parameterless init() runs and the object is
' left empty: both paths and hrp2Info are Nothing.
Imports Brilavel.LR5000.Lib
Imports System.Text

Public Class ClassHrp2
    ''' <summary>HRP2ファイルフルパス</summary>
    ''' <remarks></remarks>
    Private hrp2FileNameFullPath As String

    ''' <summary>
    ''' Folder that holds the recording's data: the .hrp2 path without its extension. For example,
    ''' C:\data\rec.hrp2 gives C:\data\rec. The per-logger settings files are looked up below this
    ''' folder.
    ''' </summary>
    Private recordFolderFullPath As String

    ''' <summary>HRP2コンテナ</summary>
    ''' <remarks></remarks>
    Private hrp2Info As classHrp2Info

    ''' <summary>HRP2タイトル(HRP2_TITLE)</summary>
    ''' <remarks></remarks>
    Private HRP2_TITLE As String = "BRILAVEL Record Project File2"


#Region "シークエンスインデックス"
    ''' <summary>HRP2ヘッダーシークエンスインデックス</summary>
    ''' <remarks></remarks>
    Private Enum eHrp2Header
        TITLE = 0
        VERSION
        LOGGER_COUNT
        COUNT
    End Enum
    ''' <summary>HRP2データシークエンスインデックス</summary>
    ''' <remarks></remarks>
    Private Enum eHrp2LoggerInfo
        ''' <summary>シリアル番号</summary>
        ''' <remarks></remarks>
        SERIAL = 0
        ''' <summary>内部ID</summary>
        ''' <remarks>ロガー側で管理されているID</remarks>
        ID
        ''' <summary>計測ユニット種類</summary>
        ''' <remarks>計測モジュールに対応</remarks>
        MODULE_KIND
        ''' <summary>計測チャンネル数</summary>
        ''' <remarks></remarks>
        ITEM_COUNT
        ''' <summary>計測ユニットコメント</summary>
        ''' <remarks></remarks>
        MODULE_COMMENT
        ''' <summary>測定レコードID</summary>
        ''' <remarks></remarks>
        REC_ID
        ''' <summary>測定開始時刻</summary>
        ''' <remarks>整数時刻</remarks>
        START_TIME

        COUNT
    End Enum
#End Region

    Public Sub New()
        Call init()
    End Sub

    ''' <summary>コンストラクタ</summary>
    ''' <param name="hrp2_file_fullpath">Hrp2ファイルフルパス</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal hrp2_file_fullpath As String)
        ' Resets all state first, so that every early exit below leaves no leftover data from an
        ' earlier load.
        init()
        Try
            hrp2FileNameFullPath = hrp2_file_fullpath
            If hrp2_file_fullpath Is Nothing Then
                Exit Sub
            End If
            ' A Nothing path or a wrong extension returns with hrp2Info still Nothing. The file is
            ' not opened in either case.
            If Not IO.Path.GetExtension(hrp2_file_fullpath).Equals(".hrp2", StringComparison.CurrentCultureIgnoreCase) Then Exit Sub

            recordFolderFullPath = IO.Path.Combine(IO.Path.GetDirectoryName(hrp2_file_fullpath), IO.Path.GetFileNameWithoutExtension(hrp2_file_fullpath))
            ' init(path) checks the path again and recomputes the record folder from the full
            ' path. If any step fails, it clears both paths.
            init(hrp2FileNameFullPath)
        Catch ex As Exception
            ' A malformed path makes the Path methods throw. Clearing both fields keeps the object
            ' in the same empty state that init() produces.
            hrp2FileNameFullPath = Nothing
            recordFolderFullPath = Nothing
        End Try
    End Sub

    ''' <summary>初期化</summary>
    ''' <remarks></remarks>
    Private Sub init()
        hrp2FileNameFullPath = Nothing
        recordFolderFullPath = Nothing
        If Not hrp2Info Is Nothing _
            AndAlso Not hrp2Info.LoggerInfo Is Nothing Then
            ' Empties the old logger list before the reference is dropped. Any code still holding
            ' that list then sees it empty.
            hrp2Info.LoggerInfo.Clear()
        End If
        hrp2Info = Nothing
    End Sub

    ''' <summary>初期化</summary>
    ''' <param name="hrp_file_name_fullpath"></param>
    ''' <remarks></remarks>
    Private Sub init(ByVal hrp_file_name_fullpath As String)
        If Not IO.Path.GetExtension(hrp_file_name_fullpath).Equals(".hrp2", StringComparison.CurrentCultureIgnoreCase) Then
            init()
            Exit Sub
        End If
        If Not IO.File.Exists(hrp_file_name_fullpath) Then
            init()
            Exit Sub
        End If

        Me.hrp2FileNameFullPath = hrp_file_name_fullpath
        ' GetFullPath resolves a relative .hrp2 path, so the record folder is always absolute.
        Me.recordFolderFullPath = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(hrp_file_name_fullpath)), IO.Path.GetFileNameWithoutExtension(hrp_file_name_fullpath))

        hrp2Info = ReadHrp2(Me.hrp2FileNameFullPath)
        If hrp2Info Is Nothing Then
            init()
            Exit Sub
        End If
        ' A project with no loggers is treated as a failed load.
        If hrp2Info.LoggerInfo.Count = 0 Then
            init()
            Exit Sub
        End If

        '2300ファイルから情報を読み込む
        If Not readHrp2IniFile(Me.recordFolderFullPath, hrp2Info.LoggerInfo) Then
            init()
            Exit Sub
        End If

    End Sub

#Region "内部クラス"
    ''' <summary>HRP コンテナ</summary>
    ''' <remarks></remarks>
    Private Class classLoggerInfo
        ''' <summary>計測モジュール情報</summary>
        ''' <remarks></remarks>
        Friend MeasSettings As New ClassLR5000Info.LR5000Settings
        ''' <summary>レコード情報</summary>
        ''' <remarks></remarks>
        Friend RecInfo As New ClassLR5000Info.InfoRecBase


        ''' <summary>ロガー内部ID</summary>
        ''' <remarks></remarks>
        Friend ID As Integer

        ''' <summary>
        ''' Returns 0 while no module settings are present or the serial number is still 0, which
        ''' means no logger has been assigned yet. Otherwise it defers to MeasSettings.
        ''' </summary>
        Friend ReadOnly Property MeasItemCount As Integer
            Get
                If MeasSettings Is Nothing OrElse
                    MeasSettings.SerialNumber = 0 Then Return 0

                Return MeasSettings.MeasItemCount
            End Get
        End Property
        ''' <summary>計測アイテム数</summary>
        ''' <remarks></remarks>
        Friend ItemCount As Integer

        Friend Sub New()
        End Sub

        ''' <summary>計測モジュールのタイプファクトリー</summary>
        ''' <param name="module_kind"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function Init(ByVal module_kind As Integer) As Boolean
            Dim bRet As Boolean = False
            Try
                If Define.GetModuleName(module_kind) <> "" Then
                    MeasSettings.Init(module_kind)
                    bRet = True
                End If
            Catch ex As Exception

            End Try
            Return bRet
        End Function

    End Class

    ''' <summary>
    ''' Result of parsing the .hrp2 text file. Version starts at -1 until the header has been read.
    ''' </summary>
    Private Class classHrp2Info
        ''' <summary>バージョン情報</summary>
        ''' <remarks></remarks>
        Friend Version As Integer = -1

        ''' <summary>ロガー数</summary>
        ''' <remarks></remarks>
        Friend LoggerCount As Integer = 0

        ''' <summary>HRPファイル ロガー情報</summary>
        ''' <remarks></remarks>
        Friend LoggerInfo As New List(Of classLoggerInfo)

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Contents of one per-logger binary settings file: a fixed 78-byte header followed by one or
    ''' two 68-byte channel records. SerialNumber set to 0 serves as the "nothing loaded" marker
    ''' that conv2classLoggerInfo checks.
    ''' </summary>
    Private Class classHrp2ModuleIniFile
        ''' <summary>Hrp2ファイルバージョン</summary>
        ''' <remarks></remarks>
        Friend Version As Short

        ''' <summary>モデル名</summary>
        ''' <remarks></remarks>
        Friend ModelName As String

        ''' <summary>シリアルナンバー</summary>
        ''' <remarks></remarks>
        Friend SerialNumber As Integer

        ''' <summary>計測モジュールコメント</summary>
        ''' <remarks></remarks>
        Friend ModuleComment As String

        ''' <summary>初回データの整数時刻</summary>
        ''' <remarks></remarks>
        Friend FirstDate2300 As UInt32

        ''' <summary>最終データの整数時刻</summary>
        ''' <remarks></remarks>
        Friend LastDate2300 As UInt32

        ''' <summary>計測数</summary>
        ''' <remarks></remarks>
        Friend CHCount As UInt16

        ''' <summary>計測チャンネル情報</summary>
        ''' <remarks></remarks>
        Friend CHInfo As New List(Of classMeasItemInfo)

        Public Sub New()
            Call init()
        End Sub

        ''' <summary>初期化</summary>
        ''' <remarks></remarks>
        Private Sub init()
            SerialNumber = 0
            ' Puts the object back to "nothing loaded". A serial number of 0 makes
            ' conv2classLoggerInfo refuse to convert.
            If CHInfo Is Nothing Then CHInfo = New List(Of classMeasItemInfo)
            CHInfo.Clear()

        End Sub

        ''' <summary>ファイルから読み込む</summary>
        ''' <param name="br">読込ファイル</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ReadSetting(ByVal br As IO.BinaryReader) As Boolean
            Dim bRet As Boolean = False

            Try
                ' The layout is read from absolute offsets, so the stream is rewound to the start
                ' of the file first.
                br.BaseStream.Position = 0            'BOF
                Version = br.ReadInt16()              '+0
                ModelName = readStringN(br, 12)       '+2
                Dim SerialNumber = readStringN(br, 12) '+14
                ' The serial number is stored as 12 bytes of text. A non-numeric value makes CInt
                ' throw, and the read returns False.
                Me.SerialNumber = CInt(SerialNumber)
                ModuleComment = readStringN(br, 42)    '+26
                FirstDate2300 = br.ReadUInt32()       '+68
                LastDate2300 = br.ReadUInt32()        '+72
                CHCount = br.ReadUInt16()             '+76
                CHInfo.Clear()
                ' More than four channels means two channel records follow the header; otherwise
                ' there is one. For example, CHCount 6 reads two 68-byte records, and CHCount 2
                ' reads one.
                Dim Count As Integer = IIf(CHCount > 4, 2, 1)
                For pass As Integer = Count To 1 Step -1
                    Dim mi As New classMeasItemInfo
                    If mi.ReadSetting(br) = False Then
                        ' A truncated record discards every channel read so far. The empty list
                        ' then sends the code down the failure path below.
                        CHInfo.Clear()
                        Exit For
                    End If
                    CHInfo.Add(mi)
                Next
                If CHInfo.Count = 0 Then
                    'CH情報を読み込む事ができない場合はCH情報は不明
                    bRet = False
                    Call init()
                Else
                    bRet = True
                End If
            Catch ex As Exception
                bRet = False
            End Try
            Return bRet
        End Function

        ''' <summary>
        ''' Copies this file's settings into a logger. It returns False without touching the logger
        ''' when no file was loaded (serial number 0). A logger ends up with at most two enabled
        ''' channels.
        ''' </summary>
        Friend Function conv2classLoggerInfo(ByRef info As classLoggerInfo) As Boolean
            If SerialNumber = 0 Then Return False

            Dim bRet As Boolean = False
            Try
                With info.MeasSettings
                    .ModuleComment = ModuleComment
                    ' RecMode becomes 1 when more than two channel records are held, and 0
                    ' otherwise.
                    .RecMode = IIf(CHInfo.Count > 2, 1, 0)

                End With

                With info.RecInfo
                    .FirstDataTime = FirstDate2300
                    .LastDataTime = LastDate2300
                End With
                ' Both channels start disabled. Only channels that appear in CHInfo get enabled
                ' below.
                info.MeasSettings.CH1.Enabled = False
                info.MeasSettings.CH2.Enabled = False

                Dim bCH1first As Boolean = False
                Dim bCH2first As Boolean = False
                For Each item In CHInfo
                    Dim ch As ClassLR5000Info.CHSetting
                    If item.HardwareCH = 1 Then
                        ' When several records map to the same hardware channel, only the first
                        ' one is applied and the rest are skipped.
                        If bCH1first = True Then
                            Continue For
                        End If
                        bCH1first = True
                        ch = info.MeasSettings.CH1
                        info.MeasSettings.CH1_Comment = item.CHComment
                    Else
                        If bCH2first = True Then
                            Continue For
                        End If
                        bCH2first = True
                        ch = info.MeasSettings.CH2
                        info.MeasSettings.CH2_Comment = item.CHComment
                    End If
                    ' Resets the channel before applying values, so nothing from earlier settings
                    ' carries over.
                    ch.Init()
                    ch.Enabled = True
                    ch.DispDP_Point = item.DispDpPoint
                    ch.DispExp = item.DispExp
                    ch.UnitString = item.UnitString
                    If item.ScalingEnabled Then
                        ' With scaling on, the scaled display reuses the channel's own decimal
                        ' point, exponent and unit.
                        ch.Scaling.Enabeled = True
                        ch.Scaling.DpPoint = ch.DispDP_Point
                        ch.Scaling.Exp = ch.DispExp
                        ch.Scaling.UnitString = ch.UnitString
                    Else
                        ch.Scaling.Enabeled = False

                    End If
                    ' NaN in both limits means no alarm is set. If only one limit is NaN, the
                    ' alarm is still enabled and that NaN is stored as the limit.
                    If Single.IsNaN(item.AlarmHiLimit) AndAlso
                        Single.IsNaN(item.AlarmLoLimit) Then
                        ch.Alarm.Enabled = False
                    Else
                        ch.Alarm.Enabled = True
                        ch.Alarm.HiLimt = item.AlarmHiLimit
                        ch.Alarm.LoLimit = item.AlarmLoLimit
                    End If
                Next
                bRet = True
            Catch ex As Exception
                bRet = False
            End Try

            Return bRet
        End Function

    End Class

    ''' <summary>
    ''' One 68-byte channel record: six Int16 fields (12 bytes), a 22-byte unit text, two Single
    ''' limits (8 bytes), two Int16 fields (4 bytes) and a 22-byte comment.
    ''' </summary>
    Private Class classMeasItemInfo
        ''' <summary>IDに対応した項目番号</summary>
        ''' <remarks></remarks>
        Friend ItemNumber As Short

        ''' <summary>データサイズ</summary>
        ''' <remarks></remarks>
        Friend DataSize As Short

        ''' <summary>データフォーマット</summary>
        ''' <remarks></remarks>
        Friend DataFormat As Short

        ''' <summary>表示桁数</summary>
        ''' <remarks></remarks>
        Friend DispDigit As Short


        ''' <summary>表示小数点　有効桁数</summary>
        ''' <remarks>小数点の位置</remarks>
        Friend DispDpPoint As Short

        ''' <summary>表示指数値</summary>
        ''' <remarks></remarks>
        Friend DispExp As Short

        ''' <summary>単位文字</summary>
        ''' <remarks></remarks>
        Friend UnitString As String

        ''' <summary>アラームLo</summary>
        ''' <remarks></remarks>
        Friend AlarmLoLimit As Single

        ''' <summary>アラームHi</summary>
        ''' <remarks></remarks>
        Friend AlarmHiLimit As Single

        ''' <summary>スケーリングが有効かどうか (0:False,それ以外(0以外) True)</summary>
        ''' <remarks></remarks>
        Friend iScalingEnabled As Short

        Friend ReadOnly Property ScalingEnabled As Boolean
            Get
                Return iScalingEnabled <> 0
            End Get
        End Property

        ''' <summary>
        ''' Item numbers up to 4 belong to hardware channel 1, and all higher numbers belong to
        ''' channel 2. For example, item 3 maps to 1 and item 5 maps to 2.
        ''' </summary>
        Friend ReadOnly Property HardwareCH As Integer
            Get
                'ハードウエアCH = 1 or 2
                'Item番号から算出
                Return IIf(ItemNumber <= 4, 1, 2)
            End Get
        End Property

        ''' <summary>データ種類(0:アナログデータ1:アナログメモリオプション用データ)</summary>
        ''' <remarks></remarks>
        Friend DataKind As Short

        ''' <summary>計測チャンネルコメント</summary>
        ''' <remarks></remarks>
        Friend CHComment As String

        Public Sub New()
        End Sub

        ''' <summary>ファイルから読み込む</summary>
        ''' <param name="br">読み込むファイル</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ReadSetting(ByVal br As IO.BinaryReader) As Boolean
            Dim bRet As Boolean = False
            Try

                ItemNumber = br.ReadInt16
                DataSize = br.ReadInt16
                DataFormat = br.ReadInt16
                DispDigit = br.ReadInt16
                DispDpPoint = br.ReadInt16
                DispExp = br.ReadInt16
                UnitString = readStringN(br, 22)

                AlarmLoLimit = br.ReadSingle
                AlarmHiLimit = br.ReadSingle
                iScalingEnabled = br.ReadInt16

                DataKind = br.ReadInt16
                CHComment = readStringN(br, 22)

                bRet = True
            Catch ex As Exception
                bRet = False
            End Try
            Return bRet
        End Function

    End Class

    ''' <summary>HRPファイルから情報を読み込む</summary>
    ''' <param name="a_hrp2_filename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadHrp2(ByVal a_hrp2_filename As String) As classHrp2Info

        Dim mRet As New classHrp2Info
        Dim tf As Microsoft.VisualBasic.FileIO.TextFieldParser = Nothing
        Try
            ' The project file is decoded as Shift_JIS text and split on commas.
            tf = New Microsoft.VisualBasic.FileIO.TextFieldParser(a_hrp2_filename, Encoding.GetEncoding("shift_jis"))
            tf.TextFieldType = FileIO.FieldType.Delimited
            tf.SetDelimiters(",")

            Dim m_Fields As String() = tf.ReadFields
            ' The header line needs at least three fields: title, version and logger count.
            If m_Fields.GetUpperBound(0) < 2 Then
                mRet = Nothing
                Exit Function
            End If

            If Not String.Equals(m_Fields(0), HRP2_TITLE) Then
                mRet = Nothing
                Exit Function
            End If

            ' Non-numeric version or count fields make CInt throw. The Catch below then turns the
            ' whole result into Nothing.
            mRet.Version = CInt(m_Fields(1))
            mRet.LoggerCount = CInt(m_Fields(2))

            mRet.LoggerInfo.Clear()

            If mRet.LoggerCount < 1 Then
                mRet = Nothing
                Exit Function
            End If

            ' Reads exactly LoggerCount further lines, one per logger. Any extra lines after them
            ' are ignored.
            For cnt As Integer = 0 To mRet.LoggerCount - 1
                m_Fields = tf.ReadFields
                ' A logger line with fewer than seven fields invalidates the whole project.
                If m_Fields.GetUpperBound(0) < 6 Then
                    mRet = Nothing
                    Exit For
                End If

                Dim LoggerInfo As New classLoggerInfo

                If Not LoggerInfo.Init(CInt(m_Fields(eHrp2LoggerInfo.MODULE_KIND))) Then
                    ' initされるのは必須なのでここにエラー分岐するのはHRPファイル異常とみなす
                    mRet = Nothing
                    Exit For
                End If

                With LoggerInfo.MeasSettings
                    ' The string fields are assigned directly to the settings and record fields
                    ' and converted implicitly. A value that cannot be converted throws, and the
                    ' whole result becomes Nothing.
                    .SerialNumber = m_Fields(eHrp2LoggerInfo.SERIAL)
                    .ModuleComment = m_Fields(eHrp2LoggerInfo.MODULE_COMMENT)
                End With
                With LoggerInfo.RecInfo
                    .RecordID = m_Fields(eHrp2LoggerInfo.REC_ID)
                    .StartTime = m_Fields(eHrp2LoggerInfo.START_TIME)
                End With

                LoggerInfo.ID = m_Fields(eHrp2LoggerInfo.ID)
                LoggerInfo.ItemCount = m_Fields(eHrp2LoggerInfo.ITEM_COUNT)
                mRet.LoggerInfo.Add(LoggerInfo)

            Next
        Catch ex As Exception
            mRet = Nothing
        Finally
            ' The parser is closed on every path, including the early Exit Function returns inside
            ' the Try.
            If Not tf Is Nothing Then
                tf.Close()
                tf.Dispose()
            End If
        End Try
        Return mRet

    End Function

#End Region

    ''' <summary>
    ''' ロガー個体毎に保存されている情報を読み込む
    ''' </summary>
    ''' <param name="a_data_folder">ロガー情報を保存しているフォルダ</param>
    ''' <param name="a_logger_info">読込後に設定するクラスのコレクション</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' モジュールIni情報を読み込む
    ''' 読み込んだ情報はモジュールIni情報に格納
    ''' </remarks>
    Private Function readHrp2IniFile(ByVal a_data_folder As String, ByRef a_logger_info As List(Of classLoggerInfo)) As Boolean

        ' An empty list returns True. The constructor path never passes one, because init(path)
        ' rejects zero loggers beforehand.
        Dim bRet As Boolean = True
        For Each l As classLoggerInfo In a_logger_info
            Dim ini_file_name As String = makeIniFileName(a_data_folder, l.MeasSettings.SerialNumber, l.RecInfo.RecordID)
            If ini_file_name = "" Then
                bRet = False
                Exit For
            End If
            If Not IO.File.Exists(ini_file_name) Then
                bRet = False
                Exit For
            End If
            ' Processing stops at the first logger whose file cannot be read or converted. Loggers
            ' processed before it keep the values they were given.
            bRet = read_ini_sub(ini_file_name, l)
            If Not bRet Then
                Exit For
            End If

        Next
        Return bRet
    End Function

    ''' <summary>ファイル単位の読み込み処理</summary>
    ''' <param name="ini_file_name">ロガー個体毎の設定保存ファイル名</param>
    ''' <param name="a_logger_info">情報格納クラス</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function read_ini_sub(ByVal ini_file_name As String, ByRef a_logger_info As classLoggerInfo) As Boolean
        Dim bRet As Boolean = False
        Dim br As System.IO.BinaryReader = Nothing
        Dim si As classHrp2ModuleIniFile = Nothing
        Try
            ' The file is opened read-only with read sharing, so it can be read while another
            ' reader has it open.
            br = New IO.BinaryReader(New IO.FileStream(ini_file_name, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read))
            si = New classHrp2ModuleIniFile
            bRet = si.ReadSetting(br)
        Catch ex As Exception

        Finally
            ' Closing the reader also closes the underlying FileStream.
            If Not br Is Nothing Then br.Close()
        End Try

        If bRet = False Then
            read_ini_sub = bRet
            Exit Function
        End If

        ' Conversion runs only after a successful binary read, so si is never Nothing at this
        ' point.
        bRet = si.conv2classLoggerInfo(a_logger_info)
        Return bRet

    End Function

    ''' <summary>ロガー個体保存ファイル名の作成</summary>
    ''' <param name="a_data_folder">保存ファイルの格納フォルダ</param>
    ''' <param name="serial">ロガーシリアル番号</param>
    ''' <param name="recid">レコードID番号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function makeIniFileName(ByVal a_data_folder As String, ByVal serial As Integer, ByVal recid As Integer) As String
        Static module_ini_folder As String = "SET\Module\"
        Dim sRet As String = ""
        Try
            ' The serial number is padded to nine digits and the record ID to three. For example,
            ' serial 12345 with record 7 gives <record folder>\SET\Module\000012345_007.ini.
            Dim file_name As String = serial.ToString("#000000000") & "_" & recid.ToString("000") & ".ini"
            sRet = IO.Path.Combine(IO.Path.Combine(a_data_folder, module_ini_folder), file_name)
        Catch ex As Exception
            sRet = ""
        End Try
        Return sRet
    End Function

    ''' <summary>
    ''' Encoding used to decode the fixed-length text fields of the binary settings files.
    ''' </summary>
    Private Shared sjisEnc As Encoding = Encoding.GetEncoding("Shift_JIS")

    ''' <summary>Stringとして値を返す</summary>
    ''' <param name="br">Binary Reader</param>
    ''' <param name="Length">Length</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function readStringN(ByVal br As IO.BinaryReader, ByVal Length As Integer) As String
        Dim bytWork() As Byte = br.ReadBytes(Length)
        Dim pos As Integer
        ' When no zero byte is found, the loop ends with pos equal to the array length and every
        ' byte is decoded. For example, 12 bytes holding "AB" followed by zeros stop at pos 2 and
        ' give "AB".
        For pos = 0 To bytWork.GetUpperBound(0)
            If bytWork(pos) = 0 Then
                Exit For
            End If
        Next
        Dim sRet As String = ""
        Try

            sRet = sjisEnc.GetString(bytWork, 0, pos)

        Catch ex As Exception
            sRet = ""
        End Try
        Return RTrim(sRet)
    End Function

    ''' <summary>時刻を整数変換 : 2000/1/1を0とした秒数</summary>
    ''' <param name="d">変換する時間</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ToIntegerTime(ByVal d As DateTime) As Integer
        Dim bd As DateTime = New DateTime(BaseDate.Ticks)
        Dim time_span As TimeSpan = (d - bd)
        Dim total_ticks As Long = time_span.Ticks
        Return CInt(total_ticks \ TimeSpan.TicksPerSecond)
    End Function

    ''' <summary>整数変換を元の時刻に戻す : 2000/1/1に整数変換を足して返す</summary>
    ''' <param name="t">変換したい10進数(2000/1/1を0とした秒数)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ToDate(ByVal t As Integer) As DateTime
        Dim d As DateTime = New DateTime(BaseDate.Ticks)
        Return d.AddSeconds(t)
    End Function

    Private Const BaseDate As Date = #1/1/2000#
End Class
