using System;
using System.Runtime.InteropServices;

namespace Sys
{
    /// <summary>
    /// Every member is a static P/Invoke or a constant bound to USB5631.DLL, which must be loadable
    /// from the process search path. Without MarshalAs, each bool result is marshalled as a 4-byte
    /// Win32 BOOL.
    /// </summary>
    public class USB5631RSV
    {
        /// <summary>
        /// These values go to nOptMode of USB5631_FILE_Create and follow the same order as the
        /// Win32 creation dispositions, 1 to 4.
        /// </summary>
        public const int USB5631_FILE_OPTMODE_CREATE_NEW = 1;
        public const int USB5631_FILE_OPTMODE_CREATE_ALWAYS = 2;
        public const int USB5631_FILE_OPTMODE_OPEN_EXISTING = 3;
        public const int USB5631_FILE_OPTMODE_OPEN_ALWAYS = 4;

        /// <summary>
        /// These values go to nBaseMode of USB5631_FILE_SetOffset: begin, current position, end.
        /// </summary>
        public const int USB5631_FILE_BASEMODE_BEGIN = 0;
        public const int USB5631_FILE_BASEMODE_CURRENT = 1;
        public const int USB5631_FILE_BASEMODE_END = 2;

        /// <summary>
        /// These values go to nUnitType of the CPU time call. AUTO lets the library pick the unit
        /// and report it back through pRetUnitType.
        /// </summary>
        public const int USB5631_UNIT_TYPE_NS = 0;
        public const int USB5631_UNIT_TYPE_US = 1;
        public const int USB5631_UNIT_TYPE_MS = 2;
        public const int USB5631_UNIT_TYPE_S = 3;
        public const int USB5631_UNIT_TYPE_M = 4;
        public const int USB5631_UNIT_TYPE_H = 5;
        public const int USB5631_UNIT_TYPE_D = 6;
        public const int USB5631_UNIT_TYPE_AUTO = 7;

        #region 模拟输出子系统
        /// <summary>
        /// 四个模拟输出通道将共用此设置
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_AO_EnableCal")]
        public static extern bool USB5631_AO_EnableCal(IntPtr hDevice, bool bEnable);

