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
		lane = (LaneThread) ProgramWindow<fTester>.Get (w.Form, "oPinPattern");
	}

	static int Pin (int channel)
	{
		int value = -1;
		Assert.Equal (0, GscWin32.GscSio4ChannelGetPinValue (1, channel, 66, ref value));
		return value;
	}

	void Check (string checkBox, bool value)
	{
		w.Ui (() => ((CheckBox) ProgramWindow<fTester>.Get (w.Form, checkBox)).Checked = value);
	}

	[Fact]
	public void Check_Run_LaneTextThatIsNoNumber_ShowsMessageAndStaysStopped ()
	{
		w.Ui (() => ((TextBox) ProgramWindow<fTester>.Get (w.Form, "tbSpeed1")).Text = "fast");
		w.ClickLater ("bRun");
		Assert.Equal ("You must supply valid values for all lane1 parameters.", w.MessageBoxText ());
		Assert.Equal ("Run", w.Text ("bRun"));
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
		Assert.InRange (clock.ElapsedMilliseconds, 95, 250);
		Assert.Equal (0, Pin (1));
	}

	[Fact]
	public void Job2_Run_FillsPatternAndDelays ()
	{
		w.Click ("bRun");
		Assert.Equal ("Pause", w.Text ("bRun"));
		Assert.Equal (new[] { 1, 3, 2, 0 }, Enumerable.Range (0, 4).Select (i => lane.lanePattern [0, i]));
		Assert.Equal (new[] { -554423, -3461537, -554423, -100000000 }, Enumerable.Range (0, 4).Select (i => lane.laneDelay [0, i]));
		w.Click ("bRun");

		Check ("chkRight1", true);
		w.Click ("bRun");
		Assert.Equal (new[] { 2, 3, 1, 0 }, Enumerable.Range (0, 4).Select (i => lane.lanePattern [0, i]));
		w.Click ("bRun");
		Check ("chkRight1", false);
	}

	/// <summary>Runs and pauses until the lane thread, whose loop takes a pause only every other pass, writes the pins.</summary>
	bool PauseUntilPinsRead (int channel1, int channel2)
	{
		for (int i = 0; i < 50; i++)
		{
			w.Click ("bRun");
			w.Click ("bRun");
			Assert.Equal ("Run", w.Text ("bRun"));
			Thread.Sleep (20 + i);	// the loop flips its running flag every 10 ms: vary the phase
			if (Pin (1) == channel1 && Pin (2) == channel2)
				return true;
		}
		return false;
	}

	[Fact]
	public void Job3_Pause_LaneThreadWritesThePatternToPin66 ()
	{
		Assert.True (PauseUntilPinsRead (1, 0));
		Check ("chkRight1", true);
		Assert.True (PauseUntilPinsRead (0, 1));
	}

	[Fact]
	public void Job4_OK_StopsTheLaneThreadAndClosesTheWindow ()
	{
		Assert.True (w.ExitEnds ("bOK", "tLane1"));
	}
}
