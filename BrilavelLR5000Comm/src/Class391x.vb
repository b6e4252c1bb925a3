' Polls for attached 391x units, both over USB through the native HiUsbB.dll and over a serial
' port with an *IDN? query, and reports how many have newly appeared. CheckConnected391x drives
' each poll. On the USB path, the DLL fills a buffer of 272-byte records, which are unmarshalled
' into USBList; makeSerialList then compares their serial numbers against OldSerialList from the
' previous poll. The COM path opens, queries and closes the port on every call and keeps its
' answer state in Static locals. InitUSBDll runs in the constructor before any poll, and Dispose
' ends the DLL and empties the lists.
Imports System.Runtime.InteropServices
Imports System.IO.Ports

Friend Class Class391x
#Region "Windows APIリスト"
    Private Declare Sub InitUSBDll Lib "HiUsbB.dll" (ByVal fWUtil As Boolean)
    Private Declare Sub EndUSBDll Lib "HiUsbB.dll" ()

#End Region


#Region "Resource"
    Private Const MAX_USB_PATH As Integer = 260
    Private Const MAX_USB_DEVICE As Integer = 128
    ''' <summary>
    ''' One record is 272 bytes: a 260-byte path, then useFlag (4), vendor (2), product (2) and
    ''' sn (4), in the field order of ClassUSBList.
    ''' </summary>
    Private Const USB_LIST_CLASS_SIZE As Integer = MAX_USB_PATH + 4 + 2 + 2 + 4
    ''' <summary>
    ''' 128 records of 272 bytes give 34,816 bytes, the same size as the buffer handed to
    ''' MakeUSBList.
    ''' </summary>
    Private Const USB_LIST_ARRAY_SIZE As Integer = USB_LIST_CLASS_SIZE * MAX_USB_DEVICE

#End Region


