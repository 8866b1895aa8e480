/*
 * Declares the managed interface to a native USB5631.DLL. It holds numeric codes for ports, analog
 * input, analog output, counters and errors, the P/Invoke entry points, and the structs those
 * entry points read or fill by reference. USB5631_DEV_Create returns a device handle that is the
 * first argument of most calls until USB5631_DEV_Release. USB5631_DEV_GetCount and the scaling
 * functions take no handle. Nothing here stores the handle, so the caller owns its lifetime. The
 * structs carry no StructLayout attribute and so use the default sequential layout, which makes
 * field order and field types the memory layout the native side sees.
 */
using System;
using System.Runtime.InteropServices;

namespace Sys
{
    // Generic Constant Definition
    public class USB5631
    {
        /// <summary>
        /// Limits for sizing arrays and loops. USB5631_AI_PARAM holds exactly 32 channel structs,
        /// USB5631_AO_PARAM holds two, USB5631_PORT_PARAM holds two ports, and each port struct has
        /// eight lines.
        /// </summary>
        public const int USB5631_AI_MAX_CHANNELS = 32;
        public const int USB5631_AO_MAX_CHANNELS = 2;
        public const int USB5631_DIO_MAX_PORTS = 2;
        public const int USB5631_DIO_PORT0_MAX_LINES = 8;
        public const int USB5631_DIO_PORT1_MAX_LINES = 8;

        // Port struct Function Definition
        public const int USB5631_PORT_FUN_DIO = 0;
        /// <summary>
        /// Values for the nFunction0..7 fields of USB5631_PORT_CH_PARAM, one field per line.
        /// </summary>
        public const int USB5631_PORT_FUN_CTR = 1;
        public const int USB5631_PORT_FUN_PFIIN = 2;
        public const int USB5631_PORT_FUN_PFIOUT = 3;
        /// <summary>
        /// Values for nDIODir0..7. The function codes and the direction codes share the numbers 0
        /// and 1, so writing one kind into the other kind's field still compiles and has to be
        /// caught by eye.
        /// </summary>
        public const int USB5631_PORT_DIR_DI = 0;
        public const int USB5631_PORT_DIR_DO = 1;

