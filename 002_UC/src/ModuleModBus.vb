' Declares the structures and native entry points used to reach Modbus devices through
' modbusm.dll, plus Windows API calls for the clock, window subclassing, IPv4 parsing and
' sleeping. The structures are laid out in field order so the native code can read or fill them by
' reference. Most DLL calls take an integer IdConnect as their first argument. GetSystemTimeString
' is the one managed routine and formats a SYSTEMTIME as a time of day.
Imports System.Runtime.InteropServices
Public Module ModuleModBus

    '/********************************************/
    '/*  Structure Definitions                   */
    '/********************************************/
    <StructLayout(LayoutKind.Sequential)> Structure SYSTEMTIME
        ''' <summary>
        ''' Matches the Win32 SYSTEMTIME of eight 16-bit fields, which GetSystemTime fills in UTC;
        ''' Wday sits where Win32 has the day of month.
        ''' </summary>
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public Wday As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)> Structure SerialConfig
        ''' <summary>
        ''' With default packing the baud rate is at offset 0, the three bytes at 4 to 6, then one
        ''' padding byte, the Shorts at 8 and 10 and RTS_Delay at 12, 16 bytes in all.
        ''' </summary>
        Public dwBaudRate As Integer
        Public bParity As Byte
        Public bStopBits As Byte
        Public bDataBits As Byte
        Public handshake_RTS As Short
        Public handshake_DTR As Short
        Public RTS_Delay As Integer
    End Structure


    <StructLayout(LayoutKind.Sequential)> Structure DialParams
        ''' <summary>
        ''' ByValTStr embeds a fixed 50-character buffer in the structure itself; longer numbers are
        ''' cut to leave room for the closing zero.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=50)> Public PhoneNumber As String
        Public hWnd As Integer
        Public ConnectMsg As Integer
        Public Protocol As Short
        Public Timeout As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Structure MbapParams
        Public hWnd As Integer
        Public NotifyMessage As Integer
        Public ConnectMsg As Integer
        Public Protocol As Short
        Public Timeout As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Structure PasswordParams
        Public Byte1 As Byte
        Public Byte2 As Byte
        Public Byte3 As Byte
        Public Byte4 As Byte
        Public Activated As Integer
    End Structure

    ''' <summary>
    ''' Lacks StructLayout, but Visual Basic structures are sequential by default, so it still
    ''' marshals in field order like the others.
    ''' </summary>
    Public Structure ModbusMsg
        Public SlaveId As Byte
        Public CmdId As Byte
        Public Address As Short
        Public Length As Short
        Public BaudRate As Integer
    End Structure

    '/********************************************/
    '/*  Function Prototypes
    '/********************************************/

    Public Declare Sub GetSystemTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME)
    Public Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As IntPtr, ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr
    ''' <summary>
    ''' The delegate is marshaled as a function pointer and must stay referenced while the window
    ''' can call it, or the garbage collector may reclaim it.
    ''' </summary>
    Public Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As aWindowProc) As IntPtr
    Delegate Function aWindowProc(ByVal hw As Integer, ByVal uMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr
    Public Declare Function inet_addr Lib "Ws2_32" (ByVal cp As String) As Integer
    Public Declare Sub Sleep Lib "Kernel32" (ByVal dwMilliseconds As Integer)

    <UnmanagedFunctionPointerAttribute(CallingConvention.Cdecl)> _
     Delegate Sub CallbackFunc()


    ''' <summary>
    ''' Aliases are stdcall-decorated exports: after @ comes the argument size at four bytes each,
    ''' so _PollMODBUS@8 takes two arguments and _MODBUSResponse@16 takes four.
    ''' </summary>
    Public Declare Function Get_Modbus_DLL_Revision Lib "modbusm.dll" Alias "_Get_Modbus_DLL_Revision@0" () As Integer
    Public Declare Function PollMODBUS Lib "modbusm.dll" Alias "_PollMODBUS@8" (ByVal IdConnect As Integer, ByRef pMsg As ModbusMsg) As Integer
    Public Declare Function StartEventMode Lib "modbusm.dll" Alias "_StartEventMode@4" (ByVal IdConnect As Integer) As Integer
    Public Declare Function StopEventMode Lib "modbusm.dll" Alias "_StopEventMode@4" (ByVal IdConnect As Integer) As Integer
    Public Declare Function WriteMODBUS Lib "modbusm.dll" Alias "_WriteMODBUS@12" (ByVal IdConnect As Integer, ByRef pMsg As ModbusMsg, ByRef DataArray As Short) As Integer
    Public Declare Function MODBUSResponse Lib "modbusm.dll" Alias "_MODBUSResponse@16" (ByVal IdConnect As Integer, ByRef pMsg As ModbusMsg, ByRef DataArray As Short, ByRef MaxArraySize As Short) As Integer
    Public Declare Function HookRspNotification Lib "modbusm.dll" Alias "_HookRspNotification@16" (ByVal IdConnect As Integer, ByVal hWnd As Integer, ByVal NotifyMsg As Integer, ByVal lEvent As Integer) As Integer
    Public Declare Function HookCallback Lib "modbusm.dll" Alias "_HookCallback@4" (ByVal IdConnect As Integer) As Integer
    Public Declare Function CloseConnection Lib "modbusm.dll" Alias "_CloseConnection@4" (ByVal IdConnect As Integer) As Short
    Public Declare Function new2ConnectDDS Lib "modbusm.dll" Alias "_ConnectDDS@24" (ByVal SvrIPaddr As Integer, ByVal PortNo As Integer, ByVal Timeout As Integer, ByRef pCfg As SerialConfig, ByVal DDSProtocol As Integer, ByRef Password As PasswordParams) As Integer
    ''' <summary>
    ''' Binds the same export as new2ConnectDDS but takes pCfg as a plain Integer by value instead
    ''' of a SerialConfig reference; the Short DDSProtocol still fills a four-byte slot, keeping the
    ''' total at 24 bytes.
    ''' </summary>
    Public Declare Function new2ConnectDDS2 Lib "modbusm.dll" Alias "_ConnectDDS@24" (ByVal SvrIPaddr As Integer, ByVal PortNo As Integer, ByVal Timeout As Integer, ByVal pCfg As Integer, ByVal DDSProtocol As Short, ByRef Password As PasswordParams) As Integer
    Public Declare Function SetTimeout Lib "modbusm.dll" Alias "_setTimeout@8" (ByVal IdConnect As Integer, ByVal Timeout As Integer) As Integer
    Public Declare Function SetSerialCfg Lib "modbusm.dll" Alias "_setSerialCfg@8" (ByVal IdConnect As Integer, ByRef pCfg As SerialConfig) As Short
    Public Declare Function DialCall Lib "modbusm.dll" Alias "_DialCall@8" (ByVal dwDeviceID As Integer, ByRef pDialParams As DialParams) As Integer
    ''' <summary>
    ''' The caller sizes buf beforehand and passes its length in bufflen, as with GetLineDeviceName.
    ''' </summary>
    Public Declare Sub GetCallState Lib "modbusm.dll" Alias "_GetCallState@8" (ByVal buf As String, ByVal bufflen As Integer)
    Public Declare Sub AbortTheCall Lib "modbusm.dll" Alias "_AbortTheCall@4" (ByVal IdConnect As Integer)
    Public Declare Function setPassword Lib "modbusm.dll" Alias "_setPassword@8" (ByVal IdConnect As Integer, ByRef Password As PasswordParams) As Integer
    Public Declare Function NumberOfLineDevices Lib "modbusm.dll" Alias "_NumberOfLineDevices@0" () As Integer
    Public Declare Function GetLineDeviceName Lib "modbusm.dll" Alias "_GetLineDeviceName@12" (ByVal dwDeviceID As Short, ByVal buf As String, ByVal buflen As Integer) As Integer
    Public Declare Sub SetCallback Lib "modbusm.dll" Alias "_SetCallback@8" (ByVal IdConnect As Integer, ByVal p As CallbackFunc)
    Public Declare Sub setDebugLevel Lib "modbusm.dll" Alias "_setDebugLevel@4" (ByVal DebugLvel As Integer)

    Public Const MODBUSDLL_RESPONSE_MSG = 1024 + 1

    ''' <summary>
    ''' Joins the time fields without zero padding, so 9 h 5 min 7 s 42 ms gives "9:5:7.42"; the
    ''' date fields are ignored.
    ''' </summary>
    Public Function GetSystemTimeString(ByVal lpSystemTime As SYSTEMTIME) As String

        GetSystemTimeString = CStr(lpSystemTime.wHour) + ":" + CStr(lpSystemTime.wMinute) + ":" + CStr(lpSystemTime.wSecond) + "." + CStr(lpSystemTime.wMilliseconds)

    End Function

End Module
