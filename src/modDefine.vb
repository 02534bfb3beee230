''' <summary>
''' Gathers the constants and shared state used across the updater: message numbers for SubMsg,
''' flash address and sector ranges, and the bytes of two framings (the main CPU frame built in
''' modCommand and the checksummed application frame in modTcpCommand_Anki). It also holds wait
''' codes, timeouts, progress-bar styles and progress texts. It declares the flash page and
''' target-information structures, and InitDefine copies identity strings into the shared
''' TargetInfo.
''' </summary>
Module modDefine

    '----------------------------------
    '--- Major Define 
    Public Const STR_TARGET As String = "GALDALIA-DWX1"
    Public Const STR_GUI_VERSION As String = "1.00"
    Public Const STR_EMBEDDED_PACKAGE_VERSION As String = "1.10"
    Public Const STR_DATE As String = "200909A"
    '----------------------------------
    '--- Boolean Define 
    Public Const TRUE_ As Boolean = True
    Public Const FALSE_ As Boolean = False
    '----------------------------------
    '--- Byte Split Define 
    Public Const BYTE_256 As Integer = 256
    '-------------------------------------------------------------------
    '--- for Writer GUI 
    Public Const STR_BC_DWX1_MAIN_CPU As String = "GALDALIA-DWX1_CPU"
    Public Const BC_DWX1_FILE_NUM As Integer = 1
    '----------------------------------
    '--- Message Number Define 
    Public Const MSG_GUI_VERSION As Integer = 0
    Public Const MSG_COMPLETE As Integer = 1
    Public Const MSG_APL_VERSION As Integer = 5
    Public Const MSG_GUI_DETAIL_VERSION = 10
    Public Const MSG_ERR_IPADDRESS As Integer = 128
    Public Const MSG_ERR_TARGET As Integer = 140
    Public Const MSG_ERR_UPDATE As Integer = 141
    Public Const MSG_ERR_BOOT As Integer = 142

    '----------------------------------
    '--- Updater infomation
    Public Const STR_UPDATER As String = "Updater"

    '----------------------------------
    '--- Flash Address define
    Public Const APL_START_ADDRESS_BC_DWX1 As Long = &H20000
    ''' <summary>
    ''' The application area runs from &amp;H20000 to &amp;HFFFFF inclusive, which is &amp;HE0000
    ''' bytes, or 896 pages of MAIN_CPU_PAGE_SIZE.
    ''' </summary>
    Public Const APL_END_ADDRESS_BC_DWX1 As Long = &HFFFFF

    '----------------------------------
    '--- E-Socket Command
    Public Const PACKET_KIND As Byte = &H1
    'Target
    Public Const TARGET_TEST As Byte = &H3
    ''' <summary>
    ''' Written as byte 4 of every main CPU frame built in modCommand.
    ''' </summary>
    Public Const TARGET_MAIN_CPU As Byte = &H5
    ' CMD for test CPU
    Public Const CMD_TEST_READ_MAIN_CPU_VERSION As Byte = &H0
    Public Const CMD_TEST_READ_CPU_EEPROM_PAGE As Byte = &H3
    Public Const CMD_TEST_WRITE_CPU_EEPROM_PAGE As Byte = &H4
    'CMD for main CPU
    Public Const CMD_MAIN_CPU_FLASH_SECTOR_ERASE As Byte = &H0
    Public Const CMD_MAIN_CPU_FLASH_PAGE_WRITE As Byte = &H1
    Public Const CMD_MAIN_CPU_FLASH_PAGE_READ As Byte = &H2
    Public Const CMD_MAIN_CPU_FLASH_WORD_WRITE As Byte = &H3
    Public Const CMD_MAIN_CPU_FLASH_WORD_READ As Byte = &H4
    Public Const CMD_MAIN_CPU_REBOOT_REQUEST As Byte = &H5
    Public Const CMD_MAIN_CPU_ENTER_SELF_PROGRAM As Byte = &H6
    Public Const CMD_MAIN_CPU_BOOT_VERSION_INFO As Byte = &H7

    '------------------------------
    '--- Sector Area define 
    Public Const START_SECTOR_AREA As Byte = &H20
    ''' <summary>
    ''' These equal the start and end application addresses shifted right by 12 bits: &amp;H20000
    ''' gives &amp;H20 and &amp;HFFFFF gives &amp;HFF.
    ''' </summary>
    Public Const END_SECTOR_AREA As Byte = &HFF

    '----------------------------------
    '--- Define for Wait time
    Public Const WAIT_2SEC As Integer = 1
    ''' <summary>
    ''' These are the arguments handed to SoftWait; how a value maps to a delay is decided there.
    ''' </summary>
    Public Const WAIT_3SEC As Integer = 2
    Public Const WAIT_5SEC As Integer = 4
    Public Const WAIT_9SEC As Integer = 8

    '--------------------------------
    '--- Define for Indeterminate time;
    Public Const TCP_SEND_TIMEOUT As Integer = 10000
    ''' <summary>
    ''' Milliseconds: modEthernet sets both as TcpClient timeouts, and modEthernet_Anki divides the
    ''' receive one by 1000 to compare it with its seconds counter.
    ''' </summary>
    Public Const TCP_RCV_TIMEOUT As Integer = 10000

    '--------------------------------------------
    '--- ProgressBar define ----
    Public Const STYLE_BLOCKS As Integer = 1
    Public Const STYLE_CONTINUOUTS As Integer = 2
    ''' <summary>
    ''' Passed to ControlBarStyleProgressBar; the update flow in modBtn uses only STYLE_MARQUEE.
    ''' </summary>
    Public Const STYLE_MARQUEE As Integer = 3

    '------------------------------------------------
    '--- update string for main CPU
    Public Const VERIFY_MAIN_CPU As Short = 0

    Public Const UPDATE_MSG_TYPE_MAIN_CPU As String = "MAIN CPU Update :"
    Public Const UPDATE_MSG_ERASE As String = "Erasing old data ..."
    Public Const UPDATE_MSG_WRITE As String = "Writing update data ..."
    Public Const UPDATE_MSG_READ As String = "Reading update data ..."
    Public Const UPDATE_MSG_VERIFY As String = "Verifying update data ..."

    Public Const UPDATE_MSG_ENTER_BOOT As String = "Entring to boot loader mode ..."
    Public Const UPDATE_MSG_RESET As String = "Now reseting  ..."
    Public Const UPDATE_MSG_TCP_CONECT As String = "Now TCP connecting ..."

    '------------------------------------------------
    '--- Page Size Define 
    Public Const CFG_PAGE_SIZE As Integer = 256
    Public Const MAINCPU_EEPROM_PAGE_SIZE As Integer = 8
    Public Const MAIN_CPU_PAGE_SIZE As Integer = 1024

    Public Const TYPE_MAIN_CPU As Short = 0
    Public Const TYPE_RM_CPU As Short = 3

    '----------------------------------
    '--- Structure define
    Public Structure T_DATA
        ''' <summary>
        ''' address is a byte address that modCommand splits into four big-endian bytes; size is the
        ''' count of valid bytes in data, which callers allocate.
        ''' </summary>
        Dim address As Long
        Dim size As Integer
        Dim data() As Byte
    End Structure

    ''' <summary>
    ''' Shared target description; InitDefine sets only strTarget, strVersion, strMainCpu and
    ''' intFileNum.
    ''' </summary>
    Public TargetInfo As T_TARGET_INFO
    Public Structure T_TARGET_INFO
        Dim strTarget As String
        Dim strVersion As String
        Dim strMainCpu As String
        Dim strRmCpu As String
        Dim strFpga As String
        Dim intFileNum As Integer
        Dim strBootVer As String
        Dim strAplVer As String
    End Structure

    Public Structure T_FILE_PATH
        Dim mainCpu As String
        Dim rmCpu As String
    End Structure

    Public Enum E_CMD_RET As Short
        E_ACK = 0
        E_NAK
        E_NG
    End Enum

    Public MainCpuVersion As String
    Public MainCpuDetailVersion As String

    'Package Define
    Public Const PACKET_KIND_BC_DWX1_GUI As Byte = &H8
    ''' <summary>
    ''' Byte 0 of the application frame: CmdTcpSystemVersion sends the GUI kind and
    ''' CmdTcpMainCpuDetailVersion sends the production kind.
    ''' </summary>
    Public Const PACKET_KIND_BC_DWX1_PRODUCTION As Byte = &H9
    Public Const PACKET_CH As Byte = &H0
    Public Const PACKET_READ As Byte = &H0
    Public Const PACKET_WRITE As Byte = &H1
    Public Const CMD_DETECT_DEVICE As Byte = &HA
    Public Const CMD_CONNECTION_REQUEST As Byte = &HB
    Public Const CMD_SYSTEM_VERSION As Byte = &H2
    Public Const CMD_MAIN_CPU_DETAIL_VERSION As Byte = &H73
    Public Const DATA_DUMMY As Byte = &HFF
    Public Const CHECK_SUM_DUMMY As Byte = &HAA
    ''' <summary>
    ''' The application frame ends with a two-byte checksum that the length in bytes 5 and 6 does
    ''' not include, so receivers add this value to it.
    ''' </summary>
    Public Const CHECK_SUM_SIZE As Byte = &H2

    Public Const FORM_TYPE_MAIN As Integer = 0

    ''' <summary>
    ''' ConnectTarget gives up once its retry index reaches this value, after six failed pings.
    ''' </summary>
    Public Const MAX_CONNECT_CNT As Integer = 5

    Public Sub InitDefine()
        TargetInfo.strTarget = STR_TARGET
        TargetInfo.strVersion = STR_GUI_VERSION
        TargetInfo.strMainCpu = STR_BC_DWX1_MAIN_CPU
        TargetInfo.intFileNum = BC_DWX1_FILE_NUM
    End Sub


End Module
