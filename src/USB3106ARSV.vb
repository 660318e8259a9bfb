''' <summary>
''' Every Boolean result below comes back through default marshaling as a 4-byte Win32 BOOL, so
''' False means the driver call itself failed; measured values come back only through the ByRef
''' arguments.
''' </summary>
Module USB3106ARSV
#Region "The command definitions."

#Region "File access mode"
    ''' <summary>
    ''' These values go in nOptMode of USB3106A_FILE_Create.
    ''' </summary>
    Public Const USB3106A_FILE_OPTMODE_CREATE_NEW = 1   'Creates a new file/directory, it fails if the named file/directory already exists.
    Public Const USB3106A_FILE_OPTMODE_CREATE_ALWAYS = 2    '01h_Creates a new file/directory, if the named file/directory already exists and is not read-only, the file is overwritten.
    Public Const USB3106A_FILE_OPTMODE_OPEN_EXISTING = 3    '01h_Open a file or directory, it fails if the named file/directory does not exist.
    Public Const USB3106A_FILE_OPTMODE_OPEN_ALWAYS = 4  '01h_Open a file/directory, if the named file/directory does not exist, a file/directory is created

#End Region

#Region "File Base Mode"
    ''' <summary>
    ''' These values go in nBaseMode of USB3106A_FILE_SetOffset.
    ''' </summary>
    Public Const USB3106A_FILE_BASEMODE_BEGIN = 0   'Moves the file pointer from the beginning of the file.
    Public Const USB3106A_FILE_BASEMODE_CURRENT = 1 'Moves the file pointer from the current pointer position.
    Public Const USB3106A_FILE_BASEMODE_END = 2 'Moves the file pointer from the end of the file.

#End Region

#Region "The timer constants."
    ''' <summary>
    ''' These are the nUnitType values of USB3106A_AUX_GetCPUTime, running 0 to 6 from nanoseconds
    ''' to days; 7 is AUTO.
    ''' </summary>
    Public Const USB3106A_UNIT_TYPE_NS As Integer = 0
    Public Const USB3106A_UNIT_TYPE_US As Integer = 1
    Public Const USB3106A_UNIT_TYPE_MS As Integer = 2
    Public Const USB3106A_UNIT_TYPE_S As Integer = 3
    Public Const USB3106A_UNIT_TYPE_M As Integer = 4
    Public Const USB3106A_UNIT_TYPE_H As Integer = 5
    Public Const USB3106A_UNIT_TYPE_D As Integer = 6
    Public Const USB3106A_UNIT_TYPE_AUTO As Integer = 7
#End Region

#End Region

#Region "USB3106A Entry interface declaration for basic layer"

#Region "DRIVER FUNCTIONS"
    'Show the USB-3106A configuration dialog box for single device and setup the selected device.
    Public Declare Function USB3106A_DEV_ConfigDialog Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean
    'Find all the USB-3106A connected devices on USB.
    Public Declare Function USB3106A_DEV_Find Lib "USB3106A.dll" (ByVal bLgcIdxList As Int32(), ByVal bPhysIdxList As Int32(), ByVal bUsedList As Int32(), ByVal nDemandCnt As UInt32, ByRef pFoundCnt As UInt32) As Boolean

#End Region

#Region "CAL, ADC, CNT, DIO Functions"

    ''' <summary>
    ''' The return value reports whether the query worked; the calibration state itself is written
    ''' into pCaled.
    ''' </summary>
    Public Declare Function USB3106A_AI_IsCaled Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pCaled As Int32) As Boolean
    Public Declare Function USB3106A_AI_SelfCal Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean
    Public Declare Function USB3106A_AO_IsCaled Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pCaled As Int32) As Boolean
    Public Declare Function USB3106A_AO_SelfCal Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean
#End Region

#Region "SYSTEM RELATED FUNCTIONS"
    Public Declare Function USB3106A_DEV_GetPhysIdx Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pPhysIdx As UInt32) As Boolean
    Public Declare Function USB3106A_DEV_SetPhysIdx Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nPhysIdx As UInt32) As Boolean
    Public Declare Function USB3106A_DEV_GetVersion Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pDllVer As UInt32, ByRef pDriverVer As UInt32, ByRef pFirmwareVer As UInt32) As Boolean
    Public Declare Function USB3106A_DEV_GetSerialNum Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pSerialNum As UInt32) As Boolean
    Public Declare Function USB3106A_DEV_GetUserPID Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pUserPID As UInt32) As Boolean
    Public Declare Function USB3106A_DEV_SetUserPID Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nUserPID As UInt32) As Boolean
    Public Declare Function USB3106A_DEV_GetPowerMode Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pPowerMode As UInt32) As Boolean
#End Region

#Region "FILE RELATED FUNCTIONS"
    ''' <summary>
    ''' MarshalAs LPStr hands the DLL the file name as a pointer to its ANSI characters; a plain
    ''' ByVal String in a Declare would need VBByRefStr, which .NET doesn't marshal. The returned
    ''' IntPtr is the hFile that the Read, Write, GetLength, SetOffset and Release calls take.
    ''' </summary>
    Public Declare Function USB3106A_FILE_Create Lib "USB3106A.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal strFileName As String, ByVal nOptMode As Int32) As IntPtr
    Public Declare Function USB3106A_FILE_Read Lib "USB3106A.dll" (ByVal hFile As IntPtr, ByVal pDataBuffer As IntPtr, ByVal nSizeBytes As UInt32) As UInt32
    Public Declare Function USB3106A_FILE_Write Lib "USB3106A.dll" (ByVal hFile As IntPtr, ByVal pDataBuffer As IntPtr, ByVal nSizeBytes As UInt32) As UInt32
    Public Declare Function USB3106A_FILE_GetLength Lib "USB3106A.dll" (ByVal hFile As IntPtr) As UInt64
    ''' <summary>
    ''' nOffsetBytes is signed, so a negative value can move the pointer backward from the CURRENT
    ''' or END base.
    ''' </summary>
    Public Declare Function USB3106A_FILE_SetOffset Lib "USB3106A.dll" (ByVal hFile As IntPtr, ByVal nOffsetBytes As Int64, ByVal nBaseMode As Int32) As Boolean
    ''' <summary>
    ''' The disk name is passed as an ANSI string, as in USB3106A_FILE_Create.
    ''' </summary>
    Public Declare Function USB3106A_FILE_GetDiskFreeBytes Lib "USB3106A.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal strDiskName As String) As UInt64
    Public Declare Function USB3106A_FILE_Release Lib "USB3106A.dll" (ByVal hFile As IntPtr) As Boolean
#End Region

#Region "AUXILIARY FUNCTIONS"

    ' Indicates if a key has been pressed
    Public Declare Function USB3106A_AUX_kbhit Lib "USB3106A.dll" () As Boolean

    ' Gets a character from Console without echoing.
    Public Declare Function USB3106A_AUX_getch Lib "USB3106A.dll" () As Byte

    'Performs a delay for microseconds
    Public Declare Function USB3106A_AUX_DelayTime Lib "USB3106A.dll" (ByVal nMicrosecond As UInt32) As Boolean
    ''' Gets current CPU time.
    Public Declare Function USB3106A_AUX_GetCPUTime Lib "USB3106A.dll" (ByVal nUnitType As Int32, ByRef pRetUnitType As Int32, ByVal strUnitType As Byte()) As Double
#End Region

#End Region

End Module