        // AI struct Define
        public const int USB5631_AI_SAMPGAIN_1MULT = 0;
        /// <summary>
        /// Gain codes are indices, not multipliers: 8x is code 3. The numeric factor for a code
        /// comes back in fAmpFactor of USB5631_AI_VOLT_GAIN_INFO from USB5631_AI_GetVoltGainInfo.
        /// These codes go into USB5631_AI_CH_PARAM.nSampleGain.
        /// </summary>
        public const int USB5631_AI_SAMPGAIN_2MULT = 1;
        public const int USB5631_AI_SAMPGAIN_4MULT = 2;
        public const int USB5631_AI_SAMPGAIN_8MULT = 3;
        /// <summary>
        /// Reference-ground codes are set per channel through USB5631_AI_CH_PARAM.nRefGround.
        /// </summary>
        public const int USB5631_AI_REFGND_RSE = 0; /* For signal referenced to AIGND */
        public const int USB5631_AI_REFGND_NRSE = 1; /* For signal referenced to ground bias */
        public const int USB5631_AI_REFGND_DIFF = 2; /* For differential signal measure & common-mode signal reject */
        /// <summary>
        /// Codes for USB5631_AI_PARAM.nChanScanMode.
        /// </summary>
        public const int USB5631_AI_CHAN_SCANMODE_CONTINUOUS = 0; /* If set, continuous scan channel. On default. */
        public const int USB5631_AI_CHAN_SCANMODE_GROUP = 1; /* If set, group scan mode. */
        /// <summary>
        /// Codes for USB5631_AI_PARAM.nSampleSignal. Code 0 samples the real inputs. The others
        /// route the fixed references or the AO outputs to the input path, so readings can be
        /// compared with a known voltage.
        /// </summary>
        public const int USB5631_AI_SAMPSIGNAL_AI = 0; /* Acquire Real Signal */
        public const int USB5631_AI_SAMPSIGNAL_0V = 1; /* Acquire 0V */
        public const int USB5631_AI_SAMPSIGNAL_2D5V = 2; /* Acquire 2.5V Ref Voltage */
        public const int USB5631_AI_SAMPSIGNAL_5V = 3; /* Acquire 5V Ref Voltage */
        public const int USB5631_AI_SAMPSIGNAL_AO0 = 4; /* Acquire A0 Ch0 Voltage Fedback Signal*/
        public const int USB5631_AI_SAMPSIGNAL_AO1 = 5; /* Acquire A0 Ch1 Voltage Fedback Signal*/
        /// <summary>
        /// AI range codes for nSampleRange and USB5631_AI_GetVoltRangeInfo. They do not match the
        /// AO range codes: ±10 V is 0 here but 3 on the AO side, so a range code must never be
        /// copied from one side to the other.
        /// </summary>
        public const int USB5631_AI_SAMPRANGE_N10_P10V = 0; /* AI Full Scale Range: +/- 10V */
        public const int USB5631_AI_SAMPRANGE_N5_P5V = 1; /* AI Full Scale Range: +/- 5V */
        public const int USB5631_AI_SAMPRANGE_N2D5_P2D5V = 2; /* AI Full Scale Range: +/- 2.5V */
        public const int USB5631_AI_SAMPRANGE_0_P10V = 3; /* AI Full Scale Range: +0 ~ +10V */
        public const int USB5631_AI_SAMPRANGE_0_P5V = 4; /* AI Full Scale Range: +0 ~ +5V */
        /// <summary>
        /// AI sample modes skip the value 1. On the AO side, 1 is the hardware-timed single-point
        /// mode, which has no AI counterpart here.
        /// </summary>
        public const int USB5631_AI_SAMPMODE_ONE_DEMAND = 0; /* Single point read at a time, only support Voltage read */
        public const int USB5631_AI_SAMPMODE_FINITE = 2; /* Finite Task Operation Mode */
        public const int USB5631_AI_SAMPMODE_CONTINUOUS = 3; /* Continuous Task Operation Mode */
        /// <summary>
        /// Clock-source codes for nClockSource, used by both the AI and AO parameter structs. PFI
        /// lines are shifted up by one because 0 means the local clock. For example, PFI03 is 4
        /// here, while the trigger code for the same line below is 3.
        /// </summary>
        public const int USB5631_AI_CLKSRC_LOCAL = 0; /* Local Sample Clock */
        public const int USB5631_AIO_CLKSRC_PFI00 = 1; /* External PFI00 Line Sample Clock */
        public const int USB5631_AIO_CLKSRC_PFI01 = 2;
        public const int USB5631_AIO_CLKSRC_PFI02 = 3;
        public const int USB5631_AIO_CLKSRC_PFI03 = 4;
        public const int USB5631_AIO_CLKSRC_PFI04 = 5;
        public const int USB5631_AIO_CLKSRC_PFI05 = 6;
        public const int USB5631_AIO_CLKSRC_PFI06 = 7;
        public const int USB5631_AIO_CLKSRC_PFI07 = 8; /* External PFI07 Line Sample Clock */
        /// <summary>
        /// Clock-output codes use the same one-up shift, with 0 meaning disabled, so PFI05 is 6.
        /// </summary>
        public const int USB5631_AIO_CLKOUT_DISABLE = 0;
        public const int USB5631_AIO_CLKOUT_PFI00 = 1;
        public const int USB5631_AIO_CLKOUT_PFI01 = 2;
        public const int USB5631_AIO_CLKOUT_PFI02 = 3;
        public const int USB5631_AIO_CLKOUT_PFI03 = 4;
        public const int USB5631_AIO_CLKOUT_PFI04 = 5;
        public const int USB5631_AIO_CLKOUT_PFI05 = 6;
        public const int USB5631_AIO_CLKOUT_PFI06 = 7;
        public const int USB5631_AIO_CLKOUT_PFI07 = 8; 
        /// <summary>
        /// Digital trigger lines for nDTrigChannel are numbered from 0 with no shift, unlike the
        /// clock codes above.
        /// </summary>
        public const int USB5631_AIO_DTRIG_PFI00 = 0; /* External PFI00 Line Trigger */
        public const int USB5631_AIO_DTRIG_PFI01 = 1;
        public const int USB5631_AIO_DTRIG_PFI02 = 2;
        public const int USB5631_AIO_DTRIG_PFI03 = 3;
        public const int USB5631_AIO_DTRIG_PFI04 = 4;
        public const int USB5631_AIO_DTRIG_PFI05 = 5;
        public const int USB5631_AIO_DTRIG_PFI06 = 6;
        public const int USB5631_AIO_DTRIG_PFI07 = 7; /* External PFI07 Line Trigger */
        /// <summary>
        /// Edge codes for nDTriggerDir and nATriggerDir in USB5631_AI_PARAM. The AO set below uses
        /// the same numbers for the same edges.
        /// </summary>
        public const int USB5631_AI_TRIGDIR_FALLING = 0;
        public const int USB5631_AI_TRIGDIR_RISING = 1;
        public const int USB5631_AI_TRIGDIR_CHANGE = 2;
        /// <summary>
        /// Polarity codes appear as nPolarity in the range info structs, which the driver fills
        /// through a ref argument.
        /// </summary>
        public const int USB5631_AI_POLAR_BIPOLAR = 0; /* Bipolar Format of Acquired Data */
        public const int USB5631_AI_POLAR_UNIPOLAR = 1; /* Unipolar Format of Acquired Data */

