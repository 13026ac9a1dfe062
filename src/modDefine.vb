''' <summary>
''' Holds the shared definitions that the rest of the program reads and writes: status and error
''' message codes, device target codes, channel-plan codes, serial settings, registry path pieces,
''' and the global buffers and state used while talking to a device. The module has no methods, so
''' whatever state it holds is shared by every caller, and each caller must allocate the arrays
''' before using them. The two structures hold one page of image or EEPROM data each, and their
''' arrays stay Nothing until Initialize is called.
''' </summary>
Module modDefine
    Public Structure stData
        ''' <summary>
        ''' Start address of the page whose contents are held in data.
        ''' </summary>
        Public PageStartAddress As Integer
        ''' <summary>
        ''' VBFixedArray sizes this field only for file I/O and marshalling; in memory the field
        ''' starts as Nothing.
        ''' </summary>
        <VBFixedArray(MAIN_CPU_PAGE_SIZE - 1)> Public data As Short()
        Public Sub Initialize()
            ' ReDim takes the upper bound, so MAIN_CPU_PAGE_SIZE - 1 (255) gives 256 elements,
            ' indexed 0 through 255, each set to zero.
            ReDim data(MAIN_CPU_PAGE_SIZE - 1)
        End Sub
    End Structure

    Public Structure stEepromData
        Public PageStartAddress As Integer
        <VBFixedArray(MAX_TX_EEPROM_PAGE - 1)> Public data As Short()
        Public Sub Initialize()
            ' The upper bound is MAX_TX_EEPROM_PAGE - 1 (31), so the array holds 32 elements
            ' indexed 0 through 31.
            ReDim data(MAX_TX_EEPROM_PAGE - 1)
        End Sub
    End Structure

    Public Const STR_GUI_VERSION As String = "1.04"         ' ＧＵＩのＶＥＲＳＩＯＮ
    Public Const STR_VER_DATE As String = "180517A"               ' 更新履歴
    Public Const STR_REV As String = "rev.2"

    ''' <summary>
    ''' Default target code, with the same value 9 as one of the TARGET_ and KIND_ codes below.
    ''' </summary>
    Public Const DEF_TARGET As Short = 9                 ' デフォルトＴＡＲＧＥＴ.

    Public Const REV_FLG As Boolean = False                 ' リビジョン２の場合にはＴＲＵＥにする.

    ''' <summary>
    ''' Serial settings written as "baud,parity,data bits,stop bits": 38400 baud, odd parity, 8 data
    ''' bits, 1 stop bit. ParityNONE differs only in having no parity.
    ''' </summary>
    Public Const ParityODD As String = "38400,O,8,1"
    Public Const ParityNONE As String = "38400,N,8,1"

    Public ReadRequestByteCount As Integer

    ''' <summary>
    ''' Message codes fall into groups: 1 to 14 are general status, 20 to 39 are errors for single
    ''' read, erase, write or boot steps, and 100 and up are summary errors and completion messages
    ''' for each target.
    ''' </summary>
    Public Const MSG_UNABLECONNECT As Short = 1
    Public Const MSG_COMPLETE As Short = 3
    Public Const MSG_DESTINATION_ERROR As Short = 9
    Public Const MSG_VERSION As Short = 11
    Public Const MSG_ABLECONNECT As Short = 12
    Public Const MSG_REWRITE_START As Short = 13
    Public Const MSG_REWRITE_COMPLETE As Short = 14

    Public Const MSG_ERR_COMPORT_OPEN As Short = 20
    Public Const MSG_ERR_CH_DEST As Short = 21
    Public Const MSG_ERR_CH_READ As Short = 22
    Public Const MSG_ERR_CH_WRITE As Short = 23
    Public Const MSG_ERR_FPGA_READ As Short = 24
    Public Const MSG_ERR_FPGA_ERASE As Short = 25
    Public Const MSG_ERR_FPGA_WRITE As Short = 26
    Public Const MSG_ERR_FPGA_READ_FLASHTYPE As Short = 27
    Public Const MSG_ERR_RM_READ As Short = 28
    Public Const MSG_ERR_RM_ERASE As Short = 29
    Public Const MSG_ERR_RM_WRITE As Short = 30
    Public Const MSG_ERR_RM_READ_FLASHTYPE As Short = 31
    Public Const MSG_ERR_CPU_READ As Short = 32
    Public Const MSG_ERR_CPU_VERIFY As Short = 33
    Public Const MSG_ERR_CPU_WRITE As Short = 34
    Public Const MSG_ERR_CPU_BOOT1 As Short = 35
    Public Const MSG_ERR_CPU_BOOT2 As Short = 36
    Public Const MSG_ERR_CPU_READ_FLASH As Short = 37
    Public Const MSG_ERR_RESOURCE_READ As Short = 38
    Public Const MSG_ERR_CPU_ERASE As Short = 39

    Public Const MSG_ERR_CONNECT As Short = 100
    Public Const MSG_ERR_DESTINATION As Short = 101
    Public Const MSG_ERR_UPDATE As Short = 102

    Public Const MSG_VERSION_DETAIL As Short = 103

    Public Const MSG_ERR_OLD_DWT_B01 As Short = 104
    Public Const MSG_ERR_OLD_DWT_P01 As Short = 105

    Public Const MSG_COMPLETE_DWT_B01 As Short = 110
    Public Const MSG_COMPLETE_DWR_S01D As Short = 111
    Public Const MSG_COMPLETE_DWT_P01 As Short = 112
    Public Const MSG_COMPLETE_DWM_01 As Short = 113
    Public Const MSG_COMPLETE_DWT_B01_E As Short = 114
    Public Const MSG_COMPLETE_DWT_P01_E As Short = 115

    Public Const MSG_COMPLETE_DWT_B01N As Short = 120
    Public Const MSG_COMPLETE_DWM_02N As Short = 121
    Public Const MSG_COMPLETE_DWT_B01N_ISO As Short = 122

    ''' <summary>
    ''' The channel-plan command codes are 4 to 6 and the loader codes are 8 and 9, so no two of
    ''' them share a value.
    ''' </summary>
    Public Const CHANNEL_PLAN As Short = 4
    Public Const CHANNEL_PLAN_RX1 As Short = 5
    Public Const CHANNEL_PLAN_RX2 As Short = 6

    Public Const ENTER_BOOT_LOADER As Short = 8
    Public Const ENTER_APPLY As Short = 9

    ''' <summary>
    ''' Target codes run from 1 to 14 with no gaps. Codes 5 and 6 have no KIND_ code below, but
    ''' every other KIND_ code equals the TARGET_ code of the same name.
    ''' </summary>
    Public Const TARGET_DWT_B01 As Short = 1
    Public Const TARGET_DWR_S01D As Short = 2
    Public Const TARGET_DWT_P01 As Short = 3
    Public Const TARGET_DWM_01 As Short = 4
    Public Const TARGET_DWT_B01_E As Short = 5
    Public Const TARGET_DWT_P01_E As Short = 6
    Public Const TARGET_DWR_S02D As Short = 7
    Public Const TARGET_DWM_02 As Short = 8

    Public Const TARGET_DWT_B01N As Short = 9
    Public Const TARGET_DWM_02N As Short = 10
    Public Const TARGET_DWR_S02DN As Short = 11
    Public Const TARGET_DWR_P01DN As Short = 12
    Public Const TARGET_DWM_03N As Short = 13
    Public Const TARGET_DWT_B01N_ISO As Short = 14

    ''' <summary>
    ''' Both limits are 10 attempts: one for opening a port, one for resending.
    ''' </summary>
    Public Const MAX_PORT_OPEN As Short = 10
    Public Const MAX_SEND_RETRY As Short = 10

    Public Const KIND_DWT_B01 As Short = 1
    Public Const KIND_DWR_S01D As Short = 2
    Public Const KIND_DWT_P01 As Short = 3
    Public Const KIND_DWM_01 As Short = 4
    Public Const KIND_DWR_S02D As Short = 7
    Public Const KIND_DWM_02 As Short = 8

    Public Const KIND_DWT_B01N As Short = 9
    Public Const KIND_DWM_02N As Short = 10
    Public Const KIND_DWR_S02DN As Short = 11
    Public Const KIND_DWR_P01DN As Short = 12
    Public Const KIND_DWM_03N As Short = 13
    Public Const KIND_DWT_B01N_ISO As Short = 14

    Public Const STR_DWT_B01 As String = "DWT-B01"
    Public Const STR_DWR_S01D As String = "DWR-S01D"
    Public Const STR_DWT_P01 As String = "DWT-P01"
    Public Const STR_DWM_01 As String = "DWM-01"

    Public Const STR_DWT_B01N As String = "DWT-B01N"
    Public Const STR_DWM_02N As String = "DWM-02N"
    ''' <summary>
    ''' Its text is the same as that of the constant above it, so the displayed name cannot tell
    ''' these two targets apart.
    ''' </summary>
    Public Const STR_DWT_B01N_ISO As String = "DWT-B01N"

    Public Const VERSION_DWT_B01 As String = "1.31"
    Public Const VERSION_DWR_S01D As String = "1.10"
    Public Const VERSION_DWT_P01 As String = "1.21"
    Public Const VERSION_DWM_01 As String = "1.11"

    Public Const VERSION_DWT_B01_E As String = "2.22"
    Public Const VERSION_DWT_P01_E As String = "2.11"

    Public Const VERSION_DWT_B01N As String = "1.14"
    Public Const VERSION_DWM_02N As String = "1.02"
    Public Const VERSION_DWT_B01N_ISO As String = "2.04"

    ''' <summary>
    ''' Registry key under which the USB device entries are listed.
    ''' </summary>
    Public Const PATH_REG As String = "SYSTEM\CurrentControlSet\Enum\USB"

    ''' <summary>
    ''' Each device path begins and ends with a backslash, so it can be added straight after
    ''' PATH_REG and then followed by an instance key name and PATH_DEVICE_PARAM.
    ''' </summary>
    Public Const PATH_DWT_B01 As String = "\Vid_054c&Pid_0363\"
    Public Const PATH_DWR_S01D As String = "\Vid_054c&Pid_0364\"
    Public Const PATH_DWT_P01 As String = "\Vid_054c&Pid_03d2\"
    Public Const PATH_DWM_01 As String = "\Vid_054c&Pid_03f5\"

    Public Const PATH_DWT_B01_E As String = "\Vid_054c&Pid_04c5\"
    Public Const PATH_DWT_P01_E As String = "\Vid_054c&Pid_04ec\"

    Public Const PATH_DWT_B01N As String = "\Vid_054c&Pid_097f\"
    Public Const PATH_DWM_02N As String = "\Vid_054c&Pid_0980\"
    Public Const PATH_DWR_S02DN As String = "\Vid_054c&Pid_0a98\"
    Public Const PATH_DWR_P01DN As String = "\Vid_054c&Pid_0a99\"
    Public Const PATH_DWM_03N As String = "\Vid_054c&Pid_0a9a\"
    Public Const PATH_DWT_B01N_ISO As String = "\Vid_054c&Pid_0b92\"

    ''' <summary>
    ''' PATH_DEVICE_PARAM is the subkey, STR_DEVICE_DESC and STR_PORTNAME are value names read from
    ''' the registry.
    ''' </summary>
    Public Const PATH_DEVICE_PARAM As String = "\Device Parameters"
    Public Const STR_DEVICE_DESC As String = "DeviceDesc"

    Public Const STR_PORTNAME As String = "PortName"

    ''' <summary>
    ''' Description texts, one each for the transmitter, receiver and microphone kinds.
    ''' </summary>
    Public Const STR_DEVICE_DESCRIPTOR_TX As String = "Sony Digital Wireless Transmitter"
    Public Const STR_DEVICE_DESCRIPTOR_RX As String = "Sony Digital Wireless Receiver"
    Public Const STR_DEVICE_DESCRIPTOR_MIC As String = "Sony Digital Wireless Microphone"

    ''' <summary>
    ''' The plan type codes are not in order: CE2127 is 26, while the others run from 10 to 19 and
    ''' 22 to 25, and 20 and 21 are not used. Each code goes with the STR_ name of the same suffix
    ''' further down.
    ''' </summary>
    Public Const TYPE_CH_PLAN_CE2127 As Short = 26
    Public Const TYPE_CH_PLAN_CE3338 As Short = 10
    Public Const TYPE_CH_PLAN_CE4248 As Short = 11
    Public Const TYPE_CH_PLAN_CE5157 As Short = 12
    Public Const TYPE_CH_PLAN_CE6267 As Short = 13
    Public Const TYPE_CH_PLAN_U1424 As Short = 14
    Public Const TYPE_CH_PLAN_U3040 As Short = 15
    Public Const TYPE_CH_PLAN_U4250 As Short = 16
    Public Const TYPE_CH_PLAN_JB As Short = 17

    Public Const TYPE_CH_PLAN_J1234B As Short = 18
    Public Const TYPE_CH_PLAN_CN2935 As Short = 19

    Public Const TYPE_CH_PLAN_J_WL As Short = 22
    Public Const TYPE_CH_PLAN_J_WM As Short = 23
    Public Const TYPE_CH_PLAN_J_WH As Short = 24
    Public Const TYPE_CH_PLAN_J_1_2G As Short = 25

    ''' <summary>
    ''' These values select the main CPU image or the RM CPU image, and UPDATE_TYPE_DWT_B01N reuses
    ''' them.
    ''' </summary>
    Public Const TYPE_MAIN_CPU As Integer = 0
    Public Const TYPE_RM_CPU As Integer = 1

    Public Const STR_CE2127 As String = "CE2127"
    Public Const STR_CE3338 As String = "CE3338"
    Public Const STR_CE4248 As String = "CE4248"
    Public Const STR_CE5157 As String = "CE5157"
    Public Const STR_CE6267 As String = "CE6267"
    Public Const STR_U3040 As String = "U3040"
    Public Const STR_U4250 As String = "U4250"
    Public Const STR_U1424 As String = "U1424"
    Public Const STR_JB As String = "JB"

    Public Const STR_J1234B As String = "J1234B"
    Public Const STR_CN2935 As String = "CN2935"

    Public Const STR_J_WL As String = "WL(TV13-24)"
    Public Const STR_J_WM As String = "WM(TV29-40)"
    Public Const STR_J_WH As String = "WH(TV41-53)"
    Public Const STR_J_1_2G As String = "1.2G"

    ''' <summary>
    ''' Channel codes are grouped by region: CE uses 33 to 51, U uses 17 to 27, the first J group
    ''' uses 3 and 65 to 72, CN uses 129 to 131, and the later J group uses 97 to 114. No two codes
    ''' share a value.
    ''' </summary>
    Public Const CH_PLAN_CE21 As Short = 49
    Public Const CH_PLAN_CE24 As Short = 50
    Public Const CH_PLAN_CE27 As Short = 51
    Public Const CH_PLAN_CE33 As Short = 41
    Public Const CH_PLAN_CE36 As Short = 42
    Public Const CH_PLAN_CE38 As Short = 43
    Public Const CH_PLAN_CE42 As Short = 37
    Public Const CH_PLAN_CE45 As Short = 38
    Public Const CH_PLAN_CE48 As Short = 39
    Public Const CH_PLAN_CE51 As Short = 45
    Public Const CH_PLAN_CE54 As Short = 46
    Public Const CH_PLAN_CE57 As Short = 47
    Public Const CH_PLAN_CE62 As Short = 33
    Public Const CH_PLAN_CE67 As Short = 35

    Public Const CH_PLAN_U1416 As Short = 25
    Public Const CH_PLAN_U1820 As Short = 26
    Public Const CH_PLAN_U2224 As Short = 27
    Public Const CH_PLAN_U3032 As Short = 17
    Public Const CH_PLAN_U3436 As Short = 18
    Public Const CH_PLAN_U3840 As Short = 19
    Public Const CH_PLAN_U4244 As Short = 20
    Public Const CH_PLAN_U4648 As Short = 21
    Public Const CH_PLAN_U5052 As Short = 22

    Public Const CH_PLAN_J1 As Short = 65
    Public Const CH_PLAN_J2 As Short = 66
    Public Const CH_PLAN_J3 As Short = 68
    Public Const CH_PLAN_J4 As Short = 72
    Public Const CH_PLAN_JB As Short = 3

    Public Const CH_PLAN_CN29 As Short = 129
    Public Const CH_PLAN_CN32 As Short = 130
    Public Const CH_PLAN_CN35 As Short = 131

    Public Const CH_PLAN_J1316 As Short = 97
    Public Const CH_PLAN_J1720 As Short = 98
    Public Const CH_PLAN_J2124 As Short = 99

    Public Const CH_PLAN_J1324 As Short = 101
    Public Const CH_PLAN_J2932 As Short = 102
    Public Const CH_PLAN_J3336 As Short = 103
    Public Const CH_PLAN_J3740 As Short = 104
    Public Const CH_PLAN_J2940 As Short = 105
    Public Const CH_PLAN_J4144 As Short = 106
    Public Const CH_PLAN_J4548 As Short = 107
    Public Const CH_PLAN_J4952 As Short = 108
    Public Const CH_PLAN_J53 As Short = 109
    Public Const CH_PLAN_J4153 As Short = 110
    Public Const CH_PLAN_J1_2L As Short = 111
    Public Const CH_PLAN_J1_2M As Short = 112
    Public Const CH_PLAN_J1_2H As Short = 113
    Public Const CH_PLAN_J1_2G As Short = 114

    ''' <summary>
    ''' Style codes are numbered from 1 to 3, so zero is not a valid style.
    ''' </summary>
    Public Const STYLE_BLOCKS As Integer = 1
    Public Const STYLE_CONTINUOUS As Integer = 2
    Public Const STYLE_MARQUEE As Integer = 3

    ''' <summary>
    ''' &amp;H200 is EEPROM address 512.
    ''' </summary>
    Public Const EEP_CH_PLAN_ADR As Integer = &H200
    ''' <summary>
    ''' Command bytes: 7 and 8 read and write a main EEPROM page, 9 reads a TX EEPROM page and
    ''' &amp;H1D (29) reads an RX1 EEPROM page.
    ''' </summary>
    Public Const CMD_READ_MAIN_EEPROM_PAGE As Byte = &H7
    Public Const CMD_WRITE_MAIN_EEPROM_PAGE As Byte = &H8
    Public Const CMD_TX_READ_EEPROM_PAGE As Byte = &H9
    Public Const CMD_RX1_READ_EEPROM_PAGE As Byte = &H1D

    ''' <summary>
    ''' &amp;H1E0 is 480, the largest size value allowed for the main CPU application. A page holds
    ''' &amp;H100 (256) entries.
    ''' </summary>
    Public Const MAIN_CPU_APL_SIZE_MAX As Integer = &H1E0
    Public Const MAIN_CPU_PAGE_SIZE As Integer = &H100

    Public Const RCV_ACK As Short = 0
    Public Const RCV_FAIL As Short = 1

    Public strSelectComPort As String = ""
    ''' <summary>
    ''' This starts as the literal text "Nothing" and not the Nothing reference, so code that checks
    ''' whether a destination was chosen must compare against that text.
    ''' </summary>
    Public strSelectDestination As String = "Nothing"

    ''' <summary>
    ''' Holds one of the Sts_ codes below, 0 to 5, tracking the state of the current serial
    ''' exchange.
    ''' </summary>
    Public ComStatus As Short

    Public Const Sts_Send As Short = 0
    Public Const Sts_Wait As Short = 1
    Public Const Sts_RcvCR As Short = 2
    Public Const Sts_ACK As Short = 3
    Public Const Sts_NAK As Short = 4
    Public Const Sts_TimeOut As Short = 5

    ''' <summary>
    ''' These are one less than 4096 and 8192. Used as the upper bound of a zero-based range, they
    ''' cover 128 and 256 pages of 32 entries.
    ''' </summary>
    Public Const MAX_V1_TX_EEPROM_SIZE As Integer = 4095
    Public Const MAX_V2_TX_EEPROM_SIZE As Integer = 8191

    Public Const MAX_MAIN_EEPROM_PAGE As Integer = 8
    Public Const MAX_TX_EEPROM_PAGE As Integer = 32

    ''' <summary>
    ''' The upper bound is 300, so the buffer has 301 bytes, indexed 0 to 300.
    ''' </summary>
    Public RxBuffer(300) As Byte
    Public ByteCount As Integer
    ''' <summary>
    ''' These dynamic arrays are Nothing until they are ReDimmed, and each element then needs
    ''' Initialize before its data array can be used.
    ''' </summary>
    Public FlashRom() As stData
    Public ReadFlashRom() As stData
    Public Eeprom() As stEepromData
    Public RxReceivedIndex As Integer
    Public Target As Short
    Public TargetType As Short
    Public TmpTarget As Short

    ''' <summary>
    ''' Audio types of the transmitters, valued as the TARGET_ codes; TargetType holds one.
    ''' </summary>
    Public Enum AUDIO_TYPE As Short
        eFM = 1
        eFMJPN = 2
        eAM = 3
        eTV = 4
        eTVMono = 5
        eAMFM = 6
        eDT = 9
        eAMTV = 10
        eAMSG = 14
    End Enum

    ''' <summary>
    ''' B01 and B01N_MNT are the first and second version units; the readers pick their images by
    ''' it.
    ''' </summary>
    Public Enum UPDATE_TARGET As Short
        ''' <summary>
        ''' Implicit numbering gives MAIN 0, SUB_CPU 1 and CPU 2. The last two take the target codes
        ''' 9 and 14, so none of the five values collide.
        ''' </summary>
        MAIN
        SUB_CPU
        CPU
        B01 = TARGET_DWT_B01N
        B01N_MNT = TARGET_DWT_B01N_ISO
    End Enum

    Public Enum UPDATE_TYPE_DWT_B01N As Integer
        B01N_CPU = TYPE_MAIN_CPU
        B01_RM = TYPE_RM_CPU
    End Enum

    ''' <summary>
    ''' Reuses the TYPE_CH_PLAN_ values, but leaves out the CE5157, CE6267 and J1234B types.
    ''' </summary>
    Public Enum UPDATE_TYPE_DWT_B01N_Channel_Plan As Integer
        CE21_27 = TYPE_CH_PLAN_CE2127
        CE33_38 = TYPE_CH_PLAN_CE3338
        CE42_48 = TYPE_CH_PLAN_CE4248
        U14_25 = TYPE_CH_PLAN_U1424
        U30_41 = TYPE_CH_PLAN_U3040
        U42_51 = TYPE_CH_PLAN_U4250
        JB = TYPE_CH_PLAN_JB
        CN29_35 = TYPE_CH_PLAN_CN2935
        WL = TYPE_CH_PLAN_J_WL
        WM = TYPE_CH_PLAN_J_WM
        WH = TYPE_CH_PLAN_J_WH
        S1_2G = TYPE_CH_PLAN_J_1_2G
    End Enum
End Module
