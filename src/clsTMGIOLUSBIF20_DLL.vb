' Declares the native entry points of an IO-Link USB interface library, together with the
' fixed-layout structures they exchange, so the rest of the program can call them through this
' class. IOL_Create turns a device string into an Integer handle. Every other call except
' IOL_GetDLLInfo and IOL_GetUSBDevices takes that handle as its first argument, and IOL_Destroy
' takes it at the end. Each structure is laid out sequentially with fixed-length embedded arrays,
' so its field order and array sizes define the byte image exchanged with the library. Some
' declarations use Alias to bind one export under two signatures.
Imports System.Runtime.InteropServices

''' <summary>
''' The class holds no state. Declare statements are implicitly Shared, so callers use
''' clsTMGIOLUSBIF20_DLL.IOL_Create and the others without creating an instance.
''' </summary>
Friend Class clsTMGIOLUSBIF20_DLL
    ' *****************************************************************
    ' *  Description: IO Link USB Interface                           *
    ' *               TMGIOLUSBIF20.dll V1.00.01                      *
    ' *****************************************************************/

#Region "Definition of types and structs"

    ' Description: Master Information
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TMasterInfo
        ''' <summary>
        ''' Under the structure's default Ansi character set each Char marshals as one byte, so
        ''' Version occupies 13 native bytes ahead of the six single-byte fields, 19 bytes in all.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)> _
Public Version() As Char
        Public Major As System.Byte
        Public Minor As System.Byte
        Public Build As System.Byte
        Public MajorRevisionIOLStack As System.Byte
        Public MinorRevisionIOLStack As System.Byte
        Public BuildRevisionIOLStack As System.Byte
    End Structure

    ' Description: Process Data
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TProcessData
        ''' <summary>
        ''' The marshaler copies a fixed 32 bytes, so the array should be allocated with exactly 32
        ''' elements before the structure is passed to the library.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> _
Public ProcessData() As System.Byte
    End Structure

    ' Description: Extended DD Mode structure
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TProcessDataAll
        ''' <summary>
        ''' Same layout with 576 bytes. Only the IOL_ReadAllInputs and IOL_WriteAllOutputs aliases
        ''' take it, and they hand this larger buffer to the same exports as the 32-byte versions.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=576)> _
Public ProcessData() As System.Byte
    End Structure

    ' Description: Port Parameter
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TPortConfiguration
        ''' <summary>
        ''' Every member is a byte or a byte array, so there is no padding: the structure is 31
        ''' bytes, with FunctionID at offset 5, VendorID at 8, DeviceID at 10, SerialNumber at 13
        ''' and InputLength at 29.
        ''' </summary>
        Public PortModeDetails As System.Byte
        Public TargetMode As System.Byte
        Public CRID As System.Byte
        Public DSConfigure As System.Byte
        Public Synchronisation As System.Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
Public FunctionID() As System.Byte
        Public InspectionLevel As System.Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
Public VendorID() As System.Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)> _
Public DeviceID() As System.Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> _
Public SerialNumber() As System.Byte
        Public InputLength As System.Byte
        Public OutputLength As System.Byte
    End Structure

    ' Description: Port Info mode
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TInfoEx
        ''' <summary>
        ''' 10 + 16 bytes of arrays plus three single bytes give a 29-byte image, with ActualMode at
        ''' offset 26.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10)> _
        Public COM() As System.Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> _
        Public DirectParameterPage() As System.Byte
        Public ActualMode As System.Byte
        Public DeviceStatus As System.Byte
        Public CurrentBaudrate As System.Byte
    End Structure

    ' Description: Events
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TEvent
        ''' <summary>
        ''' The three UInt16 fields fill offsets 0 to 5 and the five bytes fill 6 to 10. Two-byte
        ''' alignment pads the structure to 12 bytes. IOL_ReadEvent takes no port argument, so the
        ''' port arrives here.
        ''' </summary>
        Public Number As System.UInt16
        Public Port As System.UInt16
        Public EventCode As System.UInt16
        Public Instance As System.Byte
        Public Mode As System.Byte
        Public Type As System.Byte
        Public PDValid As System.Byte
        Public LocalGenerated As System.Byte
    End Structure

    ' Description: ISDU
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TParameter
        ''' <summary>
        ''' Result comes first, so Index lands at offset 256, SubIndex at 258, Length at 259 and the
        ''' two codes at 260 and 261, 262 bytes in total.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)> _
Public Result() As System.Byte
        Public Index As System.UInt16
        Public SubIndex As System.Byte
        Public Length As System.Byte
        Public ErrorCode As System.Byte
        Public AdditionalCode As System.Byte
    End Structure

    ' Description: Device Identification (DeviceID etc.)
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TDeviceIdentification
        ''' <summary>
        ''' The structure has no per-entry fields, so entry boundaries within these 1984 bytes are
        ''' left to whoever reads it; IOL_GetUSBDevices receives its entry limit separately.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1984)> _