#Region "単数戻り値と構造体Classのマーシャリング　"

    ''' <summary>
    ''' Sequential layout lets Marshal.PtrToStructure map one 272-byte record onto these fields in
    ''' declaration order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Class ClassUSBList

        '------- Public Field Variable ---------
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_USB_PATH)> _
        Public path As Byte() = New Byte(MAX_USB_PATH) {}
        Public useFlag As Integer
        Public vendor As Short
        Public product As Short
        Public sn As Integer
        '-------------------------------------------------

    End Class

#End Region


#Region "配列戻り値と構造体Classのマーシャリング　"

    ''' <summary>
    ''' Holds the records from the latest USB poll; only indexes below that poll's count are
    ''' refreshed, so higher slots may still hold records from earlier polls.
    ''' </summary>
    Private USBList(MAX_USB_DEVICE - 1) As ClassUSBList

    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=USB_LIST_ARRAY_SIZE)> _
    Private USBListB As Byte()


#End Region


#Region "シリアル番号リスト"

    ''' <summary>
    ''' Serial numbers from the previous poll, which makeSerialList compares against to find units
    ''' not seen before.
    ''' </summary>
    Private OldSerialList As List(Of Integer)

#End Region

#Region "DLL Import"

    ''' <summary>
    ''' Passing the first byte ByRef hands the DLL the address of the whole buffer; the return value
    ''' is the number of records it wrote.
    ''' </summary>
    Private Declare Function MakeUSBList Lib "HiUsbB.dll" _
                                     (ByVal Products As Short, _
                                     ByVal sn As Integer, _
                                     ByRef list As Byte) As Integer

#End Region


#Region "初期化・終端処理で呼ばれる関数"

    Public Sub New()
        InitUSBDll(False)
        OldSerialList = New List(Of Integer)
    End Sub
    ''' <summary>
    ''' Pairs EndUSBDll with the constructor's InitUSBDll and releases the lists held by this
    ''' instance.
    ''' </summary>
    Public Sub Dispose()
        'DLL終端処理
        EndUSBDll()
        OldSerialList = Nothing
        USBList = New ClassUSBList(-1) {}
        USBListB = New Byte(-1) {}
    End Sub

#End Region


#Region "Class Private Functions"
    Private Function GetUSB3912List() As Integer
        Return getUSB391xList(3912)
    End Function
    Private Function GetUSB3913List() As Integer
        Return getUSB391xList(3913)
    End Function

    ''' <summary>
    ''' The Static buffer persists across calls. Any exception from the DLL call, such as the DLL
    ''' failing to load, becomes -1 and is then reported as 0 devices.
    ''' </summary>
    Private Function getUSB391xList(ByVal iModelNumber As Short) As Integer
        'USBデバイス検索
        Static USBListC(USB_LIST_CLASS_SIZE * MAX_USB_DEVICE - 1) As Byte
        Dim ret As Integer
        Try
            ret = MakeUSBList(iModelNumber, 0, USBListC(0))
        Catch ex As Exception
            ret = -1
        End Try

        If ret > 0 Then
            Dim p As IntPtr
            Dim o As Object = GetType(ClassUSBList)
            ' One unmanaged block the size of a single record is reused: each record is copied in
            ' and read back as a new ClassUSBList. For example, record 2 starts at byte 544 of the
            ' buffer.
            p = Marshal.AllocHGlobal(USB_LIST_CLASS_SIZE)

            For i As Integer = 0 To ret - 1
                Marshal.Copy(USBListC, i * USB_LIST_CLASS_SIZE, p, USB_LIST_CLASS_SIZE)
                o = Marshal.PtrToStructure(p, GetType(ClassUSBList))
                Me.USBList(i) = o
            Next
            Marshal.FreeHGlobal(p)
        Else
            ret = 0
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Static locals in an instance method live per instance, so port settings are reapplied only
    ''' when the port number changes, and the answer state carries over between polls.
    ''' </summary>
    Private Function getCOM391xList(ByVal a_COMPortNumber As Integer) As Integer

        Static DetectCOMPortName As String = ""
        ' fAnswering stays 1 while the adapter keeps answering, so 1 is returned only on the first
        ' answer after a failure or silence.
        Static fAnswering As Integer = 0

        Static serialport As SerialPort
        Dim fixedString As String

        If serialport Is Nothing Then
            serialport = New SerialPort()
        End If

        Dim rtn As Integer = 0

        '初回検出時、以下は１回のみ実行
        If String.Equals(DetectCOMPortName, "COM" & a_COMPortNumber.ToString) = False Then
            DetectCOMPortName = "COM" & a_COMPortNumber.ToString

            With serialport
                .PortName = DetectCOMPortName
                .BaudRate = 19200
                .DataBits = 8
                .Parity = Parity.None
                .StopBits = StopBits.One
                .Handshake = Handshake.None
                .NewLine = vbCrLf
                .WriteTimeout = 200
                .ReadTimeout = 1000
            End With
        End If

        Try
            ' Opened on every call and closed before returning, also after a read failure, because
            ' the catch below falls through to Close.
            serialport.Open()
        Catch ex As Exception
            ' A failed open clears fAnswering, so the next successful answer is reported again.
            fAnswering = 0
            Return 0
        End Try

        Try
            serialport.WriteLine("*IDN?")
            fixedString = serialport.ReadLine()

            If Not String.IsNullOrEmpty(fixedString) Then


                ' A reply counts only if it starts with BRILAVEL,3911 or 3913,, since IndexOf = 0
                ' tests for a prefix. Exit Try skips the retry and goes straight to Close.
                If fixedString.IndexOf("BRILAVEL,3911") = 0 OrElse _
                  fixedString.IndexOf("3913,") = 0 Then

                    If fAnswering = 0 Then
                        fAnswering = 1
                        rtn = 1
                    End If
                    Exit Try
                End If
            End If

            ' ターゲットのPCによっては、最初の応答がおかしい場合がある（3913）
            Threading.Thread.Sleep(50)
            serialport.WriteLine("*IDN?")
            fixedString = serialport.ReadLine()

            ' An empty second reply clears fAnswering. A non-matching one leaves it unchanged.
            If String.IsNullOrEmpty(fixedString) Then
                fAnswering = 0
                Exit Try
            End If

            If fixedString.IndexOf("BRILAVEL,3911") = 0 OrElse _
             fixedString.IndexOf("3913,") = 0 Then

                If fAnswering = 0 Then
                    fAnswering = 1
                    rtn = 1
                End If
            End If

        Catch ex As Exception
            ' A read that passes the 1000 ms ReadTimeout ends here and clears fAnswering.
            fAnswering = 0
        End Try


        serialport.Close()

        Return rtn

    End Function

    ''' <summary>
    ''' Counts serial numbers in USBList(0 to a_count - 1) that are missing from OldSerialList, then
    ''' replaces OldSerialList with the current ones. Example: previous {101, 102} and current {102,
    ''' 103, 104} returns 2 and leaves {102, 103, 104}.
    ''' </summary>
    Private Function makeSerialList(ByVal a_count As Integer) As Integer
        Dim revealedSerialCount As Integer = 0
        Dim serialNumber As Integer
        Dim newUSBFound As Boolean

        If a_count < 1 Then Return 0

        For i As Integer = 0 To a_count - 1
            serialNumber = USBList(i).sn
            newUSBFound = True

            For Each SN_USBDevice As Integer In OldSerialList
                If serialNumber = SN_USBDevice Then
                    newUSBFound = False
                    Exit For
                End If
            Next

            If newUSBFound Then
                revealedSerialCount += 1
            End If
        Next

        If revealedSerialCount > 0 Then
            ' Debug.Print output appears only in debug builds.
            Debug.Print(Now.ToString("HH:mm:ss.ff") & ",391xUSB検出")
        End If

        OldSerialList.Clear()
        If USBList Is Nothing = False Then
            For i As Integer = 0 To a_count - 1
                If USBList(i) Is Nothing = False Then
                    OldSerialList.Add(USBList(i).sn)
                End If
            Next
        End If

        Return revealedSerialCount
    End Function


#End Region


#Region "Class Status"
    ''' <summary>
    ''' Returns the number of newly seen USB units, or 1 when the COM port answers for the first
    ''' time after silence, otherwise 0. The 3913 list is queried only when no 3912 is found, and a
    ''' USB hit returns before the COM port is tried.
    ''' </summary>
    Public Function CheckConnected391x(ByVal a_fWatchUSB As Boolean, _
                                       ByVal a_fWatchCOMPort As Boolean, _
                                       ByVal a_comm_port_num As Integer) As Integer


        Dim num As Integer
        Dim rtn As Integer = 0
        If a_fWatchUSB = True Then
            num = GetUSB3912List
            If num > 0 Then

                rtn += makeSerialList(num)
                Return rtn
            End If

            num = GetUSB3913List
            If num > 0 Then

                rtn += makeSerialList(num)
                Return rtn
            End If
            ' No unit is attached, so one plugged in later counts as new.
            OldSerialList.Clear()
        End If


        If a_fWatchCOMPort = False Then
            Return rtn
        Else
            If getCOM391xList(a_comm_port_num) > 0 Then
                Return 1
            End If
        End If
        Return rtn
    End Function
#End Region

End Class