        /// <summary>
        /// 该操作只对软件生效，修改后在当前进程中有效，类似流程如下：
        ///  (1)USB5631_DEV_Create                                       // 创建USB5631设备
        ///   USB5631_DEV_ReadCalValue                                   // ↑以下操作可能会改变软件中偏置和增益值
        ///   USB5631_AO_SetCalOffset(hDevice, 0, 344)                   // 设置通道0偏置值
        ///   USB5631_AO_SetCalGain(hDevice, 0, 1234)                    // 设置通道0增益值
        ///   USB5631_AI_GetADRangeCount(hDevice, &nAD_RangeCount);      // 下层函数会自动调用USB5631_DEV_ReadCalValue直接读取EEPROM中的值
        ///                                                              // 所以该处查询的AD量程对应的偏置与增益仍是EEPROM中的出场值
        /// 返回值
        /// TRUE                操作成功
        /// FALSE               操作失败
        /// 函数说明
        /// USB5631_AO_SetCalOffset()用于设置模拟输出校准偏置码
        /// 参数说明
        /// hDevice             用于描述相关设备的句柄
        /// nChannel            AO通道索引，0～3
        /// nOffset             校准偏置值，5631L为2bytes；5631/5631H为3bytes
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_AO_SetCalOffset")]
        public static extern bool USB5631_AO_SetCalOffset(IntPtr hDevice, uint nChannel, uint nOffset);
        /// <summary>
        /// 该操作只对软件生效，修改后在当前进程中有效，类似流程如下：
        ///  (1)USB5631_DEV_Create                                       // 创建USB5631设备
        ///   USB5631_DEV_ReadCalValue                                   // ↑以下操作可能会改变软件中偏置和增益值
        ///   USB5631_AO_SetCalOffset(hDevice, 0, 344)                   // 设置通道0偏置值
        ///   USB5631_AO_SetCalGain(hDevice, 0, 1234)                    // 设置通道0增益值
        ///   USB5631_AI_GetADRangeCount(hDevice, &nAD_RangeCount);      // 下层函数会自动调用USB5631_DEV_ReadCalValue直接读取EEPROM中的值
        ///                                                              // 所以该处查询的AD量程对应的偏置与增益仍是EEPROM中的出场值
        /// 返回值
        /// TRUE                操作成功
        /// FALSE               操作失败
        /// 函数说明
        /// USB5631_AO_SetCalGain()用于设置模拟输出校准增益码
        /// 参数说明
        /// hDevice             用于描述相关设备的句柄
        /// nChannel            AO通道索引，0～3
        /// nGain               校准增益值，5631L为2bytes；5631/5631H为3bytes
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_AO_SetCalGain")]
        public static extern bool USB5631_AO_SetCalGain(IntPtr hDevice, uint nChannel, uint nGain);
        /// <summary>
        /// 本操作只对软件生效，修改后在当前进程中有效，类似流程如下：
        ///  (1)USB5631_DEV_Create                                       // 创建USB5631设备
        ///   USB5631_DEV_ReadCalValue                                   // ↑以下操作可能会改变软件中偏置和增益值
        ///   USB5631_AO_ReadCalData(hDevice, 0, nOffset, nGain, 4)      // 当前设备共有4个量程
        ///   USB5631_AI_GetADRangeCount(hDevice, &nAD_RangeCount);      // 下层函数会自动调用USB5631_DEV_ReadCalValue直接读取EEPROM中的值
        ///                                                              // 所以该处查询的AD量程对应的偏置与增益仍是EEPROM中的出场值
        /// 返回值
        /// TRUE                操作成功
        /// FALSE               操作失败
        /// 函数说明
        /// USB5631_AO_ReadCalData()用于读取模拟输出校准数据
        /// 参数说明
        /// hDevice             用于描述相关设备的句柄
        /// nChannel            AO通道索引，0～3
        /// nOffset             用于保存偏置校准数据，字节对齐，用户确保报错空间足够
        /// nGain               用于保存增益校准数据，字节对齐，用户确保报错空间足够
        /// nSampRangeCount     量程档位的个数
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_AO_ReadCalData")]
        public static extern bool USB5631_AO_ReadCalData(IntPtr hDevice, uint nChannel, byte[] nOffset, byte[] nGain, uint nSampRangeCount);
        /// <summary>
        /// 本操作只对软件生效，修改后在当前进程中有效，类似流程如下：
        ///  (1)USB5631_DEV_Create                                       // 创建USB5631设备
        ///   USB5631_DEV_ReadCalValue                                   // ↑以下操作可能会改变软件中偏置和增益值
        ///   USB5631_AO_WriteCalData(hDevice, 0, nOffset, nGain, 4)     // 当前设备共有4个量程
        ///   USB5631_AI_GetADRangeCount(hDevice, &nAD_RangeCount);      // 下层函数会自动调用USB5631_DEV_ReadCalValue直接读取EEPROM中的值
        ///                                                              // 所以该处查询的AD量程对应的偏置与增益仍是EEPROM中的出场值
        /// 返回值
        /// TRUE                操作成功
        /// FALSE               操作失败
        /// 函数说明
        /// USB5631_AO_WriteCalData()用于写入模拟输出校准数据
        /// 参数说明
        /// hDevice             用于描述相关设备的句柄
        /// nChannel            AO通道索引，0～3
        /// nOffset             偏置校准数据，字节对齐
        /// nGain               增益校准数据，字节对齐
        /// nSampRangeCount     量程档位的个数
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_AO_WriteCalData")]
        public static extern bool USB5631_AO_WriteCalData(IntPtr hDevice, uint nChannel, byte[] nOffset, byte[] nGain, uint nSampRangeCount);

        #endregion

        #region 设备管理系统

        /// <summary>
        /// The index is read through a ref uint, so the caller's variable is overwritten only by
        /// the native side.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_DEV_GetPhysIdx")]
        public static extern bool USB5631_DEV_GetPhysIdx(IntPtr hDevice, ref uint pPhysIdx);
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_DEV_SetPhysIdx")]
        public static extern bool USB5631_DEV_SetPhysIdx(IntPtr hDevice, uint nPhysIdx);


        /// <summary>
        /// All three versions come back through ref parameters in one call. Check the bool result
        /// before trusting them.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_DEV_GetVersion")]
        public static extern bool USB5631_DEV_GetVersion(IntPtr hDevice, ref uint pDllVer, ref uint pDriverVer, ref uint pFirmwareVer);
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_DEV_GetSerialNum")]
        public static extern bool USB5631_DEV_GetSerialNum(IntPtr hDevice, ref uint pSerialNum);

