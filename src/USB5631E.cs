/*
 * Declares the constants, fixed-layout structs and P/Invoke entry points for the native
 * USB5631E.DLL, which drives a device with analog input, analog output, counters, digital ports
 * and network settings. A handle returned by USB5631E_DEV_CreateA or USB5631E_DEV_CreateW is
 * passed as hDevice to every later call except the four scaling functions, and it is closed with
 * USB5631E_DEV_Release. The constants are the values written into the uint fields of the parameter
 * structs. Those structs are passed by ref, so the native side reads them and can write results
 * back into the caller's copy. Every function except the two create functions returns a bool,
 * which the default marshaling maps to a 4-byte Win32 BOOL.
 */
using System;
using System.Runtime.InteropServices;


namespace Sys
{
    /// <summary>
    /// Static holder only: no fields or state, so nothing here remembers an open handle or a
    /// started task, and the caller owns every handle's lifetime and call order.
    /// </summary>
    public class USB5631E
    {
        //常量--------------------------------
        public const int USB5631E_AI_MAX_CHANNELS = 32;
        /// <summary>
        /// Matches the two unrolled CHParam0/CHParam1 fields in USB5631E_AO_PARAM; raising it alone
        /// does not add a channel slot to the marshaled struct.
        /// </summary>
        public const int USB5631E_AO_MAX_CHANNELS = 2;
        /// <summary>
        /// Matches the two CHParam fields of USB5631E_PORT_PARAM, so valid nPort values for the DIO
        /// calls are 0 and 1.
        /// </summary>
        public const int USB5631E_DIO_MAX_PORTS = 2;
        /// <summary>
        /// Matches the eight-field groups (nFunction0..7, nDIODir0..7, nDIOVal0..7) in
        /// USB5631E_PORT_CH_PARAM.
        /// </summary>
        public const int USB5631E_DIO_PORT0_MAX_LINES = 8;
        public const int USB5631E_DIO_PORT1_MAX_LINES =8;

        //     Port Function
        public const int USB5631E_PORT_FUN_DIO = 0;
        /// <summary>
        /// Port function codes are int constants, but they fit the uint struct fields without a
        /// cast, because C# implicitly converts a non-negative int constant to uint.
        /// </summary>
        public const int USB5631E_PORT_FUN_CTR = 1;
        public const int USB5631E_PORT_FUN_PFIIN = 2;
        public const int USB5631E_PORT_FUN_PFIOUT = 3;
        //     Port Direction
        public const int USB5631E_PORT_DIR_DI = 0;
        /// <summary>
        /// Direction codes for the nDIODir fields: 0 is input and 1 is output.
        /// </summary>
        public const int USB5631E_PORT_DIR_DO = 1;

        // AI
        //     Sample Gain
        public const int USB5631E_AI_SAMPGAIN_1MULT = 0;
        /// <summary>
        /// Each code is the power of two of its multiplier, for example 8MULT = 3 because 2^3 = 8;
        /// the exact factor for a code is reported in fAmpFactor by USB5631E_AI_GetVoltGainInfo.
        /// </summary>
        public const int USB5631E_AI_SAMPGAIN_2MULT = 1;
        public const int USB5631E_AI_SAMPGAIN_4MULT = 2;
        public const int USB5631E_AI_SAMPGAIN_8MULT = 3;

        //     Ref Ground
        public const int USB5631E_AI_REFGND_RSE = 0;
        /// <summary>
        /// Reference-ground codes for nRefGround in USB5631E_AI_CH_PARAM, which is set per channel
        /// rather than once for the whole task.
        /// </summary>
        public const int USB5631E_AI_REFGND_NRSE = 1;
        public const int USB5631E_AI_REFGND_DIFF = 2;

        //     Scan Mode
        public const int USB5631E_AI_CHAN_SCANMODE_CONTINUOUS = 0;
        /// <summary>
        /// Scan-mode codes for nChanScanMode; nGroupLoops and nGroupInterval in USB5631E_AI_PARAM
        /// sit beside this field.
        /// </summary>
        public const int USB5631E_AI_CHAN_SCANMODE_GROUP = 1;

        //     Sample Signal
        public const int USB5631E_AI_SAMPSIGNAL_AI = 0;
        /// <summary>
        /// Codes 1 to 5 select a fixed level or an AO channel in place of the external input; code
        /// 0 selects the analog input itself.
        /// </summary>
        public const int USB5631E_AI_SAMPSIGNAL_0V = 1;
        public const int USB5631E_AI_SAMPSIGNAL_2D5V = 2;
        public const int USB5631E_AI_SAMPSIGNAL_5V = 3;
        public const int USB5631E_AI_SAMPSIGNAL_AO0 = 4;
        public const int USB5631E_AI_SAMPSIGNAL_AO1 = 5;

        //     Sample Range
        public const int USB5631E_AI_SAMPRANGE_N10_P10V = 0;
        /// <summary>
        /// AI range codes do not use the same order as AO range codes: 0 is -10..+10 V here but
        /// 0..+5 V for AO, so the two sets must not be mixed.
        /// </summary>
        public const int USB5631E_AI_SAMPRANGE_N5_P5V = 1;
        public const int USB5631E_AI_SAMPRANGE_N2D5_P2D5V = 2;
        public const int USB5631E_AI_SAMPRANGE_0_P10V = 3;
        public const int USB5631E_AI_SAMPRANGE_0_P5V = 4;

