''' <summary>
''' Kinds of module, measured-value states and sample codes shared by the LR5000 parts.
''' </summary>
Public Module Define

    ''' <summary>
    ''' Module kind, as the kind byte of an IDN reply, a settings header and a record header.
    ''' LR5092 = 151, Unknown = -1 and IRDACable = LR5091 are fixed by the code. The logger numbers
    ''' (100 to 109), LR5091 (150) and LR5000_/LR5098_/LR5092_6 (200 to 202) cannot be read from
    ''' the code: they are chosen distinct values, and the device stand-in in stubs/ uses the same.
    ''' </summary>
    Public Enum enumLR5000ModuleKind As Integer
        Unknown = -1
        LR5001 = 100
        LR5011 = 101
        LR5021 = 102
        LR5031 = 103
        LR5041 = 104
        LR5042 = 105
        LR5043 = 106
        LR5051 = 107
        LR5061 = 108
        LR5049 = 109
        LR5091 = 150
        LR5092 = 151
        IRDACable = LR5091
        LR5000_ = 200
        LR5098_ = 201
        LR5092_6 = 202
    End Enum

    ''' <summary>
    ''' State of a measured value. The ND/BT/OVER/MOVER/OFF names that ClassCU uses are the same
    ''' states as NO_DATA/SYSTEM_ERROR/OVER_FLOW/UNDER_FLOW/CONV_ERROR.
    ''' </summary>
    Public Enum MEAS_DATA_STATUS As Integer
        NONE = 0
        NO_DATA = 1
        SYSTEM_ERROR = 2
        OVER_FLOW = 3
        UNDER_FLOW = 4
        CONV_ERROR = 5
        ND_STATUS = NO_DATA
        BT_STATUS = SYSTEM_ERROR
        OVER_STATUS = OVER_FLOW
        MOVER_STATUS = UNDER_FLOW
        OFF_STATUS = CONV_ERROR
    End Enum

    ' Codes of a recorded Int16 sample that is not a value. The code does not fix them: chosen
    ' distinct values at the ends of the Int16 range, outside the four-digit span of a value.
    Public Const AD_DATA_NO_DATA As Short = &H8000S
    Public Const AD_DATA_UNDER_FLOW As Short = &H8001S
    Public Const AD_DATA_CONV_ERROR As Short = &H7FFDS
    Public Const AD_DATA_SYSTEM_ERROR As Short = &H7FFES
    Public Const AD_DATA_OVER_FLOW As Short = &H7FFFS

    ''' <summary>Program mode of the version-up and adjust mode commands. BASE is send-only.</summary>
    Public Enum enumProgramMode As Byte
        BASE = 2
    End Enum

    ''' <summary>Number of channels of a module kind.</summary>
    Public Function GetCHCount(ByVal a_moduleKind As enumLR5000ModuleKind) As Integer
        Select Case a_moduleKind
            Case enumLR5000ModuleKind.LR5001, enumLR5000ModuleKind.LR5021, enumLR5000ModuleKind.LR5051
                Return 2
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>Name of a module kind, "" for a kind it does not know.</summary>
    Public Function GetModuleName(ByVal a_moduleKind As enumLR5000ModuleKind) As String
        Select Case a_moduleKind
            Case enumLR5000ModuleKind.LR5001 To enumLR5000ModuleKind.LR5049, enumLR5000ModuleKind.LR5091, enumLR5000ModuleKind.LR5092
                Return a_moduleKind.ToString()
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>Name of a module kind in 12 bytes of Shift_JIS, zero padded.</summary>
    Public Function GetModuleNameBytes(ByVal a_moduleKind As enumLR5000ModuleKind) As Byte()
        Dim ret(12 - 1) As Byte
        Tool.ConvString2SJISBytes(GetModuleName(a_moduleKind), ret, 0, ret.Length)
        Return ret
    End Function

End Module
