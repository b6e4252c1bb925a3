''' <summary>送信パケットを格納するためのクラス</summary>
Friend Class ClassCommRequest
	Private clsSendArgs As ClassSendArgsLR5000
	Public fSync As Boolean
	''' <summary>
	''' Created unsignaled in the constructor, so a thread that waits on it blocks until it is set
	''' or its wait times out.
	''' </summary>
	Friend mreSync As System.Threading.ManualResetEvent
	''' <summary>通信完了時の手続き</summary>
	Public CallBackFunction As ClassCommManager.Delegate_CommCompleted
	''' <summary>送信状態の取得</summary>
	Public IsCancel As ClassCommManager.Delegate_IsCancelFunction
	''' <summary>送信のタイムアウト時間</summary>
	Public Timeout_ms As Integer
	''' <summary>to PCからのリクエストに対しacknowledgeを返すことを要求する</summary>
	Public fSendAcknowledge As Boolean
	''' <summary>LR5092で相手からのシーケンスに対して応答acknowledgeを返すかの情報である。この情報は送受信用のリクエストに記録されLRからのacknowledgeに対しても引き継がれる</summary>
	Public fSendAcknowledgeLR5092 As Boolean

	Private _fSendCompleted As Boolean = False
	''' <summary>送信の完了状態</summary>
	Public Property fSendCompleted() As Boolean
		Get
			Return _fSendCompleted
		End Get
		Set(ByVal Value As Boolean)
			' Clearing this flag also clears fSendAcknowledge, so setting fCompleted to False
			' drops any pending acknowledge as well.
			_fSendCompleted = Value
			If Not Value Then
				fSendAcknowledge = False
			End If
		End Set
	End Property
	''' <summary>バイナリモードの通信かどうか</summary>
	Public _fBinaryMode As Boolean
	''' <summary>バイナリモードの通信を設定する</summary>
	Public Property fBinaryMode() As Boolean
		Get
			Return _fBinaryMode
		End Get
		Set(ByVal Value As Boolean)
			' Any assignment, True or False, restarts binary tracking: SequentialNumber goes back
			' to -1 and both binary result flags are cleared.
			_fBinaryMode = Value
			SequentialNumber = -1
			fReceiveBinaryDataCompleted = False
			fBinaryDataError = False
		End Set
	End Property
	''' <summary>送信内容の連番</summary>
	Public SequentialNumber As Short
	''' <summary>バイナリモードのデータを受信が完了したかどうか</summary>
	Public fReceiveBinaryDataCompleted As Boolean
	''' <summary>バイナリモードのデータにエラーがあったかどうか</summary>
	Public fBinaryDataError As Boolean
	''' <summary>受信が完了したかどうか</summary>
	Public fReceiveCompleted As Boolean = False
	''' <summary>送受信が完了したかどうか</summary>
	Private _fCompleted As Boolean
	''' <summary>送受信が完了したかどうか</summary>
	Public Property fCompleted() As Boolean
		Get
			Return _fCompleted
		End Get
		Set(ByVal Value As Boolean)
			' Sets the send and receive flags to the same value; setting either of those flags
			' alone does not change this one.
			_fCompleted = Value
			Me.fSendCompleted = Value
			Me.fReceiveCompleted = Value
		End Set
	End Property
	''' <summary>送信データの取得</summary>
	Public ReadOnly Property SendData() As Byte()
		Get
			' With no arguments, these getters fall back to an empty array, 0 and False.
			If clsSendArgs Is Nothing Then
				Return New Byte() {}
			Else
				Return clsSendArgs.SendData
			End If
		End Get
	End Property
	''' <summary>送信データのバイト数</summary>
	Public ReadOnly Property SendBytes() As Integer
		Get
			If clsSendArgs Is Nothing Then
				Return 0
			Else
				Return clsSendArgs.SendBytes
			End If
		End Get
	End Property
	''' <summary>受信しないコマンドかどうか</summary>
	Public ReadOnly Property fSendOnly() As Boolean
		Get
			If clsSendArgs Is Nothing Then
				Return False
			Else
				Return clsSendArgs.SendOnly
			End If
		End Get
	End Property
	''' <summary>送信データのタイプ</summary>
	Public ReadOnly Property CommandType() As ClassLR5000Packet.enumCommandType
		Get
			Return clsSendArgs.CommandType
		End Get
	End Property

	Friend Sub New(ByVal args As ClassSendArgsLR5000, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, ByVal a_CancelFunction As ClassCommManager.Delegate_IsCancelFunction, ByVal a_timeout_ms As Integer)
		Try
			clsSendArgs = args
			fSync = a_fSync
			mreSync = New System.Threading.ManualResetEvent(False)
			CallBackFunction = a_CallBackFunction
			IsCancel = a_CancelFunction
			Timeout_ms = a_timeout_ms
			' Done before fBinaryMode, so the request starts with every completion flag False, no
			' acknowledge pending and SequentialNumber at -1.
			fCompleted = False
			fBinaryMode = False

		Catch ex As Exception
			' Drops the arguments and both delegates, so the data getters return their empty
			' values.
			Init()

		End Try
		' Runs after the Catch too, so the flags are reset even when the assignments above failed.
		fCompleted = False
	End Sub
	Private Sub Init()
		clsSendArgs = Nothing
		CallBackFunction = Nothing
		IsCancel = Nothing
	End Sub
	''' <summary>
	''' Only the arguments are replaced; completion, acknowledge and binary state are kept.
	''' </summary>
	Public Sub SetPacket(ByVal a_packet As ClassSendArgsLR5000)
		clsSendArgs = a_packet
	End Sub

End Class