        //     Sample Mode
        public const int USB5631E_AI_SAMPMODE_ONE_DEMAND = 0;
        /// <summary>
        /// The AI set has no value 1, unlike AO, where 1 is ONE_HWTIMED, so these codes cannot be
        /// used as dense array indexes.
        /// </summary>
        public const int USB5631E_AI_SAMPMODE_FINITE = 2;
        public const int USB5631E_AI_SAMPMODE_CONTINUOUS = 3;

        //     Clock Source
        public const int USB5631E_AI_CLKSRC_LOCAL = 0;
        /// <summary>
        /// The clock source is offset by one from the PFI line, because 0 is the local clock: PFI03
        /// gives 4.
        /// </summary>
        public const int USB5631E_AIO_CLKSRC_PFI00 = 1;
        public const int USB5631E_AIO_CLKSRC_PFI01 = 2;
        public const int USB5631E_AIO_CLKSRC_PFI02 = 3;
        public const int USB5631E_AIO_CLKSRC_PFI03 = 4;
        public const int USB5631E_AIO_CLKSRC_PFI04 = 5;
        public const int USB5631E_AIO_CLKSRC_PFI05 = 6;
        public const int USB5631E_AIO_CLKSRC_PFI06 = 7;
        public const int USB5631E_AIO_CLKSRC_PFI07 = 8;

        //     Clock output
        public const int USB5631E_AIO_CLKOUT_DISABLE = 0;
        /// <summary>
        /// Same offset as the clock sources: 0 disables the output, so PFIn maps to n + 1, and
        /// PFI07 gives 8.
        /// </summary>
        public const int USB5631E_AIO_CLKOUT_PFI00 = 1;
        public const int USB5631E_AIO_CLKOUT_PFI01 = 2;
        public const int USB5631E_AIO_CLKOUT_PFI02 = 3;
        public const int USB5631E_AIO_CLKOUT_PFI03 = 4;
        public const int USB5631E_AIO_CLKOUT_PFI04 = 5;
        public const int USB5631E_AIO_CLKOUT_PFI05 = 6;
        public const int USB5631E_AIO_CLKOUT_PFI06 = 7;
        public const int USB5631E_AIO_CLKOUT_PFI07 = 8;

        //     Start Trigger Channel
        public const int USB5631E_AIO_DTRIG_PFI00 = 0;
        /// <summary>
        /// Trigger-channel codes are not offset: PFIn maps to n, so PFI03 is 3 here but 4 as a
        /// clock source or clock output, and the two sets must not be swapped.
        /// </summary>
        public const int USB5631E_AIO_DTRIG_PFI01 = 1;
        public const int USB5631E_AIO_DTRIG_PFI02 = 2;
        public const int USB5631E_AIO_DTRIG_PFI03 = 3;
        public const int USB5631E_AIO_DTRIG_PFI04 = 4;
        public const int USB5631E_AIO_DTRIG_PFI05 = 5;
        public const int USB5631E_AIO_DTRIG_PFI06 = 6;
        public const int USB5631E_AIO_DTRIG_PFI07 = 7;

        //     Trigger Direction
        public const int USB5631E_AI_TRIGDIR_FALLING = 0;
        /// <summary>
        /// These values match the AO trigger-direction constants one for one.
        /// </summary>
        public const int USB5631E_AI_TRIGDIR_RISING = 1;
        public const int USB5631E_AI_TRIGDIR_CHANGE = 2;

        //     PolarityType
        public const int USB5631E_AI_POLAR_BIPOLAR = 0;
        /// <summary>
        /// Polarity codes; the nPolarity field of the volt-range info structs carries the same
        /// codes.
        /// </summary>
        public const int USB5631E_AI_POLAR_UNIPOLAR = 1;

        // AO
        //     Sample Range
        public const int USB5631E_AO_SAMPRANGE_0_P5V = 0;
        /// <summary>
        /// AO range order, starting at 0..+5 V; see the AI range constants for the different AI
        /// order.
        /// </summary>
        public const int USB5631E_AO_SAMPRANGE_0_P10V = 1;
        public const int USB5631E_AO_SAMPRANGE_N5_P5V = 2;
        public const int USB5631E_AO_SAMPRANGE_N10_P10V = 3;
        public const int USB5631E_AO_SAMPRANGE_N2D5_P2D5V = 4;
        public const int USB5631E_AO_SAMPRANGE_N2D5_P7D5V = 5;

        //     Sample Mode
        public const int USB5631E_AO_SAMPMODE_ONE_DEMAND = 0;
        /// <summary>
        /// The AO set includes value 1, ONE_HWTIMED, which the AI sample-mode set leaves out.
        /// </summary>
        public const int USB5631E_AO_SAMPMODE_ONE_HWTIMED = 1;
        public const int USB5631E_AO_SAMPMODE_FINITE = 2;
        public const int USB5631E_AO_SAMPMODE_CONTINUOUS = 3;

        //     Trigger Direction
        public const int USB5631E_AO_TRIGDIR_FALLING = 0;
        public const int USB5631E_AO_TRIGDIR_RISING = 1;
        public const int USB5631E_AO_TRIGDIR_CHANGE = 2;

        //     PolarityType
        public const int USB5631E_AO_POLAR_BIPOLAR = 0;
        public const int USB5631E_AO_POLAR_UNIPOLAR = 1;

