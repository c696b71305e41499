/*
 * Tests for the C# Tester: Main runs on its own thread, and one window is shared by the tests of a
 * class, checks first and then the jobs in name order. The lane thread's pattern and delay arrays
 * are read through reflection, and pin 66 of channels 1 and 2 is read through the driver to watch
 * the pattern being written. ProgramWindow<fTester> is used directly with no exit button, so Job4
 * or the close test ends each instance.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using SolvaRa;
using Tester;
using Xunit;

[assembly: CollectionBehavior (DisableTestParallelization = true)]
[assembly: TestCaseOrderer ("ByName", "Tester.Tests")]

/// <summary>
/// The C# Tester as its Main starts it, once for all these tests: the jobs are named Job1 to Job4
/// and run last, in order, after the checks.
/// </summary>
public class fTesterTests : IClassFixture<ProgramWindow<fTester>>
{
	readonly ProgramWindow<fTester> w;
	readonly LaneThread lane;

	public fTesterTests (ProgramWindow<fTester> window)
	{
		w = window;
		// The lane object is fetched once, from the form's oPinPattern field.
		lane = (LaneThread) ProgramWindow<fTester>.Get (w.Form, "oPinPattern");
	}

	static int Pin (int channel)
	{
		// The -1 start only matters if the read fails, and the status is asserted to be 0.
		int value = -1;
		Assert.Equal (0, GscWin32.GscSio4ChannelGetPinValue (1, channel, 66, ref value));
		return value;
	}

	void Check (string checkBox, bool value)
	{
		w.Ui (() => ((CheckBox) ProgramWindow<fTester>.Get (w.Form, checkBox)).Checked = value);
	}

	[Fact]
	public void Check_Run_LaneTextThatIsNoNumberOrSpeedZero_ShowsMessageAndStaysStopped ()
	{
		foreach (string speed in new[] { "fast", "0" })
		{
			w.Ui (() => ((TextBox) ProgramWindow<fTester>.Get (w.Form, "tbSpeed1")).Text = speed);
			// Queued, because the Run handler shows the error message box modally.
			w.ClickLater ("bRun");
			Assert.Equal ("You must supply valid values for all lane1 parameters.", w.MessageBoxText ());
			Assert.Equal ("Run", w.Text ("bRun"));
		}
		// A valid speed is put back for the jobs.
		w.Ui (() => ((TextBox) ProgramWindow<fTester>.Get (w.Form, "tbSpeed1")).Text = "40");
	}

	[Fact]
	public void Job1_Open_SetsUpTheBoardAndStartsTheLaneThread ()
	{
		Assert.Equal ("Tester", w.Ui (() => w.Form.Text));
		Assert.Equal (new[] { "Lane 1", "Lane 2", "Lane 3" },
			w.Ui (() => w.Form.Controls.OfType<GroupBox> ().Select (g => g.Text).OrderBy (t => t).ToArray ()));
		Assert.True (((Thread) ProgramWindow<fTester>.Get (w.Form, "tLane1")).IsAlive);

		// Channel 1 sends at 9600 bps with 10 bits a byte (mode 1): 96 bytes take 100 ms
		int sent = 0;
		var clock = System.Diagnostics.Stopwatch.StartNew ();
		Assert.Equal (0, GscWin32.GscSio4ChannelTransmitDataAndWait (1, 1, new byte [96], 96, 1000, ref sent));
		// 95 to 250 ms around the 100 ms the comment above works out.
		Assert.InRange (clock.ElapsedMilliseconds, 95, 250);
		Assert.Equal (0, Pin (1));
	}

	[Fact]
	public void Job2_Run_FillsPatternAndDelays ()
	{
		w.Click ("bRun");
		Assert.Equal ("Pause", w.Text ("bRun"));
		// Lane 1's first row after Run; ticking chkRight1 swaps 1 and 2, giving 2, 3, 1, 0, while
		// the delays stay the same.
		Assert.Equal (new[] { 1, 3, 2, 0 }, Enumerable.Range (0, 4).Select (i => lane.lanePattern [0, i]));
		Assert.Equal (new[] { -554423, -3461537, -554423, -100000000 }, Enumerable.Range (0, 4).Select (i => lane.laneDelay [0, i]));
		w.Click ("bRun");

		Check ("chkRight1", true);
		w.Click ("bRun");
		Assert.Equal (new[] { 2, 3, 1, 0 }, Enumerable.Range (0, 4).Select (i => lane.lanePattern [0, i]));
		w.Click ("bRun");
		Check ("chkRight1", false);
	}

	/// <summary>The pattern step that pin 66 of channels 1 (bit 0) and 2 (bit 1) show.</summary>
	static int Step ()
	{
		// Pins 1 and 1 give step 3; pin 1 at 0 and pin 2 at 1 give step 2.
		return Pin (1) | Pin (2) << 1;
	}

	/// <summary>Runs for a while: the changes of step seen, as "from>to"; then pauses.</summary>
	HashSet<string> RunAndWatchThePins ()
	{
		var changes = new HashSet<string> ();
		w.Click ("bRun");
		int last = Step ();
		// A busy loop with no sleep for 400 ms, so short steps are not skipped; each change is
		// kept as "from>to".
		for (var clock = Stopwatch.StartNew (); clock.ElapsedMilliseconds < 400; )
		{
			int step = Step ();
			if (step != last)
				changes.Add (last + ">" + step);
			last = step;
		}
		w.Click ("bRun");
		Assert.Equal ("Run", w.Text ("bRun"));
		return changes;
	}

	[Fact]
	public void Job3_RunThenPause_LaneThreadWritesThePatternToPin66UntilPaused ()
	{
		// The four changes of the cycle 1→3→2→0→1 must all be seen; other changes are allowed.
		Assert.Superset (new HashSet<string> { "1>3", "3>2", "2>0", "0>1" }, RunAndWatchThePins ());
		// After the 50 ms settling time, the pins must not change for 100 ms while paused.
		Thread.Sleep (50);
		int paused = Step ();
		Thread.Sleep (100);
		Assert.Equal (paused, Step ());

		Check ("chkRight1", true);
		Assert.Superset (new HashSet<string> { "2>3", "3>1", "1>0", "0>2" }, RunAndWatchThePins ());
		Check ("chkRight1", false);
	}

	[Fact]
	public void Job4_OK_StopsTheLaneThreadAndClosesTheWindow ()
	{
		// bOK is queued; Main and tLane1 must each end within 10 s.
		Assert.True (w.ExitEnds ("bOK", "tLane1"));
	}
}

/// <summary>The C# Tester closed by its title bar, on a window of its own.</summary>
public class fTesterCloseTests : IClassFixture<ProgramWindow<fTester>>
{
	readonly ProgramWindow<fTester> w;

	public fTesterCloseTests (ProgramWindow<fTester> window)
	{
		w = window;
	}

	[Fact]
	public void TitleBarClose_StopsTheLaneThreadAndTheProgramEnds ()
	{
		Assert.True (w.CloseEnds ("tLane1"));
	}
}
