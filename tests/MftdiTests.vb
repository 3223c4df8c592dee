Option Strict Off
Option Explicit On
Imports Xunit

''' <summary>
''' The FTDI calls that Mftdi declares, answered by the stand-in library of stubs/ on two devices.
''' </summary>
Public Class MftdiTests

    ''' <summary>
    ''' Runs once before any test in this class and sets FTD2XX_DEVICES to two serial=description
    ''' pairs separated by ";". The tests below therefore expect a device count of 2, where index 0
    ''' and 1 are valid and index 2 is not found.
    ''' </summary>
    Shared Sub New()
        System.Environment.SetEnvironmentVariable("FTD2XX_DEVICES", "FT1A2B3C=OPP Interface;FT9Z8Y7X=OPP Interface B")
    End Sub

    ''' <summary>
    ''' The text a native call wrote into a String buffer, up to its terminating zero.
    ''' </summary>
    Private Shared Function Written(ByVal buffer As String) As String
        ' Native calls end their text with a zero character, so only the part before the first
        ' Chr(0) is kept. For example, "OPP Interface B" followed by Chr(0) and padding spaces
        ' gives "OPP Interface B".
        Return buffer.Split(Chr(0))(0)
    End Function

    <Fact>
    Public Sub CountsAndListsDevices()
        Dim count As Integer
        ' The buffer is filled to 64 spaces beforehand so the native call has room to write into
        ' it.
        Dim buffer As String = Space(64)
        Assert.Equal(FT_OK, FT_GetNumDevices(count, "", FT_LIST_BY_NUMBER_ONLY))
        Assert.Equal(2, count)
        ' Combining LIST_BY_INDEX with OPEN_BY_DESCRIPTION makes the first argument an index and
        ' asks for a description. Index 1 is the second pair, so the result is "OPP Interface B".
        Assert.Equal(FT_OK, FT_ListDevices(1, buffer, FT_LIST_BY_INDEX Or FT_OPEN_BY_DESCRIPTION))
        Assert.Equal("OPP Interface B", Written(buffer))
        Assert.Equal(FT_OK, FT_ListDevices(0, buffer, FT_LIST_BY_INDEX Or FT_OPEN_BY_SERIAL_NUMBER))
        Assert.Equal("FT1A2B3C", Written(buffer))
        ' Index 2 is one past the last of the two devices.
        Assert.Equal(FT_DEVICE_NOT_FOUND, FT_ListDevices(2, buffer, FT_LIST_BY_INDEX Or FT_OPEN_BY_SERIAL_NUMBER))
    End Sub

    <Fact>
    Public Sub OpensAndClosesADevice()
        Dim handle, second As Integer
        Assert.Equal(FT_OK, FT_Open(0, handle))
        ' A device that is already open cannot be opened a second time until its handle is closed.
        Assert.Equal(FT_DEVICE_NOT_OPENED, FT_Open(0, second))
        Assert.Equal(FT_OK, FT_Close(handle))
        ' Once a handle is closed it is no longer valid, so a second close is rejected.
        Assert.Equal(FT_INVALID_HANDLE, FT_Close(handle))
        Assert.Equal(FT_DEVICE_NOT_FOUND, FT_Open(2, second))
    End Sub

    <Fact>
    Public Sub ProgramsAndReadsEepromSettings()
        Dim handle As Integer
        Dim data, back As FT_PROGRAM_DATA
        ' The S suffix makes these literals Short, which is the type these fields take.
        data.VendorId = &H403S
        data.ProductId = &H8001S
        data.Description = 12345
        data.MaxPower = 90
        data.RIsVCP = 1
        Assert.Equal(FT_OK, FT_Open(1, handle))
        Assert.Equal(FT_OK, FT_EE_Program(handle, data))
        Assert.Equal(FT_OK, FT_EE_Read(handle, back))
        FT_Close(handle)
        Assert.Equal(data, back)
        ' As a Short, &H8001 is 32769 - 65536 = -32767. This checks that the sign survived the
        ' write and read back.
        Assert.Equal(-32767S, back.ProductId)
        Assert.Equal(FT_INVALID_HANDLE, FT_EE_Read(handle, back))
    End Sub

    <Fact>
    Public Sub WritesAndReadsTheUserArea()
        Dim handle, size, read As Integer
        Assert.Equal(FT_OK, FT_Open(0, handle))
        Assert.Equal(FT_OK, FT_EE_UASize(handle, size))
        Assert.Equal(FT_OK, FT_EE_UAWrite(handle, "OPP-07", 6))
        ' The buffer is sized from FT_EE_UASize, so a full read returns exactly size characters.
        ' Only the first 6 are compared.
        Dim buffer As String = Space(size)
        Assert.Equal(FT_OK, FT_EE_UARead(handle, buffer, size, read))
        Assert.Equal(size, read)
        Assert.Equal("OPP-07", Left(buffer, 6))
        ' A write one character longer than the user area is rejected rather than truncated.
        Assert.Equal(FT_INVALID_PARAMETER, FT_EE_UAWrite(handle, Space(size + 1), size + 1))
        FT_Close(handle)
    End Sub

    <Fact>
    Public Sub WritesReadsAndErasesEepromWords()
        Dim handle, word As Integer
        Assert.Equal(FT_OK, FT_Open(0, handle))
        Assert.Equal(FT_OK, FT_WriteEE(handle, 3, &H1234))
        Assert.Equal(FT_OK, FT_ReadEE(handle, 3, word))
        Assert.Equal(&H1234, word)
        Assert.Equal(FT_OK, FT_EraseEE(handle))
        Assert.Equal(FT_OK, FT_ReadEE(handle, 3, word))
        ' After an erase, every word reads back as &HFFFF, including the word written earlier.
        Assert.Equal(&HFFFF, word)
        ' Word address 64 is rejected as out of range.
        Assert.Equal(FT_INVALID_PARAMETER, FT_ReadEE(handle, 64, word))
        FT_Close(handle)
        Assert.Equal(FT_INVALID_HANDLE, FT_WriteEE(handle, 3, 0))
    End Sub

    <Fact>
    Public Sub ReadsChipIds()
        Dim count, location, first, second As Integer
        Dim buffer As String = Space(64)
        Assert.Equal(FT_OK, FTID_GetNumDevices(count))
        Assert.Equal(2, count)
        Assert.Equal(FT_OK, FTID_GetDeviceSerialNumber(1, buffer, Len(buffer)))
        Assert.Equal("FT9Z8Y7X", Written(buffer))
        Assert.Equal(FT_OK, FTID_GetDeviceDescription(0, buffer, Len(buffer)))
        Assert.Equal("OPP Interface", Written(buffer))
        Assert.Equal(FT_OK, FTID_GetDeviceLocationID(1, location))
        Assert.Equal(FT_OK, FTID_GetDeviceChipID(0, first))
        Assert.Equal(FT_OK, FTID_GetDeviceChipID(1, second))
        Assert.NotEqual(first, second)
        Assert.Equal(FT_OK, FTID_GetDllVersion(buffer, Len(buffer)))
        Assert.NotEqual("", Written(buffer))
        Assert.Equal(FT_OK, FTID_GetErrorCodeString("EN", FT_DEVICE_NOT_FOUND, buffer, Len(buffer)))
        Assert.Equal("Device not found", Written(buffer))
        Assert.Equal(FT_DEVICE_NOT_FOUND, FTID_GetDeviceChipID(2, first))
    End Sub

    <Fact>
    Public Sub LoopsSerialDataBackAtTheSetBaudRate()
        Dim security As LPSECURITY_ATTRIBUTES
        Dim overlapped As lpOverlapped
        Dim state As FTDCB
        Dim written, read, transferred As Integer
        ' An unknown serial number makes CreateFile return -1 instead of a handle.
        Assert.Equal(-1, FT_W32_CreateFile("FT0000", 0, 0, security, 3, FT_OPEN_BY_SERIAL_NUMBER, 0))
        Dim handle As Integer = FT_W32_CreateFile("OPP Interface B", 0, 0, security, 3, FT_OPEN_BY_DESCRIPTION, 0)
        state.BaudRate = 115200
        state.Parity = FT_PARITY_EVEN
        Assert.NotEqual(0, FT_W32_SetCommState(handle, state))
        ' The structure is reset so that the asserted values can only come from GetCommState.
        state = New FTDCB()
        Assert.NotEqual(0, FT_W32_GetCommState(handle, state))
        Assert.Equal(115200, state.BaudRate)
        Assert.Equal(FT_PARITY_EVEN, state.Parity)
        ' GetCommState fills in DCBlength with the size of the structure.
        Assert.Equal(Len(state), state.DCBlength)
        Assert.NotEqual(0, FT_W32_WriteFile(handle, "ping", 4, written, overlapped))
        Assert.Equal(4, written)
        ' The stopwatch confirms that Sleep waited at least 50 ms before the looped-back data is
        ' read.
        Dim clock As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        Sleep(50)
        Assert.True(clock.ElapsedMilliseconds >= 50)
        Dim buffer As String = Space(16)
        Assert.NotEqual(0, FT_W32_ReadFile(handle, buffer, 16, read, overlapped))
        ' With the wait flag True, this reports the 4 bytes that were written.
        Assert.NotEqual(0, FT_W32_GetOverlappedResult(handle, overlapped, transferred, True))
        Assert.Equal(4, transferred)
        Assert.Equal("ping", Left(buffer, read))
        Assert.NotEqual(0, FT_W32_CloseHandle(handle))
        ' After CloseHandle, a write returns 0, meaning it failed.
        Assert.Equal(0, FT_W32_WriteFile(handle, "ping", 4, written, overlapped))
    End Sub

End Class