        // Counter
        //     Gate Mode
        public const uint USB5631E_CTR_GATEMODE_POSITIVE_0 = 0;
        /// <summary>
        /// Declared uint, unlike the int groups above; the digit at the end of each name equals its
        /// value.
        /// </summary>
        public const uint USB5631E_CTR_GATEMODE_RISING_1 = 1;
        public const uint USB5631E_CTR_GATEMODE_POSITIVE_2 = 2;
        public const uint USB5631E_CTR_GATEMODE_POSITIVE_3 = 3;
        public const uint USB5631E_CTR_GATEMODE_POSITIVE_4 = 4;
        public const uint USB5631E_CTR_GATEMODE_RISING_5 = 5;

        // Other
        public const uint ERROR_NO_AVAILABLE_SAMPS = 0xE0000001;
        /// <summary>
        /// These codes are uint because 0xE0000001 and above exceed int.MaxValue and could not be
        /// int constants without an unchecked cast.
        /// </summary>
        public const uint ERROR_TASK_FAIL = 0xE0000002;
        public const uint ERROR_RATE_OVER_RANGE = 0xE0000003;

        //结构体--------------------------------

        //以太网配置参数
        public struct DEVICE_NET_INFO_A
        {
            /// <summary>
            /// ByValTStr with SizeConst embeds a fixed 16-character buffer inline; the struct has
            /// the default Ansi charset, so each buffer is 16 bytes in the native layout.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public System.String strIP;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public System.String strSubnetMask;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public System.String strGateway;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public System.String strMAC;
        }
        /// <summary>
        /// The same four text fields as DEVICE_NET_INFO_A, spelled out as one sbyte per character;
        /// IP, subnet mask and gateway each take 16 consecutive bytes.
        /// </summary>
        public struct DEVICE_NET_INFO_W
        {
            public sbyte strIP0;
            public sbyte strIP1;
            public sbyte strIP2;
            public sbyte strIP3;
            public sbyte strIP4;
            public sbyte strIP5;
            public sbyte strIP6;
            public sbyte strIP7;
            public sbyte strIP8;
            public sbyte strIP9;
            public sbyte strIP10;
            public sbyte strIP11;
            public sbyte strIP12;
            public sbyte strIP13;
            public sbyte strIP14;
            public sbyte strIP15;
            public sbyte strSubnetMask0;
            public sbyte strSubnetMask1;
            public sbyte strSubnetMask2;
            public sbyte strSubnetMask3;
            public sbyte strSubnetMask4;
            public sbyte strSubnetMask5;
            public sbyte strSubnetMask6;
            public sbyte strSubnetMask7;
            public sbyte strSubnetMask8;
            public sbyte strSubnetMask9;
            public sbyte strSubnetMask10;
            public sbyte strSubnetMask11;
            public sbyte strSubnetMask12;
            public sbyte strSubnetMask13;
            public sbyte strSubnetMask14;
            public sbyte strSubnetMask15;
            public sbyte strGateway0;
            public sbyte strGateway1;
            public sbyte strGateway2;
            public sbyte strGateway3;
            public sbyte strGateway4;
            public sbyte strGateway5;
            public sbyte strGateway6;
            public sbyte strGateway7;
            public sbyte strGateway8;
            public sbyte strGateway9;
            public sbyte strGateway10;
            public sbyte strGateway11;
            public sbyte strGateway12;
            public sbyte strGateway13;
            public sbyte strGateway14;
            public sbyte strGateway15;
            public sbyte strMAC0;
            public sbyte strMAC1;
            public sbyte strMAC2;
            public sbyte strMAC3;
            public sbyte strMAC4;
            public sbyte strMAC5;
            public sbyte strMAC6;
            public sbyte strMAC7;
            public sbyte strMAC8;
            public sbyte strMAC9;
            public sbyte strMAC10;
            public sbyte strMAC11;
            public sbyte strMAC12;
            public sbyte strMAC13;
            public sbyte strMAC14;
            public sbyte strMAC15;
            public sbyte strMAC16;
            public sbyte strMAC17;
            public sbyte strMAC18;
            public sbyte strMAC19;
            public sbyte strMAC20;
        }
        
        // AI
        public struct USB5631E_AI_CH_PARAM
        {
            /// <summary>
            /// Six uints (24 bytes) per channel; nSampleGain takes the SAMPGAIN codes and
            /// nRefGround takes the REFGND codes, and the reserved fields keep the size the native
            /// side expects.
            /// </summary>
            public uint nChannel;
            public uint nSampleGain;
            public uint nRefGround;
            public uint nReserved0;
            public uint nReserved1;
            public uint nReserved2;
        }

        /// <summary>
        /// Filled in by USB5631E_AI_GetMainInfo; all fields are uint, so its layout has no padding.
        /// </summary>
        public struct USB5631E_AI_MAIN_INFO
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

