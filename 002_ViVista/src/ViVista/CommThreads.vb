' Runs a packet transmit loop and a FIFO depth monitor for a serial board through the GscWin32
' calls, with the shared form F1 used for all logging and display. TransmitData creates four
' auto-reset events in WaitHndls and waits on them; the single-send, toggle and exit events are
' not set by any method here, while a 50 ms timer sets the timer event in continuous mode. Each
' wake that is not an exit or a toggle-off sends one fixed 15-byte packet. ProgressBarUpdate is
' woken by a 100 ms forms timer that TransmitData starts and stops. TransmitData must create
' WaitHndls before the packet timer can fire.
Imports System.Threading
Imports System.Windows.Forms
Imports System.Timers
Imports System.Text
Imports System.Runtime.InteropServices
Imports SolvaRa.GscWin32

Namespace ViVista
Module CommThreads
    ''' <summary>
    ''' These values index WaitHndls, and WaitAny returns the lowest index that is set, so a pending
    ''' single send is served before a toggle, a timer tick or an exit.
    ''' </summary>
    Public Const SingleTransmitHnd As Integer = 0
    Public Const MultiTransmitHnd As Integer = 1
    Public Const TimerHnd As Integer = 2
    Public Const ExitHnd As Integer = 3
    ''' <summary>
    ''' A packet is 15 bytes, while B in TransmitData holds 16, so the fill loop stays inside it.
    ''' </summary>
    Public Const PacketSize As Byte = 15
    Public Const PacketBurst As Integer = 1
    Public Const PacketPause As Integer = 50
    ''' <summary>
    ''' Also the WaitAny timeout in milliseconds, so an idle transmit loop wakes about once a
    ''' second.
    ''' </summary>
    Public Const MaxPacketSize As Integer = 1000
    Public ContinuousMode As Boolean = False
    Friend F1 As fViVista
    Public ProgressBarUpdateHnd As New AutoResetEvent(False)
    Public ProgressBarExitHnd As New AutoResetEvent(False)
    Public WaitHndls() As AutoResetEvent
    Public href As GCHandle

    Public Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As Long) As Short

    Public Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As Long) As Short

    Dim ContinuousPacketTimer As New System.Timers.Timer
    Dim FifoProgressBarUpdateTimer As New Windows.Forms.Timer
    Dim MaxRxCount As Integer
    Public RxPacketCount As Integer
    Dim TxPacketCount As Integer

    ''' <summary>
    ''' Runs on a thread-pool thread every PacketPause ms and only signals the transmit loop, which
    ''' does the sending.
    ''' </summary>
    Private Sub PacketTimerEventProcessor(ByVal myObject As Object, ByVal myEventArgs As ElapsedEventArgs)
        WaitHndls(TimerHnd).Set()
    End Sub

    Private Sub GraphTimerEventProcessor(ByVal myObject As Object, ByVal myEventArgs As System.EventArgs)
        ProgressBarUpdateHnd.Set()
    End Sub

    Public Function GetASCIIByteArrayLength(ByVal bytes() As Byte) As Integer
        Dim I As Integer

        I = 0
        ' Stops at the first zero byte or at the array end; {72, 105, 0, 33} gives 2, and an array
        ' with no zero gives its full length.
        Do Until (I >= bytes.Length) OrElse (bytes(I) = 0)
            I = I + 1
        Loop

        GetASCIIByteArrayLength = I
    End Function

    Public Sub ProgressBarUpdate()
        Dim Ticks As Integer
        Dim WriteCount As Integer
        Dim ReadCount As Integer

        AddHandler FifoProgressBarUpdateTimer.Tick, AddressOf GraphTimerEventProcessor
        FifoProgressBarUpdateTimer.Interval = 100

        Do
            'Check message queue
            Application.DoEvents()
            'Dont want to run continuously
            Thread.Sleep(10)

            ' End stops the whole application, not just this loop.
            If ProgressBarExitHnd.WaitOne(10, False) Then
                End
            End If

            If ProgressBarUpdateHnd.WaitOne(500, False) Then
                'Read the current fifo depth
                GscSio4ChannelFifoCounts(1, 1, Ticks)
                ' The driver packs two 16-bit counts into Ticks; for Ticks = &H00050003, ReadCount
                ' is 3 and WriteCount is 5.
                ReadCount = Ticks And &HFFFF
                WriteCount = (Ticks And &HFFFF0000) >> 16
                F1.ChangeProgressBarValue(F1.pbRxCount, WriteCount)

                ' MaxRxCount only rises here, so pbMaxRxCount shows the highest depth seen.
                If WriteCount > MaxRxCount Then
                    MaxRxCount = WriteCount
                    F1.ChangeProgressBarValue(F1.pbMaxRxCount, WriteCount)
                End If
            End If
        Loop
    End Sub

    Public Sub TransmitData()
        Dim RetVal As Integer
        Dim PacketIndex As Integer
        Dim Message(100) As Byte
        Dim B(15) As Byte
        Dim ASCIIEncoding As New ASCIIEncoding
        Dim LoopIndex As Integer
        Dim PacketLength As Integer


        ' Bounds 0 to 3 give four events, one per handle constant.
        ReDim WaitHndls(3)
        WaitHndls(SingleTransmitHnd) = New AutoResetEvent(False)
        WaitHndls(MultiTransmitHnd) = New AutoResetEvent(False)
        WaitHndls(TimerHnd) = New AutoResetEvent(False)
        WaitHndls(ExitHnd) = New AutoResetEvent(False)

        AddHandler ContinuousPacketTimer.Elapsed, AddressOf PacketTimerEventProcessor
        ContinuousPacketTimer.Interval = PacketPause

        PacketLength = CommThreads.PacketSize
        TxPacketCount = 0
        F1.AppendControlText(F1.tbActivityLog, "TxThread starting using board " & F1.BoardNumber.ToString & " and channel " & F1.TxChannel.ToString & ControlChars.CrLf)

        ' RetVal is later overwritten by the transmit result, where zero means success and keeps
        ' the loop going.
        Do Until RetVal = ExitHnd
            RetVal = WaitHandle.WaitAny(WaitHndls, MaxPacketSize, False)
            ' WaitAny returns WaitHandle.WaitTimeout when no handle is set within the wait, so a
            ' timeout sends nothing and only loops again.
            If (RetVal <> WaitHandle.WaitTimeout) And (RetVal <> ExitHnd) Then
                If RetVal = MultiTransmitHnd Then
                    ' Each toggle flips continuous mode; switching on also sends one packet at
                    ' once below, switching off sends nothing.
                    If ContinuousMode Then
                        'Turn it off
                        ContinuousMode = False
                        ContinuousPacketTimer.Stop()
                        FifoProgressBarUpdateTimer.Stop()
                    Else
                        'Turn it on
                        ContinuousMode = True
                        ContinuousPacketTimer.Start()
                        FifoProgressBarUpdateTimer.Start()
                    End If
                End If


                ' A single-send or timer wake always sends; a toggle wake sends only when it has
                ' just switched continuous mode on.
                If (RetVal <> MultiTransmitHnd) Or (ContinuousMode = True) Then
                    For LoopIndex = 1 To PacketBurst

                        'Fill with data
                        PacketIndex = 0
                        PacketLength = CommThreads.PacketSize
                        ' Byte 0 holds the length, byte 2 the low byte of the count (count 300
                        ' gives 44), bytes 4 to 14 their own index; bytes 1 and 3 are never
                        ' written and stay zero.
                        B(PacketIndex) = CommThreads.PacketSize
                        PacketIndex += 2
                        B(PacketIndex) = TxPacketCount And &HFF
                        PacketIndex += 2
                        ' Ends with PacketIndex equal to PacketLength, and both are passed to the
                        ' transmit call.
                        Do While PacketIndex < PacketLength
                            B(PacketIndex) = PacketIndex And &HFF
                            PacketIndex += 1
                        Loop

                        'Put it in the fifo
                        RetVal = GscSio4ChannelTransmitData(F1.BoardNumber, F1.TxChannel, B, PacketLength, PacketIndex)

                        'Check for errors
                        If RetVal Then
                            'There was an error
                            GscGetErrorString(RetVal, Message)
                            F1.AppendControlText(F1.tbActivityLog, ASCIIEncoding.GetString(Message, 0, GetASCIIByteArrayLength(Message)) & ControlChars.CrLf)
                            ' An error leaves the loop, as the exit event does.
                            Exit Do
                        End If
                        ' Counted only after a successful transmit; tbTxCount shows the full
                        ' count, not the wrapped byte.
                        TxPacketCount += 1
                        F1.ChangeControlText(F1.tbTxCount, TxPacketCount.ToString)
                    Next
                End If
            End If
            Application.DoEvents()
        Loop

        ' Both timers stop on either way out, exit event or transmit error.
        ContinuousPacketTimer.Stop()
        FifoProgressBarUpdateTimer.Stop()
        F1.AppendControlText(F1.tbActivityLog, "TxThread terminating" & ControlChars.CrLf)
    End Sub


End Module

Friend Delegate Sub ChangePBValueDelegate(ByVal ctrl As ProgressBar, ByVal val As Integer)
End Namespace