Public Entries() As System.Byte
    End Structure



    ' Description: DLL Info
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TDllInfo
        ''' <summary>
        ''' Three 20-character Ansi fields make a 60-byte image, filled through IOL_GetDLLInfo,
        ''' which takes no handle.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)> _
Public Build() As Char

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)> _
Public Datum() As Char
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)> _
Public Version() As Char
    End Structure

    ' Description: CustomerData
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TCustomerData
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> _
        Public Data() As System.Byte
    End Structure
#End Region
    ' Description: HardwareInfo
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure THardwareInfo
        Public InfoVersion As System.UInt32
        Public PowerSource As System.UInt32
        Public PowerLevel As System.UInt32
    End Structure

    ' Description: Parameter for the transparent modes
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TTransparentParameter
        ''' <summary>
        ''' Eleven UInt32 fields occupy offsets 0 to 43, so StartPattern starts at 44 and
        ''' ReturnPattern at 60, 92 bytes in all. StartPatternLength and ReturnPatternLength are
        ''' separate from the fixed 16- and 32-byte arrays.
        ''' </summary>
        Public TPowerDown1 As System.UInt32
        Public TRecover1 As System.UInt32
        Public InitiateWakeup As System.UInt32
        Public TWakeup As System.UInt32
        Public TransmissionFlags As System.UInt32
        Public Baudrate As System.UInt32
        Public StartPatternLength As System.UInt32
        Public TMinWait As System.UInt32
        Public TWaitReturn As System.UInt32
        Public ReturnPatternLength As System.UInt32
        Public TPowerDown2 As System.UInt32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> _
        Public StartPattern() As System.Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> _
        Public ReturnPattern() As System.Byte
    End Structure


