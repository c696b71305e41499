/*
 * Tests for Multithread, one program instance for each of three classes: the jobs, a title-bar
 * close, and a bad packet. Jobs run in name order after the check on a shared window, and
 * MultithreadWindow presses btnExit on Dispose while Main still runs. Packets are put on the wire
 * from channel 1 to channel 2 through the driver, in the 268-byte layout the transmit thread uses:
 * 67 groups of 4 bytes, byte 1 of each group the packet's index and byte 3 the group's index.
 */
using System.Threading;
using System.Windows.Forms;
using Multithread;
using SolvaRa;
using Xunit;

[assembly: CollectionBehavior (DisableTestParallelization = true)]
[assembly: TestCaseOrderer ("ByName", "Multithread.Tests")]

/// <summary>Multithread as its Main starts it, ended by its Exit button when the tests are done.</summary>
public class MultithreadWindow : ProgramWindow<Form1>
{
	public MultithreadWindow () : base ("btnExit")
	{
	}

	public bool LogShows (string text)
	{
		return Shows ("txtLog", text);
	}

	public int Maximum (string progressBar)
	{
		return Ui (() => ((ProgressBar) Get (Form, progressBar)).Maximum);
	}
}

/// <summary>
/// The jobs, named Job1 to Job5 and run in that order on one window.
/// </summary>
public class Form1Tests : IClassFixture<MultithreadWindow>
{
	readonly MultithreadWindow w;

	public Form1Tests (MultithreadWindow window)
	{
		w = window;
	}

	[Fact]
	public void Check_ReceiveFifoFillsWhileTheWindowIsBusy_TheBarsShowItOnTheWindowsThread ()
	{
		Assert.True (w.LogShows ("Rx Thread for Board #1, Channel #2 started."));
		// With this on, any control touched from a thread other than its owner throws, so the bars
		// must be updated on the window's thread; it is set back to false in finally.
		Control.CheckForIllegalCrossThreadCalls = true;
		try
		{
			// ten packets as the transmit thread makes them, which pile up in channel 2's FIFO
			// while the receive thread waits for the busy window
			byte[] packets = new byte [10 * 268];
			for (int i = 0; i < packets.Length; i += 4)
			{
				// For i = 540: packet 540 / 268 = 2, group (540 % 268) >> 2 = 1.
				packets [i + 1] = (byte) (i / 268);
				packets [i + 3] = (byte) (i % 268 >> 2);
			}
			int rx = w.Count ("txtRxCount");
			// Keeps the UI thread busy for 500 ms, so the ten packets pile up in channel 2's FIFO.
			w.Form.BeginInvoke ((System.Action) (() => Thread.Sleep (500)));
			int id = 0;
			Assert.Equal (0, GscWin32.GscSio4ChannelTransmitData (1, 1, packets, packets.Length, ref id));
			// pbRxMax must rise above 0 within 3 s.
			Assert.True (MultithreadWindow.WaitFor (() => w.Ui (() => ((ProgressBar) MultithreadWindow.Get (w.Form, "pbRxMax")).Value) > 0, 3000));
			Assert.True (MultithreadWindow.WaitFor (() => w.Count ("txtRxCount") == rx + 10));
		}
		finally
		{
			Control.CheckForIllegalCrossThreadCalls = false;
		}
		Assert.DoesNotContain ("Error at", w.Text ("txtLog"));
	}

	[Fact]
	public void Job1_Open_StartsTheTransmitAndReceiveThreads ()
	{
		Assert.Equal ("Multithread", w.Ui (() => w.Form.Text));
		Assert.True (w.LogShows ("Tx Thread for Board #1, Channel #1 started.\r\n"));
		Assert.True (w.LogShows ("Rx Thread for Board #1, Channel #2 started.\r\n"));

		int sizes = 0;
		GscWin32.GscSio4ChannelFifoSizes (1, 2, ref sizes);
		// The high 16 bits of the packed sizes are the Tx FIFO size and the low 16 bits the Rx
		// size.
		Assert.Equal ((sizes >> 16) & 0xFFFF, w.Maximum ("pbTx"));
		Assert.Equal (sizes & 0xFFFF, w.Maximum ("pbRx"));
		Assert.Equal (sizes & 0xFFFF, w.Maximum ("pbRxMax"));
	}

