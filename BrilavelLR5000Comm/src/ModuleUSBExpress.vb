Option Strict Off
Option Explicit On

Friend Module ModuleUSBExpress

    ' SiUSBXp.DllのWindows 32 APIの定数が含まれています。
    ' 仕様については、ドライバの資料を参照してください。

    ' GetProductString()に渡されるフラグ
    Public Const SI_RETURN_SERIAL_NUMBER As Integer = &H0
    ''' <summary>
    ''' The flag chooses which string SI_GetProductString writes into the byte buffer whose first
    ''' element is passed ByRef. An array of SI_MAX_DEVICE_STRLEN (256) bytes matches the length
    ''' limit this module defines.
    ''' </summary>
    Public Const SI_RETURN_DESCRIPTION As Integer = &H1
    Public Const SI_RETURN_LINK_NAME As Integer = &H2
    Public Const SI_RETURN_VID As Integer = &H3
    Public Const SI_RETURN_PID As Integer = &H4

    ' 返されるエラーコード
    Public Const SI_SUCCESS As Integer = &H0
    ''' <summary>
    ''' Codes from SI_INVALID_HANDLE to SI_IO_PENDING run without gaps from 1 to &amp;HF, but
    ''' device-not-found sits apart at &amp;HFF. It has to be matched by equality, not by a range
    ''' test.
    ''' </summary>
    Public Const SI_DEVICE_NOT_FOUND As Integer = &HFF
    Public Const SI_INVALID_HANDLE As Integer = &H1
    Public Const SI_READ_ERROR As Integer = &H2
    Public Const SI_RX_QUEUE_NOT_READY As Integer = &H3
    Public Const SI_WRITE_ERROR As Integer = &H4
    Public Const SI_RESET_ERROR As Integer = &H5
    Public Const SI_INVALID_PARAMETER As Integer = &H6
    Public Const SI_INVALID_REQUEST_LENGTH As Integer = &H7
    Public Const SI_DEVICE_IO_FAILED As Integer = &H8
    Public Const SI_INVALID_BAUDRATE As Integer = &H9
    Public Const SI_FUNCTION_NOT_SUPPORTED As Integer = &HA
    Public Const SI_GLOBAL_DATA_ERROR As Integer = &HB
    Public Const SI_SYSTEM_ERROR_CODE As Integer = &HC
    Public Const SI_READ_TIMED_OUT As Integer = &HD
    Public Const SI_WRITE_TIMED_OUT As Integer = &HE
    ''' <summary>
    ''' SI_Read defaults lpOverlapped to 0 while SI_Write gives it no default, so every SI_Write
    ''' call has to supply that argument itself.
    ''' </summary>
    Public Const SI_IO_PENDING As Integer = &HF

    ' SI_CheckRXQueue()操作 - lpdwQueueStatus
    Public Const SI_QUEUE_NO_OVERRUN As Integer = &H0
    ''' <summary>
    ''' Overrun and ready are the separate bits 1 and 2, so a status from SI_CheckRXQueue can be
    ''' tested for each with And; zero has neither bit set.
    ''' </summary>
    Public Const SI_QUEUE_OVERRUN As Integer = &H1
    Public Const SI_QUEUE_READY As Integer = &H2

    ' SI_GPIOフラグ
    Public Const SI_MAX_DEVICE_STRLEN As Integer = 256
    ''' <summary>
    ''' A 10000-byte payload stays within SI_MAX_WRITE_SIZE only as chunks such as 4096, 4096 and
    ''' 1808.
    ''' </summary>
    Public Const SI_MAX_READ_SIZE As Integer = 65536 '64k
    Public Const SI_MAX_WRITE_SIZE As Integer = 4096 '4k

    ' SI_WriteLatch()データ定数
    Public Const SI_GPIO_0 As Byte = &H1
    ''' <summary>
    ''' Each pin is one bit, so several combine with Or: SI_GPIO_1 Or SI_GPIO_3 gives &amp;HA for a
    ''' Mask or Latch byte. A single pin in the byte SI_ReadLatch fills is tested with (latch And
    ''' SI_GPIO_2) &lt;&gt; 0.
    ''' </summary>
    Public Const SI_GPIO_1 As Byte = &H2
    Public Const SI_GPIO_2 As Byte = &H4
    Public Const SI_GPIO_3 As Byte = &H8

    ' SI_CheckRxQueue()操作
    Public Const SI_RX_NO_OVERRUN As Integer = 0
    ''' <summary>
    ''' These repeat the SI_QUEUE_ values under other names, and SI_RX_EMPTY equals
    ''' SI_RX_NO_OVERRUN, so a status of 0 matches both.
    ''' </summary>
    Public Const SI_RX_EMPTY As Integer = 0
    Public Const SI_RX_OVERRUN As Integer = 1
    Public Const SI_RX_READY As Integer = 2

    ' SI_GPIOモード操作
    Public Const SI_HELD_INACTIVE As Byte = &H0
    ''' <summary>
    ''' SI_FIRMWARE_CONTROLLED and SI_RECEIVE_FLOW_CONTROL share the value 2, so a mode byte of 2
    ''' cannot be told apart by value alone.
    ''' </summary>
    Public Const SI_HELD_ACTIVE As Byte = &H1
    Public Const SI_FIRMWARE_CONTROLLED As Byte = &H2
    Public Const SI_RECEIVE_FLOW_CONTROL As Byte = &H2
    Public Const SI_TRANSMIT_ACTIVE_SIGNAL As Byte = &H3

    ' SI_GetModemStatus()操作
    Public Const SI_STATUS_INPUT As Byte = &H0
    Public Const SI_HANDSHAKE_LINE As Byte = &H1

    ''' <summary>
    ''' The literal &amp;HFFFF is the Integer 65535, not -1. Under Option Strict Off, comparing it
    ''' with a UInt32 handle matches only a handle of exactly 65535.
    ''' </summary>
    Public Const INVALID_HANDLE_VALUE As Integer = &HFFFF
    ''' <summary>
    ''' At 256 this lies one above the largest SI_ code listed (&amp;HFF), so it differs from every
    ''' status named in this module.
    ''' </summary>
    Public Const SI_INVALID_ERROR As Integer = &H100

    ' CP210x DLL の戻り値の定数
    Public Const CP210x_SUCCESS As Integer = &H0
    ''' <summary>
    ''' These numbers overlap the SI_ codes with other meanings: 2 is an invalid parameter here but
    ''' a read error among the SI_ codes. A CP210x_ result must therefore be matched only against
    ''' CP210x_ constants.
    ''' </summary>
    Public Const CP210x_DEVICE_NOT_FOUND As Integer = &HFF
    Public Const CP210x_INVALID_HANDLE As Integer = &H1
    Public Const CP210x_INVALID_PARAMETER As Integer = &H2
    Public Const CP210x_DEVICE_IO_FAILD As Integer = &H3

    ' ( Windows DLL ) の宣言 : SiUSBXp.DLL のような USB ドライバを操作する
    ' SI_GetNumDevices() のラッパー
    Declare Function SI_GetNumDevices Lib "SiUSBXp.dll" ( _
                                        ByRef lpwdNumDevices As Integer _
                                        ) As Integer
    ' SI_GetProductString() のラッパー
    Declare Function SI_GetProductString Lib "SiUSBXp.dll" ( _
                                        ByVal dwDeviceNum As Integer, _
                                        ByRef lpvDeviceString As Byte, _
                                        ByVal dwFlags As Integer _
                                        ) As Integer
    ' SI_Open() のラッパー
    Declare Function SI_Open Lib "SiUSBXp.dll" ( _
                                        ByVal dwDevice As UInt32, _
                                        ByRef cyHandle As UInt32 _
                                        ) As Integer

    ' SI_Close() のラッパー
    Declare Function SI_Close Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32 _
                                        ) As Integer
    ' SI_Read() のラッパー
    Declare Function SI_Read Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32, _
                                        ByRef lpBuffer As Byte, _
                                        ByVal dwBytesToRead As Integer, _
                                        ByRef lpdwBytesReturned As Integer, _
                            Optional ByVal lpOverlapped As Integer = 0 _
                                        ) As Integer
    ' SI_Write() のラッパー
    Declare Function SI_Write Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32, _
                                        ByRef lpBuffer As Byte, _
                                        ByVal dwBytesToWrite As Integer, _
                                        ByRef lpdwBytesWritten As Integer, _
                                        ByVal lpOverlapped As Integer _
                                        ) As Integer
    ' SI_SetTimeouts() のラッパー
    Declare Function SI_SetTimeouts Lib "SiUSBXp.dll" ( _
                                        ByVal dwReadTimeout As Integer, _
                                        ByVal dwWriteTimeout As Integer _
                                        ) As Integer
    ' SI_GetTimeouts() のラッパー
    Declare Function SI_GetTimeouts Lib "SiUSBXp.dll" ( _
                                        ByRef lpdwReadTimeout As Integer, _
                                        ByRef lpdwWriteTimeout As Integer _
                                        ) As Integer
    ' SI_SetBaudRate() のラッパー
    Declare Function SI_SetBaudRate Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32, _
                                        ByVal dwBaudRate As Integer _
                                        ) As Integer
    ' SI_SetBaudDivisor() のラッパー
    Declare Function SI_SetBaudDivisor Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32, _
                                        ByVal dwBaudDivisor As Integer _
                                        ) As Integer
    ' SI_SetFlowControl() のラッパー
    Declare Function SI_SetFlowControl Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32, _
                                        ByVal bCTS_MaskCode As Byte, _
                                        ByVal bRTS_MaskCode As Byte, _
                                        ByVal bDTR_MaskCode As Byte, _
                                        ByVal bDSR_MaskCode As Byte, _
                                        ByVal bDCD_MaskCode As Byte, _
                                        ByVal bFlowXonXoff As Byte _
                                        ) As Integer
    ' SI_FlushBuffers() のラッパー
    Declare Function SI_FlushBuffers Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32, _
                                        ByVal bFlushTransmit As Byte, _
                                        ByVal bFlushReceive As Byte _
                                        ) As Integer
    ' SI_SetLineControl() のラッパー
    Declare Function SI_SetLineControl Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32, _
                                        ByVal wLineControl As Integer _
                                        ) As Integer
    ' SI_CheckRxQueue() のラッパー
    Declare Function SI_CheckRXQueue Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32, _
                                        ByRef lpdwNumBytesInQueue As UInt32, _
                                        ByRef lpdwQueueStatus As UInt32 _
                                        ) As Integer
    ' SI_WriteLatch() のラッパー
    Declare Function SI_WriteLatch Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32, _
                                        ByVal Mask As Byte, _
                                        ByVal Latch As Byte _
                                        ) As Integer
    ' SI_ReadLatch() のラッパー
    Declare Function SI_ReadLatch Lib "SiUSBXp.dll" ( _
                                        ByVal cyHandle As UInt32, _
                                        ByRef Latch As Byte _
                                        ) As Integer

    ' CP210x のドライバのためのラッパー
    Declare Function CP210x_GetNumDevices Lib "CP210xManufacturing.dll" ( _
                                        ByRef lpwdNumDevices As Integer _
                                        ) As Integer

    ''' <summary>
    ''' The device number counts from 0 below the total that CP210x_GetNumDevices reports, so a
    ''' count of 2 allows 0 and 1. The filled handle is then what CP210x_Reset and CP210x_Close
    ''' expect.
    ''' </summary>
    Declare Function CP210x_Open Lib "CP210xManufacturing.dll" ( _
                                        ByVal DeviceNumber As UInt32, _
                                        ByRef cyHandle As UInt32 _
                                        ) As Integer

    Declare Function CP210x_Close Lib "CP210xManufacturing.dll" ( _
                                        ByVal cyHandle As UInt32 _
                                        ) As Integer

    Declare Function CP210x_Reset Lib "CP210xManufacturing.dll" ( _
                                        ByVal cyHandle As UInt32 _
                                        ) As Integer

End Module