        // AO struct Define
        public const int USB5631_AO_SAMPRANGE_0_P5V = 0; /* AO Full Scale Range: +0 ~ +5V */
        /// <summary>
        /// AO range codes for USB5631_AO_CH_PARAM.nSampleRange and USB5631_AO_GetVoltRangeInfo.
        /// Code 0 here is 0..+5 V, not the ±10 V that AI code 0 selects.
        /// </summary>
        public const int USB5631_AO_SAMPRANGE_0_P10V = 1; /* AO Full Scale Range: +0 ~ +10V */
        public const int USB5631_AO_SAMPRANGE_N5_P5V = 2; /* AO Full Scale Range: +/- 5V */
        public const int USB5631_AO_SAMPRANGE_N10_P10V = 3; /* AO Full Scale Range: +/- 10V */
        public const int USB5631_AO_SAMPRANGE_N2D5_P2D5V = 4; /* AO Full Scale Range: +/- 2.5V */
        /// <summary>
        /// This range has no AI counterpart. It spans 10 V like ±5 V, but is shifted up by 2.5 V.
        /// </summary>
        public const int USB5631_AO_SAMPRANGE_N2D5_P7D5V = 5; /* AO Full Scale Range: -2.5V ~ +7.5V */
        /// <summary>
        /// AO sample modes. Unlike the AI list, all four values 0 to 3 are defined.
        /// </summary>
        public const int USB5631_AO_SAMPMODE_ONE_DEMAND = 0; /* Single point write at common mode*/
        public const int USB5631_AO_SAMPMODE_ONE_HWTIMED = 1; /* Single point write at hardware timed mode */
        public const int USB5631_AO_SAMPMODE_FINITE = 2; /* Finite Task Operation Mode */
        public const int USB5631_AO_SAMPMODE_CONTINUOUS = 3; /* Continuous Task Operation Mode */
        public const int USB5631_AO_TRIGDIR_FALLING = 0;
        public const int USB5631_AO_TRIGDIR_RISING = 1;
        public const int USB5631_AO_TRIGDIR_CHANGE = 2;
        public const int USB5631_AO_POLAR_BIPOLAR = 0; /* Bipolar Format of Acquired Data */
        public const int USB5631_AO_POLAR_UNIPOLAR = 1; /* Unipolar Format of Acquired Data */
        /// <summary>
        /// This constant is uint, unlike the int range codes, because 0xFFFFFFFF is larger than
        /// int.MaxValue. It fits the uint nSampleRange parameter of USB5631_AO_GetVoltRangeInfo
        /// without a cast. The int codes also convert implicitly there, because they are
        /// non-negative constants.
        /// </summary>
        public const uint USB5631_AO_SAMPRANGE_FROM_DEVICE = 0xFFFFFFFF; /* AO range obtained from device read back */        
        /* CTR definition */
        public const uint USB5631_CTR_GATEMODE_POSITIVE_0 = 0; /* A positive edge once initialize */
        /// <summary>
        /// Gate-mode codes for USB5631_CTR_PARAM.nGateMode. They are declared uint to match that
        /// field.
        /// </summary>
        public const uint USB5631_CTR_GATEMODE_RISING_1 = 1; /* A positive edge once write operation */
        public const uint USB5631_CTR_GATEMODE_POSITIVE_2 = 2; /* A positive pulse once initialize */
        public const uint USB5631_CTR_GATEMODE_POSITIVE_3 = 3; /* A positive pulse once initialize */
        public const uint USB5631_CTR_GATEMODE_POSITIVE_4 = 4; /* Series positive edge out */
        public const uint USB5631_CTR_GATEMODE_RISING_5 = 5; /* Series positive edge out */
        /// <summary>
        /// These codes are uint because every value from 0xE0000001 up is larger than int.MaxValue.
        /// No entry point in this class returns them, since all of these functions return bool, a
        /// handle or a count.
        /// </summary>
        public const uint ERROR_NO_AVAILABLE_SAMPS = 0xE0000001;
        public const uint ERROR_TASK_FAIL = 0xE0000002;
        public const uint ERROR_RATE_OVER_RANGE = 0xE0000003;

        // Device Operation Definition
        [DllImport("USB5631.DLL")]
        public static extern IntPtr USB5631_DEV_Create(uint nDeviceIdx, bool bUsePhysIdx);
        [DllImport("USB5631.DLL")]
        public static extern uint USB5631_DEV_GetCount();
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_DEV_GetCurrentIdx(IntPtr hDevice, ref uint pLgcIdx, ref uint pPhysIdx);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_DEV_GetSpeed(IntPtr hDevice, ref uint pSpeed);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_DEV_Release(IntPtr hDevice);

