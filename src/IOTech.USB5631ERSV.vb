' Declares the native entry points of USB5631E.dll and the integer constants passed to them as
' mode and unit arguments. Calls fall into groups for analog calibration, device identity, file
' access, and console and timing helpers. A file handle comes back as an IntPtr from
' USB5631E_FILE_Create, is passed to Read, Write, GetLength and SetOffset, and is finally handed
' to USB5631E_FILE_Release. Most calls report success as a Boolean and return their data through
' ByRef parameters or caller-supplied arrays.
Imports System.Runtime.InteropServices

Namespace Sys
''' <summary>
''' Members of a Module are shared, so code anywhere in namespace Sys can call these functions and
''' use these constants without qualifying them.
''' </summary>
Module USB5631ERSV

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Constant Value Definition
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    ''''' File Operation Mode
    Public Const USB5631E_FILE_OPTMODE_CREATE_NEW As Integer = 1
    ''' <summary>
    ''' These values go to USB5631E_FILE_Create as nOptMode and select how an existing or missing
    ''' file is handled.
    ''' </summary>
    Public Const USB5631E_FILE_OPTMODE_CREATE_ALWAYS As Integer = 2
    Public Const USB5631E_FILE_OPTMODE_OPEN_EXISTING As Integer = 3
    Public Const USB5631E_FILE_OPTMODE_OPEN_ALWAYS As Integer = 4

    ''''' File Base Modes for the SetOffset Function
    Public Const USB5631E_FILE_BASEMODE_BEGIN As Integer = 0
    ''' <summary>
    ''' These values go to USB5631E_FILE_SetOffset as nBaseMode and select the point that
    ''' nOffsetBytes is counted from; the offset itself is a 64-bit Long.
    ''' </summary>
    Public Const USB5631E_FILE_BASEMODE_CURRENT As Integer = 1
    Public Const USB5631E_FILE_BASEMODE_END As Integer = 2

    ''''' Unit Types Suported for USB5631E_AUX_GetCPUTime
    Public Const USB5631E_UNIT_TYPE_NS As Integer = 0
    ''' <summary>
    ''' These codes go to USB5631E_AUX_GetCPUTime as nUnitType; the call also writes a unit code
    ''' back through pRetUnitType.
    ''' </summary>
    Public Const USB5631E_UNIT_TYPE_US As Integer = 1
    Public Const USB5631E_UNIT_TYPE_MS As Integer = 2
    Public Const USB5631E_UNIT_TYPE_S As Integer = 3
    Public Const USB5631E_UNIT_TYPE_M As Integer = 4
    Public Const USB5631E_UNIT_TYPE_H As Integer = 5
    Public Const USB5631E_UNIT_TYPE_D As Integer = 6
    Public Const USB5631E_UNIT_TYPE_AUTO As Integer = 7


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Function Call Definition
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Declare Function USB5631E_AI_SelfCal Lib "USB5631E.dll" (ByVal hDevice As IntPtr) As Boolean
    Public Declare Function USB5631E_AO_EnableCal Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByVal bEnable As UInt32) As Boolean
    Public Declare Function USB5631E_AO_SetCalOffset Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32, ByVal nOffset As UInt32) As Boolean
    Public Declare Function USB5631E_AO_SetCalGain Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32, ByVal nGain As UInt32) As Boolean
    ''' <summary>
    ''' The Byte arrays are blittable, so the DLL gets a pointer to their first element and reads or
    ''' writes them in place; the caller must allocate them large enough for the data.
    ''' </summary>
    Public Declare Function USB5631E_AO_ReadCalData Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32, ByVal nOffset As Byte(), ByVal nGain As Byte(), ByVal nSampRangeCount As UInt32) As Boolean
    Public Declare Function USB5631E_AO_WriteCalData Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32, ByVal nOffset As Byte(), ByVal nGain As Byte(), ByVal nSampRangeCount As UInt32) As Boolean
    ''' <summary>
    ''' The result arrives through the ByRef UInt32, not through the Boolean return value.
    ''' </summary>
    Public Declare Function USB5631E_DEV_GetPhysIdx Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByRef pPhysIdx As UInt32) As Boolean
    Public Declare Function USB5631E_DEV_SetPhysIdx Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByVal nPhysIdx As UInt32) As Boolean
    Public Declare Function USB5631E_DEV_GetVersion Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByRef pDllVer As UInt32, ByRef pDriverVer As UInt32, ByRef pFirmwareVer As UInt32) As Boolean
    Public Declare Function USB5631E_DEV_GetSerialNum Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByRef pSerialNum As UInt32) As Boolean
    Public Declare Function USB5631E_DEV_GetUserPID Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByRef pUserPID As UInt32) As Boolean
    Public Declare Function USB5631E_DEV_SetUserPID Lib "USB5631E.dll" (ByVal hDevice As IntPtr, ByVal nUserPID As UInt32) As Boolean
    ''' <summary>
    ''' VBByRefStr lets the DLL work on a buffer copy of the String and copies any changes back into
    ''' the caller's variable.
    ''' </summary>
    Public Declare Function USB5631E_FILE_Create Lib "USB5631E.dll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef strFileName As String, ByVal nOptMode As Integer) As IntPtr
    ''' <summary>
    ''' nSizeBytes tells the DLL how many bytes it may touch in pDataBuffer, so it must not exceed
    ''' the array length; the return value is a byte count.
    ''' </summary>
    Public Declare Function USB5631E_FILE_Read Lib "USB5631E.dll" (ByVal hFile As IntPtr, ByVal pDataBuffer As Byte(), ByVal nSizeBytes As UInt32) As UInt32
    Public Declare Function USB5631E_FILE_Write Lib "USB5631E.dll" (ByVal hFile As IntPtr, ByVal pDataBuffer As Byte(), ByVal nSizeBytes As UInt32) As UInt32
    Public Declare Function USB5631E_FILE_GetLength Lib "USB5631E.dll" (ByVal hFile As IntPtr) As UInt64
    Public Declare Function USB5631E_FILE_SetOffset Lib "USB5631E.dll" (ByVal hFile As IntPtr, ByVal nOffsetBytes As Long, ByVal nBaseMode As Integer) As Boolean
    Public Declare Function USB5631E_FILE_GetDiskFreeBytes Lib "USB5631E.dll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef strDiskName As String) As UInt64
    ''' <summary>
    ''' The handle from USB5631E_FILE_Create should not be passed to the other file calls after
    ''' this.
    ''' </summary>
    Public Declare Function USB5631E_FILE_Release Lib "USB5631E.dll" (ByVal hFile As IntPtr) As Boolean
    Public Declare Function USB5631E_AUX_kbhit Lib "USB5631E.dll" () As Boolean
    ''' <summary>
    ''' The key code comes back as a signed 8-bit value.
    ''' </summary>
    Public Declare Function USB5631E_AUX_getch Lib "USB5631E.dll" () As SByte
    Public Declare Function USB5631E_AUX_DelayTime Lib "USB5631E.dll" (ByVal nMicrosecond As UInt32) As Boolean
    ''' <summary>
    ''' The time is returned as a Double, while the unit code and its name come back through the
    ''' ByRef arguments.
    ''' </summary>
    Public Declare Function USB5631E_AUX_GetCPUTime Lib "USB5631E.dll" (ByVal nUnitType As Integer, ByRef pRetUnitType As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef strUnitType As String) As Double

End Module
End Namespace
