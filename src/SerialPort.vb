' Wraps a Win32 serial port opened through kernel32 calls. The set methods and properties store
' settings in fields, and those settings reach the driver only when Open runs UpdateCommState, or
' when uptdatebuffers or updatetimeouts is called. Setting PortOpen to True opens the device and
' starts ReadThreadProc, which loops reading chunks into the shared m_RxBuffer under SyncLock Me
' and gathers line errors into m_Errors until m_Handle becomes -1. Callers drain that buffer with
' InputArray, InputString or getbyte, and read errors with Comerrors. The sendwait and wait
' methods instead read the handle directly one byte at a time, polling until a byte arrives, a
' millisecond deadline passes, or Engine.StopEngine is 1.
#Region "SerialPort class "

Public Class SerialPort
    Implements System.IDisposable

    ''' <summary>
    ''' Win32 handle of the open device, -1 when closed; the methods test this value rather than
    ''' PortOpen, and the read thread loops until it returns to -1.
    ''' </summary>
    Private m_Handle As Int32 = -1
    ''' <summary>
    ''' COM port number; 1 to 9 open as "COMn:", higher numbers through the "\\.\COMn" device path,
    ''' and 0 or less makes Open do nothing.
    ''' </summary>
    Private m_Port As Int32 = 1
    Private m_Parity As Byte = NONE
    Private m_DataBits As Byte = 8
    Private m_StopBits As Byte = StopbitValue.STOPBITS_1
    Private m_BaudRate As Int32 = RATE_115200
    Private m_TXBufferSize As Int32 = 5000
    ''' <summary>
    ''' m_RXBufferSize has three roles: the driver input queue size passed to SetupComm, the largest
    ''' chunk the read thread asks ReadFile for, and the cap on m_RxBuffer beyond which the oldest
    ''' bytes are dropped.
    ''' </summary>
    Private m_RXBufferSize As Int32 = 5000
    ''' <summary>
    ''' Milliseconds a single ReadFile may wait in total; it becomes ReadTotalTimeoutConstant, so it
    ''' sets how long one read call blocks when no bytes come.
    ''' </summary>
    Private m_Timeout As Int32 = 10
    ''' <summary>
    ''' Bytes gathered by the read thread and not yet taken by a caller; Nothing or empty when there
    ''' are none. Every change to it goes through SyncLock Me.
    ''' </summary>
    Private m_RxBuffer() As Byte
    Private m_EnableOnComm As Boolean = False
    Private m_RTSEnable As Boolean
    Private m_DTREnable As Boolean
    Private m_EnableHardwareFlowcontrol As Boolean = False
    Private m_EnableSoftwareFlowcontrol As Boolean = False
    ''' <summary>
    ''' Accumulated ER_ bits, ORed in by the read thread and handed back and reset by Comerrors.
    ''' </summary>
    Private m_Errors As Int32 = 0
    ''' <summary>
    ''' Used as the number of milliseconds the read thread sleeps after each pass, not as a thread
    ''' priority.
    ''' </summary>
    Private m_Priority As Int32 = 5
    Private ReadThread As System.Threading.Thread
    ''' <summary>
    ''' At 1 the read thread calls ReadFile; any other value, set through OpenMode, leaves incoming
    ''' bytes in the driver for the direct wait methods while error polling goes on.
    ''' </summary>
    Private ReadMode As Int32 = 1
    Public packetstarttics As Int32
    Public res1 As Int32
    Public sent1 As Int32

    ''' <summary>
    ''' Bits reported by Comerrors. ER_RXOVERFLOW is raised by this class when m_RxBuffer overflows;
    ''' the others are translated from the driver's CommErrorFlags, whose numbering differs.
    ''' </summary>
    Private Const ER_RXOVERFLOW As Int32 = 1
    Private Const ER_BREAK As Int32 = 2
    Private Const ER_FRAMING As Int32 = 4
    Private Const ER_OVERRUN As Int32 = 8
    Private Const ER_RXOVER As Int32 = 16
    Private Const ER_RXPARITY As Int32 = 32
    Private Const ER_TXFULL As Int32 = 64

    Private Const GENERIC_READ As Int32 = &H80000000
    Private Const GENERIC_WRITE As Int32 = &H40000000
    Private Const OPEN_EXISTING As Int32 = 3
    Private Const INVALID_HANDLE_VALUE As Int32 = -1
    Private Const PURGE_TXCLEAR As Int32 = &H4
    Private Const PURGE_RXCLEAR As Int32 = &H8

    ''' <summary>
    ''' Parity codes go straight into the DCB Parity byte, which is why Parity accepts only 0 to 4.
    ''' </summary>
    Private Const EVEN As Byte = 2
    Private Const MARK As Byte = 3
    Private Const NONE As Byte = 0
    Private Const ODD As Byte = 1
    Private Const SPACE As Byte = 4

    Private Const RATE_110 As Int32 = 110
    Private Const RATE_300 As Int32 = 300
    Private Const RATE_600 As Int32 = 600
    Private Const RATE_1200 As Int32 = 1200
    Private Const RATE_2400 As Int32 = 2400
    Private Const RATE_4800 As Int32 = 4800
    Private Const RATE_9600 As Int32 = 9600
    Private Const RATE_14400 As Int32 = 14400
    Private Const RATE_19200 As Int32 = 19200
    Private Const RATE_38400 As Int32 = 38400
    Private Const RATE_56000 As Int32 = 56000
    Private Const RATE_57600 As Int32 = 57600
    Private Const RATE_115200 As Int32 = 115200
    Private Const RATE_128000 As Int32 = 128000
    Private Const RATE_256000 As Int32 = 256000

    Private Const EV_RXCHAR As Int32 = &H1
    Private Const CTS_ON As Int32 = &H10
    Private Const DSR_ON As Int32 = &H20
    Private Const RING_ON As Int32 = &H40
    Private Const RLSD_ON As Int32 = &H80

    Private Const FBINARY As Int32 = &H1
    Private Const FPARITY As Int32 = &H2
    Private Const FOUTXCTSFLOW As Int32 = &H4
    Private Const FOUTXDSRFLOW As Int32 = &H8
    Private Const FDTRCONTROL As Int32 = &H30
    Private Const FDSRSENSITIVITY As Int32 = &H40
    Private Const FTXCONTINUEONXOFF As Int32 = &H80
    Private Const FOUTX As Int32 = &H100
    Private Const FINX As Int32 = &H200
    Private Const FERRORCHAR As Int32 = &H400
    Private Const FNULL As Int32 = &H800
    Private Const FRTSCONTROL As Int32 = &H3000
    Private Const FABORTONOERROR As Int32 = &H4000

    Private XOFF() As Byte = {19}
    Private XON() As Byte = {17}

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetCommState")> _
    Private Shared Function GetCommState(ByVal hCommDev As Int32, ByRef lpDCB As DCB) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="PurgeComm")> _
    Private Shared Function PurgeComm(ByVal hFile As Int32, ByVal dwFlags As Int32) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="SetCommState")> _
    Private Shared Function SetCommState(ByVal hCommDev As Int32, ByRef lpDCB As DCB) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="SetCommTimeouts")> _
    Private Shared Function SetCommTimeouts(ByVal hFile As Int32, ByRef lpCommTimeouts As COMMTIMEOUTS) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="SetupComm")> _
    Private Shared Function SetupComm(ByVal hFile As Int32, ByVal dwInQueue As Int32, ByVal dwOutQueue As Int32) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="EscapeCommFunction")> _
    Public Shared Function EscapeCommFunction(ByVal hFile As Int32, ByVal ifunc As Int32) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="CloseHandle")> _
    Private Shared Function CloseHandle(ByVal hObject As Int32) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="CreateFile")> _
    Private Shared Function CreateFile(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As Int32, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As Int32) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="ReadFile")> _
    Private Shared Function ReadFile(ByVal hFile As Int32, ByVal Buffer() As Byte, ByVal nNumberOfBytesToRead As Int32, ByRef NumberOfBytesRead As Int32, ByRef Overlapped As OVERLAPPED) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="WriteFile")> _
    Private Shared Function WriteFile(ByVal hFile As Int32, ByVal Buffer() As Byte, ByVal nNumberOfBytesToWrite As Int32, ByRef NumberOfBytesWritten As Int32, ByRef Overlapped As OVERLAPPED) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetCommModemStatus")> _
    Public Shared Function GetCommModemStatus(ByVal hFile As Int32, ByRef ifunc As Int32) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="ClearCommError")> _
    Private Shared Function ClearCommError(ByVal hFile As Int32, ByRef lpErrors As Int32, ByRef lpStat As COMSTAT) As Int32
    End Function


    ''' <summary>
    ''' Five Int32 fields packed without padding, 20 bytes, passed by reference to ReadFile and
    ''' WriteFile.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, Pack:=1)> _
            Public Structure OVERLAPPED

        Public Internal As Int32

        Public InternalHigh As Int32

        Public Offset As Int32

        Public OffsetHigh As Int32

        Public hEvent As Int32

    End Structure

    ' lpParameters for:  Connection Setting
    '-------------------------------------------------
    Private Structure DCB
        ' DCB serial device control block structure
        Public DCBlength As Int32
        ''' <summary>
        ''' BitRate holds the baud rate, and Bits holds the packed Win32 DCB flag word that SetBits
        ''' edits bit by bit.
        ''' </summary>
        Public BitRate As Int32
        Public Bits As Int32            ' Structure bits converted to int
        Public wReserved As Short
        Public XonLim As Short
        Public XoffLim As Short
        Public ByteSize As Byte
        Public Parity As Byte
        Public StopBits As Byte
        Public XonChar As Char
        Public XoffChar As Char
        Public ErrorChar As Char
        Public EofChar As Char
        Public EvtChar As Char
        Public wReserved1 As Short
    End Structure

    ''' <summary>
    ''' Field order follows the Win32 COMMTIMEOUTS layout, since the structure is passed by
    ''' reference to SetCommTimeouts.
    ''' </summary>
    Private Structure COMMTIMEOUTS
        '' for serial timeouts
        Public ReadIntervalTimeout As Int32
        Public ReadTotalTimeoutMultiplier As Int32
        Public ReadTotalTimeoutConstant As Int32
        Public WriteTotalTimeoutMultiplier As Int32
        Public WriteTotalTimeoutConstant As Int32
    End Structure

    Private Structure COMSTAT
        '' buffer count
        Public fBitFields As Int32
        ''' <summary>
        ''' ClearCommError fills these with the byte counts waiting in the driver queues; this class
        ''' does not read them.
        ''' </summary>
        Public cbInQue As Int32
        Public cbOutQue As Int32
    End Structure

    ''' <summary>
    ''' Values match the Win32 CE_ error bits returned by ClearCommError; ReadThreadProc maps each
    ''' one onto an ER_ bit.
    ''' </summary>
    Public Enum CommErrorFlags As Integer
        'error flags concerning
        RXOVER = 1
        OVERRUN = 2
        RXPARITY = 4
        FRAMING = 8
        BREAK = 16
        TXFULL = 256
    End Enum

    ''' <summary>
    ''' DCB StopBits codes: 0, 1 and 2 stand for 1, 1.5 and 2 stop bits.
    ''' </summary>
    Private Enum StopbitValue As Integer
        STOPBITS_1 = 0
        STOPBITS_15 = 1
        STOPBITS_20 = 2
    End Enum

    ''' <summary>
    ''' EscapeCommFunction codes for raising and lowering RTS and DTR.
    ''' </summary>
    Private Enum ControlLines As Integer
        SetRTS = 3
        ClearRTS = 4
        SetDTR = 5
        ClearDTR = 6
    End Enum

    ''' <summary>
    ''' Accepts only the exact rates listed; any other value, such as 250000, throws. The rate is
    ''' only stored here, and it reaches the driver the next time Open runs UpdateCommState.
    ''' </summary>
    Public Function setbaud(ByVal Value As Int32) As Integer
        If Value = SerialPort.RATE_110 _
            Or Value = SerialPort.RATE_300 _
            Or Value = SerialPort.RATE_600 _
            Or Value = SerialPort.RATE_1200 _
            Or Value = SerialPort.RATE_2400 _
            Or Value = SerialPort.RATE_4800 _
            Or Value = SerialPort.RATE_9600 _
            Or Value = SerialPort.RATE_14400 _
            Or Value = SerialPort.RATE_19200 _
            Or Value = SerialPort.RATE_38400 _
            Or Value = SerialPort.RATE_56000 _
            Or Value = SerialPort.RATE_57600 _
            Or Value = SerialPort.RATE_115200 _
            Or Value = SerialPort.RATE_128000 _
            Or Value = SerialPort.RATE_256000 Then
            m_BaudRate = Value
            Return 1
        Else
            Throw New Exception("Invalid serial port speed.")
        End If
    End Function

    ''' <summary>
    ''' Holds the line in the break state for tms milliseconds: EscapeCommFunction code 8 starts the
    ''' break and 9 ends it. If the first call throws, the method returns without sleeping or ending
    ''' the break.
    ''' </summary>
    Public Sub SendBreak(ByVal tms As Int32)
        Try
            EscapeCommFunction(m_Handle, 8)
        Catch
            Return
        End Try
        System.Threading.Thread.Sleep(tms)
        Try
            EscapeCommFunction(m_Handle, &H9S)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Takes 5 to 8; the value is stored only and applied on the next Open.
    ''' </summary>
    Public Function setDataBits(ByVal Value As Int32) As Integer
        Select Case Value
            Case 5
                m_DataBits = Value
            Case 6
                m_DataBits = Value
            Case 7
                m_DataBits = Value
            Case 8
                m_DataBits = Value
            Case Else
                Throw New Exception("Invalid number of data bits.")
        End Select
        Return 1
    End Function

    ''' <summary>
    ''' The range check runs from NONE = 0 to SPACE = 4; the value is stored only and applied on the
    ''' next Open.
    ''' </summary>
    Public Function Parity(ByVal Value As Int32) As Integer
        If Value < NONE Or Value > SPACE Then
            Throw New Exception("Invalid parity.")
        End If
        m_Parity = Value
        Return 1
    End Function

    ''' <summary>
    ''' The Single is compared exactly, so 1.5 matches but a computed value such as 1.49 throws. The
    ''' value is applied on the next Open.
    ''' </summary>
    Public Function setStopBits(ByVal Value As Single) As Integer
        Select Case Value
            Case 1
                m_StopBits = StopbitValue.STOPBITS_1
            Case 1.5
                m_StopBits = StopbitValue.STOPBITS_15
            Case 2
                m_StopBits = StopbitValue.STOPBITS_20
            Case Else
                Throw New Exception("Invalid number of stop bits.")
        End Select
        Return 1
    End Function

    ''' <summary>
    ''' Drops only the bytes the read thread has already collected; the driver's own queues are left
    ''' alone, and nothing happens while the port is closed.
    ''' </summary>
    Public Sub Purge()
        If m_Handle = -1 Then Return
        SyncLock Me
            m_RxBuffer = Nothing
        End SyncLock
    End Sub

    Public ReadOnly Property CommID() As Int32
        Get
            CommID = m_Handle
        End Get
    End Property

    Public Property CommPort() As Int32
        Get
            CommPort = m_Port
        End Get
        Set(ByVal NewPort As Int32)
            m_Port = NewPort
        End Set
    End Property

    Public Property MaxInputLen() As Int32
        Get
            MaxInputLen = m_RXBufferSize
        End Get
        Set(ByVal NewMaxLen As Int32)
            m_RXBufferSize = NewMaxLen
        End Set
    End Property

    Public Property MaxOutputLen() As Int32
        Get
            MaxOutputLen = m_TXBufferSize
        End Get
        Set(ByVal NewMaxLen As Int32)
            m_TXBufferSize = NewMaxLen
        End Set
    End Property

    ''' <summary>
    ''' Get is derived from m_Handle. Set True opens the port only when it is closed; Set False
    ''' closes it through Close, whose -1 return is what ends the read thread loop.
    ''' </summary>
    Public Property PortOpen() As Boolean
        Get
            If m_Handle = -1 Then
                PortOpen = False
            Else
                PortOpen = True
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                If m_Handle = -1 Then Open()
            Else
                If m_Handle = -1 Then Return
                m_Handle = Me.Close    ' Must only be called once (don't call Dispose())
                If m_Handle = -1 Then
                    ' Gives the read thread a moment to see m_Handle = -1 at its next loop test.
                    System.Threading.Thread.Sleep(10)
                    ReadThread = Nothing   ' Sound the end of the ReadThread
                End If
            End If
        End Set
    End Property

    Public Property Timeout() As Int32
        Get
            Timeout = m_Timeout
        End Get
        Set(ByVal newTimeout As Int32)
            ' Values below 1 become 1. With all three read timeout values at zero, ReadFile would
            ' wait until the full requested count arrived, so the read thread could block
            ' indefinitely. The new value takes effect through updatetimeouts or the next Open.
            If newTimeout < 1 Then
                m_Timeout = 1
            Else
                m_Timeout = newTimeout
            End If
        End Set
    End Property

    Public Function Comerrors() As Int32
        ' Returns the accumulated ER_ bits and resets them to zero in one atomic step, so each
        ' error is reported once; for example, a framing error plus a local overflow read back as
        ' 4 Or 1 = 5.
        Comerrors = System.Threading.Interlocked.Exchange(m_Errors, 0)
    End Function

    ''' <summary>
    ''' Takes every collected byte and empties the buffer; returns Nothing when m_RxBuffer is
    ''' Nothing.
    ''' </summary>
    Public Function InputArray() As Byte()
        If Not m_RxBuffer Is Nothing Then
            Dim RecBuff() As Byte
            ' Sized under the lock, so bytes the read thread adds meanwhile are copied too.
            SyncLock Me
                ReDim RecBuff(m_RxBuffer.Length - 1)
                m_RxBuffer.CopyTo(RecBuff, 0)
                m_RxBuffer = Nothing
            End SyncLock
            Return RecBuff
        End If
    End Function

    ''' <summary>
    ''' Returns the oldest collected byte as 0 to 255, or -1 when there is none. The remaining bytes
    ''' are shifted into a new array one shorter, so each call copies the whole buffer.
    ''' </summary>
    Public Function getbyte() As Integer
        On Error Resume Next
        If Not m_RxBuffer Is Nothing Then
            If m_RxBuffer.Length > 0 Then
                SyncLock Me
                    Dim RecBuff() As Byte
                    ReDim RecBuff(m_RxBuffer.Length - 1)
                    m_RxBuffer.CopyTo(RecBuff, 0)

                    ' With one byte left this becomes ReDim m_RxBuffer(-1), an empty array rather
                    ' than Nothing, which the Length test above then treats as no data.
                    ReDim m_RxBuffer(RecBuff.Length - 2)
                    Dim I As Integer
                    For I = 1 To RecBuff.Length - 1
                        m_RxBuffer(I - 1) = RecBuff(I)
                    Next I
                    Return RecBuff(0)
                End SyncLock
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Takes all collected bytes as InputArray does and turns each into a character with Chr, which
    ''' maps bytes through the system ANSI code page; returns "" when there is nothing.
    ''' </summary>
    Public Function InputString() As String
        On Error Resume Next
        If Not m_RxBuffer Is Nothing Then
            If m_RxBuffer.Length > 0 Then
                Dim RecBuff() As Byte
                SyncLock Me
                    ReDim RecBuff(m_RxBuffer.Length - 1)
                    m_RxBuffer.CopyTo(RecBuff, 0)
                    m_RxBuffer = Nothing
                End SyncLock

                InputString = ""
                Dim sb As New System.Text.StringBuilder
                For x As Int32 = 0 To RecBuff.Length - 1
                    sb.Append(Chr(RecBuff(x)))
                Next
                InputString = sb.ToString
                Exit Function
            End If
        End If
        Return ""
    End Function

    Public Sub New()
        m_RTSEnable = False
        m_DTREnable = False
    End Sub

    ''' <summary>
    ''' Reads and writes the same field as MaxInputLen, as txbuffer does with MaxOutputLen.
    ''' </summary>
    Public Property rxbuffer() As Int32
        Get
            rxbuffer = m_RXBufferSize
        End Get
        Set(ByVal value As Int32)
            m_RXBufferSize = value
        End Set
    End Property

    Public Property txbuffer() As Int32
        Get
            txbuffer = m_TXBufferSize
        End Get
        Set(ByVal value As Int32)
            m_TXBufferSize = value
        End Set
    End Property

    ''' <summary>
    ''' Re-sends both queue sizes to the driver of an open port, for use after changing them; does
    ''' nothing while the port is closed.
    ''' </summary>
    Public Sub uptdatebuffers()
        If m_Handle <> -1 Then
            SetupComm(m_Handle, m_RXBufferSize, m_TXBufferSize)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same values UpdateCommState sets at open: a read ends after Timeout ms in total,
    ''' and a write after 10 ms per byte plus 100 ms, for example 600 ms for 50 bytes.
    ''' </summary>
    Public Sub updatetimeouts()
        If m_Handle <> -1 Then
            Dim timeoutstructure As COMMTIMEOUTS
            timeoutstructure.ReadIntervalTimeout = 0
            timeoutstructure.ReadTotalTimeoutMultiplier = 0
            timeoutstructure.ReadTotalTimeoutConstant = Timeout
            timeoutstructure.WriteTotalTimeoutMultiplier = 10
            timeoutstructure.WriteTotalTimeoutConstant = 100
            SetCommTimeouts(m_Handle, timeoutstructure)
        End If
    End Sub

    ''' <summary>
    ''' Each character becomes one byte through Asc, the reverse of the Chr mapping in InputString;
    ''' an empty string gives a zero-length write.
    ''' </summary>
    Public Sub Output(ByVal Value As String)
        If m_Handle <> -1 Then
            Dim RecBuff(Value.Length - 1) As Byte
            Dim I As Int32
            For I = 1 To Value.Length
                RecBuff(I - 1) = Asc(Mid(Value, I, 1))
            Next I
            Output(RecBuff)
        End If
    End Sub

    ''' <summary>
    ''' Blocks until the write completes or the write timeout runs out; the count written is neither
    ''' checked nor returned.
    ''' </summary>
    Public Sub Output(ByVal Value() As Byte)
        Dim WriteCount As Int32 = 0
        Dim Overlap As New OVERLAPPED
        If m_Handle <> -1 Then
            WriteFile(m_Handle, Value, Value.Length, WriteCount, Overlap)
        End If
    End Sub

    ''' <summary>
    ''' Reports 0 when the port is closed, even if collected bytes remain in m_RxBuffer.
    ''' </summary>
    Public ReadOnly Property InBufferCount() As Int32
        Get
            If PortOpen And Not IsNothing(m_RxBuffer) Then
                Dim SerialCount As Int32
                SyncLock Me
                    SerialCount = m_RxBuffer.Length
                End SyncLock
                InBufferCount = SerialCount
            Else
                InBufferCount = 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only called from PortOpen. The order matters: the driver is configured and the control lines
    ''' are set before the read thread starts, and the thread needs m_Handle to be valid already,
    ''' since its loop ends on -1.
    ''' </summary>
    Private Function Open() As Boolean
        If m_Port > 0 Then
            If m_Handle > 0 Then Close()
            m_RxBuffer = Nothing
            ' For example, port 3 gives "COM3:" and port 12 gives "\\.\COM12".
            Dim PortName As String = "COM" & m_Port.ToString & ":"
            If m_Port > 9 Then PortName = "\\.\COM" & m_Port.ToString()
            ' Share mode 0 asks for exclusive access, and flags 0 open the handle for ordinary
            ' blocking I/O, so each ReadFile and WriteFile here waits until it completes or its
            ' timeout runs out.
            m_Handle = CreateFile(PortName, GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)

            ' test for failure
            If m_Handle <> INVALID_HANDLE_VALUE Then
                ' Set the state of the comms resource
                UpdateCommState()
                ' Lines switched on while the port was closed are raised now; lines left off keep
                ' the state the driver and UpdateCommState give them.
                If m_RTSEnable Then EscapeCommFunction(m_Handle, ControlLines.SetRTS)
                If m_DTREnable Then EscapeCommFunction(m_Handle, ControlLines.SetDTR)

                ' start the read thread
                ReadThread = New System.Threading.Thread(AddressOf ReadThreadProc)
                ReadThread.Start()

                ' clear comm errors
                Dim errs As Integer, Stat As COMSTAT
                ' Clears any error state the driver is holding so that it does not stay pending.
                ClearCommError(m_Handle, errs, Stat)
                Open = True
            Else
                Open = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Discards collected bytes, sends tstring one byte per character, then polls for a single
    ''' reply byte. Returns that byte (0 to 255), -1 if the port is closed or tDelay ms pass, and 0
    ''' if Engine.StopEngine is 1.
    ''' </summary>
    Public Function sendwaitbyte(ByVal tstring As String, ByVal tDelay As Int32) As Integer
        Dim ReadLen As Int32 = 0
        Dim ReadBuff(10) As Byte
        Dim Overlap As New OVERLAPPED
        Dim StartTicks, runtics As Int32
        Dim SendBuffer() As Byte
        Dim X As Int32
        Dim WriteCount As Int32 = 0

        If m_Handle = -1 Then Return -1
        Purge()
        ReDim SendBuffer(tstring.Length - 1)
        For X = 1 To tstring.Length
            SendBuffer(X - 1) = Asc(Mid(tstring, X, 1))
        Next
        If m_Handle <> -1 Then
            WriteFile(m_Handle, SendBuffer, SendBuffer.Length, WriteCount, Overlap)
        End If
        ' Gives a millisecond count since the tick value in EngineObj.globaltics. DateTime ticks
        ' are 100 ns, so dividing by TimeSpan.TicksPerMillisecond gives ms, and tDelay is a
        ' millisecond limit.
        StartTicks = (DateAndTime.Now.Ticks - EngineObj.globaltics) / TimeSpan.TicksPerMillisecond
        Do
            ' Each call asks for one byte and can itself block for up to Timeout ms, so the real
            ' wait can run to roughly tDelay plus Timeout plus the 1 ms sleep; with tDelay 50 and
            ' Timeout 10 that is about 61 ms.
            ReadFile(m_Handle, ReadBuff, 1, ReadLen, Overlap)
            ' observed on xp machines that the CPU usage of VB6 application is 50-60% if
            ' a busy wait is used Here. Including the Sleep(1) function makes CPU usage fine.
            If Engine.StopEngine = 1 Then Exit Function
            If ReadLen >= 1 Then Exit Do
            runtics = (DateAndTime.Now.Ticks - EngineObj.globaltics) / TimeSpan.TicksPerMillisecond
            ' The test is strictly greater than, so a tDelay of 0 still allows at least one read.
            If runtics - StartTicks > tDelay Then
                Return -1
            End If
            ' DoEvents keeps the window message loop running while a caller on the UI thread
            ' waits.
            Application.DoEvents()
            System.Threading.Thread.Sleep(1)
        Loop
        Return ReadBuff(0)
    End Function

    ''' <summary>
    ''' Runs the same wait as sendwaitbyte without purging or sending. It reads the handle directly,
    ''' so it only gets bytes the read thread has not already taken, which an OpenMode other than 1
    ''' ensures.
    ''' </summary>
    Public Function waitbyte(ByVal tDelay As Int32) As Integer
        Dim ReadLen As Int32 = 0
        Dim ReadBuff(10) As Byte
        Dim Overlap As New OVERLAPPED
        Dim StartTicks, runtics As Int32

        StartTicks = (DateAndTime.Now.Ticks - EngineObj.globaltics) / TimeSpan.TicksPerMillisecond
        Do
            ReadFile(m_Handle, ReadBuff, 1, ReadLen, Overlap)
            ' observed on xp machines that the CPU usage of VB6 application is 50-60% if
            ' a busy wait is used Here. Including the Sleep(1) function makes CPU usage fine.
            If Engine.StopEngine = 1 Then Exit Function
            If ReadLen >= 1 Then Exit Do
            runtics = (DateAndTime.Now.Ticks - EngineObj.globaltics) / TimeSpan.TicksPerMillisecond
            If runtics - StartTicks > tDelay Then
                Return -1
            End If
            Application.DoEvents()
            System.Threading.Thread.Sleep(1)
        Loop
        Return ReadBuff(0)
    End Function

    ''' <summary>
    ''' Sends tstring and waits for two bytes, returning them as a word with the first byte low:
    ''' 0x34 then 0x12 give 0x1234. The tvalue deadline runs from the start and is checked only on
    ''' empty reads. Returns -1 on timeout or when the port is closed, and 0 if Engine.StopEngine is
    ''' 1.
    ''' </summary>
    Public Function sendwaitword(ByVal tstring As String, ByVal tvalue As Int32) As Integer
        Dim ReadLen As Int32 = 0
        Dim ReadBuff(m_RXBufferSize - 1) As Byte
        Dim ckarray(3) As Int32
        Dim gz As Int32 = 0


        Dim Overlap As New OVERLAPPED
        Dim StartTicks, runtics As Int32
        Dim SendBuffer() As Byte
        Dim X As Int32
        Dim WriteCount As Int32 = 0

        If m_Handle = -1 Then Return -1


        Purge()
        ReDim SendBuffer(tstring.Length - 1)
        For X = 1 To tstring.Length
            SendBuffer(X - 1) = Asc(Mid(tstring, X, 1))
        Next
        If m_Handle <> -1 Then
            WriteFile(m_Handle, SendBuffer, SendBuffer.Length, WriteCount, Overlap)
        End If

        StartTicks = (DateAndTime.Now.Ticks - EngineObj.globaltics) / TimeSpan.TicksPerMillisecond
        Do
            ReadFile(m_Handle, ReadBuff, 1, ReadLen, Overlap)
            ' observed on xp machines that the CPU usage of VB6 application is 50-60% if
            ' a busy wait is used Here. Including the Sleep(1) function makes CPU usage fine.

            If Engine.StopEngine = 1 Then Exit Function

            If ReadLen < 1 Then
                runtics = (DateAndTime.Now.Ticks - EngineObj.globaltics) / TimeSpan.TicksPerMillisecond

                If runtics - StartTicks > tvalue Then
                    Return -1
                End If


                Application.DoEvents()
                System.Threading.Thread.Sleep(1)
            Else
                ' gz counts the bytes stored; once the second byte is in slot 1, the loop ends.
                ckarray(gz) = ReadBuff(0)
                If gz >= 1 Then
                    Exit Do
                End If
                gz += 1
                Application.DoEvents()
                ' Sleep(0) yields without the 1 ms pause, so the next byte is read at once.
                System.Threading.Thread.Sleep(0)
            End If

        Loop

        Return ckarray(1) * &H100 + ckarray(0)
    End Function

    ''' <summary>
    ''' Performs the same two-byte, low-byte-first read as sendwaitword, without purging or sending.
    ''' </summary>
    Public Function waitword(ByVal tvalue As Int32) As Integer
        Dim ReadLen As Int32 = 0
        Dim ReadBuff(m_RXBufferSize - 1) As Byte
        Dim ckarray(3) As Int32
        Dim gz As Int32 = 0


        Dim Overlap As New OVERLAPPED
        Dim StartTicks, runtics As Int32

        StartTicks = (DateAndTime.Now.Ticks - EngineObj.globaltics) / TimeSpan.TicksPerMillisecond
        Do
            ReadFile(m_Handle, ReadBuff, 1, ReadLen, Overlap)
            ' observed on xp machines that the CPU usage of VB6 application is 50-60% if
            ' a busy wait is used Here. Including the Sleep(1) function makes CPU usage fine.

            If Engine.StopEngine = 1 Then Exit Function

            If ReadLen < 1 Then
                runtics = (DateAndTime.Now.Ticks - EngineObj.globaltics) / TimeSpan.TicksPerMillisecond

                If runtics - StartTicks > tvalue Then
                    Return -1
                End If
                Application.DoEvents()
                System.Threading.Thread.Sleep(1)
            Else
                ckarray(gz) = ReadBuff(0)
                If gz >= 1 Then
                    Exit Do
                End If
                gz += 1
                Application.DoEvents()
                System.Threading.Thread.Sleep(0)
            End If
        Loop

        Return ckarray(1) * &H100 + ckarray(0)
    End Function

    ''' <summary>
    ''' Reads up to four bytes and combines them with the first byte highest, the reverse order of
    ''' waitword: with tbytes 2, 0x12 then 0x34 give 0x1234. Returns -1 on timeout and 0 if
    ''' Engine.StopEngine is 1.
    ''' </summary>
    Public Function waitforbyte(ByVal tvalue As Int32, ByVal tbytes As Int32) As Integer
        Dim ReadLen As Int32 = 0
        Dim ReadBuff(m_RXBufferSize - 1) As Byte
        Dim ckarray(3) As Int32
        Dim gz As Int32 = 0


        Dim Overlap As New OVERLAPPED
        Dim StartTicks, runtics As Int32

        StartTicks = (DateAndTime.Now.Ticks - EngineObj.globaltics) / TimeSpan.TicksPerMillisecond
        Do
            ReadFile(m_Handle, ReadBuff, 1, ReadLen, Overlap)
            ' observed on xp machines that the CPU usage of VB6 application is 50-60% if
            ' a busy wait is used Here. Including the Sleep(1) function makes CPU usage fine.

            If Engine.StopEngine = 1 Then Exit Function

            If ReadLen < 1 Then
                runtics = (DateAndTime.Now.Ticks - EngineObj.globaltics) / TimeSpan.TicksPerMillisecond

                If runtics - StartTicks > tvalue Then
                    Return -1
                End If
                System.Threading.Thread.Sleep(1)
                Application.DoEvents()
            Else
                ckarray(gz) = ReadBuff(0)
                ' Stops after tbytes bytes, or after four because ckarray has four slots. A tbytes
                ' of 0 or less also stops after one byte, then matches none of the returns below
                ' and gives 0.
                If gz >= tbytes - 1 Or gz = 3 Then
                    Exit Do
                End If
                gz += 1
            End If
        Loop

        If tbytes = 1 Then Return ckarray(0)
        If tbytes = 2 Then Return ckarray(0) * &H100 + ckarray(1)
        ' For example, 0x01, 0x02 and 0x03 give 0x010203.
        If tbytes = 3 Then Return ckarray(0) * &H10000 + ckarray(1) * &H100 + ckarray(2)
        ' Four or more give the first four bytes; shifts, as the top byte can pass Int32's range.
        If tbytes >= 4 Then Return (ckarray(0) << 24) Or (ckarray(1) << 16) Or (ckarray(2) << 8) Or ckarray(3)
    End Function

    ''' <summary>
    ''' Runs on its own thread for as long as m_Handle is not -1. Each pass asks for up to
    ''' m_RXBufferSize bytes and gets back whatever arrived within Timeout ms. It appends those
    ''' bytes to m_RxBuffer under the lock, polls the driver for errors, then sleeps m_Priority ms.
    ''' </summary>
    Private Sub ReadThreadProc()

        Dim ReadLen As Int32 = 0
        Dim ReadBuff(m_RXBufferSize - 1) As Byte
        Dim Overlap As New OVERLAPPED
        ' The following are returns from Windows so must be Integers
        Dim errs As Integer, Stat As COMSTAT
        Do Until m_Handle = -1
            ' position the file pointer, read upto a chunk at a time
            ReadLen = 0
            ' ReadBuff grows when MaxInputLen is raised while the port is open, so the ReadFile
            ' below never asks for more than the array holds; it is never shrunk.
            If ReadBuff.Length < m_RXBufferSize Then
                ReDim ReadBuff(m_RXBufferSize - 1)
            End If
            If ReadMode = 1 Then ReadFile(m_Handle, ReadBuff, m_RXBufferSize, ReadLen, Overlap)

            ' store what ever data we have
            If ReadLen > 0 Then
                Try
                    ' move data to local buffer
                    SyncLock Me
                        ' find length of exisitng data
                        Dim prevlen As Integer = 0
                        If Not IsNothing(m_RxBuffer) Then
                            prevlen = m_RxBuffer.Length
                        End If
                        ' Make sure new length has buffer+data
                        Dim newlen As Integer = prevlen + ReadLen
                        ' Overflow keeps the newest m_RXBufferSize bytes. With size 5000, 4000
                        ' held and 1500 read, offset is 3500: bytes 500 to 3999 move to the front,
                        ' the array is set to 5000, and the new 1500 fill slots 3500 to 4999, so
                        ' the oldest 500 are lost. ReadLen never exceeds the requested size, so
                        ' offset is not negative.
                        If newlen > m_RXBufferSize Then
                            ' flag buffer overflow
                            m_Errors = m_Errors Or ER_RXOVERFLOW
                            ' Copy what fits at the end of m_RxBuffer
                            Dim offset As Integer = m_RXBufferSize - ReadLen
                            Array.Copy(m_RxBuffer, prevlen - offset, m_RxBuffer, 0, offset)
                            ReDim Preserve m_RxBuffer(m_RXBufferSize - 1)
                            ' Now copy what fits
                            Array.Copy(ReadBuff, 0, m_RxBuffer, offset, ReadLen)
                        Else
                            ' When m_RxBuffer is Nothing, prevlen is 0 and ReDim Preserve simply
                            ' creates the array.
                            ReDim Preserve m_RxBuffer(prevlen + ReadLen - 1)
                            Array.Copy(ReadBuff, 0, m_RxBuffer, prevlen, ReadLen)
                        End If
                    End SyncLock
                Catch
                    System.Console.WriteLine("Thread Error")
                End Try
            End If

            ' if there was an error inthe comms port, keep track so we can report the error
            ClearCommError(m_Handle, errs, Stat)
            If errs > 0 Then
                If (errs And CommErrorFlags.BREAK) = CommErrorFlags.BREAK Then m_Errors = m_Errors Or ER_BREAK
                If (errs And CommErrorFlags.FRAMING) = CommErrorFlags.FRAMING Then m_Errors = m_Errors Or ER_FRAMING
                If (errs And CommErrorFlags.OVERRUN) = CommErrorFlags.OVERRUN Then m_Errors = m_Errors Or ER_OVERRUN
                If (errs And CommErrorFlags.RXOVER) = CommErrorFlags.RXOVER Then m_Errors = m_Errors Or ER_RXOVER
                If (errs And CommErrorFlags.RXPARITY) = CommErrorFlags.RXPARITY Then m_Errors = m_Errors Or ER_RXPARITY
                If (errs And CommErrorFlags.TXFULL) = CommErrorFlags.TXFULL Then m_Errors = m_Errors Or ER_TXFULL
            End If
            ' We with yield with the following statement (it also makes CPU usage more efficent)
            System.Threading.Thread.Sleep(m_Priority)
        Loop
    End Sub


    ''' <summary>
    ''' Called only from Open, with a valid handle. It drops anything in the driver queues and reads
    ''' the current DCB, so fields this class does not manage keep their values. It then overwrites
    ''' the framing, rate and flow bits and sets the queue sizes and the same timeouts as
    ''' updatetimeouts.
    ''' </summary>
    Private Sub UpdateCommState()
        Dim lptimeouts As COMMTIMEOUTS
        Dim myDCB As DCB

        PurgeComm(m_Handle, PURGE_TXCLEAR Or PURGE_RXCLEAR)

        GetCommState(m_Handle, myDCB)

        SetBits(myDCB)  ' Now set DCB bits  Update byte size in DCB
        myDCB.StopBits = m_StopBits     '           "        Stop bits
        myDCB.ByteSize = m_DataBits     '           "        Number of data bits
        myDCB.Parity = m_Parity     '           "      Parity
        myDCB.BitRate = m_BaudRate       '           "    Baud Rate

        ' Update DCB from local DCB settings
        SetCommState(m_Handle, myDCB)

        ' now set configurations in buffers
        SetupComm(m_Handle, m_RXBufferSize, m_TXBufferSize)

        ' Set the new timeouts
        lptimeouts.ReadIntervalTimeout = 0
        lptimeouts.ReadTotalTimeoutMultiplier = 0
        lptimeouts.ReadTotalTimeoutConstant = Timeout
        lptimeouts.WriteTotalTimeoutMultiplier = 10
        lptimeouts.WriteTotalTimeoutConstant = 100
        SetCommTimeouts(m_Handle, lptimeouts)
    End Sub


    ' Sets the appropriate bits in the DCB Win32 structure.
    Private Sub SetBits(ByRef DCB As DCB)
        ' if parity is specified, set parity check flag (bit 1) to Yes (1)
        If m_Parity = NONE Then
            ' These masks are positive 16-bit values, so besides the named bit they also clear
            ' every bit from 16 up in the flag word.
            DCB.Bits = DCB.Bits And &HFFFD
        Else
            DCB.Bits = DCB.Bits Or FPARITY
        End If
        ' Flow control- hardware
        If m_EnableHardwareFlowcontrol = False Then
            ' Bit 2: OutxCtsFlow = No (0)
            DCB.Bits = DCB.Bits And &HFFFB
            ' Bits 12 and 13: RtsControl cleared
            DCB.Bits = DCB.Bits And &HCFFF
        Else
            ' Bit 2: OutxCtsFlow = Yes (1)
            DCB.Bits = DCB.Bits Or FOUTXCTSFLOW
            ' Bits 12 and 13: RtsControl set
            DCB.Bits = DCB.Bits Or FRTSCONTROL
        End If
        ' Flow control- software:
        ' Bit 8: OutX, Bit 9: InX
        If m_EnableSoftwareFlowcontrol = False Then
            ' Clears bit 8 (OutX) and bit 9 (InX).
            DCB.Bits = DCB.Bits And &HFEFF
            DCB.Bits = DCB.Bits And &HFDFF
        Else
            ' Bit 8: OutX = Yes (1)
            DCB.Bits = DCB.Bits Or FOUTX
            ' Bit 9: InX = Yes (1)
            DCB.Bits = DCB.Bits Or FINX
        End If
    End Sub

    ''' <summary>
    ''' Stores the setting and, if the port is open, drives RTS at once; while the port is closed,
    ''' Open applies a True value after configuring the port.
    ''' </summary>
    Public Property RTSEnable() As Boolean

        Get
            Return m_RTSEnable
        End Get
        Set(ByVal NewRTSEnable As Boolean)
            m_RTSEnable = NewRTSEnable
            If m_Handle <> -1 Then
                If NewRTSEnable Then
                    EscapeCommFunction(m_Handle, ControlLines.SetRTS)
                Else
                    EscapeCommFunction(m_Handle, ControlLines.ClearRTS)
                End If
            End If
        End Set

    End Property


    ''' <summary>
    ''' Works as RTSEnable does, for DTR.
    ''' </summary>
    Public Property DTREnable() As Boolean
        Get
            Return m_DTREnable
        End Get
        Set(ByVal NewDTREnable As Boolean)
            m_DTREnable = NewDTREnable
            If m_Handle <> -1 Then
                If NewDTREnable Then
                    EscapeCommFunction(m_Handle, ControlLines.SetDTR)
                Else
                    EscapeCommFunction(m_Handle, ControlLines.ClearDTR)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' 1 when the driver reports CTS on, and 0 when it is off or the port is closed.
    ''' </summary>
    Public ReadOnly Property CTS() As Int32
        Get
            Dim Omstat As Int32
            If m_Handle <> -1 Then
                GetCommModemStatus(m_Handle, Omstat)
                If (Omstat And CTS_ON) <> 0 Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property DSR() As Int32
        Get
            Dim Omstat As Int32
            If m_Handle <> -1 Then
                GetCommModemStatus(m_Handle, Omstat)
                If (Omstat And DSR_ON) <> 0 Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' The raw GetCommModemStatus mask with its CTS, DSR, RING and RLSD bits; 0 when the port is
    ''' closed.
    ''' </summary>
    Public ReadOnly Property Comstatus() As Int32
        Get
            Dim Omstat As Int32
            If m_Handle <> -1 Then
                GetCommModemStatus(m_Handle, Omstat)
                Return Omstat
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Carrier detect (RLSD) state; False when the port is closed.
    ''' </summary>
    Public ReadOnly Property CD() As Boolean
        Get
            Dim Omstat As Int32
            If m_Handle <> -1 Then
                GetCommModemStatus(m_Handle, Omstat)
                Return (Omstat And RLSD_ON) <> 0
            End If
        End Get
    End Property

    Public ReadOnly Property RI() As Boolean
        Get
            Dim Omstat As Int32
            If m_Handle <> -1 Then
                GetCommModemStatus(m_Handle, Omstat)
                Return (Omstat And RING_ON) <> 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns -1, which PortOpen assigns to m_Handle. If CloseHandle fails it throws instead, so
    ''' m_Handle keeps its value and the read thread keeps running.
    ''' </summary>
    Private Function Close() As Int32
        ' The following are returns from Windows so must be Integers
        Dim Retval As Int32
        Dim errs As Integer, Stat As COMSTAT
        ' close the comm port
        If m_Handle <> -1 Then
            ' clear comm errors and prep to close
            ClearCommError(m_Handle, errs, Stat)
            ' Now close the comm port
            Retval = CloseHandle(m_Handle)
            ' Test for unsuccessful port close
            If Retval = 0 Then Throw New Exception("Unable to close serial port.")
        End If
        Return -1
    End Function

    Public Function gethandle() As Int32
        gethandle = m_Handle
    End Function

    ''' <summary>
    ''' Closes through PortOpen, so the read thread stops the same way as after a manual close.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
        If m_Handle <> -1 Then PortOpen = False
    End Sub

    ''' <summary>
    ''' Sets ReadMode; only the value 1 lets the read thread read.
    ''' </summary>
    Public Property OpenMode() As Int32
        Get
            OpenMode = ReadMode
        End Get
        Set(ByVal Value As Int32)
            ReadMode = Value
        End Set
    End Property

    Public Property Priority() As Int32
        Get
            Priority = m_Priority
        End Get
        Set(ByVal Value As Int32)
            m_Priority = Value
        End Set
    End Property
End Class

#End Region
