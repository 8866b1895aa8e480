using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using Xunit;
using static Sys.USB5631;
using static Sys.USB5631E;
using static Sys.USB5631RSV;

// One test for each task the C# bindings offer a caller, against the stand-in in stubs/, then the
// rules and error paths those tasks rest on. What both cards offer runs on the USB card and on the
// Ethernet card at 127.0.0.1, each through its own binding.
public class JobTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets fresh handles to both cards,
    /// and Dispose releases them after that test.
    /// </summary>
    readonly IntPtr usb = USB5631_DEV_Create(0, false);
    readonly IntPtr eth = USB5631E_DEV_CreateA("127.0.0.1", 1000, 1000);

    public void Dispose()
    {
        USB5631_DEV_Release(usb);
        USB5631E_DEV_Release(eth);
    }

    /// <summary>
    /// Decodes the ASCII bytes before the first zero byte. A span with no zero byte makes IndexOf
    /// return -1 and Slice throw, so every field read this way must be zero-terminated inside the
    /// span.
    /// </summary>
    static string Text(Span<byte> bytes) => Encoding.ASCII.GetString(bytes.Slice(0, bytes.IndexOf((byte)0)));

    /// <summary>
    /// Views the struct's own memory as bytes without copying, so writes through the span change
    /// info itself. The network test relies on this to read and edit the wide struct at fixed byte
    /// offsets.
    /// </summary>
    static Span<byte> Bytes(ref DEVICE_NET_INFO_W info) => MemoryMarshal.AsBytes(MemoryMarshal.CreateSpan(ref info, 1));

    [Fact]
    public void OpenUsbCard()
    {
        Assert.Equal(1u, USB5631_DEV_GetCount());
        Assert.NotEqual(IntPtr.Zero, usb);
        // Starting at 9 proves the call really writes lgc, which must come back as 0.
        uint lgc = 9, phys = 9, speed = 0;
        Assert.True(USB5631_DEV_GetCurrentIdx(usb, ref lgc, ref phys));
        Assert.Equal(0u, lgc);
        // Opens the only card again by the physical index just reported, then releases that second
        // handle while the fixture's handle stays open.
        IntPtr byPhys = USB5631_DEV_Create(phys, true);
        Assert.NotEqual(IntPtr.Zero, byPhys);
        Assert.True(USB5631_DEV_GetSpeed(byPhys, ref speed));
        Assert.NotEqual(0u, speed);
        Assert.True(USB5631_DEV_Release(byPhys));
    }

    [Fact]
    public void OpenEthernetCardAndSetItsNetwork()
    {
        var a = new DEVICE_NET_INFO_A();
        Assert.True(USB5631E_GetNetCfgA(eth, ref a));
        Assert.Equal(("127.0.0.1", "255.255.255.0", "127.0.0.1"), (a.strIP, a.strSubnetMask, a.strGateway));
        Assert.Equal("02-00-7F-00-00-01", a.strMAC);

        a.strIP = "127.0.0.2";
        a.strSubnetMask = "255.0.0.0";
        Assert.True(USB5631E_SetNetCfgA(eth, ref a));
        IntPtr moved = USB5631E_DEV_CreateW("127.0.0.2", 1000, 1000);
        Assert.NotEqual(IntPtr.Zero, moved);
        var w = new DEVICE_NET_INFO_W();
        Assert.True(USB5631E_GetNetCfgW(moved, ref w));
        // The wide struct is read as raw bytes: the IP sits at offset 0, the mask at 16 and the
        // MAC at 48. The MAC keeps its value across the address change.
        Assert.Equal("127.0.0.2", Text(Bytes(ref w)));
        Assert.Equal("255.0.0.0", Text(Bytes(ref w).Slice(16)));
        Assert.Equal("02-00-7F-00-00-01", Text(Bytes(ref w).Slice(48)));

        Encoding.ASCII.GetBytes("127.0.0.1\0").CopyTo(Bytes(ref w));
        Encoding.ASCII.GetBytes("10.0.0.1\0").CopyTo(Bytes(ref w).Slice(32));
        Assert.True(USB5631E_SetNetCfgW(moved, ref w));
        Assert.True(USB5631E_GetNetCfgA(eth, ref a));
        Assert.Equal(("127.0.0.1", "10.0.0.1"), (a.strIP, a.strGateway));
        Assert.True(USB5631E_DEV_Release(moved));

        a.strGateway = "gateway";
        // A gateway that is not a dotted address is refused.
        Assert.False(USB5631E_SetNetCfgA(eth, ref a));
    }

    [Fact]
    public void ConfigurePorts()
    {
        var p = new USB5631_PORT_PARAM();
        Assert.True(USB5631_Port_ResetParam(usb, ref p));
        Assert.Equal((0u, 0u), (p.CHParam0.nFunction0, p.CHParam1.nDIODir7));
        p.CHParam0.nDIODir0 = p.CHParam0.nDIODir1 = p.CHParam1.nDIODir7 = USB5631_PORT_DIR_DO;
        p.CHParam0.nDIOVal0 = p.CHParam1.nDIOVal7 = 1;
        Assert.True(USB5631_Port_Config(usb, ref p));
        // Struct equality compares every field, so the Equal below checks that LoadParam returns
        // exactly what SaveParam stored.
        Assert.True(USB5631_Port_SaveParam(usb, ref p));
        var loaded = new USB5631_PORT_PARAM();
        Assert.True(USB5631_Port_LoadParam(usb, ref loaded));
        Assert.Equal(p, loaded);
        uint data = 0;
        Assert.True(USB5631_DIO_ReadPort(usb, 0, ref data));
        Assert.Equal(1u, data);
        Assert.True(USB5631_DIO_ReadPort(usb, 1, ref data));
        Assert.Equal(0x80u, data);

        var e = new USB5631E_PORT_PARAM();
        Assert.True(USB5631E_Port_ResetParam(eth, ref e));
        e.CHParam1.nDIODir2 = e.CHParam1.nDIODir3 = USB5631E_PORT_DIR_DO;
        e.CHParam1.nDIOVal3 = 1;
        Assert.True(USB5631E_Port_Config(eth, ref e));
        Assert.True(USB5631E_Port_SaveParam(eth, ref e));
        var eLoaded = new USB5631E_PORT_PARAM();
        Assert.True(USB5631E_Port_LoadParam(eth, ref eLoaded));
        Assert.Equal(e, eLoaded);
        Assert.True(USB5631E_DIO_ReadPort(eth, 1, ref data));
        Assert.Equal(8u, data);
    }

    [Fact]
    public void DigitalIO()
    {
        var p = new USB5631_PORT_PARAM();
        USB5631_Port_ResetParam(usb, ref p);
        // The one initializer value is copied into both CHParam0 and CHParam1, so all eight lines
        // of both ports become outputs.
        p.CHParam0 = p.CHParam1 = new USB5631_PORT_CH_PARAM
        {
            nDIODir0 = USB5631_PORT_DIR_DO, nDIODir1 = USB5631_PORT_DIR_DO, nDIODir2 = USB5631_PORT_DIR_DO,
            nDIODir3 = USB5631_PORT_DIR_DO, nDIODir4 = USB5631_PORT_DIR_DO, nDIODir5 = USB5631_PORT_DIR_DO,
            nDIODir6 = USB5631_PORT_DIR_DO, nDIODir7 = USB5631_PORT_DIR_DO
        };
        Assert.True(USB5631_Port_Config(usb, ref p));
        var e = new USB5631E_PORT_PARAM();
        e.CHParam0 = e.CHParam1 = new USB5631E_PORT_CH_PARAM
        {
            nDIODir0 = USB5631E_PORT_DIR_DO, nDIODir1 = USB5631E_PORT_DIR_DO, nDIODir2 = USB5631E_PORT_DIR_DO,
            nDIODir3 = USB5631E_PORT_DIR_DO, nDIODir4 = USB5631E_PORT_DIR_DO, nDIODir5 = USB5631E_PORT_DIR_DO,
            nDIODir6 = USB5631E_PORT_DIR_DO, nDIODir7 = USB5631E_PORT_DIR_DO
        };
        Assert.True(USB5631E_Port_Config(eth, ref e));

        uint data = 0, line = 9;
        uint[] lines = { 1, 0, 1, 1, 0, 0, 0, 1 }, back = new uint[8];
        Assert.True(USB5631_DIO_WritePort(usb, 0, 0xA5));
        Assert.True(USB5631_DIO_WriteLine(usb, 0, 1, 1));
        Assert.True(USB5631_DIO_ReadPort(usb, 0, ref data));
        Assert.Equal(0xA7u, data);
        Assert.True(USB5631_DIO_WriteLines(usb, 1, lines));
        Assert.True(USB5631_DIO_ReadLines(usb, 1, back));
        Assert.Equal(lines, back);
        Assert.True(USB5631_DIO_ReadLine(usb, 1, 7, ref line));
        Assert.Equal(1u, line);

        Assert.True(USB5631E_DIO_WritePort(eth, 1, 0x3C));
        Assert.True(USB5631E_DIO_WriteLine(eth, 1, 2, 0));
        Assert.True(USB5631E_DIO_ReadPort(eth, 1, ref data));
        Assert.Equal(0x38u, data);
        Assert.True(USB5631E_DIO_WriteLines(eth, 0, lines));
        Assert.True(USB5631E_DIO_ReadLines(eth, 0, back));
        Assert.Equal(lines, back);
        Assert.True(USB5631E_DIO_ReadLine(eth, 0, 6, ref line));
        Assert.Equal(0u, line);
    }

    /// <summary>
    /// Builds a USB analog input set from the card's defaults with channels 0 and 1 and the ±10 V
    /// range, plus the given signal, mode and samples per channel. The USB AI tests start from it,
    /// so only the named fields differ between them.
    /// </summary>
    USB5631_AI_PARAM UsbAiTask(uint signal, uint mode, uint samps)
    {
        var p = new USB5631_AI_PARAM();
        USB5631_AI_ResetParam(usb, ref p);
        p.nSampChanCount = 2;
        p.CHParam0.nChannel = 0;
        p.CHParam1.nChannel = 1;
        (p.nSampleSignal, p.nSampleRange, p.nSampleMode, p.nSampsPerChan) = (signal, USB5631_AI_SAMPRANGE_N10_P10V, mode, samps);
        return p;
    }

    /// <summary>
    /// Same as UsbAiTask for the Ethernet card, but with the 0 to 10 V range.
    /// </summary>
    USB5631E_AI_PARAM EthAiTask(uint signal, uint mode, uint samps)
    {
        var p = new USB5631E_AI_PARAM();
        USB5631E_AI_ResetParam(eth, ref p);
        p.nSampChanCount = 2;
        p.CHParam0.nChannel = 0;
        p.CHParam1.nChannel = 1;
        (p.nSampleSignal, p.nSampleRange, p.nSampleMode, p.nSampsPerChan) = (signal, USB5631E_AI_SAMPRANGE_0_P10V, mode, samps);
        return p;
    }

    [Fact]
    public void AnalogInputAcquisition()
    {
        var p = UsbAiTask(USB5631_AI_SAMPSIGNAL_2D5V, USB5631_AI_SAMPMODE_FINITE, 3);
        var s = new USB5631_AI_STATUS();
        uint read = 0, avail = 0;
        // Room for 2 samples on each of 2 channels; codes holds 1 sample per channel.
        var volts = new double[4];
        var codes = new ushort[2];
        Assert.True(USB5631_AI_InitTask(usb, ref p, IntPtr.Zero));
        Assert.True(USB5631_AI_StartTask(usb));
        // The finite task is done once its 3 samples per channel are in, within the 1 s timeout.
        Assert.True(USB5631_AI_WaitUntilTaskDone(usb, 1));
        Assert.True(USB5631_AI_ReadAnalog(usb, volts, 2, ref read, ref avail, 1));
        // Reading 2 of the 3 samples per channel leaves 1 available.
        Assert.Equal((2u, 1u), (read, avail));
        Assert.All(volts, v => Assert.Equal(2.5, v));
        Assert.True(USB5631_AI_ReadBinary(usb, codes, 1, ref read, ref avail, 1));
        // 2.5 V on the ±10 V range gives (2.5 + 10) / 20 × 65536 = 40960.
        Assert.Equal(new ushort[] { 40960, 40960 }, codes);
        Assert.True(USB5631_AI_GetStatus(usb, ref s));
        // All 3 samples were acquired, and none remain after the binary read took the last one.
        Assert.Equal((1u, 1u, 0u, 3L), (s.bTaskDone, s.bTriggered, s.nAvailSampsPerChan, s.nSampsPerChanAcquired));
        // With nothing left and a zero timeout, the read fails and reports 0 read.
        Assert.False(USB5631_AI_ReadAnalog(usb, volts, 1, ref read, ref avail, 0));
        Assert.Equal(0u, read);
        Assert.True(USB5631_AI_StopTask(usb));
        Assert.True(USB5631_AI_ReleaseTask(usb));

        // The Ethernet card's task waits for a software trigger and delivers nothing before it.
        var e = EthAiTask(USB5631E_AI_SAMPSIGNAL_5V, USB5631E_AI_SAMPMODE_CONTINUOUS, 0);
        // Continuous mode with samps 0. The digital trigger enable is what holds the data back
        // until SendSoftTrig.
        e.bDTriggerEn = 1;
        var es = new USB5631E_AI_STATUS();
        Assert.True(USB5631E_AI_InitTask(eth, ref e, IntPtr.Zero));
        Assert.True(USB5631E_AI_GetStatus(eth, ref es));
        // Reading the start counter first makes the later check depend only on this test's one
        // StartTask.
        uint starts = es.nStartTaskCnt;
        Assert.True(USB5631E_AI_StartTask(eth));
        // Before the trigger, a 10 ms read times out with nothing read.
        Assert.False(USB5631E_AI_ReadAnalog(eth, volts, 2, ref read, ref avail, 0.01));
        Assert.Equal(0u, read);
        Assert.True(USB5631E_AI_SendSoftTrig(eth));
        Assert.True(USB5631E_AI_ReadAnalog(eth, volts, 2, ref read, ref avail, 1));
        Assert.All(volts, v => Assert.Equal(5.0, v));
        Assert.True(USB5631E_AI_ReadBinary(eth, codes, 1, ref read, ref avail, 1));
        // 5 V on the 0 to 10 V range gives 5 / 10 × 65536 = 32768.
        Assert.Equal(new ushort[] { 32768, 32768 }, codes);
        // The continuous task is not done, so a short wait times out.
        Assert.False(USB5631E_AI_WaitUntilTaskDone(eth, 0.01));
        Assert.True(USB5631E_AI_GetStatus(eth, ref es));
        // 3 samples per channel were acquired: 2 from the analog read plus 1 from the binary read.
        Assert.Equal((0u, 1u, starts + 1, 3L), (es.bTaskDone, es.bTriggered, es.nStartTaskCnt, es.nSampsPerChanAcquired));
        Assert.True(USB5631E_AI_StopTask(eth));
        Assert.True(USB5631E_AI_ReleaseTask(eth));
    }

    [Fact]
    public void AnalogInputInfoAndScaling()
    {
        var m = new USB5631_AI_MAIN_INFO();
        var r = new USB5631_AI_VOLT_RANGE_INFO();
        var g = new USB5631_AI_VOLT_GAIN_INFO();
        var rate = new USB5631_AI_SAMP_RATE_INFO();
        Assert.True(USB5631_AI_GetMainInfo(usb, ref m));
        Assert.Equal((32u, 5u, 4u), (m.nChannelCount, m.nSampRangeCount, m.nSampGainCount));
        Assert.True(USB5631_AI_GetVoltRangeInfo(usb, 1, USB5631_AI_SAMPRANGE_N5_P5V, ref r));
        // The ±5 V range spans 10 V over 65536 codes, so each code is 10/65536 V and the top code
        // is 65535.
        Assert.Equal((5.0, -5.0, 10.0 / 65536, 65535), (r.fMaxVolt, r.fMinVolt, r.fCodeWidth, r.nMaxCode));
        Assert.True(USB5631_AI_GetVoltGainInfo(usb, 1, USB5631_AI_SAMPGAIN_4MULT, ref g));
        Assert.Equal(4.0, g.fAmpFactor);
        Assert.True(USB5631_AI_GetRateInfo(usb, ref rate));
        Assert.True(rate.fMaxRate > rate.fMinRate && rate.fMinRate > 0);
        double[] volts = { -5, 0, 2.5, 9 }, back = new double[4];
        ushort[] codes = new ushort[4];
        uint scaled = 0;
        Assert.True(USB5631_AI_ScaleVoltToBin(ref r, codes, volts, 4, ref scaled));
        // Code = (v − min) / width. So −5 → 0, 0 → 32768, and 2.5 → 7.5 × 6553.6 = 49152. 9 V lies
        // above the 5 V maximum and is clamped to 65535.
        Assert.Equal(new ushort[] { 0, 32768, 49152, 65535 }, codes);
        // Passing codes[0] by reference hands the call the start of the array, and it converts 3
        // codes from there. The clamped fourth code is left out, and scaled reports 3.
        Assert.True(USB5631_AI_ScaleBinToVolt(ref r, back, ref codes[0], 3, ref scaled));
        Assert.Equal((3u, -5.0, 0.0, 2.5), (scaled, back[0], back[1], back[2]));

        var er = new USB5631E_AI_VOLT_RANGE_INFO();
        var eg = new USB5631E_AI_VOLT_GAIN_INFO();
        var em = new USB5631E_AI_MAIN_INFO();
        Assert.True(USB5631E_AI_GetMainInfo(eth, ref em));
        Assert.Equal(32u, em.nChannelCount);
        Assert.True(USB5631E_AI_GetVoltRangeInfo(eth, 0, USB5631E_AI_SAMPRANGE_0_P5V, ref er));
        Assert.Equal((5.0, 0.0, USB5631E_AI_POLAR_UNIPOLAR), (er.fMaxVolt, er.fMinVolt, (int)er.nPolarity));
        Assert.True(USB5631E_AI_GetVoltGainInfo(eth, 0, USB5631E_AI_SAMPGAIN_8MULT, ref eg));
        // The Ethernet scaling takes the gain as a pointer, so eg is copied into unmanaged memory
        // first. A zero pointer, used further down, means no gain.
        IntPtr gain = Marshal.AllocHGlobal(Marshal.SizeOf(eg));
        Marshal.StructureToPtr(eg, gain, false);
        double[] small = { 0.25, 0.5 };
        Assert.True(USB5631E_AI_ScaleVoltToBin(ref er, gain, codes, small, 2, ref scaled));
        // With the 8× gain, 0.25 V is 2 V at the converter: 2 / 5 × 65536 = 26214.4 → 26214.
        // Likewise 0.5 V → 4 V → 52428.8 → 52429, so results round to the nearest code.
        Assert.Equal(new ushort[] { 26214, 52429 }, codes[..2]);
        Assert.True(USB5631E_AI_ScaleBinToVolt(ref er, gain, back, ref codes[0], 2, ref scaled));
        Assert.Equal(0.25, back[0], 4);
        // Without the gain, the same code converts to 26214 × 5 / 65536 ≈ 2.0 V, eight times the
        // input.
        Assert.True(USB5631E_AI_ScaleBinToVolt(ref er, IntPtr.Zero, back, ref codes[0], 2, ref scaled));
        Assert.Equal(2.0, back[0], 4);
        Marshal.FreeHGlobal(gain);
    }

    [Fact]
    public void AnalogInputParameterSets()
    {
        var p = UsbAiTask(USB5631_AI_SAMPSIGNAL_AO1, USB5631_AI_SAMPMODE_FINITE, 100);
        // A non-default trigger level, delay and channel-31 gain make the saved set differ from
        // the defaults.
        p.fTriggerLevel = 1.5f;
        p.nDelaySamps = 7;
        p.CHParam31.nSampleGain = USB5631_AI_SAMPGAIN_2MULT;
        Assert.True(USB5631_AI_VerifyParam(usb, ref p));
        Assert.True(USB5631_AI_SaveParam(usb, ref p));
        var loaded = new USB5631_AI_PARAM();
        Assert.True(USB5631_AI_LoadParam(usb, ref loaded));
        Assert.Equal(p, loaded);
        Assert.True(USB5631_AI_ResetParam(usb, ref loaded));
        Assert.True(USB5631_AI_VerifyParam(usb, ref loaded));
        // The reset defaults also pass verification and differ from the saved set, so the earlier
        // Equal did not pass by chance.
        Assert.NotEqual(p, loaded);

        var e = EthAiTask(USB5631E_AI_SAMPSIGNAL_0V, USB5631E_AI_SAMPMODE_ONE_DEMAND, 1);
        // The Ethernet set holds its trigger level as a double, where the USB set takes a float.
        e.fTriggerLevel = -2.25;
        e.nTriggerSens = 3;
        Assert.True(USB5631E_AI_VerifyParam(eth, ref e));
        Assert.True(USB5631E_AI_SaveParam(eth, ref e));
        var eLoaded = new USB5631E_AI_PARAM();
        Assert.True(USB5631E_AI_LoadParam(eth, ref eLoaded));
        Assert.Equal(e, eLoaded);
        Assert.True(USB5631E_AI_ResetParam(eth, ref eLoaded));
        Assert.NotEqual(e, eLoaded);
    }

    [Fact]
    public void AnalogOutput()
    {
        var p = new USB5631_AO_PARAM();
        var s = new USB5631_AO_STATUS();
        uint written = 0, avail = 0;
        double[] now = new double[2];
        ushort[] codes = new ushort[2];
        USB5631_AO_ResetParam(usb, ref p);
        // In one-demand mode each write updates the outputs without StartTask.
        p.nSampleMode = USB5631_AO_SAMPMODE_ONE_DEMAND;
        Assert.True(USB5631_AO_InitTask(usb, ref p, IntPtr.Zero));
        // The values are interleaved by sample: channel 0 gets 1 then 3, and channel 1 gets −2
        // then −4. The readback shows each channel's last value.
        Assert.True(USB5631_AO_WriteAnalog(usb, new[] { 1.0, -2.0, 3.0, -4.0 }, 2, ref written, ref avail, 1));
        Assert.Equal(2u, written);
        Assert.True(USB5631_AO_ReadbackAnalog(usb, now));
        Assert.Equal(3.0, now[0], 3);
        Assert.Equal(-4.0, now[1], 3);
        Assert.True(USB5631_AO_ReleaseTask(usb));

        // A finite task with a trigger puts out its last samples once started and triggered.
        p.nSampleMode = USB5631_AO_SAMPMODE_FINITE;
        p.nSampsPerChan = 2;
        p.bDTriggerEn = 1;
        p.CHParam0.nSampleRange = USB5631_AO_SAMPRANGE_0_P10V;
        Assert.True(USB5631_AO_InitTask(usb, ref p, IntPtr.Zero));
        // Codes are interleaved the same way, so the last sample sets channel 0 to 32768 and
        // channel 1 to 65535.
        Assert.True(USB5631_AO_WriteBinary(usb, new ushort[] { 100, 200, 32768, 65535 }, 2, ref written, ref avail, 1));
        Assert.True(USB5631_AO_StartTask(usb));
        // Until the soft trigger the task is not done, and channel 0 still holds the 3.0 V left by
        // the one-demand task.
        Assert.False(USB5631_AO_WaitUntilTaskDone(usb, 0.01));
        Assert.True(USB5631_AO_ReadbackAnalog(usb, now));
        Assert.Equal(3.0, now[0], 3);
        Assert.True(USB5631_AO_SendSoftTrig(usb));
        Assert.True(USB5631_AO_WaitUntilTaskDone(usb, 1));
        Assert.True(USB5631_AO_ReadbackBinary(usb, codes));
        Assert.Equal(new ushort[] { 32768, 65535 }, codes);
        Assert.True(USB5631_AO_ReadbackAnalog(usb, now));
        // 32768 on channel 0's 0 to 10 V range is 32768 / 65536 × 10 = 5.0 V.
        Assert.Equal(5.0, now[0], 6);
        Assert.True(USB5631_AO_GetStatus(usb, ref s));
        Assert.Equal((1u, 1u, 2ul), (s.bTaskDone, s.bTriggered, s.nSampsPerChanAcquired));
        Assert.True(USB5631_AO_StopTask(usb));
        Assert.True(USB5631_AO_ReleaseTask(usb));

        var e = new USB5631E_AO_PARAM();
        var es = new USB5631E_AO_STATUS();
        USB5631E_AO_ResetParam(eth, ref e);
        // Only channel 1 is enabled, so each written value is one sample for it alone, and
        // readback index 1 is that channel.
        e.CHParam0.bChannelEn = 0;
        e.CHParam1.nSampleRange = USB5631E_AO_SAMPRANGE_N2D5_P2D5V;
        e.nSampleMode = USB5631E_AO_SAMPMODE_CONTINUOUS;
        Assert.True(USB5631E_AO_InitTask(eth, ref e, IntPtr.Zero));
        Assert.True(USB5631E_AO_StartTask(eth));
        Assert.True(USB5631E_AO_WriteAnalog(eth, new[] { 1.0, 2.0, 4.0 }, 3, ref written, ref avail, 1));
        Assert.True(USB5631E_AO_ReadbackAnalog(eth, now));
        // The last value, 4.0 V, is above the ±2.5 V range, and the readback shows it held at 2.5
        // V.
        Assert.Equal(2.5, now[1], 3);
        Assert.True(USB5631E_AO_WriteBinary(eth, new ushort[] { 0 }, 1, ref written, ref avail, 1));
        Assert.True(USB5631E_AO_ReadbackBinary(eth, codes));
        Assert.Equal(0, codes[1]);
        Assert.True(USB5631E_AO_SendSoftTrig(eth));
        Assert.True(USB5631E_AO_GetStatus(eth, ref es));
        // The continuous task is not done and counts 4 samples per channel: 3 analog plus 1
        // binary.
        Assert.Equal((0u, 4ul), (es.bTaskDone, es.nSampsPerChanAcquired));
        Assert.True(USB5631E_AO_StopTask(eth));
        Assert.True(USB5631E_AO_ReleaseTask(eth));
    }

    [Fact]
    public void AnalogOutputInfoAndScaling()
    {
        var m = new USB5631_AO_MAIN_INFO();
        var r = new USB5631_AO_VOLT_RANGE_INFO();
        var rate = new USB5631_AO_SAMP_RATE_INFO();
        double[] volts = { -2.5, 2.5, 8 }, back = new double[3];
        ushort[] codes = new ushort[3];
        uint scaled = 0;
        Assert.True(USB5631_AO_GetMainInfo(usb, ref m));
        Assert.Equal((2u, 6u), (m.nChannelCount, m.nSampRangeCount));
        Assert.True(USB5631_AO_GetRateInfo(usb, ref rate));
        Assert.True(rate.fMaxRate > rate.fMinRate);
        Assert.True(USB5631_AO_GetVoltRangeInfo(usb, 1, USB5631_AO_SAMPRANGE_N2D5_P7D5V, ref r));
        Assert.Equal((7.5, -2.5), (r.fMaxVolt, r.fMinVolt));
        Assert.True(USB5631_AO_ScaleVoltToBin(ref r, codes, volts, 3, ref scaled));
        // On −2.5 to 7.5 V, code = (v + 2.5) / 10 × 65536. So −2.5 → 0 and 2.5 → 32768, while 8 V
        // is above the range and clamped to 65535.
        Assert.Equal(new ushort[] { 0, 32768, 65535 }, codes);
        // The inverse takes signed shorts, so code 32768 is passed as its 16-bit pattern through
        // unchecked, and it still converts to 2.5 V.
        Assert.True(USB5631_AO_ScaleBinToVolt(ref r, back, new short[] { 0, unchecked((short)32768) }, 2, ref scaled));
        Assert.Equal((2u, -2.5, 2.5), (scaled, back[0], back[1]));

        var em = new USB5631E_AO_MAIN_INFO();
        var er = new USB5631E_AO_VOLT_RANGE_INFO();
        var erate = new USB5631E_AO_SAMP_RATE_INFO();
        Assert.True(USB5631E_AO_GetMainInfo(eth, ref em));
        Assert.Equal(6u, em.nSampRangeCount);
        Assert.True(USB5631E_AO_GetRateInfo(eth, ref erate));
        // Both cards report the same maximum output rate.
        Assert.Equal(rate.fMaxRate, erate.fMaxRate);
        Assert.True(USB5631E_AO_GetVoltRangeInfo(eth, 0, USB5631E_AO_SAMPRANGE_0_P5V, ref er));
        Assert.True(USB5631E_AO_ScaleVoltToBin(ref er, codes, new[] { 1.25, 6.0 }, 2, ref scaled));
        // On 0 to 5 V, 1.25 / 5 × 65536 = 16384. 6 V is above the range and clamps to 65535.
        Assert.Equal(new ushort[] { 16384, 65535 }, codes[..2]);
        Assert.True(USB5631E_AO_ScaleBinToVolt(ref er, back, new short[] { 16384 }, 1, ref scaled));
        Assert.Equal(1.25, back[0]);
    }

    [Fact]
    public void AnalogOutputParameterSets()
    {
        var p = new USB5631_AO_PARAM();
        Assert.True(USB5631_AO_ResetParam(usb, ref p));
        Assert.True(USB5631_AO_VerifyParam(usb, ref p));
        p.CHParam1.nSampleRange = USB5631_AO_SAMPRANGE_0_P5V;
        p.fTriggerLevel = 0.75f;
        // Even a reserved field set after verification comes back from LoadParam, since Equal
        // compares every field.
        p.nReserved5 = 11;
        Assert.True(USB5631_AO_SaveParam(usb, ref p));
        var loaded = new USB5631_AO_PARAM();
        Assert.True(USB5631_AO_LoadParam(usb, ref loaded));
        Assert.Equal(p, loaded);

        var e = new USB5631E_AO_PARAM();
        Assert.True(USB5631E_AO_ResetParam(eth, ref e));
        e.nSampleMode = USB5631E_AO_SAMPMODE_ONE_HWTIMED;
        e.fTriggerLevel = 3.125;
        e.nDelaySamps = 9;
        Assert.True(USB5631E_AO_VerifyParam(eth, ref e));
        Assert.True(USB5631E_AO_SaveParam(eth, ref e));
        var eLoaded = new USB5631E_AO_PARAM();
        Assert.True(USB5631E_AO_LoadParam(eth, ref eLoaded));
        Assert.Equal(e, eLoaded);
    }

    [Fact]
    public void Counters()
    {
        uint count = 0;
        // Counter 0 gets a rising-edge gate mode and start value 100. Counter 1 keeps default
        // fields except start value 7.
        var c0 = new USB5631_CTR_PARAM { nGateMode = USB5631_CTR_GATEMODE_RISING_1, nInitValue = 100 };
        var c1 = new USB5631_CTR_PARAM { nInitValue = 7 };
        Assert.True(USB5631_CTR_InitTask(usb, 0, ref c0) && USB5631_CTR_InitTask(usb, 1, ref c1));
        Assert.True(USB5631_CTR_StartTask(usb, 0) && USB5631_CTR_StartTask(usb, 1));
        Assert.True(USB5631_CTR_ReadCounter(usb, 0, ref count));
        // Right after start, each counter reads its initial value.
        Assert.Equal(100u, count);
        Assert.True(USB5631_CTR_ReadCounter(usb, 1, ref count));
        Assert.Equal(7u, count);
        Assert.True(USB5631_CTR_StopTask(usb, 0) && USB5631_CTR_ReleaseTask(usb, 0));
        // A released counter can no longer be read, and counter index 2 is refused.
        Assert.False(USB5631_CTR_ReadCounter(usb, 0, ref count));
        Assert.False(USB5631_CTR_ReadCounter(usb, 2, ref count));

        var e = new USB5631E_CTR_PARAM { nInitValue = 65000 };
        Assert.True(USB5631E_CTR_InitTask(eth, 1, ref e));
        Assert.True(USB5631E_CTR_StartTask(eth, 1));
        Assert.True(USB5631E_CTR_ReadCounter(eth, 1, ref count));
        Assert.Equal(65000u, count);
        // Counter 0 of the Ethernet card has no task in this test, and its read fails.
        Assert.False(USB5631E_CTR_ReadCounter(eth, 0, ref count));
        Assert.True(USB5631E_CTR_StopTask(eth, 1) && USB5631E_CTR_ReleaseTask(eth, 1));
    }

    [Fact]
    public void UsbAnalogOutputCalibration()
    {
        byte[] offsets = { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12 }, gains = new byte[12], back = new byte[12], backGains = new byte[12];
        // Every gain byte starts at 0x80, so the bytes the gain call changes stand out.
        Array.Fill(gains, (byte)0x80);
        Assert.True(USB5631_AO_EnableCal(usb, true));
        Assert.True(USB5631_AO_WriteCalData(usb, 1, offsets, gains, 6));
        var p = new USB5631_AO_PARAM();
        USB5631_AO_ResetParam(usb, ref p);
        p.CHParam1.nSampleRange = USB5631_AO_SAMPRANGE_N5_P5V;
        Assert.True(USB5631_AO_InitTask(usb, ref p, IntPtr.Zero));
        // With channel 1 on the ±5 V range, the readback shows offset 0x1234 stored low byte first
        // in bytes 4 and 5. The other ten bytes keep what WriteCalData wrote.
        Assert.True(USB5631_AO_SetCalOffset(usb, 1, 0x1234));
        Assert.True(USB5631_AO_SetCalGain(usb, 1, 0xBEEF));
        Assert.True(USB5631_AO_ReadCalData(usb, 1, back, backGains, 6));
        Assert.Equal(new byte[] { 1, 2, 3, 4, 0x34, 0x12, 7, 8, 9, 10, 11, 12 }, back);
        // The gain 0xBEEF lands the same way in gain bytes 4 and 5, while byte 6 keeps 0x80.
        Assert.Equal((0xEF, 0xBE, 0x80), (backGains[4], backGains[5], backGains[6]));
        Assert.True(USB5631_AO_ReleaseTask(usb));
        // Calibration is switched off again before the test ends.
        Assert.True(USB5631_AO_EnableCal(usb, false));
    }

    [Fact]
    public void UsbIdentity()
    {
        uint phys = 9, lgc = 9, pid = 0, dll = 0, driver = 0, firmware = 0, serial = 0;
        Assert.True(USB5631_DEV_SetPhysIdx(usb, 5));
        Assert.True(USB5631_DEV_GetPhysIdx(usb, ref phys));
        // Opening by physical index 5 then reaches the single card, which still sits at logical
        // index 0.
        Assert.Equal(5u, phys);
        IntPtr byPhys = USB5631_DEV_Create(5, true);
        Assert.True(USB5631_DEV_GetCurrentIdx(byPhys, ref lgc, ref phys));
        Assert.Equal((0u, 5u), (lgc, phys));
        // Puts the physical index back to 0 before the second handle is released.
        Assert.True(USB5631_DEV_SetPhysIdx(usb, 0));
        USB5631_DEV_Release(byPhys);

        Assert.True(USB5631_DEV_SetUserPID(usb, 0x5A5A));
        Assert.True(USB5631_DEV_GetUserPID(usb, ref pid));
        Assert.Equal(0x5A5Au, pid);
        Assert.True(USB5631_DEV_GetVersion(usb, ref dll, ref driver, ref firmware));
        // Version and serial numbers are only checked to be non-zero.
        Assert.True(dll > 0 && driver > 0 && firmware > 0);
        Assert.True(USB5631_DEV_GetSerialNum(usb, ref serial));
        Assert.NotEqual(0u, serial);
    }

    [Fact]
    public void UsbFileHelpers()
    {
        // The process id in the name keeps concurrent test runs from sharing the file.
        string path = Path.Combine(Path.GetTempPath(), "cs-file-" + Environment.ProcessId);
        // One 8-byte unmanaged buffer serves both the write and the read.
        IntPtr buf = Marshal.AllocHGlobal(8);
        try
        {
            IntPtr f = USB5631_FILE_Create(path, USB5631_FILE_OPTMODE_CREATE_ALWAYS);
            Assert.NotEqual(IntPtr.Zero, f);
            Marshal.Copy(new byte[] { 10, 20, 30, 40, 50 }, 0, buf, 5);
            Assert.Equal(5u, USB5631_FILE_Write(f, buf, 5));
            Assert.Equal(5ul, USB5631_FILE_GetLength(f));
            // Offset 1 from the start, then 1 from the current position, leaves the file at byte
            // 2.
            Assert.True(USB5631_FILE_SetOffset(f, 1, USB5631_FILE_BASEMODE_BEGIN));
            Assert.True(USB5631_FILE_SetOffset(f, 1, USB5631_FILE_BASEMODE_CURRENT));
            // Asking for 8 bytes at position 2 of a 5-byte file returns the 3 that are left: 30,
            // 40, 50.
            Assert.Equal(3u, USB5631_FILE_Read(f, buf, 8));
            var read = new byte[3];
            Marshal.Copy(buf, read, 0, 3);
            Assert.Equal(new byte[] { 30, 40, 50 }, read);
            Assert.True(USB5631_FILE_Release(f));
            // The contents on disk, read after release, are the five bytes written, unchanged by
            // the seeks and read.
            Assert.Equal(new byte[] { 10, 20, 30, 40, 50 }, File.ReadAllBytes(path));
            Assert.True(USB5631_FILE_GetDiskFreeBytes(Path.GetTempPath()) > 0);
        }
        finally
        {
            // The buffer is freed and the file deleted whether or not an assertion failed.
            Marshal.FreeHGlobal(buf);
            File.Delete(path);
        }
    }

    /// <summary>
    /// These libc calls redirect standard input to a pipe, which ties this test to platforms that
    /// have libc.
    /// </summary>
    [DllImport("libc")] static extern int pipe(int[] fds);
    [DllImport("libc")] static extern int dup(int fd);
    [DllImport("libc")] static extern int dup2(int fd, int to);
    [DllImport("libc")] static extern int close(int fd);
    [DllImport("libc")] static extern nint write(int fd, byte[] data, nint count);

    [Fact]
    public void UsbAuxCalls()
    {
        // Standard input is a pipe of the test's own while kbhit and getch look at it.
        int[] fds = new int[2];
        // saved keeps a copy of the real standard input so it can be put back afterwards.
        int saved = dup(0);
        Assert.Equal(0, pipe(fds));
        // Descriptor 0 now refers to the pipe's read end.
        dup2(fds[0], 0);
        try
        {
            Assert.False(USB5631_AUX_kbhit());
            // Two bytes go into the pipe: 'k' and 200.
            write(fds[1], new byte[] { (byte)'k', 200 }, 2);
            Assert.True(USB5631_AUX_kbhit());
            Assert.Equal((sbyte)'k', USB5631_AUX_getch());
            // getch returns a signed byte, so 200 comes back as 200 − 256 = −56.
            Assert.Equal(-56, USB5631_AUX_getch());
            // Both bytes were consumed, so no key is pending.
            Assert.False(USB5631_AUX_kbhit());
        }
        finally
        {
            // Restores the real standard input and closes all three extra descriptors, even if an
            // assertion failed.
            dup2(saved, 0);
            close(saved);
            close(fds[0]);
            close(fds[1]);
        }

        int unit = -1;
        // Capacity 8 gives room for the unit name the call writes, such as "ms".
        var name = new StringBuilder(8);
        double t0 = USB5631_USB5631_AUX_GetCPUTime(USB5631_UNIT_TYPE_MS, ref unit, name);
        var watch = Stopwatch.StartNew();
        // A delay argument of 30000 must take at least 29 ms by the Stopwatch, which leaves 1 ms
        // of timer slack.
        Assert.True(USB5631_AUX_DelayTime(30000));
        Assert.True(watch.ElapsedMilliseconds >= 29);
        double t1 = USB5631_USB5631_AUX_GetCPUTime(USB5631_UNIT_TYPE_MS, ref unit, name);
        Assert.Equal((USB5631_UNIT_TYPE_MS, "ms"), (unit, name.ToString()));
        // The CPU-time difference in milliseconds must lie between 29 and 1000.
        Assert.InRange(t1 - t0, 29, 1000);
        double auto = USB5631_USB5631_AUX_GetCPUTime(USB5631_UNIT_TYPE_AUTO, ref unit, name);
        // The auto unit is one from NS to D, and the value in it is at least 1.
        Assert.InRange(unit, USB5631_UNIT_TYPE_NS, USB5631_UNIT_TYPE_D);
        Assert.True(auto >= 1);
        // Asking again in the chosen unit must agree within 0.1 % of the auto value; unit is read
        // before the call overwrites it.
        Assert.Equal(auto, USB5631_USB5631_AUX_GetCPUTime(unit, ref unit, name), auto * 1e-3);
    }

    [Fact]
    public void IndexOrAddressOpeningNoCardGivesZero()
    {
        // With one card, logical index 1 and physical index 3 open nothing. Neither does a host
        // name, nor an address with an octet above 255.
        Assert.Equal(IntPtr.Zero, USB5631_DEV_Create(1, false));
        Assert.Equal(IntPtr.Zero, USB5631_DEV_Create(3, true));
        Assert.Equal(IntPtr.Zero, USB5631E_DEV_CreateA("localhost", 1000, 1000));
        Assert.Equal(IntPtr.Zero, USB5631E_DEV_CreateW("127.0.0.256", 1000, 1000));
    }

    [Fact]
    public void InitTaskRefusesWhatVerifyParamRefuses()
    {
        // Each change works on a copy of the struct, sets one field the card refuses and returns
        // the copy. So every case starts from the same valid task.
        var bad = new Func<USB5631_AI_PARAM, USB5631_AI_PARAM>[]
        {
            p => { p.nSampChanCount = 0; return p; },
            p => { p.nSampChanCount = 33; return p; },
            p => { p.CHParam1.nChannel = 32; return p; },
            p => { p.CHParam0.nSampleGain = 4; return p; },
            p => { p.nSampleRange = 5; return p; },
            p => { p.nSampleSignal = 6; return p; },
            p => { p.nSampleMode = 1; return p; },
            p => { p.nClockSource = 9; return p; },
            p => { p.fSampleRate = 1e9; return p; },
            p => { p.nSampsPerChan = 0; return p; },
        };
        foreach (var change in bad)
        {
            // VerifyParam and InitTask must both refuse each case.
            var p = change(UsbAiTask(USB5631_AI_SAMPSIGNAL_0V, USB5631_AI_SAMPMODE_FINITE, 10));
            Assert.False(USB5631_AI_VerifyParam(usb, ref p));
            Assert.False(USB5631_AI_InitTask(usb, ref p, IntPtr.Zero));
        }
        var e = EthAiTask(USB5631E_AI_SAMPSIGNAL_0V, USB5631E_AI_SAMPMODE_FINITE, 10);
        // Channel 40 is above the 32 channels the Ethernet card reports.
        e.CHParam1.nChannel = 40;
        Assert.False(USB5631E_AI_InitTask(eth, ref e, IntPtr.Zero));

        var ao = new USB5631_AO_PARAM();
        USB5631_AO_ResetParam(usb, ref ao);
        // A set with both AO channels disabled is refused.
        ao.CHParam0.bChannelEn = ao.CHParam1.bChannelEn = 0;
        Assert.False(USB5631_AO_VerifyParam(usb, ref ao));
        Assert.False(USB5631_AO_InitTask(usb, ref ao, IntPtr.Zero));
        var eao = new USB5631E_AO_PARAM();
        USB5631E_AO_ResetParam(eth, ref eao);
        // Range 6 is refused; the card reports six ranges.
        eao.CHParam1.nSampleRange = 6;
        Assert.False(USB5631E_AO_InitTask(eth, ref eao, IntPtr.Zero));
    }

    [Fact]
    public void DigitalInputLinesRefuseWrites()
    {
        var p = new USB5631_PORT_PARAM();
        USB5631_Port_ResetParam(usb, ref p);
        p.CHParam0.nDIODir1 = USB5631_PORT_DIR_DO;
        Assert.True(USB5631_Port_Config(usb, ref p));
        uint data = 9;
        Assert.False(USB5631_DIO_WriteLine(usb, 0, 0, 1));
        Assert.False(USB5631_DIO_WriteLine(usb, 2, 1, 1));
        Assert.False(USB5631_DIO_WriteLine(usb, 0, 8, 1));
        Assert.True(USB5631_DIO_WritePort(usb, 0, 0xFF));
        Assert.True(USB5631_DIO_ReadPort(usb, 0, ref data));
        Assert.Equal(2u, data);

        var e = new USB5631E_PORT_PARAM();
        USB5631E_Port_ResetParam(eth, ref e);
        Assert.True(USB5631E_Port_Config(eth, ref e));
        Assert.False(USB5631E_DIO_WriteLine(eth, 1, 3, 1));
        Assert.True(USB5631E_DIO_ReadLine(eth, 1, 3, ref data));
        Assert.Equal(0u, data);
    }

    [Fact]
    public void FileModesFailWhereTheyShould()
    {
        string path = Path.Combine(Path.GetTempPath(), "cs-modes-" + Environment.ProcessId);
        File.WriteAllBytes(path, new byte[] { 1, 2, 3, 4 });
        try
        {
            // CREATE_NEW refuses the existing file, OPEN_ALWAYS keeps its 4 bytes, and
            // CREATE_ALWAYS truncates it to 0.
            Assert.Equal(IntPtr.Zero, USB5631_FILE_Create(path, USB5631_FILE_OPTMODE_CREATE_NEW));
            IntPtr f = USB5631_FILE_Create(path, USB5631_FILE_OPTMODE_OPEN_ALWAYS);
            Assert.Equal(4ul, USB5631_FILE_GetLength(f));
            USB5631_FILE_Release(f);
            f = USB5631_FILE_Create(path, USB5631_FILE_OPTMODE_CREATE_ALWAYS);
            Assert.Equal(0ul, USB5631_FILE_GetLength(f));
            USB5631_FILE_Release(f);
            File.Delete(path);
            // OPEN_EXISTING fails once the file has been deleted.
            Assert.Equal(IntPtr.Zero, USB5631_FILE_Create(path, USB5631_FILE_OPTMODE_OPEN_EXISTING));
        }
        finally
        {
            // File.Delete does nothing when the file is already gone, so this cleanup works
            // whichever step failed.
            File.Delete(path);
        }
    }
}
