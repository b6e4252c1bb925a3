' Converts LR5000 logger records into per-channel sample blocks and reads and writes them as
' binary HLB files. ClassHLB owns one ClassFileHeader and a list of ClassCH, and each ClassCH
' pairs a ClassCHHeader with a ClassCHData array of singles. On disk the file header comes first,
' then every channel header, then every channel's data, and both Read and WriteHLBFile walk the
' channels in that order. AddOneCH builds a channel from received records, and CheckSaveData fixes
' its sample count, which both the header and the data constructors rely on. A file version of 300
' or more selects 32-bit sample counts in channel headers, while older files use 16-bit counts.
Imports Brilavel.LR5000.Lib
Imports System.IO
Imports Brilavel.LR5000.Lib.Tool

Public Class ClassCU
	''' <summary>
	''' Index order matches enumItemKind (AVE=0, MAX=1, MIN=2, INT=3), so the enum value can index
	''' this array directly; the empty last entry belongs to not_selected.
	''' </summary>
	Private Shared strItemKind() As String = {"平均値", "最大値", "最小値", "瞬時値", ""}

	Public Enum enumItemKind
		AVE
		MAX
		MIN
		INT
		not_selected
	End Enum

	''' <summary>
	''' Searches only the first four labels, so an unknown or empty string yields not_selected. The
	''' matching index is cast straight to the enum, so the label at index 2 gives MIN.
	''' </summary>
	Public Shared Function ConvString2EnumItemKind(kind As String) As enumItemKind
		Dim t As enumItemKind = enumItemKind.not_selected
		Dim i As Integer
		For i = 0 To 3
			If kind = strItemKind(i) Then
				t = i
				Exit For
			End If
		Next
		Return t
	End Function

	Public Shared Function ConvEnumItemKind2String(kind As enumItemKind) As String
		Try
			' Any value outside 0..4 throws an index exception, which is swallowed so that "" is
			' returned instead.
			Return strItemKind(kind)
		Catch ex As Exception

		End Try
		Return ""
	End Function

	''' <summary>
	''' Writes s in Shift_JIS into a fixed field of exactly Length bytes that always ends in a zero
	''' byte. With Length 10, a 3-byte string is followed by 7 zeros; a 12-byte string is cut to 9
	''' bytes plus one zero.
	''' </summary>
	Private Shared Sub writeStringN(bw As BinaryWriter, s As String, Length As Integer)
		Dim bs As Byte() = Text.Encoding.GetEncoding("Shift_JIS").GetBytes(s)
		If bs.Length <= Length - 1 Then
			bw.Write(bs)
			Length -= bs.Length
			If Length > 0 Then
				Dim null_byte(Length - 1) As Byte
				bw.Write(null_byte)
			End If
		Else
			bw.Write(bs, 0, Length - 1)
			bw.Write(CByte(0))
		End If
	End Sub

	''' <summary>
	''' Uses the same fixed-width layout as writeStringN, but the terminator is 0x0D. The first
	''' embedded zero becomes 0x0D, and padding starts with 0x0D followed by zeros. With Length 10,
	''' "ABC" gives 41 42 43 0D then six zeros. GetStringSJIS_hlb reverses this on read.
	''' </summary>
	Private Shared Sub writeStringN_hlb(bw As BinaryWriter, s As String, Length As Integer)
		Dim bs As Byte() = Text.Encoding.GetEncoding("Shift_JIS").GetBytes(s)
		For i As Integer = 0 To bs.Length - 1
			If bs(i) = 0 Then
				bs(i) = &HD
				Exit For
			End If
		Next
		If bs.Length <= Length - 1 Then
			bw.Write(bs)
			Length -= bs.Length
			If Length > 0 Then
				Dim null_byte(Length - 1) As Byte
				null_byte(0) = &HD
				bw.Write(null_byte)
			End If
		Else
			bw.Write(bs, 0, Length - 1)
			bw.Write(CByte(&HD))
		End If
	End Sub

	Public Class ClassHLB
		''' <summary>
		''' Valid channel numbers in an HLB are 1 through this value.
		''' </summary>
		Public Const MAX_CH_NUMBER As Short = 16

		''' <summary>
		''' WriteHLBFile refuses to write unless CHCount is at least 1, so AddOneCH keeps this count
		''' equal to clsCH.Count.
		''' </summary>
		Public file_header As ClassFileHeader
		Public clsCH As List(Of ClassCH)

		Public Sub New()
			file_header = New ClassFileHeader
			clsCH = New List(Of ClassCH)
		End Sub

		''' <summary>
		''' If the file is missing or cannot be opened, both fields stay Nothing, and callers can
		''' detect this by checking file_header.
		''' </summary>
		Public Sub New(hlb_file As String)
			If File.Exists(hlb_file) Then
				Dim f_stream As FileStream
				Dim b_reader As BinaryReader

				Try
					f_stream = File.OpenRead(hlb_file)
				Catch ex As System.Exception
					Exit Sub
				End Try
				Try
					b_reader = New BinaryReader(f_stream)
				Catch ex As System.Exception
					f_stream.Close()
					f_stream = Nothing
					Exit Sub
				End Try
				' The result of Read is not checked here; a failed read shows up as file_header
				' being Nothing.
				Read(b_reader)
				b_reader.Close()
				b_reader = Nothing
				f_stream.Close()
				f_stream = Nothing
			End If
		End Sub

		Public Sub New(br As BinaryReader)
			Read(br)
		End Sub

		''' <summary>
		''' Empties each channel's arrays and the list itself, leaving the object ready to be
		''' refilled by Read or AddOneCH.
		''' </summary>
		Public Sub Close()
			file_header = Nothing
			If clsCH IsNot Nothing Then
				Try
					For Each v In clsCH
						v.Close()
					Next
					clsCH.Clear()
				Catch ex As System.Exception
					'
				End Try
			End If
		End Sub

		''' <summary>
		''' Returns False and clears both fields when the 24-byte header cannot be read or CHCount
		''' is negative. A count of zero succeeds with clsCH left as Nothing.
		''' </summary>
		Public Function Read(br As BinaryReader) As Boolean
			If file_header Is Nothing Then
				file_header = New ClassFileHeader
			End If
			If file_header.Read(br) AndAlso file_header.CHCount >= 0 Then
				If file_header.CHCount = 0 Then
					clsCH = Nothing
					Return True
				End If
			Else
				file_header = Nothing
				clsCH = Nothing
				Return False
			End If

			' Decides whether each channel header stores its three counts as Int32 or Int16.
			Dim flag_new_version As Boolean = file_header.IsLR5000Version
			If clsCH IsNot Nothing Then
				clsCH = Nothing
			End If
			clsCH = New List(Of ClassCH)
			' All channel headers come before any channel data in the file, so they must be read
			' in this first loop. Merging the two loops would read data bytes as headers.
			For i As Integer = 0 To file_header.CHCount - 1
				Dim cch As New ClassCH(br, flag_new_version)
				cch.CH_Number = cch.ch_header.CHNumber
				clsCH.Add(cch)
			Next

			For Each cch In clsCH
				' Each header's DataNum gives the number of singles to read. A channel whose data
				' fails to read gets CH_Number 0 but stays in the list.
				cch.ReadCHData(br, cch.ch_header.DataNum)
			Next

			' Sorts by CH_Number in ascending order through ClassCH.CompareTo, so list order after
			' loading can differ from file order.
			clsCH.Sort()
			Return True
		End Function

		''' <summary>
		''' Returns False for a save number outside 1..16 or when CheckSaveData finds no samples.
		''' Otherwise it replaces any channel with the same save number.
		''' </summary>
		Public Function AddOneCH(setting As ClassLR5000Info.LR5000Settings, data_list As List(Of ClassLR5000Info.ClassRecvedRecordData), read_ch_number As Short, _
																read_item As enumItemKind, save_ch_number As Short) As Boolean
			If save_ch_number < 1 OrElse MAX_CH_NUMBER < save_ch_number Then
				Return False
			End If
			If CheckSaveData(setting, data_list, read_ch_number, read_item) = 0 Then
				Return False
			End If

			If file_header Is Nothing Then
				file_header = New ClassFileHeader
			End If
			If clsCH Is Nothing Then
				clsCH = New List(Of ClassCH)
			End If
			'remove each exist ch
			If CH_Exist(save_ch_number) Then
				' The loop exits right after RemoveAt, so only the first match is removed and the
				' shifted indices are never visited.
				For i As Integer = 0 To clsCH.Count - 1
					If clsCH(i) IsNot Nothing Then
						If clsCH(i).CH_Number = save_ch_number Then
							clsCH(i).Close()
							clsCH.RemoveAt(i)
							Exit For
						End If
					End If
				Next
			End If

			' An exception thrown by the header constructor, for example when setting.IntervalSec
			' is 0, is not caught by ClassCH and propagates out of this method.
			Dim cch As New ClassCH(save_ch_number, setting, data_list, read_ch_number, read_item)
			clsCH.Add(cch)
			clsCH.Sort()
			' Resyncs the header count with the list after a replace or an add.
			file_header.CHCount = clsCH.Count
			Return True
		End Function


		'save file function
		Public Function WriteHLBFile(a_file_name_full_path As String) As Boolean
			If file_header Is Nothing Then
				Return False
			End If
			If file_header.CHCount < 1 Then
				Return False
			End If

			If clsCH Is Nothing Then
				Return False
			End If
			If clsCH.Count < 1 Then
				Return False
			End If

			Dim f_stream As FileStream
			Dim b_writer As BinaryWriter

			Try
				f_stream = File.Create(a_file_name_full_path)
			Catch ex As System.Exception
				Throw New System.SystemException(ex.Message, ex)
			End Try

			Try
				b_writer = New BinaryWriter(f_stream)
			Catch ex As System.Exception
				f_stream.Close()
				f_stream = Nothing
				Throw New System.SystemException(ex.Message, ex)
			End Try

			Dim re As Boolean = False
			Try
				file_header.Write(b_writer)

				For Each v In clsCH
					' Headers are written with the width chosen by the file header's own version,
					' so Read later picks the same layout from the version it reads back.
					v.ch_header.Write(b_writer, file_header.IsLR5000Version)
				Next

				For Each v In clsCH
					v.ch_data.Write(b_writer)
				Next

				re = True
			Catch ex As System.Exception
				b_writer.Close()
				f_stream.Close()
				f_stream.Dispose()
				b_writer = Nothing
				f_stream = Nothing
				Throw New System.SystemException(ex.Message, ex)
			End Try
			b_writer.Close()
			f_stream.Close()
			f_stream.Dispose()
			b_writer = Nothing
			f_stream = Nothing
			Return re
		End Function

		''' <summary>
		''' Returns the number of samples that one device channel and item will produce, or 0 if
		''' nothing can be saved. Only channels 1 and 2 count, and RecMode 0 allows only INT. Record
		''' lengths are summed, halved when both channels are interleaved, and divided by 4 in
		''' RecMode 1, which stores four items per sample. Example: RecMode 1, both channels
		''' enabled, 800 values gives 800\2=400, then 400\4=100 samples.
		''' </summary>
		Friend Shared Function CheckSaveData(setting As ClassLR5000Info.LR5000Settings, data_list As List(Of ClassLR5000Info.ClassRecvedRecordData), read_ch_number As Short, _
																				 read_item As enumItemKind) As Integer
			If read_ch_number <> 1 And read_ch_number <> 2 Then
				Return 0
			End If
			' IIf evaluates both branches and returns Object, and the CType picks out the chosen
			' channel's settings.
			If Not CType(IIf(read_ch_number = 1, setting.CH1, setting.CH2), ClassLR5000Info.CHSetting).Enabled Then
				Return 0
			End If
			If read_item <> enumItemKind.INT And setting.RecMode = 0 Then
				Return 0
			End If

			Dim byte_len As Integer = 0
			For Each v In data_list
				If v Is Nothing Then
				ElseIf v.RecordData Is Nothing Then
				Else
					byte_len += v.RecordData.Length
				End If
			Next

			If byte_len = 0 Then
				Return 0
			End If

			If setting.CH1.Enabled And setting.CH2.Enabled Then
				byte_len \= 2
			End If

			If setting.RecMode = 1 Then
				byte_len = byte_len \ 4
			End If

			Return byte_len
		End Function

		''' <summary>
		''' Returns "" when nothing is loaded or the requested channel is absent.
		''' </summary>
		Public Function CHComment(ch_number As Short) As String
			If file_header Is Nothing Then
				Return ""
			End If
			If clsCH Is Nothing Then
				Return ""
			End If
			Dim cch As ClassCH = GetCH(ch_number)
			If cch Is Nothing Then
				Return ""
			End If
			Return cch.ch_header.Comment
		End Function

		Public Function CHCount() As Integer
			Return file_header.CHCount
		End Function

		''' <summary>
		''' Returns Nothing rather than an empty list when there are no channels. Otherwise the list
		''' is sorted in ascending order.
		''' </summary>
		Public Function CHNumbers() As List(Of Short)
			If CHCount() < 1 Then
				Return Nothing
			End If
			Dim ch_list As New List(Of Short)
			For Each ch In clsCH
				Dim ch_number As Short = ch.CH_Number
				ch_list.Add(ch_number)
			Next
			ch_list.Sort()
			Return ch_list
		End Function

		Public Function CH_Exist(ch_number As Short) As Boolean
			Return GetCH(ch_number) IsNot Nothing
		End Function

		''' <summary>
		''' Does a linear search that skips Nothing entries and returns the first channel with a
		''' matching number.
		''' </summary>
		Private Function GetCH(ch_number As Short) As ClassCH
			If file_header Is Nothing Then
				Return Nothing
			End If
			If file_header.CHCount = 0 Then
				Return Nothing
			End If
			If clsCH Is Nothing Then
				Return Nothing
			End If
			For Each v In clsCH
				If v IsNot Nothing AndAlso v.CH_Number = ch_number Then
					Return v
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Returns 0 for a channel that is not present; otherwise returns the header's sample
		''' count.
		''' </summary>
		Public Function CH_DataCount(ch_number As Short) As Integer
			Dim cch As ClassCH = GetCH(ch_number)
			If cch Is Nothing Then
				Return 0
			End If
			Return cch.ch_header.DataNum
		End Function

		''file header(20+2+2=24byte)
		Public Class ClassFileHeader
			''' <summary>
			''' Write copies exactly 20 bytes from title_byte, so the Shift_JIS form of this text
			''' must be at least 20 bytes long.
			''' </summary>
			Private title As String = "Brilavel DataMini      "
			Private title_byte() As Byte
			''' <summary>
			''' Write resets this from IsLR5000Version before emitting it, so saved files carry only
			''' 300 or 249.
			''' </summary>
			Private version As Short = 300
			Public CHCount As Short = 0

			Public Sub New()
				Dim sjis As Text.Encoding = Text.Encoding.GetEncoding("Shift_JIS")
				title_byte = sjis.GetBytes(title)
				sjis = Nothing
			End Sub

			Public Function IncCHCount() As Short 'CH追加
				' Caps the count at MAX_CH_NUMBER; once the cap is reached, the count no longer
				' increases.
				If CHCount >= MAX_CH_NUMBER Then
					Return MAX_CH_NUMBER
				End If

				CHCount += 1
				Return CHCount
			End Function

			Public Sub Write(br As BinaryWriter)
				Try
					br.Write(title_byte, 0, 20)
					If IsLR5000Version Then
						version = 300
					Else
						version = 249
					End If
					br.Write(version)
					br.Write(CHCount)
				Catch ex As System.Exception
					Throw New System.SystemException(ex.Message, ex)
				End Try
			End Sub

			''' <summary>
			''' Reads the same 20+2+2 byte layout that Write produces. A stream that ends before the
			''' two Int16 values throws, and this method reports that as False.
			''' </summary>
			Public Function Read(br As BinaryReader) As Boolean
				Try
					title_byte = br.ReadBytes(20)
					version = br.ReadInt16()
					CHCount = br.ReadInt16()
				Catch ex As System.Exception
					Return False
				End Try
				Return True
			End Function

			Public ReadOnly Property IsLR5000Version As Boolean
				Get
					Return version >= 300
				End Get
			End Property
		End Class

	End Class


	Public Class ClassCH
		Implements IComparable(Of ClassCH)

		''' <summary>
		''' Serves as the sort key; a value of 0 marks a channel that was not fully built or read.
		''' </summary>
		Public CH_Number As Short = 0
		Friend ch_header As ClassCHHeader                'ヘッダー部
		Friend ch_data As ClassCHData                    'データ部

		'save LR5000 record data to ClassCH
		Public Sub New(a_ch_number As Short, a_setting As ClassLR5000Info.LR5000Settings, a_data_list As List(Of ClassLR5000Info.ClassRecvedRecordData), _
																						 a_read_ch_number As Short, a_read_item_number As enumItemKind)
			' On any early exit, ch_header and ch_data stay Nothing and CH_Number stays 0.
			If a_ch_number < 1 OrElse ClassHLB.MAX_CH_NUMBER < a_ch_number Then
				Exit Sub
			End If

			Dim l As Integer = ClassHLB.CheckSaveData(a_setting, a_data_list, a_read_ch_number, a_read_item_number)
			If l = 0 Then
				Exit Sub
			End If

			ch_header = New ClassCHHeader(a_setting, a_data_list, a_read_ch_number, a_read_item_number, a_ch_number, l)
			If ch_header.CHNumber = 0 Then
				Exit Sub
			End If
			' A failure while converting the data is swallowed, which leaves a header with ch_data
			' Nothing and CH_Number 0.
			Try
				ch_data = New ClassCHData(a_setting, a_data_list, a_read_ch_number, a_read_item_number)
				CH_Number = a_ch_number
			Catch ex As System.Exception
				'
			End Try

			Exit Sub
		End Sub

		' read from hlb file
		Public Sub New(br As BinaryReader, flag_new_version As Boolean)
			ReadCHHedaer(br, flag_new_version)
		End Sub

		''' <summary>
		''' Clears any previous header and data first. A header with DataNum 0 keeps CH_Number 0,
		''' although ClassHLB.Read then copies the header's CHNumber over it.
		''' </summary>
		Public Function ReadCHHedaer(br As BinaryReader, flag_new_version As Boolean) As Boolean
			Me.Clear()
			ch_header = New ClassCHHeader(br, flag_new_version)
			If ch_header.DataNum = 0 Then
				CH_Number = 0
			End If
		End Function

		''' <summary>
		''' The first call creates the data array; later calls reuse the existing object through
		''' ClassCHData.Read. Any failure sets CH_Number to 0.
		''' </summary>
		Public Function ReadCHData(br As BinaryReader, data_count As Integer) As Boolean
			Dim re As Boolean = False
			If ch_data Is Nothing Then
				Try
					ch_data = New ClassCHData(br, data_count)
					re = True
				Catch ex As System.Exception
					If ch_data IsNot Nothing Then
						ch_data.Close()
					End If
					re = False
				End Try
			Else
				ch_data.Close()
				re = ch_data.Read(br, data_count)
			End If
			If re = False Then
				CH_Number = 0
			End If
			Return re
		End Function


		Public Sub Close()
			Me.Clear()
		End Sub

		Public Sub Clear()
			Try
				CH_Number = 0
				ch_header = Nothing
				If ch_data IsNot Nothing Then
					ch_data.Close()
				End If
				ch_data = Nothing
			Catch ex As System.Exception
				'
			End Try
		End Sub

		Public Function CompareTo(other As ClassCH) As Integer Implements IComparable(Of ClassCH).CompareTo
			' Gives ascending CH_Number order. The difference of two numbers in 0..16 always fits
			' in a Short.
			Return CType(Me.CH_Number - other.CH_Number, Short)
		End Function


		'ch data header(4x16=64bytes)
		Public Class ClassCHHeader
			''' <summary>
			''' One-based in memory and zero-based on disk, because Write subtracts 1 and Read adds
			''' 1.
			''' </summary>
			Public CHNumber As Short                             'Brilavel CH(1~16)
			Public DataNum As Integer
			''' <summary>
			''' When built from records, this equals DataNum-1, and LastDataNo2 equals DataNum-2.
			''' </summary>
			Private LastDataNo As Integer                            'Brilavel:DataNum-1
			Private LastDataNo2 As Integer
			Private LastTime As Integer                              'int (time at last) time from start to last sec
			Public MeasureUnit As Short                          'Brilavel:表示単位
			Public MeasureDot As Short                           'Brilavel:小数点(0-3)
			Public IntervalSec As Short
			Public IntervalNo As Byte
			Public MeasureStartDate As Date
			Public MeasureStopDate As Date
			Public ScaleEnabled As Short
			Public ScaleA As Single 'Brilavel:floatで表現#
			Public ScaleB As Single 'Brilavel:floatで表現#
			Public ScaleUnit As Short
			Public MeasureUnitStr As String
			Public Comment As String
			Public ScaleUnitStr As String
			Public SerialNoStr As String
			Public ModuleKind As Short
			Public AlarmDp As Short
			Public AlarmHiInt As Short
			Public AlarmLoInt As Short
			Public AlarmHiStr As String
			Public AlarmLoStr As String
			Public AlarmJudge As Short
			Public AveOn As Short

			''' <summary>
			''' Column 0 holds an interval in seconds and column 1 the byte code stored in
			''' IntervalNo. convIntervalIndex returns 14 for any interval not listed.
			''' </summary>
			Private Shared tableIntervalIndex(,) As Object = _
			{{-1, CType(14, Byte)},
			{1, CType(14, Byte)},
			{2, CType(0, Byte)},
			{5, CType(1, Byte)},
			{10, CType(2, Byte)},
			{15, CType(3, Byte)},
			{20, CType(4, Byte)},
			{30, CType(5, Byte)},
			{60, CType(6, Byte)},
			{120, CType(7, Byte)},
			{300, CType(8, Byte)},
			{600, CType(9, Byte)},
			{900, CType(10, Byte)},
			{1200, CType(11, Byte)},
			{1800, CType(12, Byte)},
			{3600, CType(13, Byte)},
			{86400, CType(15, Byte)}}

			' convert save data to clscu
			Public Sub New(setting As ClassLR5000Info.LR5000Settings, data_list As List(Of ClassLR5000Info.ClassRecvedRecordData), read_ch_number As Short, _
										read_item As enumItemKind, save_ch_number As Short, data_count As Integer)
				' data_count is the sample count from CheckSaveData. With IntervalSec 60 and 100
				' samples, LastTime is 5940 and the stop date falls 5940 seconds after the start.
				CHNumber = save_ch_number
				DataNum = data_count
				LastDataNo = DataNum - 1
				LastDataNo2 = LastDataNo - 1
				LastTime = setting.IntervalSec * (data_count - 1)
				' A zero interval throws here, after LastTime has already been computed as 0.
				If setting.IntervalSec = 0 Then
					Throw New System.SystemException("0.5秒の設定には対応していません")
				End If
				IntervalSec = setting.IntervalSec
				IntervalNo = convIntervalIndex(setting)
				Dim cmt As String = IIf(read_ch_number = 1, setting.CH1_Comment, setting.CH2_Comment)
				' The comment is forced to exactly 50 Shift_JIS bytes, ending in a zero, to match
				' its field width in Write.
				Comment = getStringN(cmt, 50)
				SerialNoStr = convSerialString(setting)
				ModuleKind = setting.ModuleKind
				' The first record's date is used. The list is never empty here, because
				' CheckSaveData returned a nonzero count.
				MeasureStartDate = getStartDate(data_list)
				MeasureStopDate = MeasureStartDate.AddSeconds((data_count - 1) * setting.IntervalSec)

				Dim chs As ClassLR5000Info.CHSetting = IIf(read_ch_number = 1, setting.CH1, setting.CH2)
				MeasureUnit = convUnit(chs.UnitString, chs.DispExp)
				MeasureDot = convDp(chs)
				MeasureUnitStr = chs.UnitString
				' Adds the "m" prefix for exponent -3, matching convUnit's milli codes 6 and 7.
				If chs.DispExp = -3 Then
					MeasureUnitStr = "m" + MeasureUnitStr
				End If
				' AveOn uses its own codes (INT 0, AVE 1, MAX 2, MIN 3), which differ from the
				' enum's ordinal values.
				Select Case read_item
					Case enumItemKind.INT
						AveOn = 0
					Case enumItemKind.AVE
						AveOn = 1
					Case enumItemKind.MAX
						AveOn = 2
					Case enumItemKind.MIN
						AveOn = 3
					Case Else
						AveOn = 0
				End Select

				' When scaling is disabled, the identity scale A=1, B=0 is stored, and ScaleUnit
				' repeats the measured unit.
				If chs.Scaling.Enabeled = False Then
					ScaleEnabled = 0
					ScaleA = 1
					ScaleB = 0
					ScaleUnit = MeasureUnit
					ScaleUnitStr = ""
				Else
					ScaleEnabled = 1
					ScaleA = chs.Scaling.A
					ScaleB = chs.Scaling.B
					ScaleUnit = convUnit(chs.Scaling.UnitString, chs.Scaling.Exp)
					ScaleUnitStr = chs.Scaling.UnitString
					Dim exp_str As String = getExpString(chs.Scaling.Exp)
					' A single-space table entry means no prefix. An unmatched exponent returns
					' "", and prepending that changes nothing.
					If exp_str <> " " Then
						ScaleUnitStr = exp_str + ScaleUnitStr
					End If
				End If
				' The alarm fields are always stored with these fixed defaults.
				AlarmDp = -1
				AlarmHiInt = 0
				AlarmHiStr = ""
				AlarmLoInt = 0
				AlarmLoStr = ""
				AlarmJudge = 0
				Dim alarm_enable As Boolean = chs.Alarm.Enabled
			End Sub

			''' <summary>
			''' Searches TableExp rows linearly: column 0 holds the exponent and column 1 the prefix
			''' text.
			''' </summary>
			Private Function getExpString(a_exp As Integer) As String
				For i As Integer = 0 To UBound(ClassLR5000Info.LR5000Settings.TableExp, 1)
					If CInt(ClassLR5000Info.LR5000Settings.TableExp(i, 0)) = a_exp Then
						Return ClassLR5000Info.LR5000Settings.TableExp(i, 1)
					End If
				Next
				Return "" 'erro value
			End Function

			Private Function getStartDate(data_list As List(Of ClassLR5000Info.ClassRecvedRecordData)) As DateTime
				If data_list Is Nothing Then
					Return DateTime.MinValue
				End If
				Return data_list(0).FirstDataDate
			End Function

			''' <summary>
			''' Encodes to Shift_JIS, resizes to exactly len bytes by cutting or zero-padding,
			''' zeroes the last byte, and decodes again. With len 50, a 60-byte comment keeps its
			''' first 49 bytes.
			''' </summary>
			Private Function getStringN(str As String, len As Integer) As String
				Dim s_bytes As Byte()
				s_bytes = Tool.SJIS_Encording.GetBytes(str)
				ReDim Preserve s_bytes(len - 1)
				s_bytes(len - 1) = 0
				Return Tool.SJIS_Encording.GetString(s_bytes)
			End Function

			Private Function convSerialString(setting As ClassLR5000Info.LR5000Settings) As String
				' Pads the serial to nine digits and prefixes "20", its first two digits and a
				' hyphen; for example, 123456789 gives "2012-123456789".
				Dim sn As String = setting.SerialNumber.ToString("000000000")
				sn = "20" + sn.Substring(0, 2) + "-" + sn
				Return sn
			End Function

			''' <summary>
			''' Returns ℃ → 0, % → 2, V → 3 (mV 6), A → 4 (mA 7), and any other unit, including
			''' empty, → 5.
			''' </summary>
			Private Function convUnit(unit_str As String, disp_exp As Integer) As Short
				Select Case unit_str
					Case "℃"
						Return 0
					Case "%"
						Return 2
					Case "A"
						Return IIf(disp_exp = -3, 7, 4)
					Case "V"
						Return IIf(disp_exp = -3, 6, 3)
					Case ""
						Return 5
				End Select
				Return 5
			End Function

			''' <summary>
			''' Maps DispDP_Point 0..3 in reverse to 3..0; any other value gives 0.
			''' </summary>
			Private Function convDp(ch As ClassLR5000Info.CHSetting) As Short
				Select Case ch.DispDP_Point
					Case 0
						Return 3
					Case 1
						Return 2
					Case 2
						Return 1
					Case 3
						Return 0
				End Select
				Return 0
			End Function

			''' <summary>
			''' An interval must match a table row exactly; otherwise the fallback code 14 is
			''' returned.
			''' </summary>
			Private Function convIntervalIndex(setting As ClassLR5000Info.LR5000Settings) As Byte
				For i As Integer = 0 To UBound(tableIntervalIndex, 1)
					If CInt(tableIntervalIndex(i, 0)) = setting.IntervalSec Then
						Return tableIntervalIndex(i, 1)
					End If
				Next
				Return 14
			End Function

			' read header from file
			Public Sub New(br As BinaryReader, flag_new_version As Boolean)
				' A failed read marks the header with CHNumber 0, while the fields already read
				' keep their values.
				If Read(br, flag_new_version) = False Then
					CHNumber = 0
				End If
				Exit Sub
			End Sub

			'private
			Private Function writeDate(d As Date, bw As BinaryWriter) As Boolean
				Try
					Dim s As Double = d.ToOADate()
					Dim bs As Byte() = BitConverter.GetBytes(s)
					If bs.Length < 8 Then
						ReDim bs(7)
					End If
					bw.Write(bs, 0, 8)
				Catch ex As System.Exception
					Throw New System.SystemException(ex.Message, ex)
				End Try
				Return True
			End Function

			''' <summary>
			''' The field order and widths must match Read exactly. The version flag chooses Int32
			''' or Int16 for the three counts. The strings use fixed fields of 20, 50, 10, 15, 10
			''' and 10 bytes, each ending in 0x0D.
			''' </summary>
			Public Sub Write(bw As BinaryWriter, flag_new_version As Boolean)
				Try
					bw.Write(CType(CHNumber - 1, Short))
					If flag_new_version Then
						bw.Write(DataNum)
						bw.Write(LastDataNo)
						bw.Write(LastDataNo2)
					Else
						bw.Write(CType(DataNum, Short))
						bw.Write(CType(LastDataNo, Short))
						bw.Write(CType(LastDataNo2, Short))
					End If
					bw.Write(LastTime)
					bw.Write(MeasureUnit)
					bw.Write(MeasureDot)
					bw.Write(IntervalSec)
					bw.Write(IntervalNo)
					writeDate(MeasureStartDate, bw)
					writeDate(MeasureStopDate, bw)
					bw.Write(ScaleEnabled)
					bw.Write(ScaleA)
					bw.Write(ScaleB)
					bw.Write(ScaleUnit)
					writeStringN_hlb(bw, MeasureUnitStr, 20)
					writeStringN_hlb(bw, Comment, 50)
					writeStringN_hlb(bw, ScaleUnitStr, 10)
					writeStringN_hlb(bw, SerialNoStr, 15)
					bw.Write(ModuleKind)
					bw.Write(AlarmDp)
					bw.Write(AlarmHiInt)
					bw.Write(AlarmLoInt)
					writeStringN_hlb(bw, AlarmHiStr, 10)
					writeStringN_hlb(bw, AlarmLoStr, 10)
					bw.Write(AlarmJudge)
					bw.Write(AveOn)
				Catch ex As System.Exception
					Throw New System.SystemException(ex.Message, ex)
				End Try

			End Sub

			''' <summary>
			''' Reads back the same layout as Write. A stream that ends early throws, and this
			''' method returns False with only some fields assigned.
			''' </summary>
			Public Function Read(br As BinaryReader, flag_new_version As Boolean) As Boolean
				Try

					CHNumber = br.ReadInt16() + 1
					If flag_new_version Then
						DataNum = br.ReadInt32()
						LastDataNo = br.ReadInt32()
						LastDataNo2 = br.ReadInt32()
					Else
						DataNum = br.ReadInt16()
						LastDataNo = br.ReadInt16()
						LastDataNo2 = br.ReadInt16()
					End If
					LastTime = br.ReadInt32()
					MeasureUnit = br.ReadInt16()
					MeasureDot = br.ReadInt16()
					IntervalSec = br.ReadInt16()
					IntervalNo = br.ReadByte()
					Dim d As DateTime = DateTime.FromOADate(br.ReadDouble)
					' Snaps the decoded dates to whole seconds, which absorbs small errors left by
					' the double conversion.
					MeasureStartDate = RoundUp(d, 100)
					d = DateTime.FromOADate(br.ReadDouble)
					MeasureStopDate = RoundUp(d, 100)
					ScaleEnabled = br.ReadInt16()
					ScaleA = br.ReadSingle()
					ScaleB = br.ReadSingle()
					ScaleUnit = br.ReadInt16()
					MeasureUnitStr = GetStringSJIS_hlb(br.ReadBytes(20))
					Comment = GetStringSJIS_hlb(br.ReadBytes(50))
					ScaleUnitStr = GetStringSJIS_hlb(br.ReadBytes(10))
					SerialNoStr = GetStringSJIS_hlb(br.ReadBytes(15))
					ModuleKind = br.ReadInt16()
					AlarmDp = br.ReadInt16()
					AlarmHiInt = br.ReadInt16()
					AlarmLoInt = br.ReadInt16()
					AlarmHiStr = GetStringSJIS_hlb(br.ReadBytes(10))
					AlarmLoStr = GetStringSJIS_hlb(br.ReadBytes(10))
					AlarmJudge = br.ReadInt16()
					AveOn = br.ReadInt16()
				Catch ex As System.Exception
					Return False
				End Try
				Return True
			End Function

			''' <summary>
			''' Turns every 0x0D byte into 0 in the caller's array, then decodes and trims,
			''' reversing writeStringN_hlb.
			''' </summary>
			Public Function GetStringSJIS_hlb(Bytes As Byte()) As String
				If Bytes Is Nothing Then
					Return String.Empty
				End If
				For i As Integer = 0 To Bytes.Length - 1
					If Bytes(i) = &HD Then
						Bytes(i) = 0
					End If
				Next
				Return GetStringSJIS(Bytes)
			End Function

			Public Function GetStringSJIS(Bytes As Byte()) As String
				If Bytes Is Nothing Then
					Return String.Empty
				Else
					' The zero padding of the field is trimmed with the white space.
					Return Text.Encoding.GetEncoding("Shift_JIS").GetString(Bytes).TrimEnd(ChrW(0)).TrimEnd(New [Char]() {})
				End If
			End Function

			''' <summary>
			''' Adds ms milliseconds (10,000 ticks each) and then truncates to a whole second
			''' (10,000,000 ticks). With ms 100, 12:00:04.950 becomes 12:00:05, while 12:00:04.800
			''' stays 12:00:04.
			''' </summary>
			Private Function RoundUp(d As Date, ms As Integer) As Date
				Dim dvalue As Long = d.Ticks + ms * 10000L
				Return New DateTime((dvalue \ 10000000) * 10000000)
			End Function

		End Class

		'ch data
		Public Class ClassCHData
			''' <summary>
			''' Holds one single per sample; flagged samples hold the sentinel constants below.
			''' </summary>
			Public MeasData() As Single 'Brilavel:ChartData

			Private Const OVERDATA As Single = 9.99999E+30F
			Private Const MOVERDATA As Single = -9.99999E+30F
			Private Const ERRDATA As Single = 9.99997E+30F


			' convert data from LR5000
			Public Sub New(setting As ClassLR5000Info.LR5000Settings, data_list As List(Of ClassLR5000Info.ClassRecvedRecordData), read_ch_number As Short, _
																									read_item As enumItemKind)
				' Values in each record are interleaved per sample: for CH1 and then CH2, each
				' enabled channel contributes 1 value in RecMode 0 or 4 in RecMode 1 (AVE, MAX,
				' MIN, INT). Reading CH2 MAX with both channels in RecMode 1 takes index 5 of
				' every group of 8.
				Dim data_type_count As Integer = ClassHLB.CheckSaveData(setting, data_list, read_ch_number, read_item)
				If data_type_count = 0 Then
					Throw New System.SystemException("No save data")
				End If
				ReDim MeasData(data_type_count - 1)

				Dim meas_status As Define.MEAS_DATA_STATUS
				Dim sum_ch_num As Integer = IIf(setting.RecMode = 0, 1, 4)
				' This counter is reused as the write index into MeasData.
				data_type_count = 0
				For Each cell In data_list
					If cell Is Nothing Then
						Continue For
					End If
					If cell.RecordData Is Nothing Then
						Continue For
					End If
					Dim spos As Integer = 0
					While spos < cell.RecordData.Length
						'check CH1 CH2
						For ch_num As Integer = 1 To 2
							Dim ch_setting As ClassLR5000Info.CHSetting = IIf(ch_num = 1, setting.CH1, setting.CH2)
							For ave_num As Integer = 0 To sum_ch_num - 1
								If ch_num = read_ch_number And ch_setting.Enabled _
										And ((setting.RecMode = 0 And read_item = enumItemKind.INT And ave_num = 0) _
										Or (setting.RecMode = 1 And ave_num = CType(read_item, Integer))) Then
									MeasData(data_type_count) = ch_setting.ConvADData2DispSingle(cell.RecordData(spos), meas_status)
									' A nonzero status replaces the converted value with one of
									' the sentinels.
									If meas_status <> 0 Then
										MeasData(data_type_count) = convErrorDataLR2CU(meas_status, MeasData(data_type_count))
									End If
									data_type_count += 1
									spos += 1
								ElseIf ch_setting.Enabled Then
									' A value belonging to another enabled channel or item is
									' skipped. Disabled channels take up no slots.
									spos += 1
								End If
								' Once the array is full, the rest of the current record is
								' skipped.
								If data_type_count >= MeasData.Length Then
									spos = cell.RecordData.Length
								End If
								If spos >= cell.RecordData.Length Then
									Exit For
								End If
							Next
						Next
					End While
				Next
			End Sub

			'from hlb file
			Public Sub New(br As BinaryReader, data_count As Integer)
				' Both failure paths leave an empty array and throw, so ReadCHData can report the
				' failure.
				If data_count < 1 Then
					ReDim MeasData(-1)
					Throw New System.SystemException("data count < 1")
				End If
				' Checking the stream length first keeps a corrupt DataNum from allocating a huge
				' array.
				If Not fitsInStream(br, data_count) Then
					ReDim MeasData(-1)
					Throw New System.SystemException("data count > remaining data")
				End If
				Try
					ReDim MeasData(data_count - 1)
					For i As Integer = 0 To data_count - 1
						MeasData(i) = br.ReadSingle
					Next
				Catch ex As System.Exception
					ReDim MeasData(-1)
					Throw New System.SystemException(ex.Message)
				End Try
				Exit Sub
			End Sub

			' clear
			Public Sub Close()
				' Leaves an empty array rather than Nothing, so a later Write outputs nothing.
				ReDim MeasData(-1)
			End Sub

			Public Function Write(bw As BinaryWriter) As Boolean
				Try
					For Each v As Single In MeasData
						' Each value is written as 4 bytes, in the little-endian order that
						' BinaryWriter always uses.
						bw.Write(v)
					Next
				Catch ex As System.Exception
					Throw New System.SystemException(ex.Message, ex)
				End Try
				Return True
			End Function

			'from file
			Public Function Read(br As BinaryReader, data_count As Integer) As Boolean
				' A count of 0 succeeds with an empty array. A negative count or a stream that is
				' too short returns False.
				ReDim MeasData(-1)
				If data_count < 0 Then
					Return False
				ElseIf data_count = 0 Then
					Return True
				End If
				If Not fitsInStream(br, data_count) Then
					Return False
				End If
				ReDim MeasData(data_count - 1)
				Try
					For i As Integer = 0 To data_count - 1
						MeasData(i) = br.ReadSingle()
					Next
				Catch ex As System.Exception
					Return False
				End Try
				Return True
			End Function

			''' <summary>
			''' Each single needs 4 bytes, so 100 samples require 400 bytes remaining. Non-seekable
			''' streams are assumed to fit, and the Long arithmetic prevents overflow.
			''' </summary>
			Private Shared Function fitsInStream(br As BinaryReader, data_count As Integer) As Boolean
				Dim s As Stream = br.BaseStream
				If s Is Nothing OrElse Not s.CanSeek Then
					Return True
				End If
				Return CLng(data_count) * 4L <= s.Length - s.Position
			End Function

			Private Function convErrorDataLR2CU(meas_data_status As Define.MEAS_DATA_STATUS, meas_data As Single) As Single
				Dim data As Single
				' ND, BT and OFF map to ERRDATA, OVER to OVERDATA and MOVER to MOVERDATA; any
				' other status keeps the converted value.
				Select Case meas_data_status
					Case Define.MEAS_DATA_STATUS.ND_STATUS
						data = ERRDATA
					Case Define.MEAS_DATA_STATUS.BT_STATUS
						data = ERRDATA
					Case Define.MEAS_DATA_STATUS.OVER_STATUS
						data = OVERDATA
					Case Define.MEAS_DATA_STATUS.OFF_STATUS
						data = ERRDATA
					Case Define.MEAS_DATA_STATUS.MOVER_STATUS
						data = MOVERDATA
					Case Else
						data = meas_data
				End Select
				Return data
			End Function
			''' <summary>
			''' Both infinities map to ERRDATA, Single.MaxValue to OVERDATA and Single.MinValue to
			''' MOVERDATA; any other value passes through unchanged.
			''' </summary>
			Private Function convErrorDataCU2LR(meas_data As Single) As Single
				Dim in_data As Single = meas_data
				Select Case in_data
					Case Single.NaN
						Return ERRDATA
					Case Single.PositiveInfinity
						Return ERRDATA
					Case Single.MaxValue
						Return OVERDATA
					Case Single.MinValue
						Return MOVERDATA
					Case Single.NegativeInfinity
						Return ERRDATA
					Case Else
						Return meas_data 'Not Erro data
				End Select
			End Function

		End Class

	End Class


End Class