        // Port Operation Definition
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_Port_Config(IntPtr hDevice, ref USB5631_PORT_PARAM pPortParam);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_Port_LoadParam(IntPtr hDevice, ref USB5631_PORT_PARAM pPortParam);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_Port_SaveParam(IntPtr hDevice, ref USB5631_PORT_PARAM pPortParam);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_Port_ResetParam(IntPtr hDevice, ref USB5631_PORT_PARAM pPortParam);

        // AI Function definition
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_InitTask(IntPtr hDevice, ref USB5631_AI_PARAM pAIParam, IntPtr pSampEvent);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_StartTask(IntPtr hDevice);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_SendSoftTrig(IntPtr hDevice);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_GetStatus(IntPtr hDevice, ref USB5631_AI_STATUS pAIStatus);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_WaitUntilTaskDone(IntPtr hDevice, double fTimeout);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_ReadAnalog(IntPtr hDevice, double[] fAnlgArray, uint nReadSampsPerChan,
            ref uint pSampsPerChanRead, ref uint pAvailSampsPerChan, double fTimeout);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_ReadBinary(IntPtr hDevice, ushort[] nBinArray, uint nReadSampsPerChan,
            ref uint pSampsPerChanRead, ref uint pAvailSampsPerChan, double fTimeout);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_StopTask(IntPtr hDevice);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_ReleaseTask(IntPtr hDevice);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_GetMainInfo(IntPtr hDevice, ref USB5631_AI_MAIN_INFO pMainInfo);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_GetVoltRangeInfo(IntPtr hDevice, uint nChannel, uint nSampleRange,
                        ref USB5631_AI_VOLT_RANGE_INFO pRangeInfo);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_GetVoltGainInfo(IntPtr hDevice, uint nChannel, uint nSampleGain,
                        ref USB5631_AI_VOLT_GAIN_INFO pGainInfo);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_GetRateInfo(IntPtr hDevice, ref USB5631_AI_SAMP_RATE_INFO pRateInfo);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_ScaleBinToVolt(ref USB5631_AI_VOLT_RANGE_INFO pRangeInfo, double[] fVoltArray,
                        ref ushort nBinArray, uint nScaleSamps, ref uint pSampsScaled);                        
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_ScaleVoltToBin(ref USB5631_AI_VOLT_RANGE_INFO pRangeInfo, ushort[] nBinArray,
                        double[] fVoltArray, uint nScaleSamps, ref uint pSampsScaled);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_VerifyParam(IntPtr hDevice, ref USB5631_AI_PARAM pAIParam);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_LoadParam(IntPtr hDevice, ref USB5631_AI_PARAM pAIParam);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_SaveParam(IntPtr hDevice, ref USB5631_AI_PARAM pAIParam);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AI_ResetParam(IntPtr hDevice, ref USB5631_AI_PARAM pAIParam);

        // AO Function definition
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_InitTask(IntPtr hDevice, ref USB5631_AO_PARAM pAOParam, IntPtr pSampEvent);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_StartTask(IntPtr hDevice);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_SendSoftTrig(IntPtr hDevice);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_GetStatus(IntPtr hDevice, ref USB5631_AO_STATUS pAOStatus);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_WaitUntilTaskDone(IntPtr hDevice, double fTimeout);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_WriteAnalog(IntPtr hDevice, double[] fAnlgArray, uint nWriteSampsPerChan, 
		ref uint pSampsPerChanWritten, ref uint pAvailSampsPerChan, double fTimeout);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_WriteBinary(IntPtr hDevice, ushort[] nBinArray, uint nWriteSampsPerChan, 
            ref uint pSampsPerChanWritten, ref uint pAvailSampsPerChan, double fTimeout);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_ReadbackAnalog(IntPtr hDevice, double[] fAnlgArray);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_ReadbackBinary(IntPtr hDevice, ushort[] nBinArray);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_StopTask(IntPtr hDevice);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_ReleaseTask(IntPtr hDevice);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_GetMainInfo(IntPtr hDevice, ref USB5631_AO_MAIN_INFO pMainInfo);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_GetVoltRangeInfo(IntPtr hDevice, uint nChannel, uint nSampleRange,
                        ref USB5631_AO_VOLT_RANGE_INFO pRangeInfo);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_GetRateInfo(IntPtr hDevice, ref USB5631_AO_SAMP_RATE_INFO pRateInfo);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_ScaleBinToVolt(ref USB5631_AO_VOLT_RANGE_INFO pRangeInfo, double[] fVoltArray,
                        short[] nBinArray, uint nScaleSamps, ref uint pSampsScaled);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_ScaleVoltToBin(ref USB5631_AO_VOLT_RANGE_INFO pRangeInfo, ushort[] nBinArray,
                        double[] fVoltArray, uint nScaleSamps, ref uint pSampsScaled);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_VerifyParam(IntPtr hDevice, ref USB5631_AO_PARAM pAOParam);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_LoadParam(IntPtr hDevice, ref USB5631_AO_PARAM pAOParam);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_SaveParam(IntPtr hDevice, ref USB5631_AO_PARAM pAOParam);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_AO_ResetParam(IntPtr hDevice, ref USB5631_AO_PARAM pAOParam);