        /// <summary>
        /// C# structs default to sequential layout, so field order and size must match the native
        /// struct exactly; reordering, removing or inserting a field (reserved ones included)
        /// shifts every later offset.
        /// </summary>
        public struct USB5631E_AI_PARAM
        {
            /// <summary>
            /// Stored at offset 0, ahead of the 32 channel blocks.
            /// </summary>
            public uint nSampChanCount;
            /// <summary>
            /// The 32 channel blocks are unrolled as named fields rather than an array, so they are
            /// marshaled inline; 32 equals USB5631E_AI_MAX_CHANNELS.
            /// </summary>
            public USB5631E_AI_CH_PARAM CHParam0;
            public USB5631E_AI_CH_PARAM CHParam1;
            public USB5631E_AI_CH_PARAM CHParam2;
            public USB5631E_AI_CH_PARAM CHParam3;
            public USB5631E_AI_CH_PARAM CHParam4;
            public USB5631E_AI_CH_PARAM CHParam5;
            public USB5631E_AI_CH_PARAM CHParam6;
            public USB5631E_AI_CH_PARAM CHParam7;
            public USB5631E_AI_CH_PARAM CHParam8;
            public USB5631E_AI_CH_PARAM CHParam9;
            public USB5631E_AI_CH_PARAM CHParam10;
            public USB5631E_AI_CH_PARAM CHParam11;
            public USB5631E_AI_CH_PARAM CHParam12;
            public USB5631E_AI_CH_PARAM CHParam13;
            public USB5631E_AI_CH_PARAM CHParam14;
            public USB5631E_AI_CH_PARAM CHParam15;
            public USB5631E_AI_CH_PARAM CHParam16;
            public USB5631E_AI_CH_PARAM CHParam17;
            public USB5631E_AI_CH_PARAM CHParam18;
            public USB5631E_AI_CH_PARAM CHParam19;
            public USB5631E_AI_CH_PARAM CHParam20;
            public USB5631E_AI_CH_PARAM CHParam21;
            public USB5631E_AI_CH_PARAM CHParam22;
            public USB5631E_AI_CH_PARAM CHParam23;
            public USB5631E_AI_CH_PARAM CHParam24;
            public USB5631E_AI_CH_PARAM CHParam25;
            public USB5631E_AI_CH_PARAM CHParam26;
            public USB5631E_AI_CH_PARAM CHParam27;
            public USB5631E_AI_CH_PARAM CHParam28;
            public USB5631E_AI_CH_PARAM CHParam29;
            public USB5631E_AI_CH_PARAM CHParam30;
            public USB5631E_AI_CH_PARAM CHParam31;
            /// <summary>
            /// Seven uints from here to nSampsPerChan take offsets 772 to 796, after 4 + 32 × 24 =
            /// 772 bytes.
            /// </summary>
            public uint nChanScanMode;
            public uint nGroupLoops;
            public uint nGroupInterval;
            public uint nSampleSignal;
            public uint nSampleRange;
            public uint nSampleMode;
            public uint nSampsPerChan;
            /// <summary>
            /// Lands at offset 800 (4 + 768 + 7 × 4), which is already 8-aligned, so the marshaler
            /// adds no padding before it.
            /// </summary>
            public double fSampleRate;
            public uint nClockSource;
            public uint bClockOutput;
            public uint nReserved0;
            public uint nReserved1;
            /// <summary>
            /// The digital trigger (bDTriggerEn, nDTriggerDir, nDTrigChannel) and the analog
            /// trigger (bATriggerEn, nATriggerDir, fTriggerLevel) are configured through separate
            /// fields.
            /// </summary>
            public uint bDTriggerEn;
            public uint nDTriggerDir;
            public uint nDTrigChannel;
            public uint bATriggerEn;
            public uint nATriggerDir;
            /// <summary>
            /// The nine uints after fSampleRate end at offset 844, so the marshaler inserts 4 bytes
            /// of padding and places this double at 848; the full struct comes to 888 bytes.
            /// </summary>
            public double fTriggerLevel;
            public uint nTriggerSens;
            public uint nDelaySamps;
            public uint nReserved2;
            public uint nReserved3;
            public uint nReserved4;
            public uint nReserved5;
            public uint nReserved6;
            public uint nReserved7;
        }
        
        /// <summary>
        /// Filled in by USB5631E_AI_GetRateInfo; the three doubles come first, so they sit at
        /// offsets 0, 8 and 16 without padding.
        /// </summary>
        public struct USB5631E_AI_SAMP_RATE_INFO
        {
            //     Sample Rate Info
            public double fMaxRate;
            public double fMinRate;
            public double fTimerBase;
            public uint nDivideMode;
            public uint nRateType;
            public uint nReserved0;
            public uint nReserved1;
        }

        /// <summary>
        /// Filled in by USB5631E_AI_GetStatus; six uints take 24 bytes, so the 64-bit
        /// nSampsPerChanAcquired lands aligned at offset 24.
        /// </summary>
        public struct USB5631E_AI_STATUS
        {
            public uint bTaskDone;
            public uint bTriggered;
            public uint nTaskState;
            public uint nAvailSampsPerChan;
            public uint nMaxAvailSampsPerChan;
            public uint nBufSampsPerChan;
            public long nSampsPerChanAcquired;
            public uint nHardOverflowCnt;
            public uint nSoftOverflowCnt;
            /// <summary>
            /// Four counters for the init, release, start and stop calls; comparing them shows how
            /// many times each step of the AI task has run.
            /// </summary>
            public uint nInitTaskCnt;
            public uint nReleaseTaskCnt;
            public uint nStartTaskCnt;
            public uint nStopTaskCnt;
            public uint nTransRate;
            public uint nReserved0;
            public uint nReserved1;
            public uint nReserved2;
        }
        
        /// <summary>
        /// Filled in by USB5631E_AI_GetVoltGainInfo; nSampleGain and nReserved0 fill 8 bytes, so
        /// fAmpFactor starts at offset 8, and strDesc0..15 is a 16-byte inline text buffer.
        /// </summary>
        public struct USB5631E_AI_VOLT_GAIN_INFO
        {
            public uint nSampleGain;
            public uint nReserved0;
            public double fAmpFactor;
            public sbyte strDesc0;
            public sbyte strDesc1;
            public sbyte strDesc2;
            public sbyte strDesc3;
            public sbyte strDesc4;
            public sbyte strDesc5;
            public sbyte strDesc6;
            public sbyte strDesc7;
            public sbyte strDesc8;
            public sbyte strDesc9;
            public sbyte strDesc10;
            public sbyte strDesc11;
            public sbyte strDesc12;
            public sbyte strDesc13;
            public sbyte strDesc14;
            public sbyte strDesc15;
            public uint nReserved1;
            public uint nReserved2;
            public uint nReserved3;
            public uint nReserved4;
        }

