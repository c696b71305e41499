Imports System.Reflection
Imports System.Threading
Imports SolvaRa
Imports Tester
Imports Xunit
Imports Xunit.Abstractions
Imports Xunit.Sdk

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestCaseOrderer("ByName", "App.Tests")>

''' <summary>Runs a class's tests in the order of their names.</summary>
Public Class ByName
    Implements ITestCaseOrderer

    ''' <summary>
    ''' Sorts only by method name, so Check_Run_… runs before Job1 to Job4 and the jobs run in
    ''' number order; Job4 closes the window and has to run last.
    ''' </summary>
    Public Function OrderTestCases(Of C As ITestCase)(testCases As IEnumerable(Of C)) As IEnumerable(Of C) Implements ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name)
    End Function
End Class

''' <summary>App's start, the Visual Basic Form1, run on a UI thread of its own.</summary>
Public Class Form1Window
    Public ReadOnly UiThread As Thread
    Public ReadOnly Form As Form1

    Public Sub New()
        ' Runs the entry point of the assembly holding Form1 on this new thread, so the program's
        ' message loop and every form it opens belong to this thread and not to the test thread.
        UiThread = New Thread(Sub() GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, Nothing))
        ' Windows Forms needs a single-threaded apartment, and the apartment can only be set
        ' before Start.
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        ' Blocks until a visible Form1 exists; after 15 seconds WaitFor gives up, and Form is then
        ' Nothing.
        Form = WaitFor(Function() Shown(Of Form1)())
    End Sub

    Public Shared Function Shown(Of F As Form)() As F
        Return Application.OpenForms.OfType(Of F)().FirstOrDefault(Function(f1) f1.Visible)
    End Function

    Public Shared Function WaitFor(Of R)(found As Func(Of R)) As R
        Dim result As R = found()
        Dim clock = Stopwatch.StartNew()
        ' Nothing is the default value of R, so for a value type such as Integer a result of 0
        ' also counts as not found; the loop polls every 20 ms and returns that default on
        ' timeout.
        Do While EqualityComparer(Of R).Default.Equals(result, Nothing) And clock.ElapsedMilliseconds < 15000
            Thread.Sleep(20)
            result = found()
        Loop
        Return result
    End Function

    Public Function Field(name As String) As Object
        ' Reads public and private instance fields; a name Form1 lacks makes GetField return
        ' Nothing, and GetValue then throws.
        Return GetType(Form1).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Form)
    End Function

    Public Function Control(Of T As Control)(name As String) As T
        ' Searches nested containers too; if no control has the name, indexing the empty array
        ' throws.
        Return CType(Form.Controls.Find(name, True)(0), T)
    End Function

    Public Sub Ui(work As Action)
        ' Invoke runs the work on the UI thread and waits for it to finish, so exceptions from the
        ' work reach the test.
        Form.Invoke(work)
    End Sub

    Public Function Text(name As String) As String
        Return CStr(Form.Invoke(Function() Control(Of Control)(name).Text))
    End Function

    Public Sub Click(name As String)
        ' PerformClick runs synchronously, so a handler that opens a modal box would block this
        ' call; use ClickLater then.
        Ui(Sub() Control(Of Button)(name).PerformClick())
    End Sub

    Public Sub ClickLater(name As String)
        ' BeginInvoke returns at once, which leaves the test thread free to find and close a modal
        ' box the click opens.
        Form.BeginInvoke(New Action(Sub() Control(Of Button)(name).PerformClick()))
    End Sub

    ''' <summary>The text of the message box that the program shows, which is then closed.</summary>
    Public Function MessageBoxText() As String
        ' The box is recognised only by its type name, since its class is not public.
        Dim box = WaitFor(Function() Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm"))
        Ui(Sub() box.Close())
        ' The text is read from the box's private field after Close, since the object is still
        ' there.
        Return CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box))
    End Function
End Class

''' <summary>
''' The Visual Basic Tester as App starts it, once for all these tests: the jobs are named Job1 to
''' Job4 and run last, in order, after the check.
''' </summary>
Public Class Form1Tests
    Implements IClassFixture(Of Form1Window)

    Private ReadOnly w As Form1Window

    Public Sub New(window As Form1Window)
        w = window
    End Sub

    Private Shared Function Pin(channel As Integer) As Integer
        Dim value As Integer = -1
        ' The board call must return 0; the -1 start value is only seen if it fails.
        Assert.Equal(0, GscWin32.GscSio4ChannelGetPinValue(1, channel, 66, value))
        Return value
    End Function

    Private Sub EnterLane1(speed As String)
        w.Ui(Sub()
                 w.Control(Of CheckBox)("chkEnabled1").Checked = True
                 w.Control(Of TextBox)("tbSpeed1").Text = speed
                 w.Control(Of TextBox)("tbPulse1").Text = "20"
                 w.Control(Of TextBox)("tbTime1").Text = "10000"
             End Sub)
    End Sub

    Private Function Row(table As Integer(,)) As Integer()
        ' Takes columns 0 to 3 of row 0, the lane 1 row.
        Return Enumerable.Range(0, 4).Select(Function(i) table(0, i)).ToArray()
    End Function

    <Fact>
    Public Sub Check_Run_LaneTextThatIsNoNumberOrSpeedZero_ShowsMessageAndStaysStopped()
        ' Both a non-numeric speed and a zero speed must show the same message and leave the
        ' button reading "Run".
        For Each speed In {"fast", "0"}
            EnterLane1(speed)
            w.ClickLater("bRun")
            Assert.Equal("You must supply valid values for all lane1 parameters.", w.MessageBoxText())
            Assert.Equal("Run", w.Text("bRun"))
        Next
    End Sub

    <Fact>
    Public Sub Job1_Open_SetsUpTheBoardAndStartsTheLaneThread()
        Assert.Equal("Tester", CStr(w.Form.Invoke(Function() w.Form.Text)))
        Assert.Equal("Lane 3", w.Text("gbLane3"))
        Assert.True(CType(w.Field("LaneThread"), Thread).IsAlive)

        ' Channel 1 sends at 9600 bps with 10 bits a byte (mode 1): 96 bytes take 100 ms
        Dim sent As Integer
        Dim clock = Stopwatch.StartNew()
        Assert.Equal(0, GscWin32.GscSio4ChannelTransmitDataAndWait(1, 1, New Byte(95) {}, 96, 1000, sent))
        Assert.InRange(clock.ElapsedMilliseconds, 95, 250)
        ' No lane has run yet, so pin 66 of channel 1 still reads 0.
        Assert.Equal(0, Pin(1))
    End Sub

    <Fact>
    Public Sub Job2_Run_FillsPatternAndDelays()
        EnterLane1("40")
        w.Click("bRun")
        Assert.Equal("Pause", w.Text("bRun"))
        ' From the left the cycle is 1, 3, 2, 0; from the right (below) bits 0 and 1 trade places,
        ' so 1 and 2 swap to give 2, 3, 1, 0.
        Assert.Equal({1, 3, 2, 0}, Row(w.Form.lanePattern))
        Assert.Equal({-554423, -288462, -554423, -100000000}, Row(w.Form.laneDelay))
        ' The second click pauses the lane before the direction changes.
        w.Click("bRun")

        w.Ui(Sub() w.Control(Of CheckBox)("chkFromRight1").Checked = True)
        w.Click("bRun")
        Assert.Equal({2, 3, 1, 0}, Row(w.Form.lanePattern))
        w.Click("bRun")
        ' Cleared again so that Job3 starts from the left.
        w.Ui(Sub() w.Control(Of CheckBox)("chkFromRight1").Checked = False)
    End Sub

    ''' <summary>The pattern step that pin 66 of channels 1 (bit 0) and 2 (bit 1) show.</summary>
    Private Shared Function PatternStep() As Integer
        ' In Visual Basic << binds tighter than Or, so channel 2 lands in bit 1: pins 1 and 1 give
        ' 1 Or 2 = 3.
        Return Pin(1) Or Pin(2) << 1
    End Function

    ''' <summary>Runs for a while: the changes of step seen, as "from>to"; then pauses.</summary>
    Private Function RunAndWatchThePins() As HashSet(Of String)
        Dim changes As New HashSet(Of String)
        w.Click("bRun")
        Dim last = PatternStep()
        Dim clock = Stopwatch.StartNew()
        ' Polls without sleeping for 400 ms so that short steps are not missed; the set keeps each
        ' change once.
        Do While clock.ElapsedMilliseconds < 400
            Dim current = PatternStep()
            If current <> last Then changes.Add(last & ">" & current)
            last = current
        Loop
        w.Click("bRun")
        Assert.Equal("Run", w.Text("bRun"))
        Return changes
    End Function

    <Fact>
    Public Sub Job3_RunThenPause_LaneThreadWritesThePatternToPin66UntilPaused()
        EnterLane1("40")
        ' Superset lets extra changes pass but requires the whole cycle 1>3>2>0>1 to have been
        ' seen.
        Assert.Superset(New HashSet(Of String) From {"1>3", "3>2", "2>0", "0>1"}, RunAndWatchThePins())
        ' The lane thread gets 50 ms to react to the pause, then the step must stay unchanged for
        ' 100 ms.
        Thread.Sleep(50)
        Dim paused = PatternStep()
        Thread.Sleep(100)
        Assert.Equal(paused, PatternStep())

        w.Ui(Sub() w.Control(Of CheckBox)("chkFromRight1").Checked = True)
        Assert.Superset(New HashSet(Of String) From {"2>3", "3>1", "1>0", "0>2"}, RunAndWatchThePins())
    End Sub

    <Fact>
    Public Sub Job4_Ok_StopsTheLaneThreadAndClosesTheWindow()
        ' The thread is taken before closing, while the form still exists.
        Dim laneThread = CType(w.Field("LaneThread"), Thread)
        w.ClickLater("bOk")
        ' The UI thread ends only when the program's entry point returns, that is when the
        ' application has exited.
        Assert.True(w.UiThread.Join(10000))
        Assert.True(laneThread.Join(5000))
    End Sub
End Class

''' <summary>The Visual Basic Tester closed by its title bar, on a window of its own.</summary>
Public Class Form1CloseTests
    Implements IClassFixture(Of Form1Window)

    ''' <summary>
    ''' A separate fixture class gets its own Form1Window, so this test starts a fresh window.
    ''' </summary>
    Private ReadOnly w As Form1Window

    Public Sub New(window As Form1Window)
        w = window
    End Sub

    <Fact>
    Public Sub TitleBarClose_StopsTheLaneThreadAndTheProgramEnds()
        Dim laneThread = CType(w.Field("LaneThread"), Thread)
        ' Close posted through BeginInvoke takes the same closing path as the title bar, without
        ' blocking the test thread.
        w.Form.BeginInvoke(New Action(AddressOf w.Form.Close))
        Assert.True(w.UiThread.Join(10000))
        Assert.True(laneThread.Join(5000))
    End Sub
End Class
