/*
 * Tests for the API Validator's main window, driven from the test thread through ProgramWindow.
 * Main runs on an STA thread of its own, and controls are reached by field name through
 * reflection, with each read or write marshalled onto the UI thread by Invoke. The assembly
 * attributes turn off parallel runs and order tests by method name, so every Check_ test sorts
 * before Job1 ("C" < "J"). All tests share one window, so checks that change a setup put it back
 * before they end, leaving the values the jobs expect.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using APIValidator;
using SolvaRa;
using Xunit;

[assembly: CollectionBehavior (DisableTestParallelization = true)]
[assembly: TestCaseOrderer ("ByName", "APIValidator.Tests")]

/// <summary>
/// The base constructor gets no exit button, so Dispose leaves the program running; Job4 is what
/// ends it.
/// </summary>
public class ValidatorWindow : ProgramWindow<Form1>
{
	/// <summary>Opens a test's setup dialog, lets choose fill it in, and presses OK or Cancel.</summary>
	public void Configure (string button, Action<TestSetup> choose, string press = "bOK")
	{
		// The click is queued with BeginInvoke and not waited for, because the button's handler
		// shows TestSetup modally and would not return until the dialog closes.
		IAsyncResult clicked = ClickLater (button);
		// WaitFor polls every 20 ms, for up to 15 s, for a visible TestSetup; if none appears, ts
		// is null and choose fails.
		TestSetup ts = WaitFor (() => Find<TestSetup> ());
		// Filling in the dialog and pressing its button happen in one Invoke on the UI thread;
		// press defaults to bOK.
		Ui (() => { choose (ts); ((Button) Get (ts, press)).PerformClick (); });
		// EndInvoke waits for the original click handler to return, so whatever it does after the
		// dialog closes is finished before the caller reads the form.
		Form.EndInvoke (clicked);
	}

	/// <summary>
	/// Each of the three check boxes is set, checked only if named here; then Click waits on Invoke
	/// until bRunSingle's handler returns, so statuses can be read straight after.
	/// </summary>
	public void RunOnly (params string[] checkBoxes)
	{
		Ui (() => {
			foreach (string name in new[] { "chkThroughput", "chkData", "chkIntLat" })
				((CheckBox) Get (Form, name)).Checked = checkBoxes.Contains (name);
		});
		Click ("bRunSingle");
	}
}

/// <summary>
/// The API Validator as its Main starts it, once for all these tests: the jobs are named Job1 to
/// Job4 and run last, in order, after the checks.
/// </summary>
public class Form1Tests : IClassFixture<ValidatorWindow>
{
	readonly ValidatorWindow w;

	public Form1Tests (ValidatorWindow window)
	{
		w = window;
	}

	static void Set (TestSetup ts, string control, string text)
	{
		((Control) ValidatorWindow.Get (ts, control)).Text = text;
	}

	static void Select (TestSetup ts, string combo, string item)
	{
		ComboBox cb = (ComboBox) ValidatorWindow.Get (ts, combo);
		// The item is matched by its ToString; a name that is not in the list gives IndexOf -1,
		// which clears the selection, and the "nothing chosen" check relies on this.
		cb.SelectedIndex = cb.Items.Cast<object> ().Select (i => i.ToString ()).ToList ().IndexOf (item);
	}

	[Fact]
	public void Job1_Open_ShowsEachTestsConfiguration ()
	{
		Assert.Equal ("API Validator", w.Ui (() => w.Form.Text));
		string cfg = w.Text ("lbThruCfg");
		Assert.Contains ("Board 1 - Channel 1, ASYNC mode,", cfg);
		Assert.Contains ("128 bytes @ 115200 bps (100 loops)", cfg);
		Assert.Contains ("Board #1 - Channel #1, NRZ encoding", cfg);
		Assert.Contains ("1024 bytes @ 19200 bps (1 loops)", w.Text ("lbDataCfg"));
		Assert.Contains ("HDLC mode", w.Text ("lbIntLatCfg"));
	}

	[Fact]
	public void Job2_Configure_ShowsCurrentValues_OkWritesThemBack_CancelChangesNothing ()
	{
		string shown = null;
		w.Configure ("bCfgThroughput", ts => {
			// The eight controls' texts, in this order and joined by "|", are compared below with
			// "1|1|1|128|115200|100|ASYNC|NRZ".
			shown = string.Join ("|", new[] { "cbXmitBoard", "cbXmitChan", "cbRecvChan", "tbPacketSize",
				"tbBitRate", "tbLoops", "cbProtocol", "cbEncoding" }.Select (c => ((Control) ValidatorWindow.Get (ts, c)).Text));
			Assert.Equal (new object[] { 1, 2, 3, 4 }, ((ComboBox) ValidatorWindow.Get (ts, "cbRecvChan")).Items.Cast<object> ());
			Assert.Equal (Form1.gscb.nBoards, ((ComboBox) ValidatorWindow.Get (ts, "cbXmitBoard")).Items.Count);
			Assert.Equal (8, ((ComboBox) ValidatorWindow.Get (ts, "cbEncoding")).Items.Count);
			Assert.Equal (new object[] { "ASYNC", "HDLC", "SYNC", "BISYNC" }, ((ComboBox) ValidatorWindow.Get (ts, "cbProtocol")).Items.Cast<object> ());
			// Loops changed to 7 and then Cancel pressed: the test must still have 100 loops.
			Set (ts, "tbLoops", "7");
		}, "bCancel");
		Assert.Equal ("1|1|1|128|115200|100|ASYNC|NRZ", shown);
		Assert.Equal (100, w.Form.ThruTest.loops);

		w.Configure ("bCfgThroughput", ts => { Set (ts, "tbLoops", "50"); Select (ts, "cbEncoding", "NRZB"); });
		Assert.Equal (50, w.Form.ThruTest.loops);
		Assert.Contains ("(50 loops)", w.Text ("lbThruCfg"));
		Assert.Contains ("NRZB encoding", w.Text ("lbThruCfg"));
		// ASYNC counts 10 bits a byte: 10 × 128 bytes × 1000 / 115200 bps ≈ 11.111 ms, compared to
		// 6 decimals.
		Assert.Equal (10.0 * 128 * 1000 / 115200, w.Form.ThruTest.packetTransferTime, 6);
	}

	[Fact]
	public void Check_Configure_ProtocolSetsBitsPerByteOfTransferTime ()
	{
		w.Configure ("bCfgData", ts => Select (ts, "cbProtocol", "ASYNC"));
		// 10 × 1024 × 1000 / 19200 ≈ 533.333 ms for ASYNC; HDLC uses 8 bits, ≈ 426.667 ms. The
		// data test is left in HDLC mode.
		Assert.Equal (10.0 * 1024 * 1000 / 19200, w.Form.DataTest.packetTransferTime, 6);
		Assert.Contains ("ASYNC mode", w.Text ("lbDataCfg"));

		w.Configure ("bCfgData", ts => Select (ts, "cbProtocol", "HDLC"));
		Assert.Equal (8.0 * 1024 * 1000 / 19200, w.Form.DataTest.packetTransferTime, 6);
	}

	[Fact]
	public void Check_Configure_TextThatIsNoNumberOrNothingChosen_KeepsTheDialogOpenAndTheTestAsItWas ()
	{
		// The dialog is opened by hand because it must stay open across three bad entries.
		IAsyncResult clicked = w.ClickLater ("bCfgThroughput");
		TestSetup ts = ValidatorWindow.WaitFor (() => ValidatorWindow.Find<TestSetup> ());
		// Each entry also repairs the previous bad field, so exactly one parameter is invalid at a
		// time: empty loops, then no encoding, then no protocol.
		foreach (Action<TestSetup> enter in new Action<TestSetup>[] {
			t => { Select (t, "cbRecvChan", "2"); Set (t, "tbLoops", ""); },
			t => { Set (t, "tbLoops", "100"); Select (t, "cbEncoding", "none"); },
			t => { Select (t, "cbEncoding", "NRZ"); Select (t, "cbProtocol", "none"); } })
		{
			w.Ui (() => enter (ts));
			// OK is queued on the dialog because its handler shows a message box modally;
			// MessageBoxText closes the box, letting the handler return.
			ts.BeginInvoke ((Action) (() => ((Button) ValidatorWindow.Get (ts, "bOK")).PerformClick ()));
			Assert.Equal ("You must supply valid values for all test parameters.", w.MessageBoxText ());
			Assert.True (w.Ui (() => ts.Visible));
		}
		w.Ui (() => ((Button) ValidatorWindow.Get (ts, "bCancel")).PerformClick ());
		w.Form.EndInvoke (clicked);
		// The receive channel set to 2 in the first entry must not have reached the test, since
		// the dialog was cancelled.
		Assert.Equal (1, w.Form.ThruTest.rxChannel);
		Assert.Equal (100, w.Form.ThruTest.loops);
	}

	[Fact]
	public void Check_SecondWrapper_KeepsTheEncodingAndModeNames ()
	{
		// An instance is made before the static lists are counted; 8 and 4 match the encoding and
		// protocol item counts checked in Job2.
		new GscWin32 ();
		Assert.Equal (8, GscWin32.EncodingStrings.Count);
		Assert.Equal (4, GscWin32.ModeStrings.Count);
	}

	[Fact]
	public void Check_InterruptThatDoesNotOccurInTime_IsReportedInsteadOfATime ()
	{
		// at 1,000,000 bps the Rx FIFO fills in 262 ms, after the 200 ms a pass waits
		w.Configure ("bCfgIntLat", ts => { Set (ts, "tbBitRate", "1000000"); Set (ts, "tbLoops", "1"); });
		w.RunOnly ("chkIntLat");
		Assert.Equal ("Loop 1: the Rx FIFO full interrupt did not occur", w.Text ("lbIntLatStatus"));
		// Bit rate 10,000,000 and 10 loops are restored, the values Job3's latency times and "Tx
		// Count: 10" assume.
		w.Configure ("bCfgIntLat", ts => { Set (ts, "tbBitRate", "10000000"); Set (ts, "tbLoops", "10"); });
	}

	[Fact]
	public void Check_SettingTheBoardRefuses_PutsDriverErrorInStatus ()
	{
		// "0" passes the dialog's number check; it is the driver that refuses it when the test
		// runs.
		w.Configure ("bCfgThroughput", ts => Set (ts, "tbBitRate", "0"));
		w.RunOnly ("chkThroughput");
		Assert.StartsWith ("Invalid bit rate", w.Text ("lbThruStatus"));
		Assert.Equal ("Skipped", w.Text ("lbDataStatus"));
		Assert.Equal ("Skipped", w.Text ("lbIntLatStatus"));
		w.Configure ("bCfgThroughput", ts => Set (ts, "tbBitRate", "115200"));
	}

	[Fact]
	public void Check_DataTransferToAReceiverNothingSendsTo_ReportsTheLoopInError ()
	{
		// Nothing sends to channel 3, so none of the 0x400 (1024) bytes of the packet arrive.
		w.Configure ("bCfgData", ts => Select (ts, "cbRecvChan", "3"));
		w.RunOnly ("chkData");
		string status = w.Text ("lbDataStatus");
		Assert.Contains ("Loop 1:    0X bytes out of  400X transfered", status);
		Assert.Contains ("Test Completed. 1 out of 1 loops had errors", status);
		w.Configure ("bCfgData", ts => Select (ts, "cbRecvChan", "1"));
	}

	static double Number (string text, string pattern)
	{
		// The first capture group is parsed in the current culture, the pattern accepting either
		// '.' or ',' as separator; if nothing matches, the empty group makes Parse throw.
		return double.Parse (Regex.Match (text, pattern).Groups [1].Value, CultureInfo.CurrentCulture);
	}

	[Fact]
	public void Job3_RunSinglePass_RunsAllThreeTests ()
	{
		w.RunOnly ("chkThroughput", "chkData", "chkIntLat");

		string thru = w.Text ("lbThruStatus");
		// 1000 / 11.111 ms per packet gives the expected 90.00 packets/sec; the measured value may
		// fall to 80.
		Assert.Contains ("packets/sec (90.00)", thru);
		Assert.InRange (Number (thru, @"Throughput = ([\d.,]+)"), 80, 91);

		string data = w.Text ("lbDataStatus");
		Assert.Contains ("Loop 1 completed without errors", data);
		Assert.EndsWith ("Test Completed with no errors.", data);

		string intLat = w.Text ("lbIntLatStatus");
		Assert.InRange (Number (intLat, @"Almost Time:\s*([\d.,]+) ms"), 13.11, 15.5);
		Assert.InRange (Number (intLat, @"Full Time  :\s*([\d.,]+) ms"), 26.21, 28.5);
		// The expected times in parentheses are one tenth of the 262 ms at 1,000,000 bps, since
		// the rate is now ten times that.
		Assert.Contains ("( 13.11 ms)", intLat);
		Assert.Contains ("( 26.21 ms)", intLat);
		Assert.EndsWith ("Tx Count: 10", intLat);
	}

	[Fact]
	public void Job4_Exit_ClosesTheWindowAndTheProgramEnds ()
	{
		// The click is queued, then Main's thread must end within 10 s; no worker threads are
		// named.
		Assert.True (w.ExitEnds ("bExit"));
		Assert.Empty (Application.OpenForms.OfType<Form1> ());
	}
}
