' Sends LR5092 requests and, for the two list queries, gathers their replies before handing them
' to the analyzer. Each public method builds a command object or send arguments through
' ModuleMakePacket, then passes them to CommRequestJob or send_LR5092NormalCommand. Both list
' queries go through recv_LR5092RecDataInfoQuery_CommonJob. It resets the shared packet list and
' completion flag, sends with CallBackFunction_LR5092RecInfoQuery as the callback, and pumps
' events until that callback sets the flag. The packets it collected are then parsed into the
' caller's list. The reset must happen before the request is sent, so that callback writes land on
' fresh state.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Brilavel.LR5000.Lib
Partial Friend Class ClassLR5000CommManager
	''' <summary>リクエストを解析する関数(CommManagerからの呼び出し用の宣言)</summary>
	''' <param name="packet">取得されたパケット</param>
	''' <returns>生成されたオブジェクト</returns>
	Public Delegate Function Delegate_AnalyzeFunction( _
		ByVal packet As ClassLR5000Packet.ApplicationPacket, _
		ByRef comm_status As ClassCommManager.CommStatus _
	) As Object

	Partial Friend Class ClassLR509xDevice

		''' <summary>
		''' LR5092記録情報開始フォルダ名の一覧取得要求を送信する
		''' </summary>
		''' <param name="a_info">コマンド送信のために必要な情報</param>
		''' <param name="rec_info_list">取得された情報を格納する先のリスト</param>
		''' <returns>通信の状態を返す</returns>
		Public Function test_Recv_LR5092RecStartList(ByVal a_info As ClassLR5092.ClassLR5092_FirmRecDataInfo, ByRef rec_info_list As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo)) As ClassCommManager.CommStatus
			' A new command object is built here, and a_info supplies only the module kind and
			' serial number.
			Dim packet As ClassLR5092.ClassLR5092_FirmRecDataInfo = New ClassLR5092.ClassLR5092_FirmRecDataInfo
			With a_info
				packet.SetCommand_GetRecStartFolderList _
					(.ModuleKind, .SerialNumber)
			End With
			Dim wait_time_ms As Integer = 2000
			Return Me.recv_LR5092RecDataInfoQuery_CommonJob(packet, rec_info_list, wait_time_ms, False)
		End Function
		''' <summary>
		''' LR5092 記録ID配下のデータファイル情報(ファイル名・記録日時)の一覧取得要求を送信する
		''' </summary>
		''' <param name="a_info">コマンド送信のために必要な情報</param>
		''' <param name="rec_info_list">取得された情報を格納する先のリスト</param>
		''' <returns>通信の状態を返す</returns>
		Public Function test_Recv_LR5092RecFileList(ByVal a_info As ClassLR5092.ClassLR5092_FirmRecDataInfo, ByRef rec_info_list As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo)) As ClassCommManager.CommStatus
			Dim packet As ClassLR5092.ClassLR5092_FirmRecDataInfo = New ClassLR5092.ClassLR5092_FirmRecDataInfo
			With a_info
				' The firmware-version check feeds both the command here and the analyzer's
				' extended-format flag below, so the request and its parsing always agree on the
				' format.
				packet.SetCommand_GetRecDataFileList _
					(.ModuleKind, .SerialNumber, .RecID, .RecStartTime, ClassLR5092.isLR5092SupportCollectedTime(_LR5092_FirmwareVersion))
			End With
			Dim wait_time_ms As Integer = 2000
			Return Me.recv_LR5092RecDataInfoQuery_CommonJob(packet, rec_info_list, wait_time_ms, ClassLR5092.isLR5092SupportCollectedTime(_LR5092_FirmwareVersion))
		End Function
		''' <summary>
		''' LR5092記録ファイルの送信要求を行う
		''' </summary>
		''' <param name="a_SDCard">Trueの時、SDカード上のファイルを対象とする</param>
		''' <param name="a_ModuleKind">測定モジュールの種類</param>
		''' <param name="a_LR5000SerialNumber">ロガーのシリアルナンバー</param>
		''' <param name="a_recID">記録ID</param>
		''' <param name="a_recordStartTime">記録開始時刻</param>
		''' <param name="a_startTime">取得の開始時刻</param>
		''' <returns>通信の状態を返す</returns>
		Public Function test_LR5092FileQuery _
		 ( _
			ByVal a_SDCard As Boolean, _
			ByVal a_ModuleKind As Integer, _
			ByVal a_LR5000SerialNumber As Integer, _
			ByVal a_recID As Integer, _
			ByVal a_recordStartTime As DateTime, _
			ByVal a_startTime As DateTime, _
			ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, _
			ByVal a_CancelFunction As ClassCommManager.Delegate_IsCancelFunction _
		) As ClassCommManager.CommStatus
			Dim fileinfo As ClassLR5092.ClassLR5092_FirmRecDataInfo = New ClassLR5092.ClassLR5092_FirmRecDataInfo
			' The record ID is narrowed to a byte for the command.
			Dim recID As Byte = Tool.Integer2Byte(a_recID)
			Dim recTime As UInteger = Tool.To2300Time(a_recordStartTime)
			Dim StartTime As UInteger = Tool.To2300Time(a_startTime)
			' The end of the requested range is the current time when this method is called, so
			' the request covers a_startTime up to now.
			Dim en As UInteger = Tool.To2300Time(Now)
			fileinfo.SetCommand_GetRecFile(a_SDCard, a_ModuleKind, a_LR5000SerialNumber, recID, recTime, StartTime, en)
			Dim send_args As ClassSendArgsLR5000 = ModuleMakePacket.MakeLR5092_FileQuery(fileinfo)

			Dim wait_time_ms As Integer
			wait_time_ms = 2000
			' The caller's callback and cancel function are passed straight through. Results
			' arrive through the callback, and this returns only the status of issuing the
			' request.
			Return Me.CommRequestJob(send_args, False, a_CallBackFunction, a_CancelFunction, wait_time_ms)
		End Function
		''' <summary>
		''' LR5092記録データの情報・サンプリング間隔情報ファイル名一覧取得要求を送信する
		''' ・操作完了まで待機する
		''' </summary>
		''' <param name="a_rec_info">コマンド送信のために必要な情報</param>
		''' <param name="rec_inf_list">ファイル参照情報</param>
		''' <param name="a_wait_ms">待機時間[ms]</param>
		''' <param name="a_ex_format">拡張フォーマットフラグ(LR5092_Ver4.30以降:True,Ver4.20以前:False)</param>
		''' <returns>通信の状態を返す</returns>
		Private Function recv_LR5092RecDataInfoQuery_CommonJob(ByVal a_rec_info As ClassLR5092.ClassLR5092_FirmRecDataInfo, ByRef rec_inf_list As List(Of ClassLR5092.ClassLR5092_FirmRecDataInfo), ByVal a_wait_ms As Integer, ByVal a_ex_format As Boolean) As ClassCommManager.CommStatus
			Dim send_args As ClassSendArgsLR5000 = ModuleMakePacket.MakeLR5092_RecDataInfoQuery(a_rec_info)
			' The packet list is created on first use and then reused across queries.
			If LR5092RecDataInfoPacketList Is Nothing Then
				LR5092RecDataInfoPacketList = New List(Of ClassLR5000Packet.ApplicationPacket)
			End If
			' Packets left from an earlier query are cleared and the flag is reset to 0. This must
			' happen before CommRequestJob, because the callback appends to the list and sets the
			' flag.
			LR5092RecDataInfoPacketList.Clear()
			Call System.Threading.Thread.VolatileWrite(iLR5092InfoRecvCompleted, 0)

			Dim status As ClassCommManager.CommStatus = Me.CommRequestJob(send_args, False, New ClassCommManager.Delegate_CommCompleted(AddressOf CallBackFunction_LR5092RecInfoQuery), Nothing, a_wait_ms)
			' If issuing the request fails, the method returns here without entering the wait
			' loop.
			If status <> ClassCommManager.CommStatus.COMM_OK Then
				Return status
			End If
			' The loop ends only when the callback writes 1 to the flag. Meanwhile MyDoEvents
			' keeps other pending work running.
			Do While System.Threading.Thread.VolatileRead(iLR5092InfoRecvCompleted) = 0
				Tool.MyDoEvents()
			Loop
			' This status was stored by the callback: either the error it received or COMM_OK.
			If LR5092RecDataInfoQueryStatus <> ClassCommManager.CommStatus.COMM_OK Then
				Return LR5092RecDataInfoQueryStatus
			End If
			' The analyzer fills rec_inf_list from every packet collected, in arrival order.
			status = clsLR5000Manager.AnalyzeLR5092_RecDataInfoQuery(LR5092RecDataInfoPacketList, rec_inf_list, a_ex_format)
			If status <> ClassCommManager.CommStatus.COMM_OK Then
				Return status
			End If
			Return ClassCommManager.CommStatus.COMM_OK
		End Function

		''' <summary>
		'''LR5092にIrDAモジュールの使用タイムアウト時間を設定する
		''' </summary>
		''' <param name="a_timeout_ms">タイムアウト時間[ms]</param>
		Public Function Send_LR5092SetIrDATimeout_ms(ByVal a_timeout_ms As Integer) As ClassCommManager.CommStatus
			' A fixed 1000 ms wait is used for this short setting command.
			Dim wait_ms As Integer = 1000
			Dim send_args As ClassSendArgsLR5000 = ModuleMakePacket.MakeLR5092_SetIrDATimeout_ms(a_timeout_ms)
			Return Me.send_LR5092NormalCommand(send_args, wait_ms, True, Nothing)
		End Function
		''' <summary>
		''' LR5092に記録データを書き込む格納領域を初期化する要求を行う
		''' </summary>
		''' <returns>通信の状態を返す</returns>
		Public Function Send_LR5092ClearAllData() As ClassCommManager.CommStatus
			' Clearing the storage area waits DEFAULT_TIMEOUT_MS rather than the fixed waits used
			' elsewhere in this class.
			Dim wait_ms As Integer = DEFAULT_TIMEOUT_MS
			Dim send_args As ClassSendArgsLR5000 = ModuleMakePacket.MakeLR5092_ClearAllDataCommand()
			Return Me.send_LR5092NormalCommand(send_args, wait_ms, True, Nothing)
		End Function

		''' <summary>
		''' LR5092記録データの情報・サンプリング間隔情報ファイル名一覧要求の状態を受け取る関数
		''' </summary>
		''' <param name="a_status">通信状態</param>
		Private Sub CallBackFunction_LR5092RecInfoQuery(ByVal a_status As ClassCommManager.CommStatus, ByVal obj As Object)
			'エラーか
			If (a_status <> ClassCommManager.CommStatus.COMM_OK) And (a_status <> ClassCommManager.CommStatus.RECEIVED_PART) Then
				' Any status other than COMM_OK or RECEIVED_PART ends the query. The partial
				' packets are discarded, the status is recorded and the waiting loop is released.
				LR5092RecDataInfoPacketList.Clear()
				LR5092RecDataInfoQueryStatus = a_status
				'取得完了
				Call System.Threading.Thread.VolatileWrite(iLR5092InfoRecvCompleted, 1)
				Exit Sub
			End If
			' Both RECEIVED_PART and the final COMM_OK carry a packet, so the last packet is also
			' added before completion is signalled.
			LR5092RecDataInfoPacketList.Add(CType(obj, ClassLR5000Packet.ApplicationPacket))
			If a_status = ClassCommManager.CommStatus.COMM_OK Then
				' The status is stored before the flag is set, so the waiting loop sees the final
				' status once it reads 1.
				LR5092RecDataInfoQueryStatus = a_status
				'取得完了
				Call System.Threading.Thread.VolatileWrite(iLR5092InfoRecvCompleted, 1)
			End If
		End Sub

	End Class
End Class