	[Fact]
	public void Job2_SendSinglePacket_IsReceivedAndChecked ()
	{
		int tx = w.Count ("txtTxCount"), rx = w.Count ("txtRxCount");
		w.Click ("bSingle");
		Assert.True (MultithreadWindow.WaitFor (() => w.Count ("txtTxCount") == tx + 1 && w.Count ("txtRxCount") == rx + 1));
		// The time is shown with exactly two decimals, like "12.34".
		Assert.Matches (@"^\d+\.\d\d$", w.Text ("txtTime"));
		Assert.DoesNotContain ("Error at", w.Text ("txtLog"));
	}

	[Fact]
	public void Job3_ContinuousPackets_ClimbTogetherUntilStopped ()
	{
		int tx = w.Count ("txtTxCount"), rx = w.Count ("txtRxCount");
		w.Click ("bCont");
		Assert.Equal ("Stop Continuous Packets", w.Text ("bCont"));
		Thread.Sleep (1000);
		// Between 30 and 105 packets in one second of continuous sending.
		Assert.InRange (w.Count ("txtTxCount") - tx, 30, 105);

		w.Click ("bCont");
		Assert.Equal ("Start Continuous Packets", w.Text ("bCont"));
		// The first wait lets packets in flight arrive; the counts must then stay fixed, with Rx
		// equal to Tx.
		Thread.Sleep (300);
		int sent = w.Count ("txtTxCount") - tx;
		Thread.Sleep (300);
		Assert.Equal (sent, w.Count ("txtTxCount") - tx);
		Assert.Equal (sent, w.Count ("txtRxCount") - rx);
		Assert.DoesNotContain ("Error at", w.Text ("txtLog"));
	}

	[Fact]
	public void Job4_NothingSentFor5s_WaitGivesUpAndWaitsAgain ()
	{
		// Up to 8 s for the log to report the receive wait timing out; a single packet sent
		// afterwards must still arrive.
		Assert.True (MultithreadWindow.WaitFor (() => w.Text ("txtLog").Contains ("Timeout waiting for the transfer"), 8000));

		int rx = w.Count ("txtRxCount");
		w.Click ("bSingle");
		Assert.True (MultithreadWindow.WaitFor (() => w.Count ("txtRxCount") == rx + 1));
		Assert.DoesNotContain ("Error at", w.Text ("txtLog"));
	}

	[Fact]
	public void Job5_ClearLogThenExit_EndsTheProgram ()
	{
		w.Click ("btnClear");
		Assert.Equal ("", w.Text ("txtLog"));

		// btnExit is queued; Main, TxThread and RxThread must each end within 10 s.
		Assert.True (w.ExitEnds ("btnExit", "TxThread", "RxThread"));
	}
}

/// <summary>Multithread closed by its title bar, on a window of its own.</summary>
public class CloseTests : IClassFixture<MultithreadWindow>
{
	readonly MultithreadWindow w;

	public CloseTests (MultithreadWindow window)
	{
		w = window;
	}

	[Fact]
	public void TitleBarClose_EndsBothThreadsAndTheProgram ()
	{
		Assert.True (w.LogShows ("Rx Thread for Board #1, Channel #2 started."));
		// The log line is waited for first, so both threads exist before the close.
		Assert.True (w.CloseEnds ("TxThread", "RxThread"));
	}
}

/// <summary>A packet whose 4-byte groups disagree, put on the wire on a window of its own.</summary>
public class ReceiveCheckTests : IClassFixture<MultithreadWindow>
{
	readonly MultithreadWindow w;

	public ReceiveCheckTests (MultithreadWindow window)
	{
		w = window;
		Assert.True (w.LogShows ("Rx Thread for Board #1, Channel #2 started."));
	}

	[Fact]
	public void GroupThatDisagrees_LogsErrorAtItsPlace ()
	{
		byte[] packet = new byte [268];
		for (int i = 0; i < packet.Length; i += 4)
		{
			packet [i + 1] = 0x07;
			// Every group carries 7 in byte 1 and its own index in byte 3.
			packet [i + 3] = (byte) (i >> 2);
		}
		// 41 is byte 1 of group 10; its index, 0x29, is printed in hex in the log line.
		packet [41] = 0x08;
		int sent = 0;
		Assert.Equal (0, GscWin32.GscSio4ChannelTransmitDataAndWait (1, 1, packet, packet.Length, 1000, ref sent));
		Assert.True (w.LogShows ("Error at   29. Expected  7, Received  8"));
	}
}