        /// <summary>
        /// Filled in by USB5631E_AI_GetVoltRangeInfo and then passed back to the AI scaling
        /// functions; two uints fill 8 bytes, so the seven doubles start at offset 8.
        /// </summary>
        public struct USB5631E_AI_VOLT_RANGE_INFO
        {
            public uint nSampleRange;
            public uint nReserved0;
            public double fMaxVolt;
            public double fMinVolt;
            public double fAmplitude;
            public double fHalfOfAmp;
            public double fCodeWidth;
            public double fOffsetVolt;
            public double fOffsetCode;
            public sbyte strDesc0;
            public sbyte strDesc1;
            public sbyte strDesc2;
            public sbyte strDesc3;
            public sbyte strDesc4;
            public sbyte strDesc5;
            public sbyte strDesc6;
            public sbyte strDesc7;
            public sbyte strDesc8;
            public sbyte strDesc9;
            public sbyte strDesc10;
            public sbyte strDesc11;
            public sbyte strDesc12;
            public sbyte strDesc13;
            public sbyte strDesc14;
            public sbyte strDesc15;
            /// <summary>
            /// nPolarity takes the AI_POLAR codes; nMaxCode and nMinCode are signed int, unlike the
            /// uint code count.
            /// </summary>
            public uint nPolarity;
            public uint nCodeCount;
            public int nMaxCode;
            public int nMinCode;
            public uint nReserved1;
            public uint nReserved2;
            public uint nReserved3;
            public uint nReserved4;
        }

        // AO
        public struct USB5631E_AO_CH_PARAM
        {
            /// <summary>
            /// Declared as uint rather than C# bool, which keeps the field at 4 bytes and the
            /// struct blittable; nSampleRange takes the AO range codes, not the AI ones.
            /// </summary>
            public uint bChannelEn;
            public uint nSampleRange;
            public uint nReserved0;
            public uint nReserved1;
            public uint nReserved2;
            public uint nReserved3;
        }

        /// <summary>
        /// Filled in by USB5631E_AO_GetMainInfo; the uint-only layout has no padding.
        /// </summary>
        public struct USB5631E_AO_MAIN_INFO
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
        }

        /// <summary>
        /// Sequential layout: two 24-byte channel blocks and two uints put fSampleRate at offset
        /// 56.
        /// </summary>
        public struct USB5631E_AO_PARAM
        {
            public USB5631E_AO_CH_PARAM CHParam0;
            public USB5631E_AO_CH_PARAM CHParam1;
            public uint nSampleMode;
            public uint nSampsPerChan;
            public double fSampleRate;
            public uint nClockSource;
            public uint bClockOutput;
            public uint bRegenModeEn;
            public uint nReserved0;
            public uint bDTriggerEn;
            public uint nDTriggerDir;
            public uint nDTrigChannel;
            public uint bATriggerEn;
            public uint nATriggerDir;
            /// <summary>
            /// The nine uints before this field end at offset 100, so the double is padded to 104;
            /// a field inserted above shifts it.
            /// </summary>
            public double fTriggerLevel;
            public uint nTriggerSens;
            public uint nDelaySamps;
            public uint nReserved1;
            public uint nReserved2;
            public uint nReserved3;
            public uint nReserved4;
            public uint nReserved5;
        }

        /// <summary>
        /// Same layout as the AI rate info, but a separate type, so USB5631E_AO_GetRateInfo accepts
        /// only this one.
        /// </summary>
        public struct USB5631E_AO_SAMP_RATE_INFO
        {
            public double fMaxRate;
            public double fMinRate;
            public double fTimerBase;
            public uint nDivideMode;
            public uint nRateType;
            public uint nReserved0;
            public uint nReserved1;
        }

        /// <summary>
        /// Filled in by USB5631E_AO_GetStatus; like the AI status, six uints put the 64-bit counter
        /// at offset 24.
        /// </summary>
        public struct USB5631E_AO_STATUS
        {
            public uint bTaskDone;
            public uint bTriggered;
            public uint nTaskState;
            public uint nAvailSampsPerChan;
            public uint nMaxAvailSampsPerChan;
            public uint nBufSampsPerChan;
            public ulong nSampsPerChanAcquired;
            /// <summary>
            /// The underflow counters sit where the AI status has its overflow counters.
            /// </summary>
            public uint nHardUnderflowCnt;
            public uint nSoftUnderflowCnt;
            public uint nInitTaskCnt;
            public uint nReleaseTaskCnt;
            public uint nStartTaskCnt;
            public uint nStopTaskCnt;
            public uint nTransRate;
            public uint nReserved0;
            public uint nReserved1;
            public uint nReserved2;
            public uint nReserved3;
            public uint nReserved4;
        }