        //CTR Function definition
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_CTR_InitTask(IntPtr hDevice, uint nChannel, ref USB5631_CTR_PARAM pCTRParam);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_CTR_StartTask(IntPtr hDevice, uint nChannel);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_CTR_ReadCounter(IntPtr hDevice, uint nChannel, ref uint pCountVal);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_CTR_StopTask(IntPtr hDevice, uint nChannel);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_CTR_ReleaseTask(IntPtr hDevice, uint nChannel);

        //DIO Function Definition
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_DIO_ReadPort(IntPtr hDevice, uint nPort, ref uint pPortData);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_DIO_WritePort(IntPtr hDevice, uint nPort, uint nPortData);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_DIO_ReadLines(IntPtr hDevice, uint nPort, uint[] bLineDataArray);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_DIO_WriteLines(IntPtr hDevice, uint nPort, uint[] bLineDataArray);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_DIO_ReadLine(IntPtr hDevice, uint nPort, uint nLine, ref uint pLineData);
        [DllImport("USB5631.DLL")]
        public static extern bool USB5631_DIO_WriteLine(IntPtr hDevice, uint nPort, uint nLine, uint bLineData);

        // Define struct
        public struct USB5631_AI_CH_PARAM
        {
            public uint nChannel;
            public uint nSampleGain;
            public uint nRefGround;
            public uint nReserved0;
            public uint nReserved1;
            public uint nReserved2;
        }
        public struct USB5631_AI_MAIN_INFO
        {
            public uint nChannelCount;
            public uint nSampRangeCount;
            public uint nSampGainCount;
            public uint nCouplingCount;
            public uint nImpedanceCount;
            public uint nDepthOfMemory;

            public uint nSampResolution;
            public uint nSampCodeCount;
            public uint nTrigLvlResolution;
            public uint nTrigLvlCodeCount;
            public uint nReserved0;
            public uint nReserved1;
            public uint nReserved2;
            public uint nReserved3;
            public uint nReserved4;
        }
        public struct USB5631_AI_PARAM
        {
            /// <summary>
            /// The struct always carries all 32 channel entries, whatever value this count is set
            /// to.
            /// </summary>
            public uint                     nSampChanCount;

            /// <summary>
            /// These are 32 separate fields rather than an array, so the struct keeps a fixed
            /// inline size. Code that loops over channels has to map each index to its field name
            /// by hand.
            /// </summary>
            public USB5631_AI_CH_PARAM      CHParam0;
            public USB5631_AI_CH_PARAM      CHParam1;
            public USB5631_AI_CH_PARAM      CHParam2;
            public USB5631_AI_CH_PARAM      CHParam3;
            public USB5631_AI_CH_PARAM      CHParam4;
            public USB5631_AI_CH_PARAM      CHParam5;
            public USB5631_AI_CH_PARAM      CHParam6;
            public USB5631_AI_CH_PARAM      CHParam7;
            public USB5631_AI_CH_PARAM      CHParam8;
            public USB5631_AI_CH_PARAM      CHParam9;
            public USB5631_AI_CH_PARAM      CHParam10;
            public USB5631_AI_CH_PARAM      CHParam11;
            public USB5631_AI_CH_PARAM      CHParam12;
            public USB5631_AI_CH_PARAM      CHParam13;
            public USB5631_AI_CH_PARAM      CHParam14;
            public USB5631_AI_CH_PARAM      CHParam15;
            public USB5631_AI_CH_PARAM      CHParam16;
            public USB5631_AI_CH_PARAM      CHParam17;
            public USB5631_AI_CH_PARAM      CHParam18;
            public USB5631_AI_CH_PARAM      CHParam19;
            public USB5631_AI_CH_PARAM      CHParam20;
            public USB5631_AI_CH_PARAM      CHParam21;
            public USB5631_AI_CH_PARAM      CHParam22;
            public USB5631_AI_CH_PARAM      CHParam23;
            public USB5631_AI_CH_PARAM      CHParam24;
            public USB5631_AI_CH_PARAM      CHParam25;
            public USB5631_AI_CH_PARAM      CHParam26;
            public USB5631_AI_CH_PARAM      CHParam27;
            public USB5631_AI_CH_PARAM      CHParam28;
            public USB5631_AI_CH_PARAM      CHParam29;
            public USB5631_AI_CH_PARAM      CHParam30;
            public USB5631_AI_CH_PARAM      CHParam31;

