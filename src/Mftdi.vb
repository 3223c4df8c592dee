Option Strict Off
Option Explicit On
''' <summary>
''' Shared declarations for FTD2XX.DLL and FTChipID.DLL. A Declare binds at its first call, so a
''' missing DLL fails at that call, not at startup.
''' </summary>
Module Mftdi

    ''' <summary>
    ''' Set by Main_Renamed; Nothing until then.
    ''' </summary>
    Public fMainForm As OPPgen
    '/////////////////////////////////////////////////////////////////////
    '
    '  FTC_EEPROM.BAS - FTChipID common module to read/write eeprom inside a ft
    '
    '/////////////////////////////////////////////////////////////////////

    Public Const FT_OK As Short = 0

    ' Kein kein Fehler Error

    Public Const FT_INVALID_HANDLE As Short = 1

    ' Handle der in der Funktion An pfting einer FTDI Dll Funktion verwendet werden soll wurde niemals erfolreich mitFT_Open() angelegt

    Public Const FT_DEVICE_NOT_FOUND As Short = 2

    ' Device nicht gefunde

    Public Const FT_DEVICE_NOT_OPENED As Short = 3

    ' Device wurde nicht geöffnet.
    Public Const FT_IO_ERROR As Short = 4

    ' IO Fehler während eines Dll Funktionsaufruf aufgetreten

    Public Const FT_INSUFFICIENT_RESOURCES As Short = 5

    ' Nicht genuegend Resourcen vorhanden

    Public Const FT_INVALID_PARAMETER As Short = 6

    ' Einer des Übergabeparameter beim Funktionsaufruf ist ungültig

    Public Const FT_INVALID_BAUD_RATE As Short = 7

    ' Die Baudraten Für einen LESE Uard Übertragun kann nicfht eingestellt werden.

    Public Const FT_DEVICE_NOT_OPENED_FOR_ERASE As Short = 8

    ' Da das Device nicht mit der "Native Windows Treiber FTxxx.vxd" (Kernel mode Treiber) 
    ' geöffnet wurde ,
    ' kann die "Eraseroutine" deshalb nicht verwendet werden, 
    ' weil sie im "Native Windows" Treiber nicht existiert.
    Public Const FT_DEVICE_NOT_OPENED_FOR_WRITE As Short = 9

    ' Da das Device nicht mit der Native Windows Treiber FTxxx.vxd (Kernel mode Treiber) 
    ' geöffnet wurde ,
    ' kann deshalb in das FIFO WRITE Register des FT nicht geschrieben werden, 
    ' da dieses Register erst im
    ' "Native Windows" Treiber für den Software-Anwender zugänglich gemacht wurde.

    Public Const FT_FAILED_TO_WRITE_DEVICE As Short = 10

    ' Beim ausführen des "SetupCommand"s fehlgeschlagen ...

    Public Const FT_EEPROM_READ_FAILED As Short = 11

    ' Lesen des EEPROM's nicht möglich
    Public Const FT_EEPROM_WRITE_FAILED As Short = 12

    ' Schreiben eines Wertes in das EEPPROM fehlgeschlagen

    Public Const FT_EEPROM_ERASE_FAILED As Short = 13

    ' Fehler beim löschen der Daten aus dem EEPROM

    Public Const FT_EEPROM_NOT_PRESENT As Short = 14

    ' EEPROM nicht vorhanden

    Public Const FT_EEPROM_NOT_PROGRAMMED As Short = 15

    ' Resetvektor ist nicht wie gewünscht programmiert.

    Public Const FT_INVALID_ARGS As Short = 16

    ' Beim Aufruf einer FTxxx.DLL Funktion wurden ungültige "Übergabe Argument"e verwendet. 

    Public Const FT_OTHER_ERROR As Short = 17

    '  Dieser Errorcode wird nur bei einem internen Fehler in der FTxxx.dll Funktion 
    ' in Verbindung mit Windows NT zurückgegeben. Dieser Fehler kann zum Beispiel dann
    ' auftreten, wenn versucht wird ein Digitaler Ein/Ausgabe Pin mit einer anderen als die
    '  unter Windows NT vorgebene Wertezuweisung zu setzen ( bsp FT_GetLatency() )
    '
    ' DATA_BITS PARAMETER
    '
    Public Const FT_BITS_8 As Short = 8

    ''' <summary>
    ''' Unlike the stop-bit codes below, data-bit values are the literal bit count.
    ''' </summary>
    Public Const FT_BITS_7 As Short = 7
    ' STOP_BITS PARAMETER
    '
    Public Const FT_STOP_BITS_1 As Short = 0

    ''' <summary>
    ''' Stop-bit values are codes, not counts: 0 selects 1 stop bit, 1 selects 1.5, 2 selects 2.
    ''' </summary>
    Public Const FT_STOP_BITS_1_5 As Short = 1

    Public Const FT_STOP_BITS_2 As Short = 2
    ' PARITY PARAMETER
    '
    Public Const FT_PARITY_NONE As Short = 0

    ''' <summary>
    ''' Parity values 0 to 4 are an enumeration. OR-ing two of them gives a different code, not both
    ''' settings.
    ''' </summary>
    Public Const FT_PARITY_ODD As Short = 1

    Public Const FT_PARITY_EVEN As Short = 2

    Public Const FT_PARITY_MARK As Short = 3

    Public Const FT_PARITY_SPACE As Short = 4
    ' FLOW CONTROL PARAMETER
    '
    Public Const FT_FLOW_NONE As Short = 0

    Public Const FT_FLOW_RTS_CTS As Short = &H100S

    Public Const FT_FLOW_DTR_DSR As Short = &H200S

    Public Const FT_FLOW_XON_XOFF As Short = &H400S
    ' PURGE PARAMETER
    '
    Public Const FT_PURGE_RX As Short = 1

    ''' <summary>
    ''' Separate bits, so FT_PURGE_RX Or FT_PURGE_TX gives 3 to purge both.
    ''' </summary>
    Public Const FT_PURGE_TX As Short = 2
    ' MODEM STATUS PARAMETER
    '
    Public Const FT_MODEM_STATUS_CTS As Short = &H10S

    ''' <summary>
    ''' Single bits 16, 32, 64 and 128; test a status word with And, e.g. status And
    ''' FT_MODEM_STATUS_DSR &lt;&gt; 0.
    ''' </summary>
    Public Const FT_MODEM_STATUS_DSR As Short = &H20S

    Public Const FT_MODEM_STATUS_RI As Short = &H40S

    Public Const FT_MODEM_STATUS_DCD As Short = &H80S
    ' 
    'EVENTMASK PARAMETER
    '
    Public Const FT_EVENT_RXCHAR As Integer = 1

    ''' <summary>
    ''' Short here but Integer for FT_EVENT_RXCHAR; Or-ing the two widens to Integer 3, which fits
    ''' EventMask.
    ''' </summary>
    Public Const FT_EVENT_MODEM_STATUS As Short = 2
    Private Const WAIT_ABANDONED As Integer = &H80    'Eigentümer ist vermutlich schon ausgestiegen
    Private Const WAIT_FAILED As Integer = &HFFFFFFFF
    Private Const WAIT_OBJECT_0 As Integer = &H0
    Private Const WAIT_TIMEOUT As Integer = &H102    'Timeout interval elapsed 

    '
    ' 
    '/////////////////////////////////////////////////////////////////////
    '
    '   FTC_OPEN_LIST_MODUS   FTD2XX.INI  FT_LIST_DEVICES() Function
    '
    '/////////////////////////////////////////////////////////////////////
    '
    Public Const FT_LIST_BY_NUMBER_ONLY As Integer = &H80000000
    ''' <summary>
    ''' Single flag bits, combined with Or when calling FT_ListDevices.
    ''' </summary>
    Public Const FT_LIST_BY_INDEX As Integer = &H40000000
    Public Const FT_LIST_ALL As Integer = &H20000000
    '
    ' FT_OPEN_BY_SERIAL_NUMBER
    'PARAMETER zum öffnen eines Ports aufgrund der Seriennummer
    '
    Public Const FT_OPEN_BY_SERIAL_NUMBER As Short = 1
    '
    ' FT_OPEN_BY_DESCRIPTION PARAMETER zum beim
    ' öffnen eines Ports aufgrund der Description
    '
    Public Const FT_OPEN_BY_DESCRIPTION As Short = 2
    '

    Public Structure FTDCB
        Dim DCBlength As Integer
        ' sizeof(DCB)                     */
        Dim BaudRate As Integer
        ' Current baud rate            */
        Dim Flags As Integer
        ' fBinary ... fAbortOnError bits  */
        Dim wReserved As Short
        Dim XonLim As Short
        Dim XoffLim As Short
        Dim ByteSize As Byte
        Dim Parity As Byte
        Dim StopBits As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim wReserved1 As Short
    End Structure
    '/////////////////////////////////////////////////////////////////////
    '
    '   for the Datatype and Basic Functions of the Win32 OS
    '
    '/////////////////////////////////////////////////////////////////////

    Private Const INFINITE As Integer = 1000

    '/////////////////////////////////////////////////////////////////////
    '
    '   ft_api.bas - for eeprom programming
    '
    '/////////////////////////////////////////////////////////////////////
    '
    '   Datatyps
    '
    '   FT_PROGRAM_DATA
    '
    '/////////////////////////////////////////////////////////////////////
    '
    Declare Function FT_ListDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" _
            (ByVal arg1 As Integer, ByVal arg2 As String, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' Second declaration of the same native FT_ListDevices entry point. Here arg1 is ByRef so the
    ''' DLL can write the device count back. FT_ListDevices above passes arg1 ByVal, where it
    ''' carries an index.
    ''' </summary>
    Declare Function FT_GetNumDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" _
            (ByRef arg1 As Integer, ByVal arg2 As String, ByVal dwFlags As Integer) As Integer
    '
    Structure FT_PROGRAM_DATA
        ''' <summary>
        ''' Field order and widths set the layout that FT_EE_Program and FT_EE_Read read and write
        ''' through ByRef. Reordering, retyping, inserting or removing a field shifts every later
        ''' field the DLL sees.
        ''' </summary>
        Dim signature1 As Integer
        Dim signature2 As Integer
        Dim version As Integer ' set 0x00000002 for this structure

        ''' <summary>
        ''' Short spans -32768 to 32767, so an ID of &amp;H8000 or above is stored and read back as
        ''' a negative value. For example, &amp;H8000 is kept as -32768.
        ''' </summary>
        Dim VendorId As Short
        Dim ProductId As Short
        ''' <summary>
        ''' Manufacturer, ManufacturerId, Description and SerialNumber hold 4-byte addresses, not
        ''' strings. Whatever they point to must stay at that address for the whole native call.
        ''' </summary>
        Dim Manufacturer As Integer
        ' ptr to a moretbd null terminated string->no ptr to char 
        Dim ManufacturerId As Integer
        Dim Description As Integer
        Dim SerialNumber As Integer
        Dim MaxPower As Short
        Dim PnP As Short
        Dim SelfPowered As Short
        Dim RemoteWakeup As Short
        Dim Rev4 As Byte
        Dim IsoIn As Byte
        Dim IsoOut As Byte
        Dim PullDownEnable As Byte
        Dim SerNumEnable As Byte
        Dim USBVersionEnable As Byte
        Dim USBVersion As Short
        Dim Rev5 As Byte
        Dim IsoInA As Byte
        Dim IsoInB As Byte
        Dim IsoOutA As Byte
        Dim IsoOutB As Byte
        Dim PullDownEnable5 As Byte
        Dim SerNumEnable5 As Byte
        Dim USBVersionEnable5 As Byte
        Dim USBVersion5 As Short
        Dim AlsHighCurrent As Byte
        Dim BlsHighCurrent As Byte
        Dim IFAlsFifo As Byte
        Dim IFAlsFifoTar As Byte
        Dim IFAlsFastSer As Byte
        Dim AlsVCP As Byte
        Dim IFBlsFifo As Byte
        Dim IFBlsFifoTar As Byte
        Dim IFBlsFastSer As Byte
        Dim BlsVCP As Byte
        Dim UseExtOSC As Byte
        Dim HighDriveIOs As Byte
        Dim EndPointSize As Byte
        Dim PullDownEnableR As Byte
        Dim SerNumEnableR As Byte
        Dim InvertTXD As Byte
        Dim InvertRXD As Byte
        Dim InvertRTS As Byte
        Dim InvertCTS As Byte
        Dim InvertDTR As Byte
        Dim InvertDSR As Byte
        Dim InvertDCD As Byte
        Dim InvertRI As Byte
        Dim Cbus0 As Byte
        Dim Cbus1 As Byte
        Dim Cbus2 As Byte
        Dim Cbus3 As Byte
        Dim Cbus4 As Byte
        ''' <summary>
        ''' Last field; appending one changes the structure size passed to the DLL.
        ''' </summary>
        Dim RIsVCP As Byte
    End Structure

    '!/////////////////////////////////////////////////////////////////////
    '
    '   Original  FTD2XX.DLL FUNCTIONS 12.08.99 Initial
    '
    '/////////////////////////////////////////////////////////////////////
    '
    Declare Function FT_Open Lib "FTD2XX.DLL" Alias "FT_Open" _
            (ByVal intDeviceNumber As Short, ByRef lngHandle As Integer) As Integer
    ''' <summary>
    ''' Releases a handle obtained from FT_Open; the handle must not be used afterwards.
    ''' </summary>
    Declare Function FT_Close Lib "FTD2XX.DLL" Alias "FT_Close" _
            (ByVal lngHandle As Integer) As Integer
    '/////////////////////////////////////////////////////////////////////
    '
    '   Original  FTChipID.DLL FUNCTIONS 12.08.99 Initial
    '
    '/////////////////////////////////////////////////////////////////////
    '
    Declare Function FTID_GetNumDevices Lib "FTChipID.DLL" Alias "FTID_GetNumDevices" _
            (ByRef arg1 As Integer) As Integer
    '
    Declare Function FTID_GetDeviceSerialNumber Lib "FTChipID.DLL" Alias "FTID_GetDeviceSerialNumber" _
            (ByVal dwDeviceIndex As Integer, ByVal lpSerialBuffer As String, ByVal BufferLength As Integer) As Integer
    '
    Declare Function FTID_GetDeviceDescription Lib "FTChipID.DLL" Alias "FTID_GetDeviceDescription" _
            (ByVal dwDeviceIndex As Integer, ByVal lpDescriptionBuffer As String, ByVal BufferLength As Integer) As Integer
    '
    Declare Function FTID_GetDeviceLocationID Lib "FTChipID.DLL" Alias "FTID_GetDeviceLocationID" _
            (ByVal dwDeviceIndex As Integer, ByRef lpLocationIDBuffer As Integer) As Integer
    '
    Declare Function FTID_GetDeviceChipID Lib "FTChipID.DLL" Alias "FTID_GetDeviceChipID" _
            (ByVal dwDeviceIndex As Integer, ByRef lpChipIDBuffer As Integer) As Integer
    '
    Declare Function FTID_GetDllVersion Lib "FTChipID.DLL" Alias "FTID_GetDllVersion" _
            (ByVal lpDllBuffer As String, ByVal BufferLength As Integer) As Integer
    '
    Declare Function FTID_GetErrorCodeString Lib "FTChipID.DLL" Alias "FTID_GetErrorCodeString" _
            (ByVal lpLanguage As String, ByVal ErrorCode As Integer, ByVal lpErrorBuffer As String, ByVal BufferLength As Integer) As Integer
    '
    '/////////////////////////////////////////////////////////////////////
    '
    '   ft_api.bas for configuration with native windows driver.vxd
    '
    '/////////////////////////////////////////////////////////////////////
    '
    '   Im Einzelnen sind vorhanden:
    '
    '   FT_W32_CreateFile()
    '   FT_W32_CloseHandle
    '   FT_W32_ReadFile
    '   FT_W32_WriteFile
    '   FT_W32_GetOverlappedResult           ' OverlappedResult
    '   FT_W32_GetCommState
    '   FT_W32_SetCommState
    '

    '/////////////////////////////////////////////////////////////////////
    '
    '   Original  FTD2XX.DLL Funktions FOR.NATIVE WIN D2XX
    '                                     19.08.2001

    '/////////////////////////////////////////////////////////////////////
    '
    Declare Function FT_W32_CreateFile Lib "FTD2XX.DLL" Alias "FT_W32_CreateFile" _
            (ByVal lpszName As String, ByVal dwAccess As Integer, ByVal dwShareMode As Integer, ByRef lpSecurityAttributes As LPSECURITY_ATTRIBUTES, ByVal dwCreate As Integer _
                            , ByVal dwAttrsAndFlags As Integer, ByVal hTemplate As Integer) As Integer
    '
    Structure LPSECURITY_ATTRIBUTES
        ''' <summary>
        ''' By Win32 convention nLength carries the structure size, 12 bytes for these three Integer
        ''' fields.
        ''' </summary>
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure
    Declare Function FT_W32_CloseHandle Lib "FTD2XX.DLL" Alias "FT_W32_CloseHandle" _
            (ByVal ftHandle As Integer) As Integer
    '
    Structure lpOverlapped
        ''' <summary>
        ''' Five 4-byte fields, 20 bytes in all. Handles and pointers here and in the other
        ''' structures are Integer, so the layouts fit a 32-bit process only.
        ''' </summary>
        Dim Internal As Integer
        ' DWORD
        Dim InternalHigh As Integer
        ' DWORD
        Dim Offset As Integer
        ' DWORD
        Dim OffsetHigh As Integer
        ' DWORD
        Dim hEvent As Integer
        'HANDLE
    End Structure
    '
    Declare Function FT_W32_ReadFile Lib "FTD2XX.DLL" Alias "FT_W32_ReadFile" _
            (ByVal lngHandle As Integer, ByVal lpszBuffer As String, ByVal lngBufferSize As Integer, ByRef lngBytesReturned As Integer, ByRef lpftOverlapped As lpOverlapped) As Integer
    '

    '
    Declare Function FT_W32_WriteFile Lib "FTD2XX.DLL" Alias "FT_W32_WriteFile" _
            (ByVal lngHandle As Integer, ByVal lpszBuffer As String, ByVal lngBufferSize As Integer, ByRef lngBytesWritten As Integer, ByRef lpftOverlapped As lpOverlapped) As Integer
    '
    Declare Function FT_W32_GetOverlappedResult Lib "FTD2XX.DLL" Alias "FT_W32_GetOverlappedResult" _
            (ByVal lngHandle As Integer, ByRef lpftOverlapped As lpOverlapped, ByRef lpdwBytesTransferred As Integer, ByVal bWait As Boolean) As Integer
    '
    Declare Function FT_W32_GetCommState Lib "FTD2XX.DLL" Alias "FT_W32_GetCommState" _
            (ByVal lngHandle As Integer, ByRef lpftDCB As FTDCB) As Integer
    Declare Function FT_W32_SetCommState Lib "FTD2XX.DLL" Alias "FT_W32_SetCommState" _
            (ByVal lngHandle As Integer, ByRef lpftDCB As FTDCB) As Integer

    '
    Declare Sub Sleep Lib "kernel32" Alias "Sleep" (ByVal dwMilliseconds As Integer)

    '!/////////////////////////////////////////////////////////////////////
    '
    '   Original  ft_api.bas FUNCTIONS 12.08.99 Initial
    '
    '/////////////////////////////////////////////////////////////////////
    '

    Declare Function FT_EE_Program Lib "FTD2XX.DLL" Alias "FT_EE_Program" _
            (ByVal lngHandle As Integer, ByRef lpData As FT_PROGRAM_DATA) As Integer
    Declare Function FT_EE_Read Lib "FTD2XX.DLL" Alias "FT_EE_Read" _
            (ByVal lngHandle As Integer, ByRef lpData As FT_PROGRAM_DATA) As Integer
    ''' <summary>
    ''' Reports the user-area size in bytes; lengths passed to FT_EE_UARead and FT_EE_UAWrite should
    ''' stay within it.
    ''' </summary>
    Declare Function FT_EE_UASize Lib "FTD2XX.DLL" Alias "FT_EE_UASize" _
            (ByVal lngHandle As Integer, ByRef lpdwSize As Integer) As Integer
    '
    Declare Function FT_EE_UAWrite Lib "FTD2XX.DLL" Alias "FT_EE_UAWrite" _
            (ByVal lngHandle As Integer, ByVal pucData As String, ByVal dwDataLen As Integer) As Integer
    '
    Declare Function FT_EE_UARead Lib "FTD2XX.DLL" Alias "FT_EE_UARead" _
            (ByVal lngHandle As Integer, ByVal pucData As String, ByVal dwDataLen As Integer, ByRef lpdwBytesRead As Integer) As Integer
    '
    ' wird derzeit von 4232h nicht benötigt
    ' Eigentlich für 8532H interessant
    '
    Declare Function FT_ReadEE Lib "FTD2XX.DLL" Alias "FT_ReadEE" _
            (ByVal lngHandle As Integer, ByVal Adress As Integer, ByRef Data As Integer) As Integer
    '
    Declare Function FT_WriteEE Lib "FTD2XX.DLL" Alias "FT_WriteEE" _
            (ByVal lngHandle As Integer, ByVal Adress As Integer, ByVal Data As Integer) As Integer
    '
    Declare Function FT_EraseEE Lib "FTD2XX.DLL" Alias "FT_EraseEE" _
            (ByVal lngHandle As Integer) As Integer

    Public Sub Main_Renamed()

        ' Each call creates a new form and replaces the reference held in fMainForm.
        fMainForm = New OPPgen
        ' Show is non-modal and returns at once.
        fMainForm.Show()

    End Sub

    ''' <summary>
    ''' Single module-wide handle, so only one opened device can be tracked at a time. Any code
    ''' opening a second device overwrites it.
    ''' </summary>
    Public lngHandle As Integer
    Public hThread, hThreadID As Integer
    Public hEvent As Integer
    Public EventMask As Integer

End Module
