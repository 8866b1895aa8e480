' One test for each task the Visual Basic module offers a caller, against the stand-in in stubs/,
' then the error paths those tasks rest on. The device handle comes from the C# library, since the
' module has no create call.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test opens its own device handle. Adding
    ''' the process id to the file name keeps runs in separate processes apart.
    ''' </summary>
    Private ReadOnly hDevice As IntPtr = USB5631E.USB5631E_DEV_CreateA("127.0.0.1", 1000, 1000)
    Private ReadOnly path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "vb-file-" & Process.GetCurrentProcess().Id)

    Public Sub Dispose() Implements IDisposable.Dispose
        USB5631E.USB5631E_DEV_Release(hDevice)
        ' File.Delete does not throw when the file is already gone, for example after
        ' FileModesFailAndOffsetsFromTheEnd has deleted it.
        File.Delete(path)
    End Sub

    ''' <summary>
    ''' These libc calls let EthernetAuxCalls swap descriptor 0 for a pipe and restore it
    ''' afterwards.
    ''' </summary>
    Private Declare Function pipe Lib "libc" (ByVal fds As Integer()) As Integer
    Private Declare Function dup Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function dup2 Lib "libc" (ByVal fd As Integer, ByVal toFd As Integer) As Integer
    Private Declare Function close Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal data As Byte(), ByVal count As IntPtr) As IntPtr

    <Fact>
    Public Sub EthernetCalibration()
        Assert.NotEqual(IntPtr.Zero, hDevice)
        Assert.True(USB5631E_AI_SelfCal(hDevice))
        Dim ai As New USB5631E.USB5631E_AI_PARAM()
        Assert.True(USB5631E.USB5631E_AI_ResetParam(hDevice, ai))
        Assert.True(USB5631E.USB5631E_AI_InitTask(hDevice, ai, IntPtr.Zero))
        Assert.True(USB5631E.USB5631E_AI_StartTask(hDevice))
        ' Self-calibration must be refused while an AI task is running and must work again once
        ' the task is stopped.
        Assert.False(USB5631E_AI_SelfCal(hDevice))
        Assert.True(USB5631E.USB5631E_AI_StopTask(hDevice))
        Assert.True(USB5631E_AI_SelfCal(hDevice))
        USB5631E.USB5631E_AI_ReleaseTask(hDevice)

        Dim offsets As Byte() = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12}
        Dim gains As Byte() = {21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31, 32}
        Dim readOffsets(11) As Byte, readGains(11) As Byte
        Assert.True(USB5631E_AO_EnableCal(hDevice, 1))
        ' Each array holds twelve bytes, written as six two-byte slots.
        Assert.True(USB5631E_AO_WriteCalData(hDevice, 1, offsets, gains, 6))
        Dim ao As New USB5631E.USB5631E_AO_PARAM()
        USB5631E.USB5631E_AO_ResetParam(hDevice, ao)
        ao.CHParam1.nSampleRange = USB5631E.USB5631E_AO_SAMPRANGE_0_P10V
        Assert.True(USB5631E.USB5631E_AO_InitTask(hDevice, ao, IntPtr.Zero))
        Assert.True(USB5631E_AO_SetCalOffset(hDevice, 1, &H1234UI))
        Assert.True(USB5631E_AO_SetCalGain(hDevice, 1, &HABCDUI))
        ' The values set for index 1 are expected back low byte first in the second slot. &H1234
        ' replaces bytes 3 and 4 with &H34 and &H12, while all other bytes keep what WriteCalData
        ' stored.
        Assert.True(USB5631E_AO_ReadCalData(hDevice, 1, readOffsets, readGains, 6))
        Assert.Equal(New Byte() {1, 2, &H34, &H12, 5, 6, 7, 8, 9, 10, 11, 12}, readOffsets)
        Assert.Equal(New Byte() {21, 22, &HCD, &HAB, 25, 26, 27, 28, 29, 30, 31, 32}, readGains)
        ' Read with 0 instead of 1, the first offset and gain bytes must both be zero. Adding them
        ' as Integer avoids Byte overflow in the check.
        Assert.True(USB5631E_AO_ReadCalData(hDevice, 0, readOffsets, readGains, 1))
        Assert.Equal(0, CInt(readOffsets(0)) + readGains(0))
        USB5631E.USB5631E_AO_ReleaseTask(hDevice)
        Assert.True(USB5631E_AO_EnableCal(hDevice, 0))
    End Sub

    <Fact>
    Public Sub EthernetIdentity()
        Dim physIdx As UInteger, pid As UInteger, dll As UInteger, driver As UInteger, firmware As UInteger
        Dim serial As UInteger, other As UInteger
        ' The second handle, at another address, must report its own serial and still have
        ' physical index 0. This shows that both values belong to each card.
        Assert.True(USB5631E_DEV_SetPhysIdx(hDevice, 3))
        Assert.True(USB5631E_DEV_GetPhysIdx(hDevice, physIdx))
        Assert.Equal(3UI, physIdx)
        Assert.True(USB5631E_DEV_SetUserPID(hDevice, &HCAFEUI))
        Assert.True(USB5631E_DEV_GetUserPID(hDevice, pid))
        Assert.Equal(&HCAFEUI, pid)
        Assert.True(USB5631E_DEV_GetVersion(hDevice, dll, driver, firmware))
        Assert.True(dll > 0 AndAlso driver > 0 AndAlso firmware > 0)
        Assert.True(USB5631E_DEV_GetSerialNum(hDevice, serial))
        Dim second As IntPtr = USB5631E.USB5631E_DEV_CreateA("127.0.0.9", 1000, 1000)
        Assert.True(USB5631E_DEV_GetSerialNum(second, other))
        Assert.True(USB5631E_DEV_GetPhysIdx(second, physIdx))
        USB5631E.USB5631E_DEV_Release(second)
        Assert.NotEqual(serial, other)
        Assert.Equal(0UI, physIdx)
    End Sub

    <Fact>
    Public Sub EthernetFileHelpers()
        Dim data As Byte() = {11, 22, 33, 44, 55, 66, 77, 88, 99, 110, 121, 132}
        Dim hFile As IntPtr = USB5631E_FILE_Create(path, USB5631E_FILE_OPTMODE_CREATE_ALWAYS)
        Assert.NotEqual(IntPtr.Zero, hFile)
        Assert.Equal(12UI, USB5631E_FILE_Write(hFile, data, 12))
        Assert.Equal(12UL, USB5631E_FILE_GetLength(hFile))
        ' Starting at offset 2 of the 12 bytes leaves 10 to read. The last 6 of the 16 buffer
        ' bytes stay zero.
        Assert.True(USB5631E_FILE_SetOffset(hFile, 2, USB5631E_FILE_BASEMODE_BEGIN))
        Dim back(15) As Byte
        Assert.Equal(10UI, USB5631E_FILE_Read(hFile, back, 16))
        Assert.Equal(New Byte() {33, 44, 55, 66, 77, 88, 99, 110, 121, 132, 0, 0, 0, 0, 0, 0}, back)
        Assert.True(USB5631E_FILE_Release(hFile))
        ' After release, the file on disk must hold all 12 bytes written.
        Assert.Equal(data, File.ReadAllBytes(path))
        Assert.True(USB5631E_FILE_GetDiskFreeBytes(System.IO.Path.GetTempPath()) > 0)
    End Sub

    <Fact>
    Public Sub EthernetAuxCalls()
        ' Standard input is a pipe of the test's own while kbhit and getch look at it.
        Dim fds(1) As Integer
        ' dup keeps a copy of the real standard input so the Finally block can put it back. dup2
        ' then makes the pipe's read end descriptor 0.
        Dim saved As Integer = dup(0)
        Assert.Equal(0, pipe(fds))
        dup2(fds(0), 0)
        Try
            Assert.False(USB5631E_AUX_kbhit())
            ' 250 read as a signed byte is 250 - 256 = -6, which the second getch must return.
            write(fds(1), New Byte() {AscW("q"c), 250}, New IntPtr(2))
            Assert.True(USB5631E_AUX_kbhit())
            Assert.Equal(CSByte(AscW("q"c)), USB5631E_AUX_getch())
            Assert.Equal(CSByte(-6), USB5631E_AUX_getch())
            ' Once both bytes are consumed, kbhit must report nothing waiting.
            Assert.False(USB5631E_AUX_kbhit())
        Finally
            dup2(saved, 0)
            close(saved)
            close(fds(0))
            close(fds(1))
        End Try

        ' Starting at -1 proves that GetCPUTime writes the unit it used.
        Dim unit As Integer = -1
        Dim name As String = "  "
        Dim t0 As Double = USB5631E_AUX_GetCPUTime(USB5631E_UNIT_TYPE_US, unit, name)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Assert.True(USB5631E_AUX_DelayTime(25000))
        ' 24 rather than 25 allows for ElapsedMilliseconds truncating a 25000 µs delay.
        Assert.True(watch.ElapsedMilliseconds >= 24)
        Dim t1 As Double = USB5631E_AUX_GetCPUTime(USB5631E_UNIT_TYPE_US, unit, name)
        Assert.Equal(USB5631E_UNIT_TYPE_US, unit)
        Assert.Equal("us", name)
        Assert.InRange(t1 - t0, 24000.0, 1000000.0)
        ' With AUTO, the reading is expected to be at least 1 in the chosen unit. The unit also
        ' serves as an index into the list of names from "ns" to "d".
        Dim auto As Double = USB5631E_AUX_GetCPUTime(USB5631E_UNIT_TYPE_AUTO, unit, name)
        Assert.True(auto >= 1)
        Assert.Equal({"ns", "us", "ms", "s", "m", "h", "d"}(unit), name.TrimEnd(ChrW(0)))
    End Sub

    <Fact>
    Public Sub FileModesFailAndOffsetsFromTheEnd()
        File.WriteAllBytes(path, New Byte() {1, 2, 3, 4, 5, 6, 7, 8, 9})
        ' CREATE_NEW must fail because the nine-byte file already exists.
        Assert.Equal(IntPtr.Zero, USB5631E_FILE_Create(path, USB5631E_FILE_OPTMODE_CREATE_NEW))
        Dim hFile As IntPtr = USB5631E_FILE_Create(path, USB5631E_FILE_OPTMODE_OPEN_EXISTING)
        ' -3 from the end of 9 bytes gives offset 6, so the read returns 7, 8 and 9.
        Assert.True(USB5631E_FILE_SetOffset(hFile, -3, USB5631E_FILE_BASEMODE_END))
        Dim back(7) As Byte
        Assert.Equal(3UI, USB5631E_FILE_Read(hFile, back, 8))
        Assert.Equal(New Byte() {7, 8, 9, 0, 0, 0, 0, 0}, back)
        ' -20 from the end would land before the start, so it is refused.
        Assert.False(USB5631E_FILE_SetOffset(hFile, -20, USB5631E_FILE_BASEMODE_END))
        USB5631E_FILE_Release(hFile)
        File.Delete(path)
        Assert.Equal(IntPtr.Zero, USB5631E_FILE_Create(path, USB5631E_FILE_OPTMODE_OPEN_EXISTING))
        ' OPEN_EXISTING failed on the deleted file, while OPEN_ALWAYS creates it empty, with
        ' length 0.
        hFile = USB5631E_FILE_Create(path, USB5631E_FILE_OPTMODE_OPEN_ALWAYS)
        Assert.Equal(0UL, USB5631E_FILE_GetLength(hFile))
        USB5631E_FILE_Release(hFile)
    End Sub
End Class