            /// <summary>
            /// Takes an AI_CHAN_SCANMODE code.
            /// </summary>
            public uint                     nChanScanMode;

            public uint                     nGroupLoops;
            public uint                     nGroupInterval;

            /// <summary>
            /// nSampleSignal, nSampleRange and nSampleMode take AI_SAMPSIGNAL, AI_SAMPRANGE and
            /// AI_SAMPMODE codes.
            /// </summary>
            public uint                     nSampleSignal;
            public uint                     nSampleRange;
            public uint                     nSampleMode;
            public uint                     nSampsPerChan;
            /// <summary>
            /// fSampleRate sits at byte offset 800 (4 + 32×24 + 7×4), already a multiple of 8, so
            /// sequential layout adds no padding before it. Adding one uint above would move it to
            /// 808, with 4 bytes of padding in between.
            /// </summary>
            public double                   fSampleRate;
            /// <summary>
            /// Takes AI_CLKSRC_LOCAL or an AIO_CLKSRC code, which are shifted by one from the PFI
            /// line numbers.
            /// </summary>
            public uint                     nClockSource;
            public uint                     bClockOutput;
            public uint                     nReserved0;
            public uint                     nReserved1;

            /// <summary>
            /// Enable flags are uint rather than bool, which keeps every field of the struct
            /// blittable. The direction fields take AI_TRIGDIR codes, and nDTrigChannel takes
            /// AIO_DTRIG codes.
            /// </summary>
            public uint                     bDTriggerEn;
            public uint                     nDTriggerDir;
            public uint                     nDTrigChannel;
            public uint                     bATriggerEn;
            public uint                     nATriggerDir;
            /// <summary>
            /// This field is a 4-byte float, unlike the double rate field, so assigning it a double
            /// needs an explicit cast.
            /// </summary>
            public float                    fTriggerLevel;
            public uint                     nTriggerSens;
            public uint                     nDelaySamps;

            public uint                     nReserved2;
            public uint                     nReserved3;
            public uint                     nReserved4;
            public uint                     nReserved5;
            public uint                     nReserved6;
            public uint                     nReserved7;
        }
        public struct USB5631_AI_SAMP_RATE_INFO
        {
            public double                   fMaxRate;    /* Max Suggest Sample Rate */
            public double                   fMinRate;   /* Min Suggest Sample Rate */
            public double                   fTimerBase;
            public uint                     nDivideMode;
            public uint                     nRateType;
            public uint                     nReserved0;
            public uint                     nReserved1;
        }
        // AI Status structure definition
        public struct USB5631_AI_STATUS
        {
            /// <summary>
            /// The counts of init, start, stop and release calls, and the total of samples
            /// acquired, are reported next to the buffer figures. Comparing two readings shows the
            /// change between them.
            /// </summary>
            public uint                     bTaskDone;                /* If set, the driver is already done */
            public uint                     bTriggered;               /* task start and trigger event detected */
            public uint                     nTaskState;

            public uint                     nAvailSampsPerChan;
            public uint                     nMaxAvailSampsPerChan;
            public uint                     nBufSampsPerChan;
            /// <summary>
            /// A 64-bit field at offset 24, after six uints, so it is 8-aligned with no padding.
            /// The AO status has a ulong at the same offset.
            /// </summary>
            public long                     nSampsPerChanAcquired;
            /// <summary>
            /// The field comments call these totals. Two successive USB5631_AI_GetStatus readings
            /// show whether overflows happened between them.
            /// </summary>
            public uint                     nHardOverflowCnt;  /* Represent the total Hardware overflow counter */
            public uint                     nSoftOverflowCnt;    /* Represent the total Software overflow counter */

            public uint                     nInitTaskCnt;
            public uint                     nReleaseTaskCnt;
            public uint                     nStartTaskCnt;
            public uint                     nStopTaskCnt;
            public uint                     nTransRate;

