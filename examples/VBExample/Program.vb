' Opens the Ethernet card through the C# library, shows its identity, self-calibrates its analog
' input, writes a file and reads it back through the FILE_ calls, shows the time, waits for a key.
' Usage: mono VBExample.exe FILE [ADDRESS]   (ADDRESS defaults to 127.0.0.1)
Module Program
    ''' <summary>
    ''' Returns 2 when no file name is given, 1 when no card answers or the file cannot be created,
    ''' and 0 after a key has been read.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("Usage: VBExample.exe FILE [ADDRESS]")
            Return 2
        End If
        Dim fileName As String = args(0)
        Dim address As String = If(args.Length > 1, args(1), "127.0.0.1")
        ' A zero handle means the card could not be opened. Every later device call takes this
        ' handle until the release at the end.
        Dim hDevice As IntPtr = USB5631E.USB5631E_DEV_CreateA(address, 1000, 1000)
        If hDevice = IntPtr.Zero Then
            Console.Error.WriteLine("No Ethernet card at " & address & ".")
            Return 1
        End If

        Dim dllVer As UInteger, driverVer As UInteger, firmwareVer As UInteger, serial As UInteger
        USB5631E_DEV_GetVersion(hDevice, dllVer, driverVer, firmwareVer)
        USB5631E_DEV_GetSerialNum(hDevice, serial)
        ' The X4 format prints each version number as four upper-case hex digits, for example 258
        ' becomes 0102.
        Console.WriteLine("Card at {0}: DLL {1:X4}, driver {2:X4}, firmware {3:X4}, serial {4}", address, dllVer, driverVer, firmwareVer, serial)
        Console.WriteLine("AI self-calibration: " & If(USB5631E_AI_SelfCal(hDevice), "done", "failed"))

        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes("Hello, world")
        Dim hFile As IntPtr = USB5631E_FILE_Create(fileName, USB5631E_FILE_OPTMODE_CREATE_ALWAYS)
        If hFile = IntPtr.Zero Then
            Console.Error.WriteLine("Cannot create " & fileName & ".")
            Return 1
        End If
        Dim written As UInteger = USB5631E_FILE_Write(hFile, data, CUInt(data.Length))
        ' The read continues from the current offset, so without this rewind it would start after
        ' the twelve bytes just written.
        USB5631E_FILE_SetOffset(hFile, 0, USB5631E_FILE_BASEMODE_BEGIN)
        Dim back(63) As Byte
        ' The buffer holds 64 bytes, matching the count passed. Only the first "read" bytes are
        ' decoded, so the zero fill is never printed.
        Dim read As UInteger = USB5631E_FILE_Read(hFile, back, 64)
        Console.WriteLine("Wrote {0} bytes, read {1}: {2}", written, read, System.Text.Encoding.ASCII.GetString(back, 0, CInt(read)))
        Console.WriteLine("File length: {0} bytes", USB5631E_FILE_GetLength(hFile))
        USB5631E_FILE_Release(hFile)
        Console.WriteLine("Free disk bytes: {0}", USB5631E_FILE_GetDiskFreeBytes(fileName))

        Dim unit As Integer
        ' GetCPUTime writes the unit name into this two-character string. One-letter names such as
        ' "s" leave a trailing NUL, which the TrimEnd below removes.
        Dim unitName As String = "  "
        Dim time As Double = USB5631E_AUX_GetCPUTime(USB5631E_UNIT_TYPE_AUTO, unit, unitName)
        Console.WriteLine("CPU time: {0:F3} {1}", time, unitName.TrimEnd(ChrW(0)))

        Console.WriteLine("Press a key...")
        ' The tests show DelayTime(25000) taking at least 24 ms, so this loop checks for a key
        ' about every 10 ms.
        While Not USB5631E_AUX_kbhit()
            USB5631E_AUX_DelayTime(10000)
        End While
        Console.WriteLine("Key code: {0}", USB5631E_AUX_getch())
        USB5631E.USB5631E_DEV_Release(hDevice)
        Return 0
    End Function
End Module
