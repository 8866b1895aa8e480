// Sets AO0 of the USB card, acquires channels 0 and 1 with AO0's feedback as their signal, then
// prints the network settings of the Ethernet card.
// Usage: CSharpExample VOLTS [ADDRESS]   (ADDRESS defaults to 127.0.0.1)
using System;
using System.Globalization;
using Sys;

// Drives analog output 0 of the USB card to the voltage given on the command line. It then reads
// four samples from each of analog inputs 0 and 1, with AO0's feedback as their sample signal.
// Last, it prints the network settings of the Ethernet card at the given address. The voltage is
// parsed with the invariant culture, so "2.5" parses the same in every locale. A missing card or a
// failed acquisition prints to standard error and returns 1.
double volts = double.Parse(args.Length > 0 ? args[0] : "0", CultureInfo.InvariantCulture);
string address = args.Length > 1 ? args[1] : "127.0.0.1";

// The false flag selects logical numbering (true opens by physical index), so this opens logical
// card 0.
IntPtr usb = USB5631.USB5631_DEV_Create(0, false);
if (usb == IntPtr.Zero)
{
    Console.Error.WriteLine("No USB card found.");
    return 1;
}

var ao = new USB5631.USB5631_AO_PARAM();
USB5631.USB5631_AO_ResetParam(usb, ref ao);
// Disabling channel 1 leaves AO0 as the only enabled channel, so the single value written below
// goes to AO0.
ao.CHParam1.bChannelEn = 0;
ao.nSampleMode = USB5631.USB5631_AO_SAMPMODE_ONE_DEMAND;
uint written = 0, avail = 0;
USB5631.USB5631_AO_InitTask(usb, ref ao, IntPtr.Zero);
USB5631.USB5631_AO_WriteAnalog(usb, new[] { volts }, 1, ref written, ref avail, 1);

const uint samples = 4;
var ai = new USB5631.USB5631_AI_PARAM();
USB5631.USB5631_AI_ResetParam(usb, ref ai);
ai.nSampChanCount = 2;
ai.CHParam0.nChannel = 0;
ai.CHParam1.nChannel = 1;
ai.nSampleSignal = USB5631.USB5631_AI_SAMPSIGNAL_AO0;
ai.nSampleMode = USB5631.USB5631_AI_SAMPMODE_FINITE;
ai.nSampsPerChan = samples;
// Two channels times 4 samples each gives 8 values.
var data = new double[2 * samples];
uint read = 0;
// The || chain stops at the first failing call, so StartTask and ReadAnalog run only after a
// successful InitTask.
if (!USB5631.USB5631_AI_InitTask(usb, ref ai, IntPtr.Zero) || !USB5631.USB5631_AI_StartTask(usb)
    || !USB5631.USB5631_AI_ReadAnalog(usb, data, samples, ref read, ref avail, 1))
{
    Console.Error.WriteLine("Acquisition failed.");
    return 1;
}
for (int ch = 0; ch < 2; ch++)
{
    Console.Write($"AI{ch}:");
    for (uint i = 0; i < samples; i++)
        Console.Write(FormattableString.Invariant($" {data[ch * samples + i]:F4}"));
    Console.WriteLine(" V");
}
USB5631.USB5631_AI_StopTask(usb);
USB5631.USB5631_AI_ReleaseTask(usb);
USB5631.USB5631_AO_ReleaseTask(usb);
USB5631.USB5631_DEV_Release(usb);

IntPtr eth = USB5631E.USB5631E_DEV_CreateA(address, 1000, 1000);
var net = new USB5631E.DEVICE_NET_INFO_A();
// GetNetCfgA runs only when the open returned a non-zero handle.
if (eth == IntPtr.Zero || !USB5631E.USB5631E_GetNetCfgA(eth, ref net))
{
    Console.Error.WriteLine($"No Ethernet card at {address}.");
    return 1;
}
Console.WriteLine($"Ethernet card at {address}: IP {net.strIP}, mask {net.strSubnetMask}, gateway {net.strGateway}, MAC {net.strMAC}");
USB5631E.USB5631E_DEV_Release(eth);
return 0;