#Region "Definition of the DLL functions"
    ''' <summary>
    ''' LPStr passes the device name as a null-terminated ANSI string. The returned Integer is the
    ''' handle the other calls take.
    ''' </summary>
    Declare Ansi Function IOL_Create Lib "TMGIOLUSBIF20.DLL" (<MarshalAs(UnmanagedType.LPStr)> ByVal Device As String) As Integer
    Declare Ansi Function IOL_Destroy Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer) As Integer
    Declare Ansi Function IOL_SetPortConfig Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pPortConfig As TPortConfiguration) As Integer
    ''' <summary>
    ''' A Boolean parameter marshals by default as a 4-byte Win32 BOOL, so True arrives as 1 and
    ''' False as 0.
    ''' </summary>
    Declare Ansi Function IOL_GetModeEx Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pInfo As TInfoEx, ByVal OnlyStatus As Boolean) As Integer

    Declare Ansi Function IOL_SetCommand Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByVal Command As System.UInt32) As Integer

    Declare Ansi Function IOL_GetMasterInfo Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByRef pMasterInfo As TMasterInfo) As Integer
    Declare Ansi Function IOL_GetDLLInfo Lib "TMGIOLUSBIF20.DLL" (ByRef DllInfo As TDllInfo) As Integer

    ''' <summary>
    ''' Length and Status go by reference, as pointers, so the library can write values back into
    ''' the caller's variables alongside the 32-byte buffer.
    ''' </summary>
    Declare Ansi Function IOL_ReadOutputs Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pData As TProcessData, ByRef Length As System.UInt32, ByRef Status As System.UInt32) As Integer
    ''' <summary>
    ''' Alias binds this name to the IOL_ReadInputs export; only the buffer type differs, so the
    ''' library receives the address of a 576-byte buffer instead of a 32-byte one.
    ''' </summary>
    Declare Ansi Function IOL_ReadAllInputs Lib "TMGIOLUSBIF20.DLL" Alias "IOL_ReadInputs" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pData As TProcessDataAll, ByRef Length As System.UInt32, ByRef Status As System.UInt32) As Integer
    Declare Ansi Function IOL_ReadInputs Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pData As TProcessData, ByRef Length As System.UInt32, ByRef Status As System.UInt32) As Integer

    ''' <summary>
    ''' Unlike the read calls, Length is passed by value here, so it only travels into the library.
    ''' </summary>
    Declare Ansi Function IOL_WriteOutputs Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pData As TProcessData, ByVal Length As System.UInt32) As Integer
    Declare Ansi Function IOL_WriteAllOutputs Lib "TMGIOLUSBIF20.DLL" Alias "IOL_WriteOutputs" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pData As TProcessDataAll, ByVal Length As System.UInt32) As Integer

    ''' <summary>
    ''' Both buffers are 32-byte structures passed by reference. LengthOut goes in by value, while
    ''' LengthIn and Status are passed as pointers.
    ''' </summary>
    Declare Ansi Function IOL_TransferProcessData Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pDataOut As TProcessData, ByVal LengthOut As System.UInt32, ByRef pDataIn As TProcessData, ByRef LengthIn As System.UInt32, ByRef Status As System.UInt32) As Integer

    ''' <summary>
    ''' The file name goes as an ANSI string pointer. The sample time is passed by reference, so the
    ''' native side receives its address rather than a copy.
    ''' </summary>
    Declare Ansi Function IOL_StartDataLogging Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, <MarshalAs(UnmanagedType.LPStr)> ByVal pFileName As String, ByRef pSampleTimeMs As System.UInt32) As Integer
    Declare Ansi Function IOL_StopDataLogging Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer) As Integer

    Declare Ansi Function IOL_ReadReq Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pParameter As TParameter) As Integer
    Declare Ansi Function IOL_WriteReq Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pParameter As TParameter) As Integer

    Declare Ansi Function IOL_ReadEvent Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByRef pEvent As TEvent, ByRef Status As System.UInt32) As Integer

    ''' <summary>
    ''' No handle is taken, so this can be called before IOL_Create; MaxNumberOfEntries is passed by
    ''' value next to the 1984-byte buffer.
    ''' </summary>
    Declare Ansi Function IOL_GetUSBDevices Lib "TMGIOLUSBIF20.DLL" (ByRef pDeviceList As TDeviceIdentification, ByVal MaxNumberOfEntries As Integer) As Integer

    Declare Ansi Function IOL_DS_Command Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByVal DSCommand As System.UInt32) As Integer

    Declare Ansi Function IOL_GetHWInfo Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByRef Info As THardwareInfo) As Integer

    ''' <summary>
    ''' The two IOL_SetTransparentMode declarations are overloads told apart by the Port argument:
    ''' without it the call binds to the IOL_SetTransparentMode export, and with it to
    ''' IOL_SetTransparentModeExt.
    ''' </summary>
    Declare Ansi Function IOL_SetTransparentMode Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByRef pParameter As TTransparentParameter) As Integer
    Declare Ansi Function IOL_SetTransparentMode Lib "TMGIOLUSBIF20.DLL" Alias "IOL_SetTransparentModeExt" (ByVal Handle As Integer, ByVal Port As System.UInt32, ByRef pParameter As TTransparentParameter) As Integer


    ''' <summary>
    ''' Both customer-data calls pass the same 16-byte TCustomerData structure by reference.
    ''' </summary>
    Declare Ansi Function IOL_SetCustomerData Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByRef pCustomerData As TCustomerData) As Integer
    Declare Ansi Function IOL_GetCustomerData Lib "TMGIOLUSBIF20.DLL" (ByVal Handle As Integer, ByRef pCustomerData As TCustomerData) As Integer


#End Region


End Class
