' Holds one outgoing message for the LR5000 link: the payload bytes, its length, a send-only flag,
' a synchronous flag, and the completion and cancel delegates typed by ClassCommManager. The
' payload constructor either fills every field or, on any failure, falls back to Init's defaults,
' after which SendData reads as an empty array and fSendOnly as False.
Option Explicit On
Option Strict On


Friend Class ClassCommObject
    Public Event CommCompleted(ByVal c As ClassCommObject, ByVal Status As Integer)
    Private clsSendArgs As ClassSendArgsLR5000

    Friend fSync As Boolean
    Friend CallBackFunction As ClassCommManager.Delegate_CommCompleted
    Friend IsCancelFunction As ClassCommManager.Delegate_IsCancelFunction

    Private lr509xDriver As ClassLR509xDriver

    Private mreCommObject As System.Threading.ManualResetEvent

    Public ReadOnly Property SendData() As Byte()
        Get
            If clsSendArgs Is Nothing Then
                Return New Byte() {}
            Else
                Return clsSendArgs.SendData
            End If
        End Get
    End Property

    Public ReadOnly Property fSendOnly() As Boolean
        Get
            If clsSendArgs Is Nothing Then
                Return False
            Else
                Return clsSendArgs.SendOnly
            End If
        End Get
    End Property

    Public Sub New(ByVal driver As ClassLR509xDriver)
        lr509xDriver = driver
        mreCommObject = New System.Threading.ManualResetEvent(False)
    End Sub

    ''' <summary>
    ''' Any exception lands in Init and resets even fSync, which was already set. Examples are data
    ''' of Nothing, data longer than SendData's buffer, or a length above 65535 that
    ''' Convert.ToUInt16 rejects.
    ''' </summary>
    Public Sub New(ByVal data As Byte(), ByVal a_fSendOnly As Boolean, ByVal a_fSync As Boolean, ByVal a_CallBackFunction As ClassCommManager.Delegate_CommCompleted, ByVal a_CancelFunction As ClassCommManager.Delegate_IsCancelFunction)
        'Send
        Dim sendArgs As ClassSendArgsLR5000
        Try
            sendArgs = New ClassSendArgsLR5000
            Buffer.BlockCopy(data, 0, sendArgs.SendData, 0, data.Length)
            sendArgs.SendBytes = Convert.ToUInt16(data.Length)
            sendArgs.SendOnly = a_fSendOnly
            fSync = a_fSync
            CallBackFunction = a_CallBackFunction
            IsCancelFunction = a_CancelFunction
            ' Assigned last so that a failure part way through never leaves a half-filled argument
            ' object visible.
            clsSendArgs = sendArgs
        Catch ex As Exception
            Init()
        End Try
    End Sub

    Private Sub Init()
        clsSendArgs = Nothing
        fSync = True
        CallBackFunction = Nothing
        IsCancelFunction = Nothing
    End Sub

    Public Sub DriverCompleted()
    End Sub

End Class
