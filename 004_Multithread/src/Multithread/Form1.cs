/*
 * Runs a window that drives a transmit worker and a receive worker for a serial board and shows
 * their progress. The constructor reads the FIFO sizes to scale the progress bars and starts a 100
 * ms poll of FIFO fill levels. It then starts the iothread transmit and receive loops on two
 * threads. The buttons reach the transmit loop only by setting its wait handles. The workers write
 * back through ChangeControlText and AppendControlText.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;
using System.Timers;
using SolvaRa;

namespace Multithread
{
	public class Form1 : System.Windows.Forms.Form
	{
		/// <summary>
		/// Both directions use board 1, so the open and close done here and in Dispose address the
		/// one board both workers use; only the channel numbers differ.
		/// </summary>
		private const int TX_BOARD = 1;
		private const int RX_BOARD = 1;
		private const int TX_CHANNEL = 1;
		private const int RX_CHANNEL = 2;

		#region Control Members

		/// <summary>
		/// Shared with both worker threads: the form sets its wait handles and reads its flag.
		/// </summary>
		private iothread CommThreadsWithState;
		private Thread TxThread;
		private Thread RxThread;
		System.Windows.Forms.Button bSingle;
		System.Windows.Forms.Button bCont;
		System.Windows.Forms.Label lblTxCount;
		System.Windows.Forms.Label lblRxCount;
		System.Windows.Forms.Label lblTime;
		public System.Windows.Forms.TextBox txtTxCount;
		public System.Windows.Forms.TextBox txtRxCount;
		public System.Windows.Forms.TextBox txtTime;
		public System.Windows.Forms.TextBox txtLog;
		System.Windows.Forms.Button btnExit;
		System.Windows.Forms.Button btnClear;
		System.Windows.Forms.ProgressBar pbTx;
		System.Windows.Forms.ProgressBar pbRx;
		System.Windows.Forms.ProgressBar pbRxMax;
		System.Windows.Forms.Label lblTx;
		System.Windows.Forms.Label lblRx;
		System.Windows.Forms.Label lblRxMax;
		private System.ComponentModel.Container components = null;
		
		#endregion

		int maxRxCount;
		int maxTxCount;
		System.Timers.Timer FifoProgressBarUpdateTimer;

		public Form1()
		{
			InitializeComponent();
		
			// query the fifo size
			int fifosize = 0;
			// The board is opened only long enough to read the sizes; TxMessage opens it again on
			// its own thread.
			GscWin32.GscOpen(TX_BOARD, GscWin32.GSC_API_VERSION);

			// get the fifo sizes
			GscWin32.GscSio4ChannelFifoSizes(TX_BOARD, 2, ref fifosize);


			// close the board
			GscWin32.GscClose(TX_BOARD);

			// convert the fifo sizes
			int txFifoSize = ((fifosize >> 16) & 0xffff);
			// One int holds both sizes: the high 16 bits give transmit and the low 16 give
			// receive, so 0x01000080 gives tx 256 and rx 128.
			int rxFifoSize = (fifosize & 0xffff);

			pbTx.Minimum = 0;
			pbTx.Maximum = txFifoSize;

			pbRx.Minimum = 0;
			pbRx.Maximum = rxFifoSize;

			pbRxMax.Minimum = 0;
			pbRxMax.Maximum = rxFifoSize;

			maxRxCount = 0;
			maxTxCount = 0;

			// The Maximum values must be set before this starts, since a ProgressBar throws if
			// Value exceeds Maximum.
			FifoProgressBarUpdateTimer = new System.Timers.Timer(100);
			// The bars are set on the window's thread.
			FifoProgressBarUpdateTimer.SynchronizingObject = this;
			FifoProgressBarUpdateTimer.Elapsed+=new ElapsedEventHandler(GraphTimerEventProcessor);
			FifoProgressBarUpdateTimer.Start();

			CommThreadsWithState = new iothread(TX_BOARD, TX_CHANNEL, RX_BOARD, RX_CHANNEL);
			// F1 must be set before either thread starts, since both log through it at once.
			CommThreadsWithState.F1 = this;

			// start the transmit thread
			TxThread = new Thread( new ThreadStart(CommThreadsWithState.TxMessage));
			// TxMessage creates WaitHndls, and the buttons index that array, so the pause gives it
			// time to get there and to open the board that RxMessage uses without opening it
			// itself.
			TxThread.Start();

			// give tx board a head start
			System.Threading.Thread.Sleep(1000);

			// start the receive thread
			RxThread = new Thread(new ThreadStart(CommThreadsWithState.RxMessage));
			RxThread.Start();

			System.Threading.Thread.Sleep(1000);
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
				// Closing by the title bar ends the worker threads too, as Exit does; the timer
				// stops and the board, with its interrupts, is closed.
				RxThread.Abort();
				TxThread.Abort();
				FifoProgressBarUpdateTimer.Dispose();
				GscWin32.GscClose(TX_BOARD);
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
			this.bSingle = new System.Windows.Forms.Button();
			this.bCont = new System.Windows.Forms.Button();
			this.lblTxCount = new System.Windows.Forms.Label();
			this.lblRxCount = new System.Windows.Forms.Label();
			this.lblTime = new System.Windows.Forms.Label();
			this.txtTxCount = new System.Windows.Forms.TextBox();
			this.txtRxCount = new System.Windows.Forms.TextBox();
			this.txtTime = new System.Windows.Forms.TextBox();
			this.txtLog = new System.Windows.Forms.TextBox();
			this.btnExit = new System.Windows.Forms.Button();
			this.btnClear = new System.Windows.Forms.Button();
			this.pbTx = new System.Windows.Forms.ProgressBar();
			this.pbRx = new System.Windows.Forms.ProgressBar();
			this.pbRxMax = new System.Windows.Forms.ProgressBar();
			this.lblTx = new System.Windows.Forms.Label();
			this.lblRx = new System.Windows.Forms.Label();
			this.lblRxMax = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// bSingle
			// 
			this.bSingle.Location = new System.Drawing.Point(29, 28);
			this.bSingle.Name = "bSingle";
			this.bSingle.Size = new System.Drawing.Size(134, 37);
			this.bSingle.TabIndex = 0;
			this.bSingle.Text = "Send Single Packet";
			this.bSingle.Click += new System.EventHandler(this.bSingle_Click);
			// 
			// bCont
			// 
			this.bCont.Location = new System.Drawing.Point(29, 74);
			this.bCont.Name = "bCont";
			this.bCont.Size = new System.Drawing.Size(134, 37);
			this.bCont.TabIndex = 1;
			this.bCont.Text = "Start Continuous Packets";
			this.bCont.Click += new System.EventHandler(this.bCont_Click);
			// 
			// lblTxCount
			// 
			this.lblTxCount.Location = new System.Drawing.Point(211, 28);
			this.lblTxCount.Name = "lblTxCount";
			this.lblTxCount.Size = new System.Drawing.Size(125, 26);
			this.lblTxCount.TabIndex = 2;
			this.lblTxCount.Text = "Tx Message Count:";
			this.lblTxCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lblRxCount
			// 
			this.lblRxCount.Location = new System.Drawing.Point(211, 55);
			this.lblRxCount.Name = "lblRxCount";
			this.lblRxCount.Size = new System.Drawing.Size(125, 27);
			this.lblRxCount.TabIndex = 3;
			this.lblRxCount.Text = "Rx Message Count:";
			this.lblRxCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lblTime
			// 
			this.lblTime.Location = new System.Drawing.Point(211, 83);
			this.lblTime.Name = "lblTime";
			this.lblTime.Size = new System.Drawing.Size(135, 27);
			this.lblTime.TabIndex = 4;
			this.lblTime.Text = "Time since last(ms):";
			this.lblTime.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// txtTxCount
			// 
			this.txtTxCount.Location = new System.Drawing.Point(346, 28);
			this.txtTxCount.Name = "txtTxCount";
			this.txtTxCount.Size = new System.Drawing.Size(105, 22);
			this.txtTxCount.TabIndex = 5;
			this.txtTxCount.Text = "";
			// 
			// txtRxCount
			// 
			this.txtRxCount.Location = new System.Drawing.Point(346, 55);
			this.txtRxCount.Name = "txtRxCount";
			this.txtRxCount.Size = new System.Drawing.Size(105, 22);
			this.txtRxCount.TabIndex = 6;
			this.txtRxCount.Text = "";
			// 
			// txtTime
			// 
			this.txtTime.Location = new System.Drawing.Point(346, 83);
			this.txtTime.Name = "txtTime";
			this.txtTime.Size = new System.Drawing.Size(105, 22);
			this.txtTime.TabIndex = 7;
			this.txtTime.Text = "";
			// 
			// txtLog
			// 
			this.txtLog.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtLog.Location = new System.Drawing.Point(29, 222);
			this.txtLog.Multiline = true;
			this.txtLog.Name = "txtLog";
			this.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.txtLog.Size = new System.Drawing.Size(422, 193);
			this.txtLog.TabIndex = 8;
			this.txtLog.Text = "";
			// 
			// btnExit
			// 
			this.btnExit.Location = new System.Drawing.Point(355, 434);
			this.btnExit.Name = "btnExit";
			this.btnExit.Size = new System.Drawing.Size(90, 26);
			this.btnExit.TabIndex = 9;
			this.btnExit.Text = "Exit";
			this.btnExit.Click += new System.EventHandler(this.btnExit_Click);
			// 
			// btnClear
			// 
			this.btnClear.Location = new System.Drawing.Point(250, 434);
			this.btnClear.Name = "btnClear";
			this.btnClear.Size = new System.Drawing.Size(90, 26);
			this.btnClear.TabIndex = 10;
			this.btnClear.Text = "Clear Log";
			this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
			// 
			// pbTx
			// 
			this.pbTx.Location = new System.Drawing.Point(29, 129);
			this.pbTx.Name = "pbTx";
			this.pbTx.Size = new System.Drawing.Size(365, 19);
			this.pbTx.TabIndex = 11;
			// 
			// pbRx
			// 
			this.pbRx.Location = new System.Drawing.Point(29, 157);
			this.pbRx.Name = "pbRx";
			this.pbRx.Size = new System.Drawing.Size(365, 18);
			this.pbRx.TabIndex = 12;
			// 
			// pbRxMax
			// 
			this.pbRxMax.Location = new System.Drawing.Point(29, 185);
			this.pbRxMax.Name = "pbRxMax";
			this.pbRxMax.Size = new System.Drawing.Size(365, 18);
			this.pbRxMax.TabIndex = 13;
			// 
			// lblTx
			// 
			this.lblTx.Location = new System.Drawing.Point(403, 129);
			this.lblTx.Name = "lblTx";
			this.lblTx.Size = new System.Drawing.Size(48, 19);
			this.lblTx.TabIndex = 14;
			this.lblTx.Text = "TX";
			this.lblTx.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lblRx
			// 
			this.lblRx.Location = new System.Drawing.Point(403, 157);
			this.lblRx.Name = "lblRx";
			this.lblRx.Size = new System.Drawing.Size(48, 18);
			this.lblRx.TabIndex = 15;
			this.lblRx.Text = "RX";
			this.lblRx.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lblRxMax
			// 
			this.lblRxMax.Location = new System.Drawing.Point(403, 185);
			this.lblRxMax.Name = "lblRxMax";
			this.lblRxMax.Size = new System.Drawing.Size(58, 18);
			this.lblRxMax.TabIndex = 16;
			this.lblRxMax.Text = "Rx Max";
			this.lblRxMax.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// Form1
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(480, 477);
			this.Controls.Add(this.lblRxMax);
			this.Controls.Add(this.lblRx);
			this.Controls.Add(this.lblTx);
			this.Controls.Add(this.pbRxMax);
			this.Controls.Add(this.pbRx);
			this.Controls.Add(this.pbTx);
			this.Controls.Add(this.btnClear);
			this.Controls.Add(this.btnExit);
			this.Controls.Add(this.txtLog);
			this.Controls.Add(this.txtTime);
			this.Controls.Add(this.txtRxCount);
			this.Controls.Add(this.txtTxCount);
			this.Controls.Add(this.lblTime);
			this.Controls.Add(this.lblRxCount);
			this.Controls.Add(this.lblTxCount);
			this.Controls.Add(this.bCont);
			this.Controls.Add(this.bSingle);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.Name = "Form1";
			this.Text = "Multithread";
			this.ResumeLayout(false);
		}

		[STAThread]
		static void Main() 
		{
			Application.Run(new Form1());
		}

		
		/// <summary>
		/// GraphTimer event processor.  Update the relevant ctrl with new values, read from the board
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void GraphTimerEventProcessor(Object sender, ElapsedEventArgs e)
		{
			int count = 0;
			// The counts are packed in one int: the low 16 bits give transmit and the high 16 give
			// receive, so 0x00400010 gives tx 16 and rx 64.
			GscWin32.GscSio4ChannelFifoCounts(TX_BOARD, 2, ref count);

			int TxFifo = (count & 0xffff);
			pbTx.Value = TxFifo;

			int RxFifo = ((count >> 16) & 0xffff);
			pbRx.Value = RxFifo;
			if (RxFifo > maxRxCount)
			{
				maxRxCount = RxFifo;
				pbRxMax.Value = RxFifo;
			}
		}

		
		/// <summary>
		/// Called when user wants to exit program
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void btnExit_Click(object sender, System.EventArgs e)
		{
			// tell worker thread to exit
			RxThread.Abort();
			TxThread.Abort();

			// wait until worker thread is done
			this.TxThread.Join(100);
			// Only the transmit thread is joined, for at most 100 ms; Close leads to Dispose,
			// which aborts both threads again and closes the board.
			this.Close();
		}

		/// <summary>
		/// User clicked on Send Single Packet button.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void bSingle_Click(object sender, System.EventArgs e)
		{
			// send a single packet
			CommThreadsWithState.WaitHndls[iothread.SingleTransmitHnd].Set();
		}

		/// <summary>
		/// User clicked on the Start/Stop continuous packet button.  Reflect current state
		/// in the button text.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void bCont_Click(object sender, System.EventArgs e)
		{
			// toggle the labels on the button
			if (CommThreadsWithState.continuousTransfersInProgress == true)
				bCont.Text = "Start Continuous Packets";
			else
				bCont.Text = "Stop Continuous Packets";

			// start a stream of packets
			CommThreadsWithState.WaitHndls[iothread.MultiTransmitHnd].Set();
		}

		/// <summary>
		/// User clicked on the clear log button
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void btnClear_Click(object sender, System.EventArgs e)
		{
			txtLog.Clear();		
		}

		/// <summary>
		/// Thread safe method to change a text box.  Use invoke if thread has the permissions.
		/// </summary>
		/// <param name="text"></param>
		public void ChangeControlText(System.Windows.Forms.Control ctrl, string text)
		{
			// Off the window thread, Invoke runs this same method on the window thread, where
			// InvokeRequired is false, and blocks the worker until the text is set.
			if (InvokeRequired == true)
			{
				ChangeCtrlTextDelegate del = new ChangeCtrlTextDelegate(this.ChangeControlText);
				this.Invoke(del, new object[] {ctrl, text});
			}
			else
				ctrl.Text = text;
		}

		/// <summary>
		/// Thread safe method to change a text box.  Use invoke if thread has the permissions.
		/// </summary>
		/// <param name="text"></param>
		public void AppendControlText(System.Windows.Forms.Control ctrl, string text)
		{
			// Uses the same marshalling as ChangeControlText but appends, so log lines build up in
			// arrival order.
			if (InvokeRequired == true)
			{
				ChangeCtrlTextDelegate del = new ChangeCtrlTextDelegate(this.AppendControlText);
				this.Invoke(del, new object[] {ctrl, text});
			}
			else
				ctrl.Text += text;
		}
	}
}