            public uint                     nReserved0;
            public uint                     nReserved1;
            public uint                     nReserved2;
        }
        public struct USB5631_AI_VOLT_GAIN_INFO
        {
            /// <summary>
            /// nReserved0 brings fAmpFactor to offset 8.
            /// </summary>
            public uint                     nSampleGain;
            public uint                     nReserved0;
            public double                   fAmpFactor;
            /// <summary>
            /// These 16 one-byte fields hold the description text, because the struct has no string
            /// member. To read it, copy them in order into a byte[16] and decode that.
            /// </summary>
            public sbyte                    strDesc0;
            public sbyte                    strDesc1;
            public sbyte                    strDesc2;
            public sbyte                    strDesc3;
            public sbyte                    strDesc4;
            public sbyte                    strDesc5;
            public sbyte                    strDesc6;
            public sbyte                    strDesc7;
            public sbyte                    strDesc8;
            public sbyte                    strDesc9;
            public sbyte                    strDesc10;
            public sbyte                    strDesc11;
            public sbyte                    strDesc12;
            public sbyte                    strDesc13;
            public sbyte                    strDesc14;
            public sbyte                    strDesc15;

            public uint                     nReserved1;
            public uint                     nReserved2;
            public uint                     nReserved3;
            public uint                     nReserved4;
        }
        public struct USB5631_AI_VOLT_RANGE_INFO
        {
            /// <summary>
            /// Scaling data for one AI range, filled by USB5631_AI_GetVoltRangeInfo. It has the
            /// same field order as the AO range struct, whose comments describe the voltage fields.
            /// </summary>
            public uint                     nSampleRange;
            /// <summary>
            /// nReserved0 brings the first double to offset 8, which keeps the seven doubles
            /// 8-aligned.
            /// </summary>
            public uint                     nReserved0;
            public double                   fMaxVolt;
            public double                   fMinVolt;
            public double                   fAmplitude;
            public double                   fHalfOfAmp;
            public double                   fCodeWidth;
            public double                   fOffsetVolt;
            public double                   fOffsetCode;
            public sbyte                    strDesc0;
            public sbyte                    strDesc1;
            public sbyte                    strDesc2;
            public sbyte                    strDesc3;
            public sbyte                    strDesc4;
            public sbyte                    strDesc5;
            public sbyte                    strDesc6;
            public sbyte                    strDesc7;
            public sbyte                    strDesc8;
            public sbyte                    strDesc9;
            public sbyte                    strDesc10;
            public sbyte                    strDesc11;
            public sbyte                    strDesc12;
            public sbyte                    strDesc13;
            public sbyte                    strDesc14;
            public sbyte                    strDesc15;

            /// <summary>
            /// nPolarity holds an AI_POLAR code. nMaxCode and nMinCode are signed ints, while the
            /// code count is a uint.
            /// </summary>
            public uint                     nPolarity;
            public uint                     nCodeCount;
            public int                      nMaxCode;
            public int                      nMinCode;

            public uint                     nReserved1;
            public uint                     nReserved2;
            public uint                     nReserved3;
            public uint                     nReserved4;
        }
        public struct USB5631_AO_CH_PARAM
        {
            public uint bChannelEn;
            public uint nSampleRange;
            public uint nReserved0;
            public uint nReserved1;
            public uint nReserved2;
            public uint nReserved3;
        }
        public struct USB5631_AO_MAIN_INFO
        {
            // Device Static Configure Parameter
            public uint nChannelCount;
            public uint nSampRangeCount;
            public uint nSampGainCount;
            public uint nCouplingCount;
            public uint nImpedanceCount;
            public uint nDepthOfMemory;

            public uint nSampResolution;
            public uint nSampCodeCount;
            public uint nTrigLvlResolution;
            public uint nTrigLvlCodeCount;
            public uint nReserved0;
            public uint nReserved1;
            public uint nReserved2;
            public uint nReserved3;
        }
        public struct USB5631_AO_PARAM
        {
            /* D/A output */
            public USB5631_AO_CH_PARAM  CHParam0;
            public USB5631_AO_CH_PARAM  CHParam1;

            /// <summary>
            /// nSampleMode takes an AO_SAMPMODE code, and nClockSource takes AI_CLKSRC_LOCAL or an
            /// AIO_CLKSRC code.
            /// </summary>
            public uint                 nSampleMode;
            public uint                 nSampsPerChan;
            public double               fSampleRate;
            public uint                 nClockSource;
            public uint                 bClockOutput;
            public uint                 bRegenModeEn;
            public uint                 nReserved0;

            /// <summary>
            /// The trigger fields match the AI set, with AO_TRIGDIR directions and AIO_DTRIG line
            /// codes.
            /// </summary>
            public uint                 bDTriggerEn;
            public uint                 nDTriggerDir;
            public uint                 nDTrigChannel;
            public uint                 bATriggerEn;
            public uint                 nATriggerDir;
            /// <summary>
            /// This field is a float, like the AI trigger level.
            /// </summary>
            public float                fTriggerLevel;
            public uint                 nTriggerSens;
            public uint                 nDelaySamps;

