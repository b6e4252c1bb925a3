' Reads and writes the byte layouts of three LR5092 file types and builds the small request
' packets used to list and fetch them. The three file types are device setting files (header
' "LR00"), record setting files ("LR10") and record data files ("LR11"). The setting readers first
' pass buffers through checkHeaderAndFileSize, then hand the module and channel area to
' LR5000Settings.ImportFromLR5092SettingFile. The writers lay out a header, then
' makeModuleSettingBytes, then one makeCHSettingBytes block per channel, and they change the
' passed settings while doing so. The nested classes hold a listing tree: ClassRecordDataInfo
' holds module folders, each ClassRecModuleFolder holds record-start folders, and each
' ClassRecStartFolder holds record file entries. Every level is described by a
' ClassLR5092_FirmRecDataInfo, which is also what goes to and from the device as a packet.
Imports Brilavel.LR5000.Lib


Public Class ClassLR5092
    '********** 機器設定データ *******************************************
    Private Const SET_HEADER_BYTES As Integer = 32
    Private Const SET_MODULE_SETTING_BYTES As Integer = 60
    Public Const SET_MODULE_SETTING_INDEX As Integer = 32
    Public Const SET_CH_SETTING_BYTES As Integer = 114
    ''' <summary>
    ''' 32 + 60 + 114 = 206 bytes is a one-channel setting file. Each extra channel adds 114 bytes,
    ''' so a two-channel file is exactly 320 bytes.
    ''' </summary>
    Public Const SET_MIN_BYTES As Integer = SET_HEADER_BYTES + SET_MODULE_SETTING_BYTES + SET_CH_SETTING_BYTES

    Public Const SET_HEADER_MODULE_KIND As Integer = 16
    Public Const SET_HEADER_SEND_COMMENT As Integer = 17

    ''' <summary>
    ''' Decodes a complete device setting file that starts at index 0. The setting object is
    ''' reinitialised for the module kind found in byte 16, and then filled from the module block at
    ''' byte 32. Any status other than COMM_OK leaves the caller's object untouched or only partly
    ''' filled.
    ''' </summary>
    Public Shared Function ConvBytes2LR5000Settings(ByVal buf() As Byte, ByRef setting As Brilavel.LR5000.Comm.ClassLR5000Info.LR5000Settings) As ClassCommManager.CommStatus
        Dim file_version As Integer
        Dim module_kind As Integer

        ' Passing True selects the "LR00" signature and the 206-byte base size. The buffer must
        ' then be exactly 206 + 114 × (channels − 1) bytes long.
        Dim status As ClassCommManager.CommStatus = checkHeaderAndFileSize(buf, 0, True, file_version, module_kind)
        If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

        ' A new settings object is created only when the caller passed Nothing. Otherwise the
        ' caller's instance is reset through Init and reused.
        If setting Is Nothing Then setting = New Brilavel.LR5000.Comm.ClassLR5000Info.LR5000Settings()
        setting.Init(CType(module_kind, Brilavel.LR5000.Lib.Define.enumLR5000ModuleKind))
        If setting.ImportFromLR5092SettingFile(buf, SET_MODULE_SETTING_INDEX) = False Then Return ClassCommManager.CommStatus.FORMAT_ERROR

        ' The flag is inverted on disk: 0 means send the comment, and any other value means do
        ' not. This mirrors the writer, which stores 0 for True and 1 for False.
        setting.LR5092_SendComment = (buf(ClassLR5092.SET_HEADER_SEND_COMMENT) = 0)
        Return ClassCommManager.CommStatus.COMM_OK
    End Function

    ''' <summary>
    ''' Serialises the settings into buf in device setting file layout. The buffer is 206 bytes for
    ''' one channel and 320 for two. buf must already be an array, because its Length is read. If it
    ''' is shorter than needed it is replaced with a new zeroed array. If it is already long enough
    ''' it is reused as is, and any bytes this code skips keep their old contents.
    ''' </summary>
    Public Shared Function ConvLR5000Settings2Bytes(ByVal a_setting As Brilavel.LR5000.Comm.ClassLR5000Info.LR5000Settings, ByRef buf() As Byte) As ClassCommManager.CommStatus
        Dim len As Integer = SET_MIN_BYTES
        Dim ch_count As Integer = Brilavel.LR5000.Lib.Define.GetCHCount(a_setting.ModuleKind)

        len += SET_CH_SETTING_BYTES * (ch_count - 1)

        If buf.Length < len Then ReDim buf(len - 1)

        buf(0) = CByte(Asc("L"c))
        buf(1) = CByte(Asc("R"c))
        buf(2) = CByte(Asc("0"c))
        buf(3) = CByte(Asc("0"c))
        ' Bytes 4 and 5 form a little-endian Int16 equal to 100, which checkHeaderAndFileSize
        ' reads back as the file version.
        buf(4) = 100
        buf(5) = 0

        buf(SET_HEADER_MODULE_KIND) = CByte(a_setting.ModuleKind)
        buf(SET_HEADER_SEND_COMMENT) = CByte(IIf(a_setting.LR5092_SendComment = True, 0, 1))

        ' Bytes 6-15 are never written here. In a reused buffer they keep whatever they held
        ' before.
        For i As Integer = 18 To 31
            buf(i) = 0
        Next i

        ' The module block occupies bytes 32-91. This call also trims the seconds from the record
        ' start and stop times stored in a_setting.
        If makeModuleSettingBytes(a_setting, buf, SET_HEADER_BYTES) = False Then Return ClassCommManager.CommStatus.FORMAT_ERROR

        'CH1
        a_setting.CH1._chNumber = 1
        ' _chNumber has to be set before the call, because makeCHSettingBytes uses it to choose
        ' between CH1_Comment and CH2_Comment. The CH1 block starts at 32 + 60 = 92.
        If makeCHSettingBytes(a_setting, a_setting.CH1, buf, SET_HEADER_BYTES + SET_MODULE_SETTING_BYTES) = False Then Return ClassCommManager.CommStatus.FORMAT_ERROR

        'CH2
        If ch_count = 2 Then
            a_setting.CH2._chNumber = 2
            ' The second channel block starts right after the first, at byte 206, and is written
            ' only when the module reports exactly two channels.
            If makeCHSettingBytes(a_setting, a_setting.CH2, buf, SET_MIN_BYTES) = False Then Return ClassCommManager.CommStatus.FORMAT_ERROR
        End If

        Return ClassCommManager.CommStatus.COMM_OK
    End Function

    ''' <summary>
    ''' Writes the 60-byte module block at a_offset. The layout is a 42-byte comment, five firmware
    ''' bytes, one skipped byte, three firmware bytes, a 4-byte start time, a 4-byte stop time and
    ''' one start-command byte: 42 + 5 + 1 + 3 + 4 + 4 + 1 = 60. The buffer is grown with Preserve
    ''' so earlier header bytes survive. False is returned only when the comment conversion fails.
    ''' </summary>
    Private Shared Function makeModuleSettingBytes(ByVal a_setting As Brilavel.LR5000.Comm.ClassLR5000Info.LR5000Settings, _
                                                   ByRef buf() As Byte, _
                                                   ByVal a_offset As Integer) As Boolean
        Dim len As Integer = a_offset + SET_MODULE_SETTING_BYTES
        If buf.Length < len Then ReDim Preserve buf(len - 1)

        Dim offset As Integer = a_offset

        ' The field width of 42 bytes comes from REC_SET_HEADER_MODULE_KIND, the same constant
        ' that also gives the module kind position in the record setting header.
        If ConvString2SJISBytes(a_setting.ModuleComment, buf, offset, ClassLR5092.REC_SET_HEADER_MODULE_KIND) = False Then Return False
        offset += ClassLR5092.REC_SET_HEADER_MODULE_KIND

        With a_setting
            buf(offset) = .Firm_RecordMode
            offset += 1
            buf(offset) = .Firm_RecordMemory
            offset += 1
            buf(offset) = .Firm_Interval
            offset += 1
            buf(offset) = .Firm_AutoDispOff
            offset += 1
            buf(offset) = .Firm_SaveTime
            offset += 1

            ' The skipped byte keeps its previous value, which is zero in a freshly allocated
            ' buffer.
            offset += 1             '日時形式予備のため1バイト飛ばしている

            buf(offset) = .Firm_RecordStartMethod
            offset += 1
            buf(offset) = .Firm_SaveStopTimeData
            offset += 1
            buf(offset) = .Firm_StopTimeEnabled
            offset += 1

            ' CutSeconds writes back into a_setting, so serialising changes the caller's start and
            ' stop times. The stored times and the object therefore stay in agreement.
            .RecStartTime = .CutSeconds(.RecStartTime)
            .RecStopTime = .CutSeconds(.RecStopTime)

            ' The preallocated array is replaced by GetBytes. The copy uses GetBytes' own length,
            ' while the offset always advances by 4, so the layout relies on these times being
            ' 4-byte values.
            Dim bytes() As Byte = New Byte(3) {}
            bytes = BitConverter.GetBytes(.RecStartTime)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, bytes.Length)
            offset += 4

            bytes = BitConverter.GetBytes(.RecStopTime)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, bytes.Length)
            offset += 4

            ' This is the last byte of the block, at a_offset + 59. The offset is not advanced
            ' afterwards.
            buf(offset) = .Firm_RecordStartCommand

        End With

        Return True
    End Function

    ''' <summary>
    ''' Writes the 114-byte block for one channel. By offset within the block, it holds enable,
    ''' range and filter bytes (0-2), exponent and decimal-point bytes (3-5), a 42-byte comment
    ''' (6-47), four scaling bytes (48-51), six 4-byte scaling values (52-75), a 22-byte unit string
    ''' (76-97), four alarm bytes (98-101), two 2-byte AD thresholds (102-105) and two 4-byte alarm
    ''' limits (106-113).
    ''' </summary>
    Private Shared Function makeCHSettingBytes(ByVal a_setting As Brilavel.LR5000.Comm.ClassLR5000Info.LR5000Settings, _
                                               ByVal a_ch_setting As Brilavel.LR5000.Comm.ClassLR5000Info.CHSetting, _
                                               ByRef buf() As Byte, _
                                               ByVal a_offset As Integer) As Boolean

        Dim len As Integer = a_offset + SET_CH_SETTING_BYTES
        If buf.Length < len Then ReDim Preserve buf(len - 1)

        Dim offset As Integer = a_offset

        With a_ch_setting
            buf(offset) = .Firm_Enabled
            offset += 1

            ' The range byte is produced by the settings object from the channel, not read
            ' directly from a channel field.
            buf(offset) = a_setting.ConvRangePC2Firm(a_ch_setting)
            offset += 1

            buf(offset) = a_setting.ConvFirmFilterAndPreheat(a_ch_setting)
            offset += 1

            ' InitRangeSetting runs after the range and filter bytes are written and before the
            ' exponent and decimal-point bytes. Those three bytes therefore reflect whatever state
            ' it leaves on the channel.
            .InitRangeSetting(a_setting.ModuleKind, .Range)

            buf(offset) = Sbyte2Byte(.AD_Exp)
            offset += 1
            buf(offset) = Integer2Byte(.DispDP_Point)
            offset += 1
            buf(offset) = Sbyte2Byte(.DispExp)
            offset += 1

            'コメント
            Dim ch_comment As String = CStr(IIf(a_ch_setting._chNumber = 1, a_setting.CH1_Comment, a_setting.CH2_Comment))
            ' IIf reads both comment properties, and picks CH1_Comment only when _chNumber is 1;
            ' any other value selects CH2_Comment. Callers must therefore set _chNumber first.
            If ConvString2SJISBytes(ch_comment, buf, offset, ClassLR5092.REC_SET_HEADER_MODULE_KIND) = False Then Return False
            offset += ClassLR5092.REC_SET_HEADER_MODULE_KIND

            'スケーリング
            buf(offset) = .Scaling.Firm_Enabled
            offset += 1
            buf(offset) = .Scaling.Firm_DpPoint
            offset += 1
            buf(offset) = .Scaling.Firm_Exp
            offset += 1
            buf(offset) = .Scaling.Firm_ImputMethod
            offset += 1

            ' Each of the six scaling values copies exactly 4 bytes from GetBytes. The stored
            ' width is fixed at 4 whatever the property type.
            Dim bytes() As Byte = New Byte(3) {}

            bytes = BitConverter.GetBytes(.Scaling.A)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, 4)
            offset += 4

            bytes = BitConverter.GetBytes(.Scaling.B_abs)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, 4)
            offset += 4

            bytes = BitConverter.GetBytes(.Scaling.SourceData1)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, 4)
            offset += 4
            bytes = BitConverter.GetBytes(.Scaling.DestinationData1)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, 4)
            offset += 4
            bytes = BitConverter.GetBytes(.Scaling.SourceData2)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, 4)
            offset += 4
            bytes = BitConverter.GetBytes(.Scaling.DestinationData2)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, 4)
            offset += 4
            ' The unit string is a fixed 22-byte field at block offset 76. A conversion failure
            ' aborts the whole block with False.
            If ConvString2SJISBytes(.Scaling.UnitString, buf, offset, 22) = False Then Return False
            offset += 22

            'アラーム
            a_setting.CalcAlarmInternalData()
            ' CalcAlarmInternalData runs just before any alarm field is read, so the AD thresholds
            ' and limits written below come from the settings as they stand after that call.
            buf(offset) = .Alarm.Firm_Enabled
            offset += 1
            buf(offset) = .Alarm.Firm_EnabledHiLo
            offset += 1
            buf(offset) = .Alarm.Firm_Poler
            offset += 1
            buf(offset) = .Alarm.Firm_Output
            offset += 1

            ' Only the first 2 bytes of each GetBytes result are copied. The low and high AD
            ' thresholds land at block offsets 102 and 104.
            bytes = BitConverter.GetBytes(.Alarm._LoADData)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, 2)
            offset += 2
            bytes = BitConverter.GetBytes(.Alarm._HiADData)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, 2)
            offset += 2

            ' The low and high alarm limits take the final 8 bytes, at offsets 106-113, so the
            ' block ends exactly at 114.
            bytes = BitConverter.GetBytes(.Firm_AlarmLoLimit)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, 4)
            offset += 4
            bytes = BitConverter.GetBytes(.Firm_AlarmHiLimit)
            System.Buffer.BlockCopy(bytes, 0, buf, offset, 4)

        End With

        Return True
    End Function

    '********** 記録設定データ *******************************************
    Private Const REC_SET_HEADER_BYTES As Integer = 32
    ''' <summary>
    ''' The record setting module area is 78 bytes. It holds 18 bytes of record header fields at
    ''' 32-49, followed by the same 60-byte module block that the device setting file uses, written
    ''' at index 50: 50 + 60 = 110 = 32 + 78.
    ''' </summary>
    Private Const REC_SET_MODULE_SETTING_BYTES As Integer = 78
    Public Const REC_SET_MODULE_SETTING_INDEX As Integer = 50
    Public Const REC_SET_CH_SETTING_BYTES As Integer = 114
    ''' <summary>
    ''' This is the byte position of the module kind in a record setting header. The same value, 42,
    ''' is also used as the comment field width in the module and channel blocks.
    ''' </summary>
    Private Const REC_SET_HEADER_MODULE_KIND As Integer = 42
    ''' <summary>
    ''' 32 + 78 + 114 = 224 bytes is a one-channel record setting file. A two-channel file is 338
    ''' bytes.
    ''' </summary>
    Public Const REC_SET_MIN_BYTES As Integer = REC_SET_HEADER_BYTES + REC_SET_MODULE_SETTING_BYTES + REC_SET_CH_SETTING_BYTES

    ''' <summary>
    ''' Decodes a record setting file that begins at a_offset inside buf. The file must run exactly
    ''' to the end of the buffer. The record header fields go into recDataInfo and the module and
    ''' channel settings into setting. Both objects are created only if the caller passed Nothing.
    ''' </summary>
    Public Shared Function ConvRecSettingFile2Class(ByVal buf() As Byte, _
                                                    ByVal a_offset As Integer, _
                                                    ByRef setting As Brilavel.LR5000.Comm.ClassLR5000Info.LR5000Settings, _
                                                    ByRef recDataInfo As Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData) As ClassCommManager.CommStatus
        Dim file_version As Integer
        Dim module_kind As Integer
        Dim status As ClassCommManager.CommStatus

        status = checkHeaderAndFileSize(buf, a_offset, False, file_version, module_kind)
        If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

        If recDataInfo Is Nothing Then recDataInfo = New Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData()
        With recDataInfo
            ' The header fields are read at 32 (start time, 4 bytes), 36 (record ID), 42 (module
            ' kind) and 46 (serial number, Int32). These are the positions
            ' makeLR5092RecordSettingHeaderByte writes.
            .StartTime = BitConverter.ToUInt32(buf, REC_SET_HEADER_BYTES + a_offset)
            .RecordID = buf(REC_SET_HEADER_BYTES + a_offset + 4)
            .ModuleKind = buf(REC_SET_HEADER_MODULE_KIND + a_offset)
            .SerialNumber = BitConverter.ToInt32(buf, REC_SET_HEADER_MODULE_KIND + a_offset + 4)
        End With


        If setting Is Nothing Then setting = New Brilavel.LR5000.Comm.ClassLR5000Info.LR5000Settings()
        setting.Init(CType(module_kind, Brilavel.LR5000.Lib.Define.enumLR5000ModuleKind))
        ' The module block is imported from a_offset + 50, where the 60-byte block shared with the
        ' device setting file begins.
        If setting.ImportFromLR5092SettingFile(buf, REC_SET_MODULE_SETTING_INDEX + a_offset) = False Then Return ClassCommManager.CommStatus.FORMAT_ERROR

        Return ClassCommManager.CommStatus.COMM_OK
    End Function

    ''' <summary>
    ''' Same decoding as the overload above, but the settings are written into recDataInfo.Setting
    ''' instead of a separate object.
    ''' </summary>
    Public Shared Function ConvRecSettingFile2Class(ByVal buf() As Byte, _
                                                    ByVal a_offset As Integer, _
                                                    ByRef recDataInfo As Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData) As ClassCommManager.CommStatus
        Dim file_version As Integer
        Dim module_kind As Integer
        Dim status As ClassCommManager.CommStatus

        status = checkHeaderAndFileSize(buf, a_offset, False, file_version, module_kind)
        If status <> ClassCommManager.CommStatus.COMM_OK Then Return status

        If recDataInfo Is Nothing Then recDataInfo = New Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData()
        With recDataInfo
            .StartTime = BitConverter.ToUInt32(buf, REC_SET_HEADER_BYTES + a_offset)
            .RecordID = buf(REC_SET_HEADER_BYTES + a_offset + 4)
            .ModuleKind = buf(REC_SET_HEADER_MODULE_KIND + a_offset)
            .SerialNumber = BitConverter.ToInt32(buf, REC_SET_HEADER_MODULE_KIND + a_offset + 4)
        End With

        recDataInfo.Setting.Init(CType(module_kind, Brilavel.LR5000.Lib.Define.enumLR5000ModuleKind))
        If recDataInfo.Setting.ImportFromLR5092SettingFile(buf, REC_SET_MODULE_SETTING_INDEX + a_offset) = False Then Return ClassCommManager.CommStatus.FORMAT_ERROR

        Return ClassCommManager.CommStatus.COMM_OK
    End Function

    ''' <summary>
    ''' Validates a setting or record-setting file at a_offset and returns its version and module
    ''' kind. The length is checked against the one-channel minimum before any header byte is read.
    ''' The file size is then required to match exactly once the module's channel count is known.
    ''' Example: a two-channel record file must be 224 + 114 = 338 bytes from a_offset to the end of
    ''' buf.
    ''' </summary>
    Private Shared Function checkHeaderAndFileSize(ByVal buf() As Byte, _
                                                   ByVal a_offset As Integer, _
                                                   ByVal a_fSetFile As Boolean, _
                                                   ByRef file_version As Integer, _
                                                   ByRef module_kind As Integer) As ClassCommManager.CommStatus

        ' The third signature character is '0' for a device setting file and '1' for a record
        ' setting file. The fourth must be '0' in both cases, so an "LR11" data file is rejected
        ' here.
        Dim ver_four_ch_char As Byte = CByte(IIf(a_fSetFile, Asc("0"c), Asc("1"c)))
        Dim len As Integer = CInt(IIf(a_fSetFile, SET_MIN_BYTES, REC_SET_MIN_BYTES))

        If buf.Length - a_offset < len Then Return ClassCommManager.CommStatus.FORMAT_ERROR
        If buf(0 + a_offset) <> CByte(Asc("L"c)) OrElse buf(1 + a_offset) <> CByte(Asc("R"c)) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
        If buf(2 + a_offset) <> ver_four_ch_char OrElse buf(3 + a_offset) <> CByte(Asc("0"c)) Then Return ClassCommManager.CommStatus.FORMAT_ERROR

        ' BitConverter uses the platform byte order. The writers put 100 in byte 4 and 0 in byte
        ' 5.
        file_version = BitConverter.ToInt16(buf, 4 + a_offset)

        If a_fSetFile = True Then
            module_kind = buf(SET_HEADER_MODULE_KIND + 0 + a_offset)
        Else
            module_kind = buf(REC_SET_HEADER_MODULE_KIND + a_offset)
        End If

        ' The raw module-kind byte is cast straight to the enum, so the channel count depends
        ' entirely on what GetCHCount returns for that value.
        Dim ch_count As Integer = Brilavel.LR5000.Lib.Define.GetCHCount(CType(module_kind, Brilavel.LR5000.Lib.Define.enumLR5000ModuleKind))
        ' SET_CH_SETTING_BYTES is used for both file kinds. This gives the right size only because
        ' it equals REC_SET_CH_SETTING_BYTES (both 114).
        len += SET_CH_SETTING_BYTES * (ch_count - 1)

        ' This is an exact comparison, so both trailing bytes and truncation give FORMAT_ERROR.
        If buf.Length - a_offset <> len Then Return ClassCommManager.CommStatus.FORMAT_ERROR

        Return ClassCommManager.CommStatus.COMM_OK
    End Function

    '********** 記録データ ***********************************************
    Private Const REC_DATA_1st_HEADER_SIZE As Integer = 16
    Private Const REC_DATA_2nd_HEADER_SIZE As Integer = 16
    ''' <summary>
    ''' A record data file has a 32-byte header. It holds "LR11" at 0-3, the first data time at
    ''' 16-19, the last data time at 20-23, the enabled channel count at 24 and the bytes per sample
    ''' group at 25. Int16 samples start at 32.
    ''' </summary>
    Private Const REC_DATA_MIN_BYTES As Integer = REC_DATA_1st_HEADER_SIZE + REC_DATA_2nd_HEADER_SIZE

    ''' <summary>
    ''' This variant reads only the header summary and does not build a sample array, so no
    ''' received-data object is needed.
    ''' </summary>
    Public Shared Function ConvRecDataFile2InfoClass(ByVal buf() As Byte, _
                                                     ByRef recDataInfo As Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData) As ClassCommManager.CommStatus
        Return convRecDataFile2Class_Sub(buf, True, recDataInfo, Nothing)
    End Function

    Public Shared Function ConvRecDataFile2Class(ByVal buf() As Byte, _
                                                 ByRef recDataInfo As Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData, _
                                                 ByRef receivedRecordData As Brilavel.LR5000.Comm.ClassLR5000Info.ClassRecvedRecordData) As ClassCommManager.CommStatus
        Return convRecDataFile2Class_Sub(buf, False, recDataInfo, receivedRecordData)
    End Function

    ''' <summary>
    ''' Parses a record data file that starts at index 0 and appends one InfoRecBase to
    ''' recDataInfo.InfoRecoedDataList, so repeated calls accumulate entries. recDataInfo must
    ''' already exist, because its RecordID and StartTime are read directly. receivedRecordData must
    ''' exist whenever a_fInfoOnly is False.
    ''' </summary>
    Private Shared Function convRecDataFile2Class_Sub(ByVal buf() As Byte, _
                                                     ByVal a_fInfoOnly As Boolean, _
                                                     ByRef recDataInfo As Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData, _
                                                     ByRef receivedRecordData As Brilavel.LR5000.Comm.ClassLR5000Info.ClassRecvedRecordData) As ClassCommManager.CommStatus

        ' Only a minimum size is checked here; there is no exact-length rule as for setting files.
        If buf.Length < REC_DATA_MIN_BYTES Then Return ClassCommManager.CommStatus.FORMAT_ERROR
        If buf(0) <> CByte(Asc("L"c)) OrElse buf(1) <> CByte(Asc("R"c)) Then Return ClassCommManager.CommStatus.FORMAT_ERROR
        If buf(2) <> CByte(Asc("1"c)) OrElse buf(3) <> CByte(Asc("1"c)) Then Return ClassCommManager.CommStatus.FORMAT_ERROR

        ' The record ID and start time come from recDataInfo, which normally comes from the
        ' matching record setting file. Only the two data times come from this buffer.
        Dim info As New Brilavel.LR5000.Comm.ClassLR5000Info.InfoRecBase()
        With info
            .RecordID = recDataInfo.RecordID
            .StartTime = recDataInfo.StartTime
            .FirstDataTime = BitConverter.ToUInt32(buf, 16)
            .LastDataTime = BitConverter.ToUInt32(buf, 20)
            If a_fInfoOnly = False Then
                receivedRecordData.FirstDataDate_uInt = .FirstDataTime
                receivedRecordData.FirstDataDate = ToDate(.FirstDataTime)
            End If
        End With

        'SD記録やRAMデータでファイル内に記録データがなかった場合  32Byteしかないため記録データがない
        If buf.Length = 32 Then
            ' A header-only file yields a zero time count and an empty sample array rather than
            ' Nothing. The byte-25 divisor below is never touched in that case.
            info.RecordTimeCount = 0
            recDataInfo.InfoRecoedDataList.Add(info)
            If a_fInfoOnly = False Then receivedRecordData.RecordData = New Int16() {}
            Return ClassCommManager.CommStatus.COMM_OK
        End If

        ' The number of time points is the data byte count divided by the bytes per group in byte
        ' 25. Example: 400 data bytes with byte 25 = 4 gives 100 time points. A zero in byte 25
        ' raises DivideByZeroException.
        info.RecordTimeCount = CUInt((buf.Length - 32) \ buf(25))
        recDataInfo.InfoRecoedDataList.Add(info)

        ' Each stored sample is one 2-byte Int16.
        Dim sd_kind As Integer = 2      '組のみ

        If a_fInfoOnly = False Then
            ' Example: 400 data bytes give 200 Int16 samples. An odd trailing byte is ignored by
            ' the integer division.
            Dim data_num As Integer = (buf.Length - 32) \ sd_kind
            ReDim receivedRecordData.RecordData(data_num - 1)

            For i As Integer = 0 To data_num - 1
                receivedRecordData.RecordData(i) = BitConverter.ToInt16(buf, 32 + i * 2)
            Next
        End If

        Return ClassCommManager.CommStatus.COMM_OK
    End Function

    ''' <summary>
    ''' Builds a complete record setting file of 224 bytes for one channel or 338 for two. The parts
    ''' are the header at 0-49, the module block at 50-109, CH1 at 110 and CH2 at 224. On any
    ''' conversion failure an empty array is returned, not Nothing. As in ConvLR5000Settings2Bytes,
    ''' the channel numbers and record times in a_setting are changed along the way.
    ''' </summary>
    Public Shared Function MakeLR5092RecordSettingBytes(ByVal a_startTime As DateTime, ByVal a_recordID As Byte, ByVal a_setting As Brilavel.LR5000.Comm.ClassLR5000Info.LR5000Settings) As Byte()
        Dim ch_count As Integer = Brilavel.LR5000.Lib.Define.GetCHCount(a_setting.ModuleKind)
        Dim len As Integer = REC_SET_MIN_BYTES
        If ch_count = 2 Then len += ClassLR5092.REC_SET_CH_SETTING_BYTES
        Dim bytes() As Byte = New Byte(len - 1) {}

        'ヘッダー
        If makeLR5092RecordSettingHeaderByte(bytes, a_startTime, a_recordID, a_setting) <> ClassCommManager.CommStatus.COMM_OK Then Return New Byte() {}
        'モジュール設定
        If makeModuleSettingBytes(a_setting, bytes, REC_SET_MODULE_SETTING_INDEX) = False Then Return New Byte() {}
        'CH1設定
        a_setting.CH1._chNumber = 1
        ' CH1 goes at 32 + 78 = 110, directly after the module block.
        If makeCHSettingBytes(a_setting, a_setting.CH1, bytes, REC_SET_HEADER_BYTES + REC_SET_MODULE_SETTING_BYTES) = False Then Return New Byte() {}
        'CH2設定
        If ch_count = 1 Then Return bytes
        ' Reached only for two-channel modules. The CH2 block starts at 224, the end of a
        ' one-channel file.
        a_setting.CH2._chNumber = 2
        If makeCHSettingBytes(a_setting, a_setting.CH2, bytes, REC_SET_MIN_BYTES) = False Then Return New Byte() {}

        Return bytes
    End Function

    ''' <summary>
    ''' Fills the record setting header in the order 0-3 "LR10", 4-5 version 100, 16 module kind,
    ''' 32-35 start time, 36 record ID, 37 enabled channel count, 38 bytes per group, 39-41 skipped,
    ''' 42 module kind, 43 zero, 44 module channel count, 45 the value 4, 46-49 serial number. The
    ''' buffer is replaced without Preserve only if it is shorter than 110 bytes.
    ''' </summary>
    Private Shared Function makeLR5092RecordSettingHeaderByte(ByRef buf() As Byte, ByVal a_startTime As DateTime, ByVal a_recordID As Byte, ByVal a_setting As Brilavel.LR5000.Comm.ClassLR5000Info.LR5000Settings) As ClassCommManager.CommStatus
        Dim len As Integer = REC_SET_HEADER_BYTES + REC_SET_MODULE_SETTING_BYTES
        If buf.Length < len Then ReDim buf(len - 1)

        buf(0) = CByte(Asc("L"c))
        buf(1) = CByte(Asc("R"c))
        buf(2) = CByte(Asc("1"c))
        buf(3) = CByte(Asc("0"c))
        buf(4) = 100
        buf(5) = 0

        Dim tt As UInt32

        ' Byte 16 repeats the module kind at the same position as in a device setting header. The
        ' reader uses the copy at byte 42.
        buf(16) = CByte(a_setting.ModuleKind)

        Dim offset As Integer = 32
        ' To2300Time turns the DateTime into the 4-byte time value that the reader takes back with
        ' ToUInt32.
        tt = To2300Time(a_startTime)
        Dim bytes() As Byte = New Byte(3) {}
        bytes = BitConverter.GetBytes(tt)
        System.Buffer.BlockCopy(bytes, 0, buf, offset, bytes.Length)
        offset += 4

        buf(offset) = a_recordID
        offset += 1

        ' This counts the enabled channels (0 to 2), which can be fewer than the module's channel
        ' count written at byte 44.
        Dim ch_count As Byte
        ch_count = CByte(IIf(a_setting.CH1.Enabled = True, 1, 0))
        ch_count += CByte(IIf(a_setting.CH2.Enabled = True, 1, 0))
        buf(offset) = ch_count
        offset += 1

        ' This gives the same value the data file writer puts in its byte 25. Example: two enabled
        ' channels in RecMode 1 give 2 × 2 × 4 = 16. One channel in any other mode gives 2.
        Dim interval_sec As Integer = ch_count * 2      '組のみ
        If a_setting.RecMode = 1 Then interval_sec *= 4 '波形収集
        buf(offset) = CByte(interval_sec)
        offset += 1

        offset += 3
        ' This byte at 42 is the module kind that checkHeaderAndFileSize and
        ' ConvRecSettingFile2Class read.
        buf(offset) = CByte(a_setting.ModuleKind)
        offset += 1
        buf(offset) = 0
        offset += 1

        Dim lr5092_ch_count As Integer = Brilavel.LR5000.Lib.Define.GetCHCount(a_setting.ModuleKind)
        buf(offset) = CByte(lr5092_ch_count)
        offset += 1
        buf(offset) = 4             'データサイズ

        offset += 1
        ' The serial number fills bytes 46-49, which the reader takes back as an Int32.
        bytes = BitConverter.GetBytes(a_setting.SerialNumber)
        System.Buffer.BlockCopy(bytes, 0, buf, offset, bytes.Length)
    End Function

    ''' <summary>
    ''' Builds a record data file from received blocks, kept in list order. A group is one time
    ''' point: the enabled channel count, times 4 in RecMode 1, Int16 values. The length is 32 plus
    ''' the whole groups summed over all entries, times group size, times 2. Example: two channels
    ''' in normal mode, entries of 10 and 6 samples, gives 5 + 3 = 8 groups and 32 + 8 × 2 × 2 = 64
    ''' bytes. The copy loop writes every sample, so the buffer fits only when each RecordData
    ''' length is a multiple of the group size.
    ''' </summary>
    Public Shared Function MakeLR5092RecordDataFileBytes(ByVal a_RecDataList As List(Of ClassLR5000Info.ClassRecvedRecordData), ByVal a_setting As Brilavel.LR5000.Comm.ClassLR5000Info.LR5000Settings) As Byte()
        'データは受信時と同じように0番から並んでいるがタイマーNG等があった場合は
        '記録設定に合わせて0番を空白にしnN番目にデータが入っている

        Dim len As Integer = REC_DATA_MIN_BYTES

        Dim ch_count As Integer = 0

        Dim data_kind As Integer = 0

        Dim total_num_data As Integer = 0
        ' With an empty list the file is just the 32-byte header: "LR11", the version, and zeros
        ' elsewhere.
        If a_RecDataList.Count <> 0 Then
            If a_setting.CH1.Enabled = True Then ch_count += 1
            If a_setting.CH2.Enabled = True Then ch_count += 1
            data_kind = ch_count
            If a_setting.RecMode = 1 Then data_kind *= 4

            For Each info As Brilavel.LR5000.Comm.ClassLR5000Info.ClassRecvedRecordData In a_RecDataList
                'データ値...組が基本 常に2の倍数    1つの単位は組(CH1とCH2のデータのセット)
                '　　      CH1のみ、CH2のみ時は0。モジュール仕様で同時記録と異なる
                '　　      同時記録の場合、記録できない組があった時、記録データは0で置き換える
                'SDカードの場合はヘッダーの記録データサイズと1個に複数データが入っているのかを正しく把握して
                '数えなければだめ
                total_num_data += info.RecordData.Length \ data_kind
            Next
            ' Each group is data_kind Int16 values, hence the factor of 2 bytes.
            len += (total_num_data * data_kind * 2)
        End If


        Dim bytes() As Byte = New Byte(len - 1) {}
        bytes(0) = CByte(Asc("L"c))
        bytes(1) = CByte(Asc("R"c))
        bytes(2) = CByte(Asc("1"c))
        bytes(3) = CByte(Asc("1"c))
        bytes(4) = 100
        bytes(5) = 0

        Dim offset As Integer = 16
        ' A new Byte array is zero-filled, so an empty list leaves header bytes 16-31 at zero.
        If a_RecDataList.Count = 0 Then
            For i As Integer = offset To offset + REC_DATA_1st_HEADER_SIZE
                bytes(offset) = 0
            Next
        Else
            'キャラクタ記録データブロックを含んでいるクラスは既に記録データを開始順に並べているので先頭にあるものを使う
            Dim td As UInt32 = a_RecDataList(0).FirstDataDate_uInt
            ' The first data time comes from the first list entry only.
            Dim bytes4() As Byte = BitConverter.GetBytes(td)
            System.Buffer.BlockCopy(bytes4, 0, bytes, offset, 4)
            offset += 4

            ' The last data time is derived, not copied. Example: IntervalSec 60 with 8 groups
            ' gives first + 60 × 7 = first + 420.
            td = CType(td + a_setting.IntervalSec * (total_num_data - 1), UInt32)
            bytes4 = BitConverter.GetBytes(td)
            System.Buffer.BlockCopy(bytes4, 0, bytes, offset, 4)
            offset += 4

            ' Byte 24 is the enabled channel count.
            bytes(offset) = CByte(ch_count)
            offset += 1

            ' Byte 25 is the bytes per group. ConvRecDataFile2Class divides the data length by it
            ' to get the time count.
            bytes(offset) = CByte(data_kind * 2)
        End If

        'データ値...組が基本 常に2の倍数    1つの単位は組(CH1とCH2のデータのセット)
        '　　      CH1のみ、CH2のみ時は0。モジュール仕様で同時記録と異なる
        '　　      同時記録の場合、記録できない組があった時、記録データは0で置き換える

        'キャラクタ記録データブロックを含んでいるクラスは既に記録データを開始順に並べているので先頭にあるものを使う
        offset = 16 * 2
        ' Samples are written back to back from byte 32 in list order, two bytes each.
        Dim bytes2() As Byte
        For Each info As Brilavel.LR5000.Comm.ClassLR5000Info.ClassRecvedRecordData In a_RecDataList
            Dim RecordData() As Int16 = info.RecordData
            For i As Integer = 0 To RecordData.Length - 1
                bytes2 = BitConverter.GetBytes(RecordData(i))
                System.Buffer.BlockCopy(bytes2, 0, bytes, offset, 2)
                offset += 2
            Next
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Devices whose firmware version is 103 or above count as supporting collected time.
    ''' </summary>
    Public Shared Function isLR5092SupportCollectedTime(ByVal a_version As Integer) As Boolean
        Return a_version >= LR5092_EX_VERSION
    End Function

    Public Const LR5092_EX_VERSION As Integer = 103

    ''' <summary>
    ''' This is the root of the listing tree. Each ClassRecModuleFolder it holds wraps one module
    ''' folder entry and owns its own record-start folders.
    ''' </summary>
    Public Class ClassRecordDataInfo
        Private _moduleFolderList As List(Of ClassRecModuleFolder) = New List(Of ClassRecModuleFolder)

        ''' <summary>
        ''' The getter returns a new list holding the existing folder entries themselves, not
        ''' copies. The setter wraps each entry without cloning and discards all child folders that
        ''' were there before.
        ''' </summary>
        Public Property ModuleFolderInfo() As List(Of ClassLR5092_FirmRecDataInfo)
            Get
                Dim retVal As New List(Of ClassLR5092_FirmRecDataInfo)()
                Dim info As ClassRecModuleFolder

                For Each info In _moduleFolderList
                    retVal.Add(info.ModuleFolder)
                Next
                Return retVal
            End Get
            Set(ByVal value As List(Of ClassLR5092_FirmRecDataInfo))
                _moduleFolderList.Clear()
                For Each info As ClassLR5092_FirmRecDataInfo In value
                    _moduleFolderList.Add(New ClassRecModuleFolder(info))
                Next
            End Set
        End Property

        ''' <summary>
        ''' This exposes the live internal list, so changes made through it affect this object
        ''' directly.
        ''' </summary>
        Public ReadOnly Property ModuleFolderList() As List(Of ClassRecModuleFolder)
            Get
                Return _moduleFolderList
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _moduleFolderList.Count
            End Get
        End Property

        ''' <summary>
        ''' A clone is stored, so later changes to the caller's entry do not reach the tree.
        ''' </summary>
        Public Sub Add(ByVal info As ClassLR5092_FirmRecDataInfo)
            _moduleFolderList.Add(New ClassRecModuleFolder(info.Clone()))
        End Sub

        Public Sub Clear()
            _moduleFolderList.Clear()
        End Sub

        Public Function AddRecModuleInfo(ByVal info_ModuleFolder As ClassLR5092_FirmRecDataInfo, ByVal add_info As ClassLR5092_FirmRecDataInfo) As Boolean
        End Function
    End Class

    ''' <summary>
    ''' This is a module folder node: one folder entry plus its list of record-start folder nodes.
    ''' </summary>
    Public Class ClassRecModuleFolder
        Private _moduleFolder As New ClassLR5092_FirmRecDataInfo()
        Private _recStartFolderList As List(Of ClassRecStartFolder) = New List(Of ClassRecStartFolder)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The passed entry is stored by reference, not cloned.
        ''' </summary>
        Public Sub New(ByVal info As ClassLR5092_FirmRecDataInfo)
            Me.New()

            _moduleFolder = info
        End Sub

        Public Property ModuleFolder() As ClassLR5092_FirmRecDataInfo
            Get
                Return _moduleFolder
            End Get
            Set(ByVal value As ClassLR5092_FirmRecDataInfo)
                ' Replacing the folder entry also drops every record-start folder under it.
                _moduleFolder = value
                _recStartFolderList.Clear()
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the folder entries of the children. The setter rebuilds the children
        ''' from the given entries, by reference, which drops their file lists.
        ''' </summary>
        Public Property RecStartFolderInfo() As List(Of ClassLR5092_FirmRecDataInfo)
            Get
                Dim RetList As New List(Of ClassLR5092_FirmRecDataInfo)()
                Dim info As ClassRecStartFolder
                For Each info In _recStartFolderList
                    RetList.Add(info.RecStartFolder)
                Next
                Return RetList
            End Get
            Set(ByVal value As List(Of ClassLR5092_FirmRecDataInfo))
                _recStartFolderList.Clear()
                For Each info As ClassLR5092_FirmRecDataInfo In value
                    _recStartFolderList.Add(New ClassRecStartFolder(info))
                Next
            End Set
        End Property

        Public ReadOnly Property RecStartFolderList() As List(Of ClassRecStartFolder)
            Get
                Return _recStartFolderList
            End Get
        End Property

        ''' <summary>
        ''' The entry is wrapped without cloning, unlike ClassRecordDataInfo.Add and
        ''' ClassRecStartFolder.Add.
        ''' </summary>
        Public Sub Add(ByVal info As ClassLR5092_FirmRecDataInfo)
            _recStartFolderList.Add(New ClassRecStartFolder(info))
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _recStartFolderList.Count
            End Get
        End Property

        ''' <summary>
        ''' Appends a clone of the file entry to the first child whose folder entry satisfies
        ''' ClassLR5092_FirmRecDataInfo.Equal with info_RecStartFolder. It returns False when there
        ''' are no children or none match.
        ''' </summary>
        Public Function AddRecordFileInfo(ByVal info_RecStartFolder As ClassLR5092_FirmRecDataInfo, ByVal add_info_RecDataFile As ClassLR5092_FirmRecDataInfo) As Boolean
            If _recStartFolderList.Count = 0 Then Return False

            'info_RecStartFolderを検索キーにしてClassRecStartFolderを捜す
            Dim i As Integer
            For i = 0 To _recStartFolderList.Count - 1
                If _recStartFolderList(i).Equal(info_RecStartFolder) = True Then
                    _recStartFolderList(i).Add(add_info_RecDataFile)
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' This is a record-start folder node: one folder entry plus the file entries found under it.
    ''' </summary>
    Public Class ClassRecStartFolder
        Private _recStartFolder As New ClassLR5092_FirmRecDataInfo()
        Private _recordFileList As List(Of ClassLR5092_FirmRecDataInfo) = New List(Of ClassLR5092_FirmRecDataInfo)

        Public Sub New()
        End Sub

        Public Sub New(ByVal info As ClassLR5092_FirmRecDataInfo)
            Me.New()
            _recStartFolder = info
        End Sub

        Public Property RecStartFolder() As ClassLR5092_FirmRecDataInfo
            Get
                Return _recStartFolder
            End Get
            Set(ByVal value As ClassLR5092_FirmRecDataInfo)
                _recStartFolder = value
                _recordFileList.Clear()
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the live list. The setter replaces the contents with clones of the
        ''' given entries.
        ''' </summary>
        Public Property RecDataFileList() As List(Of ClassLR5092_FirmRecDataInfo)
            Get
                Return _recordFileList
            End Get
            Set(ByVal value As List(Of ClassLR5092_FirmRecDataInfo))
                _recordFileList.Clear()
                For Each info As ClassLR5092_FirmRecDataInfo In value
                    _recordFileList.Add(info.Clone())
                Next
            End Set
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _recordFileList.Count
            End Get
        End Property

        Public Sub Add(ByVal info As ClassLR5092_FirmRecDataInfo)
            _recordFileList.Add(info.Clone())
        End Sub

        ''' <summary>
        ''' Adds a file entry while keeping at most the longest one for each first data time.
        ''' Entries with the same first data time and an equal or earlier last time are removed, and
        ''' the new one is added. If a longer one already exists, nothing is added. Example: with
        ''' (100, 200) stored, adding (100, 250) replaces it, while adding (100, 150) changes
        ''' nothing.
        ''' </summary>
        Public Sub AddForRAM(ByVal info As ClassLR5092_FirmRecDataInfo)
            Dim ret As Boolean

            ' An empty list, or no entry with the same first data time, means a plain append.
            If _recordFileList.Count = 0 Then
                _recordFileList.Add(info.Clone())
                Return
            End If

            Dim isExists As Boolean = False

            For Each rec_info As ClassLR5092_FirmRecDataInfo In _recordFileList
                If info.FirstDataTime = rec_info.FirstDataTime Then
                    isExists = True
                    Exit For
                End If
            Next

            If isExists = False Then
                _recordFileList.Add(info.Clone())
                Return
            End If

            ret = False
            ' The loop runs backwards so that RemoveAt does not shift entries that have not been
            ' visited yet.
            For index As Integer = _recordFileList.Count - 1 To 0 Step -1
                Dim rec_info As ClassLR5092_FirmRecDataInfo = _recordFileList(index)
                If info.FirstDataTime = rec_info.FirstDataTime Then
                    If info.LastDataTime >= rec_info.LastDataTime Then
                        rec_info = Nothing
                        _recordFileList.RemoveAt(index)
                        ret = True
                    End If
                End If
            Next

            'もし、すでに同じ先頭データ時間が存在してより長い終了時間を持っていれば追加しない
            ret = True
            ' A remaining entry with the same first time can only have a later last time, because
            ' all others were just removed. Finding one means the stored entry is kept and the new
            ' one is dropped.
            For Each rec_info As ClassLR5092_FirmRecDataInfo In _recordFileList
                If info.FirstDataTime = rec_info.FirstDataTime AndAlso info.LastDataTime < rec_info.LastDataTime Then
                    ret = False
                    Return
                End If
            Next

            If ret = True Then _recordFileList.Add(info.Clone())
        End Sub


        Public Sub Clear()
            _recordFileList.Clear()
        End Sub

        ''' <summary>
        ''' This uses the field comparison of ClassLR5092_FirmRecDataInfo.Equal, which ignores RecID
        ''' and CollectedTime.
        ''' </summary>
        Public Function Equal(ByVal info_RecStartFolder As ClassLR5092_FirmRecDataInfo) As Boolean
            Return _recStartFolder.Equal(info_RecStartFolder)
        End Function

        ''' <summary>
        ''' This compares only module kind, serial number, record ID and record start time. Two
        ''' folder entries with different first or last data times can still match.
        ''' </summary>
        Public Function BasicInfoEqual(ByVal info_RecStartFolder As ClassLR5092_FirmRecDataInfo) As Boolean
            If info_RecStartFolder.ModuleKind <> RecStartFolder.ModuleKind OrElse _
            info_RecStartFolder.SerialNumber <> RecStartFolder.SerialNumber OrElse _
            info_RecStartFolder.RecID <> RecStartFolder.RecID OrElse _
            info_RecStartFolder.RecStartTime <> RecStartFolder.RecStartTime Then Return False Else Return True
        End Function

        ''' <summary>
        ''' Builds a summary with one InfoRecBase per file entry. The folder's collected time is the
        ''' largest collected time among the files. Example: files with 10, 30 and 20 give 30, and
        ''' an empty list gives 0. Time counts and collected IDs are left at zero.
        ''' </summary>
        Public ReadOnly Property infoLR5092RecData() As Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData
            Get
                Dim info As New Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData()

                With info
                    .ModuleKind = _recStartFolder.ModuleKind
                    .SerialNumber = _recStartFolder.SerialNumber
                    .RecordID = _recStartFolder.RecID
                    .StartTime = _recStartFolder.RecStartTime
                End With

                Dim collected_time As UInt32 = 0

                '現段階ではこのクラスを作成するときに使われるクラスはデータファイルだけである
                For Each rec_file_folder As ClassLR5092_FirmRecDataInfo In _recordFileList
                    Dim rec_info As New ClassLR5000Info.InfoRecBase()
                    With rec_info
                        .RecordID = rec_file_folder.RecID
                        .StartTime = rec_file_folder.RecStartTime
                        .FirstDataTime = rec_file_folder.FirstDataTime
                        .LastDataTime = rec_file_folder.LastDataTime
                        .RecordTimeCount = 0
                        .CollectedID = 0
                        .CollectedLastTime = 0
                        .CollectedTime = rec_file_folder.CollectedTime

                        If collected_time < .CollectedTime Then collected_time = .CollectedTime
                    End With
                    info.InfoRecoedDataList.Add(rec_info)
                Next
                info.CollectedTime = collected_time

                Return info
            End Get
        End Property

    End Class

    ''' <summary>
    ''' This describes one folder or file entry both as exchanged with the device and as a node key.
    ''' The packet layout is command, file kind, module kind, record ID (bytes 0-3), serial number
    ''' (4-7), record start time (8-11), first data time (12-15) and last data time (16-19).
    ''' Extended packets add the collected time at 20-23.
    ''' </summary>
    Public Class ClassLR5092_FirmRecDataInfo
        Public Command As Byte                  'コマンド
        Public FileKind As Byte                 'ファイルの種類
        Public ModuleKind As Integer            '機器番号
        Public RecID As Byte                    '記録ID
        Public SerialNumber As Integer          '製造番号
        Public RecStartTime As UInt32           '記録開始時間
        Public FirstDataTime As UInt32          '記録先頭時間
        Public LastDataTime As UInt32           '記録終了時間
        ''' <summary>
        ''' This field is filled only from extended-format packets and is 0 otherwise.
        ''' </summary>
        Public CollectedTime As UInt32

        Private LR5092FirmwareVersion As Integer

        Public Const PacketBytes As Integer = 20
        ''' <summary>
        ''' An extended packet is 20 + 4 = 24 bytes.
        ''' </summary>
        Public Const PacketBytesEx As Integer = PacketBytes + 4

        ''' <summary>
        ''' Copies all nine public fields. The copy's firmware version field comes from the default
        ''' constructor, not from this object.
        ''' </summary>
        Public Function Clone() As ClassLR5092_FirmRecDataInfo
            Dim ret As New ClassLR5092_FirmRecDataInfo()
            With ret
                .Command = Me.Command
                .FileKind = Me.FileKind
                .ModuleKind = Me.ModuleKind
                .RecID = Me.RecID
                .SerialNumber = Me.SerialNumber
                .RecStartTime = Me.RecStartTime
                .FirstDataTime = Me.FirstDataTime
                .LastDataTime = Me.LastDataTime
                .CollectedTime = Me.CollectedTime
            End With
            Return ret
        End Function

        ''' <summary>
        ''' Command, file kind, module kind, serial number and the three times are compared. Entries
        ''' that differ only in RecID or CollectedTime count as equal.
        ''' </summary>
        Public Function Equal(ByVal info As ClassLR5092_FirmRecDataInfo) As Boolean
            If info.Command <> Me.Command OrElse _
                info.FileKind <> Me.FileKind OrElse _
                info.ModuleKind <> Me.ModuleKind OrElse _
                info.SerialNumber <> Me.SerialNumber OrElse _
                info.RecStartTime <> Me.RecStartTime OrElse _
                info.FirstDataTime <> Me.FirstDataTime OrElse _
                info.LastDataTime <> Me.LastDataTime Then Return False Else Return True
        End Function

        Public Sub New()
            SerialNumber = 0
            LR5092FirmwareVersion = -1
        End Sub

        ''' <summary>
        ''' Takes the header fields from a_rec_info and the data times from entry a_index of its
        ''' list. If a_rec_info is Nothing or the index is past the end, only SerialNumber is set
        ''' (to 0) and every other field keeps its default.
        ''' </summary>
        Public Sub New(ByVal a_rec_info As ClassLR5000Info.InfoLR5092RecData, ByVal a_index As Integer)
            If a_rec_info Is Nothing OrElse _
               a_rec_info.InfoRecoedDataList.Count < a_index + 1 Then
                SerialNumber = 0
                Return
            End If
            With a_rec_info
                ModuleKind = .ModuleKind
                SerialNumber = .SerialNumber
                RecID = .RecordID
                RecStartTime = .StartTime
                CollectedTime = .CollectedTime
            End With

            With a_rec_info.InfoRecoedDataList(a_index)
                FirstDataTime = .FirstDataTime
                LastDataTime = .LastDataTime
            End With

        End Sub

        '''<summary>
        '''モジュールフォルダに必要なデータだけがセットされたコンストラクタ
        '''</summary>
        Public Sub New(ByVal a_module_kind As Integer, _
                       ByVal a_serial_number As Integer, _
                       ByVal a_rec_id As Byte, _
                       ByVal a_rec_start_time As UInt32, _
                       ByVal a_first_date_time As UInt32)
            ' Command and FileKind stay at 0, and the last data time and collected time are
            ' explicitly zeroed.
            Me.ModuleKind = a_module_kind
            Me.SerialNumber = a_serial_number
            Me.RecID = a_rec_id
            Me.RecStartTime = a_rec_start_time
            Me.FirstDataTime = a_first_date_time
            Me.LastDataTime = 0
            Me.CollectedTime = 0
        End Sub

        '''<summary>
        '''パケットから変換
        '''</summary>
        Public Function ImportFromPacket(ByVal buf() As Byte, ByVal offset As Integer, ByVal a_ex_format As Boolean) As Integer
            ' Fills the fields from a packet at offset and returns the number of bytes consumed:
            ' 20, or 24 when a_ex_format is True. This lets callers step through back-to-back
            ' entries by adding the result. If too few bytes remain, 0 is returned and no field
            ' changes. Example: an extended entry at offset 48 needs a buffer of at least 72
            ' bytes.
            Dim expected_compare_size As Integer = CInt(IIf(a_ex_format, ClassLR5092_FirmRecDataInfo.PacketBytesEx, ClassLR5092_FirmRecDataInfo.PacketBytes))
            If buf.Length < offset + expected_compare_size Then Return 0

            Me.Command = buf(offset)
            Me.FileKind = buf(offset + 1)
            Me.ModuleKind = buf(offset + 2)
            Me.RecID = buf(offset + 3)

            Me.SerialNumber = BitConverter.ToInt32(buf, offset + 4)

            Me.RecStartTime = BitConverter.ToUInt32(buf, offset + 8)
            Me.FirstDataTime = BitConverter.ToUInt32(buf, offset + 12)
            Me.LastDataTime = BitConverter.ToUInt32(buf, offset + 16)

            If a_ex_format = True Then
                ' Extended packets append the collected time right after the 20-byte base.
                Me.CollectedTime = BitConverter.ToUInt32(buf, offset + ClassLR5092_FirmRecDataInfo.PacketBytes)
            Else
                Me.CollectedTime = 0
            End If

            Return expected_compare_size
        End Function

        ''' <summary>
        ''' Only Command is set. The other fields keep their previous values and are still sent by
        ''' Conv2Packet.
        ''' </summary>
        Public Sub SetCommand_GetModuleFolderList()
            'モジュールフォルダリスト開始を要求
            Me.Command = &H1
        End Sub
        ''' <summary>
        ''' Sets command 2 and names the module whose record-start folders are wanted. The record
        ''' and time fields are left as they were.
        ''' </summary>
        Public Sub SetCommand_GetRecStartFolderList(ByVal a_module_kind As Integer, ByVal a_serial_number As Integer)
            'コマンド(&H2)
            '記録開始フォルダ開始を要求
            Me.Command = &H2
            Me.ModuleKind = a_module_kind
            Me.SerialNumber = a_serial_number
        End Sub

        ''' <summary>
        ''' The extended command &amp;H7 is paired with a_ex_format, the same flag that makes
        ''' ImportFromPacket read 24-byte entries. Otherwise &amp;H3 is used.
        ''' </summary>
        Public Sub SetCommand_GetRecDataFileList(ByVal a_module_kind As Integer, _
                                                ByVal a_serial_number As Integer, _
                                                ByVal a_rec_ID As Byte, _
                                                ByVal a_rec_start_time As UInt32, ByVal a_ex_format As Boolean)

            If a_ex_format = True Then
                'コマンド  (&H7)
                '記録データファイルリスト開始を要求
                Me.Command = &H7
            Else

                'コマンド  (&H3)
                '記録データファイルリスト開始を要求
                Me.Command = &H3
            End If

            Me.ModuleKind = a_module_kind
            Me.RecID = a_rec_ID
            Me.SerialNumber = a_serial_number
            Me.RecStartTime = a_rec_start_time
        End Sub

        ''' <summary>
        ''' The SD card path uses &amp;H4 and the other path uses &amp;H6. FileKind 0 asks for a
        ''' data file identified by the full set of times.
        ''' </summary>
        Public Sub SetCommand_GetRecFile(ByVal a_SDCard As Boolean, _
                                        ByVal a_module_kind As Integer, _
                                        ByVal a_serial_number As Integer, _
                                        ByVal a_rec_ID As Byte, _
                                        ByVal a_rec_start_time As UInt32, _
                                        ByVal a_first_data_time As UInt32, _
                                        ByVal a_last_data_time As UInt32)

            If a_SDCard = True Then
                'コマンド(&H4)
                '記録データファイルの取得を要求
                Me.Command = &H4
            Else
                '機器TXバッファデータを要求
                Me.Command = &H6
            End If
            Me.FileKind = &H0
            Me.ModuleKind = a_module_kind
            Me.RecID = a_rec_ID
            Me.SerialNumber = a_serial_number
            Me.RecStartTime = a_rec_start_time
            Me.FirstDataTime = a_first_data_time
            Me.LastDataTime = a_last_data_time
        End Sub

        ''' <summary>
        ''' FileKind 1 asks for the setting file. The first and last data times are not assigned
        ''' here and keep their previous values.
        ''' </summary>
        Public Sub SetCommand_GetSetFile(ByVal a_SDCard As Boolean, _
                                         ByVal a_module_kind As Integer, _
                                         ByVal a_serial_number As Integer, _
                                         ByVal a_rec_ID As Byte, _
                                         ByVal a_rec_start_time As UInt32)

            If a_SDCard = True Then
                'コマンド(&H4)
                '記録データファイルの取得を要求
                Me.Command = &H4
            Else
                '機器TXバッファデータを要求
                Me.Command = &H6
            End If

            Me.FileKind = &H1
            Me.ModuleKind = a_module_kind
            Me.RecID = a_rec_ID
            Me.SerialNumber = a_serial_number
            Me.RecStartTime = a_rec_start_time
        End Sub

        ''' <summary>
        ''' &amp;H8 requests extended entries that include the collected time, and &amp;H5 requests
        ''' 20-byte entries.
        ''' </summary>
        Public Sub SetCommand_RAM_GetRecDataList(ByVal a_ex_format As Boolean)
            If a_ex_format = True Then
                Me.Command = &H8
            Else
                Me.Command = &H5
            End If
        End Sub

        ''' <summary>
        ''' This produces the same field values as SetCommand_GetRecFile with a_SDCard False.
        ''' </summary>
        Public Sub SetCommand_RAM_GetRecData(ByVal a_module_kind As Integer, _
                                          ByVal a_serial_number As Integer, _
                                          ByVal a_rec_ID As Byte, _
                                          ByVal a_rec_start_time As UInt32, _
                                          ByVal a_first_data_time As UInt32, _
                                          ByVal a_last_data_time As UInt32)

            '機器RAMバッファデータ
            Me.Command = &H6
            Me.FileKind = &H0
            Me.ModuleKind = a_module_kind
            Me.RecID = a_rec_ID
            Me.SerialNumber = a_serial_number
            Me.RecStartTime = a_rec_start_time
            Me.FirstDataTime = a_first_data_time
            Me.LastDataTime = a_last_data_time
        End Sub

        ''' <summary>
        ''' This sets the first data time but leaves the last data time as it was.
        ''' </summary>
        Public Sub SetCommand_RAM_GetSetData(ByVal a_module_kind As Integer, _
                                              ByVal a_serial_number As Integer, _
                                              ByVal a_rec_ID As Byte, _
                                              ByVal a_rec_start_time As UInt32, _
                                              ByVal a_first_data_time As UInt32)

            Me.Command = &H6
            Me.FileKind = &H1
            Me.ModuleKind = a_module_kind
            Me.RecID = a_rec_ID
            Me.SerialNumber = a_serial_number
            Me.RecStartTime = a_rec_start_time
            Me.FirstDataTime = a_first_data_time
        End Sub


        ''' <summary>
        ''' Always writes the 20-byte base layout, even for extended commands, so CollectedTime is
        ''' never sent. The buffer is grown with Preserve only when it cannot hold 20 bytes at
        ''' offset.
        ''' </summary>
        Public Sub Conv2Packet(ByRef buf() As Byte, ByVal offset As Integer)
            If buf.Length < offset + ClassLR5092_FirmRecDataInfo.PacketBytes Then
                ReDim Preserve buf(offset + ClassLR5092_FirmRecDataInfo.PacketBytes - 1)
            End If

            buf(offset) = Me.Command
            buf(offset + 1) = Me.FileKind
            buf(offset + 2) = Integer2Byte(Me.ModuleKind)
            buf(offset + 3) = Me.RecID

            Dim bytes() As Byte = BitConverter.GetBytes(Me.SerialNumber)
            System.Buffer.BlockCopy(bytes, 0, buf, offset + 4, 4)

            bytes = BitConverter.GetBytes(Me.RecStartTime)
            System.Buffer.BlockCopy(bytes, 0, buf, offset + 8, 4)
            bytes = BitConverter.GetBytes(Me.FirstDataTime)
            System.Buffer.BlockCopy(bytes, 0, buf, offset + 12, 4)
            bytes = BitConverter.GetBytes(Me.LastDataTime)
            System.Buffer.BlockCopy(bytes, 0, buf, offset + 16, 4)
        End Sub

        ''' <summary>
        ''' Builds a summary with a single InfoRecBase for this entry. Both the top-level and
        ''' per-entry collected times end up equal to this entry's CollectedTime.
        ''' </summary>
        Public ReadOnly Property infoLR5092RecData() As Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData
            Get
                Dim info As New Brilavel.LR5000.Comm.ClassLR5000Info.InfoLR5092RecData()
                With info
                    .ModuleKind = Me.ModuleKind
                    .SerialNumber = Me.SerialNumber
                    .RecordID = Me.RecID
                    .StartTime = Me.RecStartTime
                    .CollectedTime = Me.CollectedTime
                End With

                Dim collected_time As UInt32 = 0

                Dim rec_info As New ClassLR5000Info.InfoRecBase()
                With rec_info
                    .RecordID = Me.RecID
                    .StartTime = Me.RecStartTime
                    .FirstDataTime = Me.FirstDataTime
                    .LastDataTime = Me.LastDataTime
                    .RecordTimeCount = 0
                    .CollectedID = 0
                    .CollectedLastTime = 0
                    .CollectedTime = Me.CollectedTime

                    If collected_time < .CollectedTime Then collected_time = .CollectedTime

                End With
                info.InfoRecoedDataList.Add(rec_info)

                info.CollectedTime = collected_time

                Return info
            End Get
        End Property

        ''' <summary>
        ''' Joins every field with Japanese labels. The four times are shown as dates through
        ''' ToDate.
        ''' </summary>
        Public ReadOnly Property ToString() As String
            Get
                Dim str As String = ""
                str &= ("コマンド：" & Me.Command.ToString())
                str &= (", ファイルの種類：" & Me.FileKind.ToString())
                str &= (", 機器番号：" & Me.ModuleKind.ToString())
                str &= (", 記録ID：" & Me.RecID.ToString())
                str &= (", 製造番号：" & Me.SerialNumber.ToString())
                str &= (", 記録開始日時：" & ToDate(Me.RecStartTime).ToString())
                str &= (", 先頭データ日時：" & ToDate(Me.FirstDataTime).ToString())
                str &= (", 最終データ日時：" & ToDate(Me.LastDataTime).ToString())
                str &= (", 収集日時：" & ToDate(Me.CollectedTime).ToString())
                Return str
            End Get
        End Property

        ''' <summary>
        ''' Example: serial number 1234 gives the module name followed by "_000001234", since the
        ''' serial is zero-padded to nine digits.
        ''' </summary>
        Public ReadOnly Property ModuleFolderName() As String
            '機器名前と製造番号を組み合わせたフォルダ名を作る
            Get
                Dim buf As String = Brilavel.LR5000.Lib.Define.GetModuleName(CType(Me.ModuleKind, Brilavel.LR5000.Lib.Define.enumLR5000ModuleKind))
                buf &= "_" & Me.SerialNumber.ToString("000000000")
                Return buf
            End Get
        End Property

        ''' <summary>
        ''' Example: record ID 5 gives "005_" followed by the start time formatted as
        ''' yyyyMMdd_HHmmss.
        ''' </summary>
        Public ReadOnly Property RecStartFolderName() As String
            '記録ID　と記録開始時刻からフォルダ名を作成
            Get
                Dim time As DateTime = Brilavel.LR5000.Lib.ToDate(Me.RecStartTime)
                Return Me.RecID.ToString("000") & "_" & time.ToString("yyyyMMdd_HHmmss")
            End Get
        End Property

        Public ReadOnly Property RecSettingFileName() As String
            'レコード開始フォルダ名と一致
            Get
                Return Me.RecStartFolderName & ".set"
            End Get
        End Property

        ''' <summary>
        ''' The file name is the first data time in yyyyMMdd_HHmmss form with a .bin suffix. Two
        ''' files under the same start folder therefore clash only if their first data times are
        ''' equal.
        ''' </summary>
        Public ReadOnly Property RecFileName() As String
            Get
                Dim time As System.DateTime = Brilavel.LR5000.Lib.Tool.ToDate(Me.FirstDataTime)
                Return time.ToString("yyyyMMdd_HHmmss.bin")
            End Get
        End Property

        '**SD記録****************************************************************
        Public Const COMMAND_MODULE_FOLDER_LIST As Byte = &H1
        ''' <summary>
        ''' These values match the Command codes assigned by the SetCommand methods above.
        ''' </summary>
        Public Const COMMAND_REC_START_FOLDER_LIST As Byte = &H2
        Public Const COMMAND_REC_DATA_FILE_LIST As Byte = &H3
        Public Const COMMAND_TRANS_FILE As Byte = &H4

        '**記録中 or 停止中のデータ一覧========================================
        '機器RAMバッファデータリスト(0x05)(0x06) &H5 &H6
        Public Const COMMAND_RAM_DATA_LIST As Byte = &H5
        ''' <summary>
        ''' &amp;H6 is used both for the RAM data requests and for the non-SD file and setting
        ''' requests.
        ''' </summary>
        Public Const COMMAND_RAM_TRANS_FILE As Byte = &H6

        ''' <summary>
        ''' The EX commands are chosen when the same a_ex_format flag is True that makes
        ''' ImportFromPacket read 24-byte entries.
        ''' </summary>
        Public Const COMMAND_REC_DATA_FILE_LIST_EX As Byte = &H7
        Public Const COMMAND_RAM_DATA_LIST_EX As Byte = &H8


    End Class
End Class