        /// <summary>
        /// Same field layout as USB5631E_AI_VOLT_RANGE_INFO, but a separate type, so the AO scaling
        /// functions cannot be handed an AI range by mistake.
        /// </summary>
        public struct USB5631E_AO_VOLT_RANGE_INFO
        {
            public uint nSampleRange;
            public uint nReserved0;
            public double fMaxVolt;
            public double fMinVolt;
            public double fAmplitude;
            public double fHalfOfAmp;
            public double fCodeWidth;
            public double fOffsetVolt;
            public double fOffsetCode;
            public sbyte strDesc0;
            public sbyte strDesc1;
            public sbyte strDesc2;
            public sbyte strDesc3;
            public sbyte strDesc4;
            public sbyte strDesc5;
            public sbyte strDesc6;
            public sbyte strDesc7;
            public sbyte strDesc8;
            public sbyte strDesc9;
            public sbyte strDesc10;
            public sbyte strDesc11;
            public sbyte strDesc12;
            public sbyte strDesc13;
            public sbyte strDesc14;
            public sbyte strDesc15;
            public uint nPolarity;
            public uint nCodeCount;
            public int nMaxCode;
            public int nMinCode;
            public uint nReserved1;
            public uint nReserved2;
            public uint nReserved3;
            public uint nReserved4;
        }

        // CTR
        public struct USB5631E_CTR_PARAM
        {
            /// <summary>
            /// nGateMode takes the uint CTR_GATEMODE constants; the settings apply to the one
            /// channel passed to USB5631E_CTR_InitTask.
            /// </summary>
            public uint nGateMode;
            public uint nInitValue;
            public uint nReserved0;
            public uint nReserved1;
            public uint nReserved2;
            public uint nReserved3;
        }

        // Port
        public struct USB5631E_PORT_CH_PARAM
        {
            /// <summary>
            /// Three groups of eight uints, one entry per line, with eight lines as given by the
            /// port line-count constants; nFunction takes the PORT_FUN codes and nDIODir takes the
            /// PORT_DIR codes.
            /// </summary>
            public uint nFunction0;
            public uint nFunction1;
            public uint nFunction2;
            public uint nFunction3;
            public uint nFunction4;
            public uint nFunction5;
            public uint nFunction6;
            public uint nFunction7;
            public uint nDIODir0;
            public uint nDIODir1;
            public uint nDIODir2;
            public uint nDIODir3;
            public uint nDIODir4;
            public uint nDIODir5;
            public uint nDIODir6;
            public uint nDIODir7;
            public uint nDIOVal0;
            public uint nDIOVal1;
            public uint nDIOVal2;
            public uint nDIOVal3;
            public uint nDIOVal4;
            public uint nDIOVal5;
            public uint nDIOVal6;
            public uint nDIOVal7;
        }
        
        public struct USB5631E_PORT_PARAM
        {
            /// <summary>
            /// One block per port, two in all, matching USB5631E_DIO_MAX_PORTS; the whole struct is
            /// 2 × 24 × 4 = 192 bytes.
            /// </summary>
            public USB5631E_PORT_CH_PARAM CHParam0;
            public USB5631E_PORT_CH_PARAM CHParam1;
        }

        //函数--------------------------------

        //操作空间管理类
        [DllImport("USB5631E.DLL")]
        public static extern System.IntPtr USB5631E_DEV_CreateA(string strIPAddr, int nSendTimeout, int nRecvTimeout);
        /// <summary>
        /// CreateA above has no CharSet, so its string is marshaled as ANSI; this overload sets
        /// CharSet.Unicode and passes UTF-16. Both return an opaque handle that the rest of the
        /// class only passes through.
        /// </summary>
        [DllImport("USB5631E.DLL", CharSet = CharSet.Unicode)]
        public static extern System.IntPtr USB5631E_DEV_CreateW(string strIPAddr, int nSendTimeout, int nRecvTimeout);
        /// <summary>
        /// DEVICE_NET_INFO_A contains strings and is not blittable, so the marshaler copies it in
        /// and copies the native result back into the caller's struct.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_GetNetCfgA(System.IntPtr hDevice, ref DEVICE_NET_INFO_A pNetInfo);
        /// <summary>
        /// Uses the sbyte-per-character struct, which is blittable, so the native side works with
        /// the same bytes the caller reads afterwards.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_GetNetCfgW(System.IntPtr hDevice, ref DEVICE_NET_INFO_W pNetInfo);
        /// <summary>
        /// The caller fills the strings first; each must fit the fixed buffer size declared in
        /// DEVICE_NET_INFO_A.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_SetNetCfgA(System.IntPtr hDevice, ref DEVICE_NET_INFO_A pNetInfo);
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_SetNetCfgW(System.IntPtr hDevice, ref DEVICE_NET_INFO_W pNetInfo);
        /// <summary>
        /// Takes the handle from CreateA or CreateW; nothing in this class records that a handle
        /// has been released, so the caller must stop passing it afterwards.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_DEV_Release(System.IntPtr hDevice);

        //端口配置类
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_Port_Config(System.IntPtr hDevice, ref USB5631E_PORT_PARAM pPortParam);
        /// <summary>
        /// These three calls share the signature of USB5631E_Port_Config and take the port struct
        /// by ref, so the native side can fill or change the caller's copy.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_Port_LoadParam(System.IntPtr hDevice, ref USB5631E_PORT_PARAM pPortParam);
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_Port_SaveParam(System.IntPtr hDevice, ref USB5631E_PORT_PARAM pPortParam);
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_Port_ResetParam(System.IntPtr hDevice, ref USB5631E_PORT_PARAM pPortParam);