            public uint                 nReserved1;
            public uint                 nReserved2;
            public uint                 nReserved3;
            public uint                 nReserved4;
            public uint                 nReserved5;
        }
        public struct USB5631_AO_SAMP_RATE_INFO
        {
            public double               fMaxRate;
            public double               fMinRate;
            public double               fTimerBase;
            public uint                 nDivideMode;
            public uint                 nRateType;
            public uint                 nReserved0;
            public uint                 nReserved1;
        }
        // AO Output Status structure definition
        public struct USB5631_AO_STATUS
        {
            public uint                 bTaskDone;                  /* If set, the driver is already done */
            public uint                 bTriggered;                 /* task start and trigger event detected */
            public uint                 nTaskState;

            public uint                 nAvailSampsPerChan;
            public uint                 nMaxAvailSampsPerChan;
            public uint                 nBufSampsPerChan;           /* Total space that used in buffer control */
            public ulong                nSampsPerChanAcquired;      /* Indicate the total number of scans that have been actually sent  */

            public uint                 nHardUnderflowCnt;          /* Represent the current Hardware underflow counter */
            public uint                 nSoftUnderflowCnt;          /* Represent the total Software underflow counter */
            public uint                 nInitTaskCnt;
            public uint                 nReleaseTaskCnt;
            public uint                 nStartTaskCnt;
            public uint                 nStopTaskCnt;
            public uint                 nTransRate;

            public uint                 nReserved0;
            public uint                 nReserved1;
            public uint                 nReserved2;
            public uint                 nReserved3;
            public uint                 nReserved4;
        }
        public struct USB5631_AO_VOLT_RANGE_INFO
        {
            public uint                 nSampleRange;
            public uint                 nReserved0;
            public double               fMaxVolt;  /* Max amplitude support by this range, in volt */
            public double               fMinVolt;  /* Min amplitude support by this range, in volt */
            public double               fAmplitude; /* Hight of the amplitude in Volts */
            public double               fHalfOfAmp;
            public double               fCodeWidth; /* the width of every code i.e. LSB*/
            public double               fOffsetVolt;
            public double               fOffsetCode;
            public sbyte                strDesc0;
            public sbyte                strDesc1;
            public sbyte                strDesc2;
            public sbyte                strDesc3;
            public sbyte                strDesc4;
            public sbyte                strDesc5;
            public sbyte                strDesc6;
            public sbyte                strDesc7;
            public sbyte                strDesc8;
            public sbyte                strDesc9;
            public sbyte                strDesc10;
            public sbyte                strDesc11;
            public sbyte                strDesc12;
            public sbyte                strDesc13;
            public sbyte                strDesc14;
            public sbyte                strDesc15;

            /// <summary>
            /// nPolarity holds an AO_POLAR code, and the code limits are signed ints.
            /// </summary>
            public uint                 nPolarity;
            public uint                 nCodeCount;
            public int                  nMaxCode;
            public int                  nMinCode;

            public uint                 nReserved1;
            public uint                 nReserved2;
            public uint                 nReserved3;
            public uint                 nReserved4;
        }

        // CTR Structure Definition
        public struct USB5631_CTR_PARAM
        {
            /// <summary>
            /// nGateMode takes a CTR_GATEMODE code, and nInitValue is the starting count loaded by
            /// USB5631_CTR_InitTask.
            /// </summary>
            public uint                 nGateMode;
            public uint                 nInitValue;

            public uint                 nReserved0;
            public uint                 nReserved1;
            public uint                 nReserved2;
            public uint                 nReserved3;
        }
        // PORT Structure Definition
        public struct USB5631_PORT_CH_PARAM
        {
            public uint                 nFunction0;
            public uint                 nFunction1;
            public uint                 nFunction2;
            public uint                 nFunction3;
            public uint                 nFunction4;
            public uint                 nFunction5;
            public uint                 nFunction6;
            public uint                 nFunction7;

            public uint                 nDIODir0;
            public uint                 nDIODir1;
            public uint                 nDIODir2;
            public uint                 nDIODir3;
            public uint                 nDIODir4;
            public uint                 nDIODir5;
            public uint                 nDIODir6;
            public uint                 nDIODir7;

            public uint                 nDIOVal0;
            public uint                 nDIOVal1;
            public uint                 nDIOVal2;
            public uint                 nDIOVal3;
            public uint                 nDIOVal4;
            public uint                 nDIOVal5;
            public uint                 nDIOVal6;
            public uint                 nDIOVal7;
        }
        public struct USB5631_PORT_PARAM
        {
            /// <summary>
            /// CHParam0 and CHParam1 hold the two ports, matching USB5631_DIO_MAX_PORTS.
            /// </summary>
            public USB5631_PORT_CH_PARAM    CHParam0;
            public USB5631_PORT_CH_PARAM    CHParam1;
        }
    }
}