        [DllImport("USB5631.DLL", EntryPoint = "USB5631_DEV_GetUserPID")]
        public static extern bool USB5631_DEV_GetUserPID(IntPtr hDevice, ref uint pUserPID);

        /// <summary>
        /// The set takes the value directly, while USB5631_DEV_GetUserPID returns it through a ref
        /// uint.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_DEV_SetUserPID")]
        public static extern bool USB5631_DEV_SetUserPID(IntPtr hDevice, uint nUserPID);
        #endregion

        #region 辅助函数
        /// <summary>
        /// 返回值
        /// NULL                操作失败
        /// Other               返回打开或新建的文件句柄
        /// 函数说明
        /// USB5631_FILE_Create()用于打开文件
        /// 参数说明
        /// strFileName         被打开的文件名，包含完整路径
        /// nOptMode            文件打开模式
        /// 					CREATE_NEW          创建新文件
        /// 					CREATE_ALWAYS       覆盖同名文件(不管文件是否存在)
        /// 					OPEN_EXISTING       打开已存在文件
        /// 					OPEN_ALWAYS         打开文件，不存在时创建
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_FILE_Create")]
        public static extern IntPtr USB5631_FILE_Create(string strFileName, int nOptMode);

        /// <summary>
        /// The return value is the byte count the library reports. pDataBuffer must point to
        /// unmanaged or pinned memory at least nSizeBytes long, because the marshaller copies
        /// nothing through an IntPtr.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_FILE_Read")]
        public static extern UInt32 USB5631_FILE_Read(IntPtr hFile, IntPtr pDataBuffer, UInt32 nSizeBytes);

        /// <summary>
        /// Same buffer rule as the read: the caller owns pDataBuffer and must keep it valid for the
        /// whole call.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_FILE_Write")]
        public static extern UInt32 USB5631_FILE_Write(IntPtr hFile, IntPtr pDataBuffer, UInt32 nSizeBytes);

        /// <summary>
        /// The length is unsigned 64-bit, so files past 4 GB still report correctly. The argument
        /// is the file handle from USB5631_FILE_Create.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_FILE_GetLength")]
        public static extern UInt64 USB5631_FILE_GetLength(IntPtr hFile);

        /// <summary>
        /// nOffsetBytes is signed, so a negative value moves backwards from nBaseMode. nBaseMode
        /// takes one of the USB5631_FILE_BASEMODE_* values, for example -512 with END lands 512
        /// bytes before the end.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_FILE_SetOffset")]
        public static extern bool USB5631_FILE_SetOffset(IntPtr hFile, Int64 nOffsetBytes, int nBaseMode);

        /// <summary>
        /// strDiskName is marshalled as an ANSI string, the DllImport default with no CharSet set.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_FILE_GetDiskFreeBytes")]
        public static extern UInt64 USB5631_FILE_GetDiskFreeBytes(string strDiskName);

        /// <summary>
        /// Each non-zero handle returned by USB5631_FILE_Create must be passed here exactly once,
        /// since nothing in this class releases it otherwise.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_FILE_Release")]
        public static extern bool USB5631_FILE_Release(IntPtr hFile);
        #endregion

        #region 系统信息
        /// <summary>
        /// This only polls and returns at once. Pair it with USB5631_AUX_getch to consume the key.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_AUX_kbhit")]
        public static extern bool USB5631_AUX_kbhit();

        /// <summary>
        /// The key comes back as a signed byte, so codes above 127 come out negative.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_AUX_getch")]
        public static extern SByte USB5631_AUX_getch();


        /// <summary>
        /// The delay is in microseconds, so 1000000 waits about one second.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_AUX_DelayTime")]
        public static extern bool USB5631_AUX_DelayTime(UInt32 nMicrosecond);


        /// <summary>
        /// The EntryPoint repeats the USB5631_ prefix, so the native export must carry that exact
        /// doubled name or the first call throws EntryPointNotFoundException. The library writes
        /// the unit's name into strUnitType, so give it room for the name and its terminator.
        /// </summary>
        [DllImport("USB5631.DLL", EntryPoint = "USB5631_USB5631_AUX_GetCPUTime")]
        public static extern Double USB5631_USB5631_AUX_GetCPUTime(int nUnitType, ref int pRetUnitType, System.Text.StringBuilder strUnitType);
        #endregion
    }
}