        //模拟输入（AI）操作类
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_InitTask(System.IntPtr hDevice, ref USB5631E_AI_PARAM pAIParam, System.IntPtr pSampEvent);
        /// <summary>
        /// USB5631E_AI_InitTask above takes the AI parameter struct plus an IntPtr event handle;
        /// this call and the later ones act on that task through hDevice alone, with no task id.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_StartTask(System.IntPtr hDevice);
        /// <summary>
        /// The software trigger is a separate call from StartTask, so it can be sent after the task
        /// has started.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_SendSoftTrig(System.IntPtr hDevice);
        /// <summary>
        /// Refreshes the caller's USB5631E_AI_STATUS in place; call it again for each new snapshot.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_GetStatus(System.IntPtr hDevice, ref USB5631E_AI_STATUS pAIStatus);
        /// <summary>
        /// The timeout is a double, the same type that the read calls take.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_WaitUntilTaskDone(System.IntPtr hDevice, double fTimeout);
        /// <summary>
        /// The double[] is pinned and passed as a bare pointer, without its length, so the caller
        /// must allocate it large enough for everything the call writes; the two ref uints are
        /// written back after the call.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_ReadAnalog(System.IntPtr hDevice, double[] fAnlgArray, uint nReadSampsPerChan, ref uint pSampsPerChanRead, ref uint pAvailSampsPerChan, double fTimeout);
        /// <summary>
        /// Same contract as ReadAnalog but returns raw ushort codes; USB5631E_AI_ScaleBinToVolt
        /// converts them using a range info struct.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_ReadBinary(System.IntPtr hDevice, ushort[] nBinArray, uint nReadSampsPerChan, ref uint pSampsPerChanRead, ref uint pAvailSampsPerChan, double fTimeout);
        /// <summary>
        /// Stop and release are separate calls, matching the separate stop and release counters in
        /// USB5631E_AI_STATUS.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_StopTask(System.IntPtr hDevice);
        /// <summary>
        /// Counted in nReleaseTaskCnt of the AI status.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_ReleaseTask(System.IntPtr hDevice);
        /// <summary>
        /// Fills USB5631E_AI_MAIN_INFO, including the channel and range counts.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_GetMainInfo(System.IntPtr hDevice, ref USB5631E_AI_MAIN_INFO pMainInfo);
        /// <summary>
        /// Takes the channel and an AI range code and fills the struct used later by the AI scaling
        /// calls.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_GetVoltRangeInfo(System.IntPtr hDevice, uint nChannel, uint nSampleRange, ref USB5631E_AI_VOLT_RANGE_INFO pRangeInfo);
        /// <summary>
        /// Fills the gain info for one channel and gain code; fAmpFactor holds the factor for that
        /// code.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_GetVoltGainInfo(System.IntPtr hDevice, uint nChannel, uint nSampleGain, ref USB5631E_AI_VOLT_GAIN_INFO pGainInfo);
        /// <summary>
        /// Fills the rate limits; fMaxRate and fMinRate bound the fSampleRate field of the AI
        /// parameters.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_GetRateInfo(System.IntPtr hDevice, ref USB5631E_AI_SAMP_RATE_INFO pRateInfo);
        /// <summary>
        /// Takes no hDevice and works only from the range info; pGainInfo is a raw IntPtr, so a
        /// gain struct must be placed in unmanaged memory first, for example with
        /// Marshal.StructureToPtr.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_ScaleBinToVolt(ref USB5631E_AI_VOLT_RANGE_INFO pRangeInfo, System.IntPtr pGainInfo, double[] fVoltArray, ref ushort nBinArray, uint nScaleSamps, ref uint pSampsScaled);
        /// <summary>
        /// The inverse of the call above, with the same range-info and gain-pointer arguments; both
        /// arrays are passed as pointers without lengths.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_ScaleVoltToBin(ref USB5631E_AI_VOLT_RANGE_INFO pRangeInfo, System.IntPtr pGainInfo, ushort[] nBinArray, double[] fVoltArray, uint nScaleSamps, ref uint pSampsScaled);
        /// <summary>
        /// Takes the same AI_PARAM struct as InitTask, by ref.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_VerifyParam(System.IntPtr hDevice, ref USB5631E_AI_PARAM pAIParam);
        /// <summary>
        /// Load, Save and Reset share one signature and take the struct by ref, so each call can
        /// fill or change the caller's copy.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_LoadParam(System.IntPtr hDevice, ref USB5631E_AI_PARAM pAIParam);
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_SaveParam(System.IntPtr hDevice, ref USB5631E_AI_PARAM pAIParam);
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AI_ResetParam(System.IntPtr hDevice, ref USB5631E_AI_PARAM pAIParam);
        
