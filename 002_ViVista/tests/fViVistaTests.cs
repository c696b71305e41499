/*
 * Tests for ViVista, one program instance per test class: the jobs class, a title-bar close class
 * and a bad-packet class each get their own ViVistaWindow fixture. Jobs run in name order on one
 * window. Some steps call the driver directly on board 1 alongside the program, to read channel
 * 2's FIFO sizes and registers or to put packets on the wire from channel 1 to channel 2.
 */
using System.Threading;
using System.Windows.Forms;
using SolvaRa;
using ViVista;
using Xunit;

[assembly: CollectionBehavior (DisableTestParallelization = true)]
[assembly: TestCaseOrderer ("ByName", "ViVista.Tests")]

/// <summary>ViVista as its Main starts it, ended by its Exit button when the tests are done.</summary>
public class ViVistaWindow : ProgramWindow<fViVista>
{
	/// <summary>
	/// Dispose presses bExit only while Main still runs, so windows already ended by Job6 or by a
	/// title-bar close are left alone.
	/// </summary>
	public ViVistaWindow () : base ("bExit")
	{
	}

	public string Log ()
	{
		return Text ("tbActivityLog");
	}

	public bool LogShows (string text)
	{
		return Shows ("tbActivityLog", text);
	}
}

/// <summary>
/// The jobs, named Job1 to Job6 and run in that order on one window.
/// </summary>
public class fViVistaTests : IClassFixture<ViVistaWindow>
{
	readonly ViVistaWindow w;

	public fViVistaTests (ViVistaWindow window)
	{
		w = window;
	}

	[Fact]
	public void Job1_Open_SetsUpBothChannelsAndLogs ()
	{
		Assert.True (w.LogShows ("TxThread starting using board 1 and channel 1"));
		// The log is split on CRLF with empty entries dropped; just after start it must hold
		// exactly three lines.
		string[] log = w.Log ().Split (new[] { "\r\n" }, System.StringSplitOptions.RemoveEmptyEntries);
		Assert.Equal (3, log.Length);
		Assert.Contains (log, l => l.StartsWith ("Board Type: ") && l.Contains ("API Version: " + GscWin32.GSC_API_VERSION));
		Assert.Contains ("Packet Size: 15, Burst Size: 1, Inter-Burst Delay: 50", log);

		int sizes = 0;
		// The low 16 bits of channel 2's packed FIFO sizes must be the maximum of both receive
		// bars.
		GscWin32.GscSio4ChannelFifoSizes (1, 2, ref sizes);
		Assert.Equal (sizes & 0xFFFF, w.Ui (() => ((ProgressBar) ViVistaWindow.Get (w.Form, "pbRxCount")).Maximum));
		Assert.Equal (sizes & 0xFFFF, w.Ui (() => ((ProgressBar) ViVistaWindow.Get (w.Form, "pbMaxRxCount")).Maximum));
	}

	[Fact]
	public void Job2_Single_SendsOnePacketThatTheReceiveInterruptChecks ()
	{
		int tx = w.Count ("tbTxCount");
		w.Click ("bTransmit");
		// Rx is expected to reach tx + 1 too, so this assumes every earlier packet was already
		// received.
		Assert.True (ViVistaWindow.WaitFor (() => w.Count ("tbTxCount") == tx + 1 && w.Count ("tbRxCount") == tx + 1));
		Assert.DoesNotContain ("Error", w.Log ());
	}

	[Fact]
	public void Job3_Continuous_SendsEvery50msUntilStopped ()
	{
		// The timer is read through reflection, and its Enabled flag is checked from the test
		// thread.
		var graphTimer = (System.Timers.Timer) ViVistaWindow.Get (w.Form, "FifoProgressBarUpdateTimer");
		w.Ui (() => ((RadioButton) ViVistaWindow.Get (w.Form, "rbContinuous")).Checked = true);
		int tx = w.Count ("tbTxCount");

		w.Click ("bTransmit");
		Assert.Equal ("Stop Transmit", w.Text ("bTransmit"));
		Assert.False (w.Ui (() => ((GroupBox) ViVistaWindow.Get (w.Form, "gbBurst")).Enabled));
		Thread.Sleep (1000);
		// At one packet every 50 ms a second gives about 20; 8 to 24 leaves room for start-up and
		// scheduling.
		Assert.InRange (w.Count ("tbTxCount") - tx, 8, 24);
		Assert.True (graphTimer.Enabled);

		w.Click ("bTransmit");
		Assert.Equal ("Start Transmit", w.Text ("bTransmit"));
		Assert.True (w.Ui (() => ((GroupBox) ViVistaWindow.Get (w.Form, "gbBurst")).Enabled));
		// The first 300 ms lets packets already in flight land; the count must then hold still for
		// another 300 ms, and Rx must equal Tx.
		Thread.Sleep (300);
		int stopped = w.Count ("tbTxCount");
		Thread.Sleep (300);
		Assert.Equal (stopped, w.Count ("tbTxCount"));
		Assert.Equal (stopped, w.Count ("tbRxCount"));
		Assert.False (graphTimer.Enabled);
		Assert.DoesNotContain ("Error", w.Log ());
		// Single mode is put back for the jobs that follow.
		w.Ui (() => ((RadioButton) ViVistaWindow.Get (w.Form, "rbSingle")).Checked = true);
	}

