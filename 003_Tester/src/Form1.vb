' A form drives a lane test run by a LaneThread worker. The constructor starts the worker's
' WritePinPattern on its own thread, takes references to the worker's lanePattern and laneDelay
' arrays and its pause event, then opens GscWin32 device 1 and sets up channels 1 and 2.
' bRun_Click fills each lane's pattern and delay rows from the checkboxes and text boxes, then
' signals the shared event. ChangeControlText and AppendControlText let other threads update
' controls by posting the change to the UI thread.
Option Explicit On

Imports System.Threading
Imports System.ComponentModel

Namespace Tester
Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        F1 = Me
        Brunswick = New LaneThread(0)
        ' Arrays are reference types, so the form and the LaneThread instance share these same
        ' array objects, and rows written in bRun_Click land in the worker's data.
        lanePattern = Brunswick.lanePattern
        laneDelay = Brunswick.laneDelay
        LaneThread = New Thread(AddressOf Brunswick.WritePinPattern)
        LaneThread.Start()
        ' the lane thread creates its pause event as it starts
        SpinWait.SpinUntil(Function() Brunswick.pauseTestEvHnd IsNot Nothing)
        PauseTestHnd = Brunswick.pauseTestEvHnd

        SolvaRa.GscWin32.GscOpen(1, SolvaRa.GscWin32.GSC_API_VERSION)
        ' Each channel is reset before its mode and TX clock pin are set.
        For channel As Integer = 1 To 2
            SolvaRa.GscWin32.GscSio4ChannelReset(1, channel)
            SolvaRa.GscWin32.GscSio4ChannelSetMode(1, channel, 1, 9600)
            SolvaRa.GscWin32.GscSio4ChannelSetPinMode(1, channel, SolvaRa.GscWin32.GSC_TOKENS.GSC_PIN_TX_CLOCK, SolvaRa.GscWin32.GSC_TOKENS.GSC_PIN_GPIO)
        Next
    End Sub

    Private LaneThread As Threading.Thread

    Const MAX_LANES As Integer = 3
    Const SENSOR_SPACING As Double = 38.44
    Const SPEED_RATIO As Double = 22176923.076923076

    Dim laneEnabled(2) As Integer
    ''' <summary>
    ''' Each lane's row uses entries 0 to 3, and laneDelay rows line up index for index with these.
    ''' </summary>
    Public lanePattern(,) As Integer
    Public laneDelay(,) As Integer
    Private TestRunning As Boolean
    Private PauseTestHnd As AutoResetEvent
    Private Brunswick As LaneThread
    Dim F1 As Form1

    ' changes control text on your main form.frm from secondary threads
    Delegate Sub ChangeCtrlTextDelegate(ByVal ctrl As Control, ByVal text As String)

    Private Sub bOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOk.Click
        ' A new Thread is a foreground thread by default, so without ending it here the process
        ' could keep running after the form closes.
        LaneThread.Abort()
        Me.Close()
    End Sub

    ' Runs or pauses the test as appropriate.
    Private Sub bRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bRun.Click
        Dim time_delay As Integer
        Dim errFlag As Boolean = False
        Dim LaneNumber As Integer
        Dim Enabled As Boolean
        Dim FromRight As Boolean
        Dim pulse_width As Integer
        Dim speed As Integer

        ' Pausing and running both signal the same event, and TestRunning records which state the
        ' form last requested.
        If TestRunning Then         ' Pause
            PauseTestHnd.Set()
            TestRunning = False
            bRun.Text = "Run"
        Else                        ' Run
            For LaneNumber = 0 To 2 ' For each lane
                Select Case LaneNumber
                    Case 0                          ' Lane 1
                        Enabled = chkEnabled1.Checked
                        FromRight = chkFromRight1.Checked
                    Case 1                          ' Lane 2
                        Enabled = chkEnabled2.Checked
                        FromRight = chkFromRight2.Checked
                    Case 2                          ' Lane 3
                        Enabled = chkEnabled3.Checked
                        FromRight = chkFromRight3.Checked
                End Select
                ' The pattern is rewritten for every lane, enabled or not. Entry 1 is always 3 and
                ' entry 3 always 0, and the direction only swaps entries 0 and 2.
                If FromRight Then
                    lanePattern(LaneNumber, 0) = 2
                    lanePattern(LaneNumber, 1) = 3
                    lanePattern(LaneNumber, 2) = 1
                    lanePattern(LaneNumber, 3) = 0
                Else
                    lanePattern(LaneNumber, 0) = 1
                    lanePattern(LaneNumber, 1) = 3
                    lanePattern(LaneNumber, 2) = 2
                    lanePattern(LaneNumber, 3) = 0
                End If

                ' A disabled lane keeps whatever laneDelay row it had before.
                If Enabled Then
                    'compute timing parameters
                    Try
                        Select Case LaneNumber
                            Case 0                          ' Lane 1
                                ' Int on the text rounds down, so "60.7" gives 60. Non-numeric
                                ' text raises InvalidCastException, which is caught below.
                                speed = Int(tbSpeed1.Text)
                                pulse_width = Int(tbPulse1.Text)
                                time_delay = Int(tbTime1.Text)
                            Case 1                          ' Lane 2
                                speed = Int(tbSpeed2.Text)
                                pulse_width = Int(tbPulse2.Text)
                                time_delay = Int(tbTime2.Text)
                            Case 2                          ' Lane 3
                                speed = Int(tbSpeed3.Text)
                                pulse_width = Int(tbPulse3.Text)
                                time_delay = Int(tbTime3.Text)
                        End Select
                        ' Step delay in hundred-nanosecond units, made negative like entry 3. At
                        ' 60 MPH, 22176923.08 / 60 = 369615.38, stored as -369615. A speed of 0
                        ' overflows the Integer and is reported below.
                        laneDelay(LaneNumber, 0) = -Int(SPEED_RATIO / speed)
                        ' Entry 0 scaled by pulse_width / SENSOR_SPACING. With -369615 and a pulse
                        ' of 10, -3696150 / 38.44 = -96153.7, and Int rounds down to -96154.
                        laneDelay(LaneNumber, 1) = Int(laneDelay(LaneNumber, 0) * Convert.ToDouble(pulse_width) / SENSOR_SPACING)
                        laneDelay(LaneNumber, 2) = laneDelay(LaneNumber, 0)
                        ' 50 ms gives -500000. More than 214748 ms overflows an Integer, reported
                        ' below.
                        laneDelay(LaneNumber, 3) = time_delay * (-10000)  'convert ms to hcms (hundred nanoseconds) and make it a delay
                    Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                        MessageBox.Show("You must supply valid values for all lane" & (LaneNumber + 1) & " parameters.", "Parameter Entry Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        errFlag = True
                        ' Leaving the loop skips the later lanes, but rows already written for
                        ' earlier lanes keep their new values.
                        Exit For
                    End Try
                End If
            Next LaneNumber
            ' After an error the event is not signalled and TestRunning and the button text stay
            ' as they were.
            If Not errFlag Then
                'turn on test
                PauseTestHnd.Set()
                TestRunning = True
                bRun.Text = "Pause"
            End If
        End If
    End Sub

    Public Sub ChangeControlText(ByVal ctrl As Control, ByVal text As String)
        If F1.InvokeRequired Then
            Dim listArgs() As Object = {ctrl, text}
            ' The call re-enters this method on the UI thread with the same arguments and returns
            ' without waiting. On that second call InvokeRequired is false and the text is set
            ' directly.
            F1.BeginInvoke(New ChangeCtrlTextDelegate(AddressOf ChangeControlText), listArgs)
            Exit Sub
        End If

        ctrl.Text = text

    End Sub

    Public Sub AppendControlText(ByVal ctrl As Control, ByVal text As String)
        If F1.InvokeRequired Then
            Dim listArgs() As Object = {ctrl, text}
            F1.BeginInvoke(New ChangeCtrlTextDelegate(AddressOf AppendControlText), listArgs)
            Exit Sub
        End If

        ' The read and the write of Text both happen on the UI thread, so appends posted from
        ' other threads run one at a time in the order they were posted.
        ctrl.Text = ctrl.Text & text

    End Sub

End Class
End Namespace