        //模拟输出（AO）操作类
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_InitTask(System.IntPtr hDevice, ref USB5631E_AO_PARAM pAOParam, System.IntPtr pSampEvent);
        /// <summary>
        /// USB5631E_AO_InitTask above mirrors the AI version, taking the AO parameter struct and an
        /// IntPtr event handle.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_StartTask(System.IntPtr hDevice);
        /// <summary>
        /// A separate AO software trigger, like the one on the AI side.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_SendSoftTrig(System.IntPtr hDevice);
        /// <summary>
        /// Refreshes the caller's USB5631E_AO_STATUS in place.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_GetStatus(System.IntPtr hDevice, ref USB5631E_AO_STATUS pAOStatus);
        /// <summary>
        /// Same shape as USB5631E_AI_WaitUntilTaskDone.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_WaitUntilTaskDone(System.IntPtr hDevice, double fTimeout);
        /// <summary>
        /// The array is passed as a pointer without its length; nWriteSampsPerChan sets how much
        /// the native side reads from it, and the two ref counters come back filled.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_WriteAnalog(System.IntPtr hDevice, double[] fAnlgArray, uint nWriteSampsPerChan, ref uint pSampsPerChanWritten, ref uint pAvailSampsPerChan, double fTimeout);
        /// <summary>
        /// The raw-code version of WriteAnalog; USB5631E_AO_ScaleVoltToBin produces ushort codes
        /// from volts.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_WriteBinary(System.IntPtr hDevice, ushort[] nBinArray, uint nWriteSampsPerChan, ref uint pSampsPerChanWritten, ref uint pAvailSampsPerChan, double fTimeout);
        /// <summary>
        /// Fills the caller's array through a pointer, so it must be large enough for all AO
        /// channels (USB5631E_AO_MAX_CHANNELS is 2).
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_ReadbackAnalog(System.IntPtr hDevice, double[] fAnlgArray);
        /// <summary>
        /// The same sizing rule as ReadbackAnalog, with ushort codes.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_ReadbackBinary(System.IntPtr hDevice, ushort[] nBinArray);
        /// <summary>
        /// Stop and release are separate, matching the separate AO status counters.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_StopTask(System.IntPtr hDevice);
        /// <summary>
        /// Counted in nReleaseTaskCnt of the AO status.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_ReleaseTask(System.IntPtr hDevice);
        /// <summary>
        /// Fills USB5631E_AO_MAIN_INFO.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_GetMainInfo(System.IntPtr hDevice, ref USB5631E_AO_MAIN_INFO pMainInfo);
        /// <summary>
        /// Takes an AO range code and fills the struct used later by the AO scaling calls.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_GetVoltRangeInfo(System.IntPtr hDevice, uint nChannel, uint nSampleRange, ref USB5631E_AO_VOLT_RANGE_INFO pRangeInfo);
        /// <summary>
        /// Fills the AO rate limits, which bound fSampleRate in USB5631E_AO_PARAM.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_GetRateInfo(System.IntPtr hDevice, ref USB5631E_AO_SAMP_RATE_INFO pRateInfo);
        /// <summary>
        /// Takes no hDevice or gain pointer, unlike the AI version; the code array here is short[],
        /// not ushort[].
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_ScaleBinToVolt(ref USB5631E_AO_VOLT_RANGE_INFO pRangeInfo, double[] fVoltArray, short[] nBinArray, uint nScaleSamps, ref uint pSampsScaled);
        /// <summary>
        /// Converts volts to ushort codes; the output array must hold nScaleSamps elements.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_ScaleVoltToBin(ref USB5631E_AO_VOLT_RANGE_INFO pRangeInfo, ushort[] nBinArray, double[] fVoltArray, uint nScaleSamps, ref uint pSampsScaled);
        /// <summary>
        /// Takes the same AO_PARAM struct as InitTask, by ref.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_VerifyParam(System.IntPtr hDevice, ref USB5631E_AO_PARAM pAOParam);
        /// <summary>
        /// Load, Save and Reset share one signature and take the struct by ref.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_LoadParam(System.IntPtr hDevice, ref USB5631E_AO_PARAM pAOParam);
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_SaveParam(System.IntPtr hDevice, ref USB5631E_AO_PARAM pAOParam);
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_AO_ResetParam(System.IntPtr hDevice, ref USB5631E_AO_PARAM pAOParam);
        
        //计数-定时（CTR）操作类
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_CTR_InitTask(System.IntPtr hDevice, uint nChannel, ref USB5631E_CTR_PARAM pCTRParam);
        /// <summary>
        /// Unlike AI and AO, each counter call names its channel explicitly, so one handle can run
        /// several counters independently.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_CTR_StartTask(System.IntPtr hDevice, uint nChannel);
        /// <summary>
        /// The count is written into the caller's uint through the ref argument.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_CTR_ReadCounter(System.IntPtr hDevice, uint nChannel, ref uint pCountVal);
        /// <summary>
        /// Stop and release each take the same channel that was passed to USB5631E_CTR_InitTask.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_CTR_StopTask(System.IntPtr hDevice, uint nChannel);
        /// <summary>
        /// Releases only the named counter channel.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_CTR_ReleaseTask(System.IntPtr hDevice, uint nChannel);
        
        //数字输入输出（DIO）操作类
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_DIO_ReadPort(System.IntPtr hDevice, uint nPort, ref uint pPortData);
        /// <summary>
        /// USB5631E_DIO_ReadPort above returns the whole port as one uint through a ref; this call
        /// writes the whole port from a single value.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_DIO_WritePort(System.IntPtr hDevice, uint nPort, uint nPortData);
        /// <summary>
        /// The uint[] is passed as a pointer without its length, so it must cover every line of the
        /// port, eight per port according to the line-count constants.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_DIO_ReadLines(System.IntPtr hDevice, uint nPort, uint[] bLineDataArray);
        /// <summary>
        /// The same array sizing as ReadLines; each element carries one line's value.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_DIO_WriteLines(System.IntPtr hDevice, uint nPort, uint[] bLineDataArray);
        /// <summary>
        /// Reads one line, selected by port and line index, into a ref uint.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_DIO_ReadLine(System.IntPtr hDevice, uint nPort, uint nLine, ref uint pLineData);
        /// <summary>
        /// Writes one line; the value is a uint, not a bool.
        /// </summary>
        [DllImport("USB5631E.DLL")]
        public static extern bool USB5631E_DIO_WriteLine(System.IntPtr hDevice, uint nPort, uint nLine, uint bLineData);
    }
}
