Option Strict On
Option Explicit On 

Imports SolvaRa

Namespace Multithread
Module CommThreads

    'There are two different thread initiating events and two threads.

    'Threads:
    '   ReceiveData
    '   TransmitData

    'Initiating events:
    '   WaitHndlls(0)   Set to initiate a single data transmission
    '   WaitHndls(1)   Toggle: Set once to initiate continuous transmission and set again to stop

    Public WaitHndls() As Threading.AutoResetEvent
    Public ChartUpdateHnd As Threading.AutoResetEvent
    Public href As Runtime.InteropServices.GCHandle

    Public Const SingleTransmitHnd As Integer = 0
    Public Const MultiTransmitHnd As Integer = 1
    Public Const TimerHnd As Integer = 2
    Public Const ExitHnd As Integer = 3


    Friend F1 As Form1             '468454 MDI demo used to set A global of Form1 so that form objects can be accessed safely
    Public Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As Long) As Short
    Public Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As Long) As Short
    Private MaxRxCount As Integer

    Public Const TxBoard As Integer = 1
    Public Const TxChannel As Integer = 1
    Public Const RxBoard As Integer = 1
    Public Const RxChannel As Integer = 2
    Private Const PACKET_SIZE As Integer = 268
    ''' <summary>
    ''' PACKET_PERIOD is both the timer interval in milliseconds and the shift count for byte 2 on
    ''' both sides. Changing it changes the data pattern too.
    ''' </summary>
    Private Const PACKET_PERIOD As Integer = 10
    Private Const PROTOCOL As Integer = 2
    Private Const BIT_RATE As Integer = 1600000

    Public Function GetASCIIByteArrayLength(ByVal bytes() As Byte) As Integer
        Dim Length As Integer = 0
        ' This counts bytes up to the first zero, so the driver's zero-terminated error text
        ' decodes without trailing nulls.
        Do While (Length < bytes.Length And Not (bytes(Length) = 0))
            Length = Length + 1
        Loop
        Return Length
    End Function

    Public Sub ChartDatagridUpdate() 'Multithreaded version

        Dim ii As Integer
        Dim LocalCou As Integer
        Dim RemCou As Integer
        Do
            Application.DoEvents()
            ' The two-second timeout keeps DoEvents running even when no chart update is
            ' signalled.
            If (ChartUpdateHnd.WaitOne(2000, False) = True) Then
                GscWin32.GscSio4ChannelFifoCounts(RxBoard, RxChannel, ii)
                ' The 32-bit FIFO reading packs two counts: local in the low half, remote in the
                ' high half. MaxRxCount keeps the peak of the high half.
                LocalCou = (ii And &HFFFF)
                RemCou = (ii And &HFFFF0000) >> 16
                If (RemCou > MaxRxCount) Then MaxRxCount = RemCou
            End If
        Loop
    End Sub


    'This is called by TxMain and is the beginning of a thread.
    Public Sub TransmitData() 'Multithreaded version
        Dim PacketSize As Integer
        Dim ere As Integer
        Dim encoding As System.Text.ASCIIEncoding
        Dim Ncomm As Integer
        Dim ErrorMessage As Byte()
        Dim T1 As Integer
        ' The array has PACKET_SIZE + 1 elements. Only the first 268 are filled and sent.
        Dim TxBuffer(PACKET_SIZE) As Byte
        Dim TxBufferPtrOffset As Integer
        Dim TxCharCount As Integer
        TxBufferPtrOffset = 0
        encoding = New System.Text.ASCIIEncoding()
        ErrorMessage = New Byte(100) {}

        ' Indices must match the handle constants, because WaitAny returns the index. When several
        ' events are set at once, WaitAny reports the lowest index first.
        ReDim WaitHndls(3)
        WaitHndls(SingleTransmitHnd) = New Threading.AutoResetEvent(False)
        WaitHndls(MultiTransmitHnd) = New Threading.AutoResetEvent(False)
        WaitHndls(TimerHnd) = New Threading.AutoResetEvent(False)
        WaitHndls(ExitHnd) = New Threading.AutoResetEvent(False)

        'Add the subroutline called PacketTimerEventProcessor to the Elaped event of the System.Timers.Timer class
        AddHandler ContinuousPacketTimer.Elapsed, AddressOf PacketTimerEventProcessor
        'Set the time period for a packet to be sent
        ContinuousPacketTimer.Interval = PACKET_PERIOD

        PacketSize = PACKET_SIZE
        F1.AppendControlText(F1.tbActivityLog, "TxThread starting using board " & CStr(TxBoard) & " and channel " & CStr(TxChannel) & Chr(13) & Chr(10))
        'Open the devices. Windows will make sure that if it has been opened already that handle will be returned
        ere = GscWin32.GscOpen(TxBoard, GscWin32.GSC_API_VERSION)
        If (ere <> 0) Then
            GscWin32.GscGetErrorString(ere, ErrorMessage)
            F1.AppendControlText(F1.tbActivityLog, encoding.GetString(ErrorMessage, 0, GetASCIIByteArrayLength(ErrorMessage)) & Chr(13) & Chr(10))
            Exit Sub
        End If
        'Reset the board in case there are data packets from an earlier was left in the board
        ere = GscWin32.GscSio4ChannelReset(TxBoard, TxChannel)
        If (ere <> 0) Then
            GscWin32.GscGetErrorString(ere, ErrorMessage)
            F1.AppendControlText(F1.tbActivityLog, encoding.GetString(ErrorMessage, 0, GetASCIIByteArrayLength(ErrorMessage)) & Chr(13) & Chr(10))
            Exit Sub
        End If

        'Set the bit rate to the selcted rate.
        'Actually, set the divisor for the bit rate.
        'Divisor =11059200/(BitRate * 16)
        'Non-GNSS boards can transmit at frequencies that are not integr divisions of the basic frequency (11.0592 MHz)
        ere = GscWin32.GscSio4ChannelSetMode(TxBoard, TxChannel, PROTOCOL, BIT_RATE)
        If (ere <> 0) Then
            GscWin32.GscGetErrorString(ere, ErrorMessage)
            F1.AppendControlText(F1.tbActivityLog, encoding.GetString(ErrorMessage, 0, GetASCIIByteArrayLength(ErrorMessage)) & Chr(13) & Chr(10))
            Exit Sub
        End If
        Do
            '-1 means wait forever. 0 means return immediately with the state of the handles objects
            'Ordinarily INFINITE would be used instead of 1000
            Ncomm = Threading.WaitHandle.WaitAny(WaitHndls, 1000, False)
            If (Ncomm <> Threading.WaitHandle.WaitTimeout) Then 'wait did not time out

                'The the system timer event trigger, send a packet if there is a packet waiting to be sent
                If (Ncomm = MultiTransmitHnd) Then
                    ' ContinuousMode is written only by this thread. The Rx thread reads it to
                    ' decide whether to show packet timing.
                    If (ContinuousMode = True) Then
                        ContinuousMode = False
                        ContinuousPacketTimer.Stop()
                        F1.FifoGraphUpdateTimer.Stop()
                    Else
                        ContinuousMode = True
                        ContinuousPacketTimer.Start()
                        F1.FifoGraphUpdateTimer.Start()
                    End If
                End If

                ' A toggle that just turned continuous mode off, or the exit signal, sends nothing.
                ' Single-transmit and timer signals, and a toggle that turns it on, each send one
                ' packet.
                If (Ncomm <> ExitHnd And Not (Ncomm = MultiTransmitHnd And Not ContinuousMode)) Then
                    ' 67 groups of 4 bytes fill exactly 268 bytes, so T1 + 3 tops out at 267.
                    For T1 = 0 To PACKET_SIZE - 1 Step 4
                        'Data 16 bit packet count
                        TxBuffer(T1) = CByte((TxBufferPtrOffset >> 8) And &HFF)
                        TxBuffer(T1 + 1) = CByte((TxBufferPtrOffset) And &HFF)

                        'Data as binary counter  PACKET_PERIOD bits
                        TxBuffer(T1 + 2) = CByte(((T1) >> PACKET_PERIOD))

                        'Data as binary counter 2 bits
                        TxBuffer(T1 + 3) = CByte(((T1) >> 2))

                    Next
                    ere = GscWin32.GscSio4ChannelTransmitData(TxBoard, TxChannel, TxBuffer, PacketSize, TxCharCount)

                    If (ere <> 0) Then
                        GscWin32.GscGetErrorString(ere, ErrorMessage)
                        F1.ChangeControlText(F1.sbMultithread, encoding.GetString(ErrorMessage, 0, GetASCIIByteArrayLength(ErrorMessage)) & Chr(13) & Chr(10))
                        Exit Do
                    End If
                    TxBufferPtrOffset = TxBufferPtrOffset + 1
                    F1.ChangeControlText(F1.tbTxMsgCount, CStr(TxBufferPtrOffset))
                End If
            End If
        Loop Until (Ncomm = ExitHnd)
        ContinuousPacketTimer.Stop()
        F1.FifoGraphUpdateTimer.Stop()
        RemoveHandler ContinuousPacketTimer.Elapsed, AddressOf PacketTimerEventProcessor
        F1.AppendControlText(F1.tbActivityLog, "TxThread terminating" & Chr(13) & Chr(10))
    End Sub

    'Start of thread
    Private ContinuousPacketTimer As New System.Timers.Timer()
    Private ContinuousMode As Boolean = False

    Private Sub PacketTimerEventProcessor(ByVal myObject As Object, ByVal myEventArgs As System.Timers.ElapsedEventArgs)
        ' The timer thread only signals the event; the Tx thread does the send. An AutoResetEvent
        ' set several times before it is taken counts once, so a slow send merges ticks instead of
        ' queuing them.
        WaitHndls(TimerHnd).Set()
    End Sub
    Public Sub ReceiveData() 'Multithreaded version
        Dim T3 As Byte
        Dim T4 As Byte
        Dim RxBuffer(PACKET_SIZE) As Byte
        Dim PacketSize As Integer
        Dim ere As Integer
        Dim encoding As System.Text.ASCIIEncoding
        Dim T1 As Long
        Dim T2 As Double
        Dim T5 As Long
        Dim T6 As Long
        Dim ErrorMessage As Byte()
        Dim BytesTransferred As Integer
        Dim Rresult As Integer
        Dim i As Integer
        Dim RxBufferPtrOffset As Integer
        RxBufferPtrOffset = 0

        PacketSize = PACKET_SIZE
        encoding = New System.Text.ASCIIEncoding()
        ErrorMessage = New Byte(100) {}

        'Reset the board in case there are data packets from an earlier session left in the board
        ere = GscWin32.GscSio4ChannelReset(RxBoard, RxChannel)
        If (ere <> 0) Then

            GscWin32.GscGetErrorString(ere, ErrorMessage)
            F1.AppendControlText(F1.tbActivityLog, encoding.GetString(ErrorMessage, 0, GetASCIIByteArrayLength(ErrorMessage)) & Chr(13) & Chr(10))
            Exit Sub
        End If

        ere = GscWin32.GscSio4ChannelSetMode(RxBoard, RxChannel, PROTOCOL, BIT_RATE)
        If (ere <> 0) Then
            GscWin32.GscGetErrorString(ere, ErrorMessage)
            F1.AppendControlText(F1.tbActivityLog, encoding.GetString(ErrorMessage, 0, GetASCIIByteArrayLength(ErrorMessage)) & Chr(13) & Chr(10))
            Exit Sub
        End If
        ere = GscWin32.GscSio4SetOption(RxBoard, RxChannel, GscWin32.GSC_OPTION_NAME.GSCOPTRD_EVENT_CHARS, &H3A)
        If (ere <> 0) Then
            GscWin32.GscGetErrorString(ere, ErrorMessage)
            F1.AppendControlText(F1.tbActivityLog, encoding.GetString(ErrorMessage, 0, GetASCIIByteArrayLength(ErrorMessage)) & Chr(13) & Chr(10))
            Exit Sub
        End If
        QueryPerformanceFrequency(T5)
        ' This turns counts per second into counts per millisecond. For example, 10,000,000 Hz
        ' gives 10000, and a gap of 100,000 counts shows as 10.00 ms.
        T5 = CLng(T5 / 1000)
        F1.AppendControlText(F1.tbActivityLog, "RxThread starting using board " & CStr(RxBoard) & " and channel " & CStr(RxChannel) & Chr(13) & Chr(10))

        Do
            'Read a packet's worth of data. If the packet size is greater than one, the board will send an interrupt whe
            ere = GscWin32.GscSio4ChannelReceiveData(RxBoard, RxChannel, RxBuffer, PacketSize, Rresult)
            If (ere <> 0) Then
                GscWin32.GscGetErrorString(ere, ErrorMessage)
                F1.ChangeControlText(F1.sbMultithread, encoding.GetString(ErrorMessage, 0, GetASCIIByteArrayLength(ErrorMessage)))
            End If
            'Wait for the WaitHndls object for the action to finish. The maximum wait time is is five seconds
            ere = GscWin32.GscSio4ChannelWaitForTransfer(RxBoard, RxChannel, 5000, Rresult, BytesTransferred)
            If (ere <> 0) Then
                GscWin32.GscGetErrorString(ere, ErrorMessage)
                F1.AppendControlText(F1.tbActivityLog, encoding.GetString(ErrorMessage, 0, GetASCIIByteArrayLength(ErrorMessage)) & Chr(13) & Chr(10))
            Else
                ' Counting and checking happen only after a transfer completes without error.
                RxBufferPtrOffset = RxBufferPtrOffset + 1
                F1.ChangeControlText(F1.tbRxMsgCount, CStr(RxBufferPtrOffset))
                QueryPerformanceCounter(T1)
                ' T6 starts at 0, so the first interval is measured from the counter's origin
                ' rather than from a packet.
                T2 = CDbl(T1 - T6) / CDbl(T5)
                If (ContinuousMode = True) Then F1.ChangeControlText(F1.tbTime, FormatNumber(T2, 2))
                T6 = T1
                T3 = RxBuffer(0)
                T4 = RxBuffer(1)
                For i = 0 To PACKET_SIZE - 1 Step 4
                    ' Bytes 0 and 1 are only compared with the first group of the same packet, not
                    ' with an expected count. A lost whole packet is therefore not reported here.
                    If (RxBuffer(i) <> T3) Then
                        F1.AppendControlText(F1.tbActivityLog, "Error at " & CStr(i) & ". Expected " & T3 & ", Received " & CStr(RxBuffer(i)) & Chr(13) & Chr(10))
                        ' Only the first mismatch in a packet is logged, so one bad byte does not
                        ' flood the log.
                        Exit For 'See the main program for a discussion
                    End If
                    If (RxBuffer(i + 1) <> T4) Then
                        F1.AppendControlText(F1.tbActivityLog, "Error at " & (i + 1) & ". Expected " & T4 & ", Received " & CStr(RxBuffer(i + 1)) & Chr(13) & Chr(10))
                        Exit For 'See the main program for a discussion
                    End If

                    ' The & &HFF mask matches the byte truncation the sender applies.
                    If (RxBuffer(i + 2) <> ((i >> PACKET_PERIOD) And &HFF)) Then
                        F1.AppendControlText(F1.tbActivityLog, "Error at " & (i + 2) & ". Expected " & CStr(i >> PACKET_PERIOD) & ", Received " & CStr(RxBuffer(i + 2)) & Chr(13) & Chr(10))
                        Exit For
                    End If

                    If (RxBuffer(i + 3) <> ((i >> 2) And &HFF)) Then
                        F1.AppendControlText(F1.tbActivityLog, "Error at " & (i + 3) & ". Expected " & CStr(i >> 2) & ", Received " & CStr(RxBuffer(i + 3)) & Chr(13) & Chr(10))
                        Exit For
                    End If

                Next
            End If

        Loop

    End Sub


End Module
End Namespace