	[Fact]
	public void Job4_CtsOn_TogglesRtsAndTheReceiverSeesEachEdge ()
	{
		w.Click ("bCTS");
		Assert.True (w.LogShows ("CTS Rising edge"));
		// as a person would, press again once the interrupt routine has re-enabled the interrupt
		int icr = 0;
		// WaitFor stops at true; if the register never reads 0x8200 within 15 s, the assert fails.
		Assert.True (ViVistaWindow.WaitFor (() => GscWin32.GscSio4ChannelRegisterRead (1, 2, 26, ref icr) == 0 && icr == 0x8200));
		w.Click ("bCTS");
		Assert.True (w.LogShows ("CTS Falling edge"));
	}

	[Fact]
	public void Job5_Debug_LogsTheReceiveChannelsRegisters ()
	{
		w.Click ("bDebug");
		Assert.Contains ("ICR = 80C2, SICR =   30, CMR = ", w.Log ());
	}

	[Fact]
	public void Job6_ClearLogThenExit_EndsTheProgram ()
	{
		w.Click ("bClear");
		Assert.Equal ("", w.Log ());

		// Main and both named threads must each end within 10 s of the queued click.
		Assert.True (w.ExitEnds ("bExit", "xmitThread", "fifoThread"));
	}
}

/// <summary>ViVista closed by its title bar, on a window of its own.</summary>
public class CloseTests : IClassFixture<ViVistaWindow>
{
	readonly ViVistaWindow w;

	public CloseTests (ViVistaWindow window)
	{
		w = window;
	}

	[Fact]
	public void TitleBarClose_EndsBothThreadsAndTheProgramAndClosesTheBoard ()
	{
		Assert.True (w.LogShows ("TxThread starting"));
		// The window is closed with a queued Form.Close, as the title bar would; afterwards a
		// register read on channel 2 must fail.
		Assert.True (w.CloseEnds ("xmitThread", "fifoThread"));
		int icr = 0;
		Assert.NotEqual (0, GscWin32.GscSio4ChannelRegisterRead (1, 2, 24, ref icr));
	}
}

/// <summary>
/// Wrong packets put on the wire from channel 1 to channel 2, on a window of their own: each
/// one advances the receiver's count past the sender's.
/// </summary>
public class ReceiveCheckTests : IClassFixture<ViVistaWindow>
{
	readonly ViVistaWindow w;

	public ReceiveCheckTests (ViVistaWindow window)
	{
		w = window;
		// xUnit runs this constructor for each test; waiting for the transmit thread's log line
		// makes sure the program is set up before packets are sent.
		Assert.True (w.LogShows ("TxThread starting"));
	}

	/// <summary>A packet as the transmit thread makes it, for the number the receiver expects next.</summary>
	byte[] Packet ()
	{
		// The receiver's next expected number, read through reflection, so each packet is right in
		// every field but the one a test spoils.
		int number = (int) ViVistaWindow.Get (w.Form, "rxPacketCount");
		byte[] packet = new byte [15];
		for (int i = 0; i < packet.Length; i++)
			packet [i] = (byte) i;
		// Layout: byte 0 is 0, byte 1 the length 15, bytes 2–3 the number high byte first (258
		// gives 0x01, 0x02), and every other byte its own index.
		packet [0] = 0;
		packet [1] = 15;
		packet [2] = (byte) (number >> 8);
		packet [3] = (byte) number;
		return packet;
	}

	static void Send (byte[] packet)
	{
		int sent = 0;
		// Sent straight from channel 1 through the driver, waiting up to 1000 ms for the transfer.
		Assert.Equal (0, GscWin32.GscSio4ChannelTransmitDataAndWait (1, 1, packet, packet.Length, 1000, ref sent));
	}

	[Fact]
	public void LengthFieldThatDisagrees_LogsMessageLengthError ()
	{
		byte[] packet = Packet ();
		packet [1] = 16;
		Send (packet);
		// Both lengths are printed in hex padded to two places: 15 as " F", 16 as "10".
		Assert.True (w.LogShows ("Message length Error. Expected 0x F, Received 0x10"));
	}

	[Fact]
	public void PacketNumberOutOfTurn_LogsMessageNumberError ()
	{
		byte[] packet = Packet ();
		// Byte arithmetic: the low byte of the number wraps past 255.
		packet [3] += 5;
		Send (packet);
		Assert.True (w.LogShows ("Message Number Error."));
	}

	[Fact]
	public void WrongDataByte_LogsErrorAtItsPlace ()
	{
		byte[] packet = Packet ();
		packet [9] = 0x99;
		Send (packet);
		// Byte 9 should equal its index 9; 0x99 is printed in hex as "99".
		Assert.True (w.LogShows ("Error at    9. Expected  9, Received 99"));
	}
}
