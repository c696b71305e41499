using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Timers;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;
using SolvaRa;

/// <summary>
/// The demonstration programs use a Alrolor PCI-x405 put in loopback mode with standard RS-530 cables. The software
/// transfers data from Channel 1 (TX port) and checks the data integrity on Channel 2 (RX port). Every time a packet
/// is received by Channel 2, the first 2 bytes are read as the length and the next 2 bytes are read as the packet
/// number and then the remaining data is checked as an incrementing byte count.
/// If any inconsistancies are detected, an error message is displayed showing the expected and received values.
/// </summary>
namespace ViVista
{
	public class fViVista : System.Windows.Forms.Form
	{
		/// <summary>
		/// These values are indices into WaitHndls and are the values WaitAny returns.
		/// </summary>
		const int SingleTransmitHnd=0;
		const int MultiTransmitHnd=1;
		const int TimerHnd   =2;
		const int ExitHnd    =3;
		const int PACKET_SIZE=15;
		const int PACKET_BURST=1;   // Number of packets per burst - set on orange board using DIP switches
		const int PACKET_PAUSE=50;  // Delay time between bursts - set on orange board using DIP switches
		const int MAX_PACKET_SIZE=1000;
		const int BOARD_NUMBER=1;
		const int TX_CHANNEL=1;
		const int RX_CHANNEL=2;

		const char Cr='\x0D';
		const char Lf='\x0A';
		String CrLf=Cr + "" + Lf;

		private bool ContinuousMode;
		private Thread      xmitThread;
		private Thread      fifoThread;
		private AutoResetEvent[] WaitHndls;
		private AutoResetEvent ProgressBarUpdateHnd;
		private System.Timers.Timer ContinuousPacketTimer;
		private System.Timers.Timer FifoProgressBarUpdateTimer;
		private int MaxRxCount;
		private int rxPacketCount;
		private int txPacketCount=0;
		GscCallback cbError;
		GscCallback cbRxComplete;
		GscCallback cbCTS;
		GCHandle gchError;
		GCHandle gchRxComplete;
		GCHandle gchCTS;

		private System.Windows.Forms.GroupBox gbBurst;
		private System.Windows.Forms.RadioButton rbSingle;
		private System.Windows.Forms.RadioButton rbContinuous;
		private System.Windows.Forms.GroupBox gbLogging;
		private System.Windows.Forms.Button bDebug;
		private System.Windows.Forms.Button bCTS;
		private System.Windows.Forms.GroupBox gbCurrent;
		private System.Windows.Forms.Label lTxCount;
		private System.Windows.Forms.Label lRxCount;
		private System.Windows.Forms.TextBox tbTxCount;
		private System.Windows.Forms.TextBox tbRxCount;
		private System.Windows.Forms.Button bClear;
		private System.Windows.Forms.Button bTransmit;
		private System.Windows.Forms.Label lProgressBar;
		private System.Windows.Forms.Button bExit;
		private System.Windows.Forms.ProgressBar pbRxCount;
		private System.Windows.Forms.ProgressBar pbMaxRxCount;
		private System.Windows.Forms.TextBox tbActivityLog;

		//Required designer variable.
		private System.ComponentModel.Container components = null;

		public fViVista()
		{
			int      stat, FifoBytes=0;
			GSC_BOARD_INFO[] BoardInfo;
			byte[] bResult;
			ASCIIEncoding ASCII;
	
			BoardInfo=new GSC_BOARD_INFO[10];
			bResult  =new byte[100];
			ASCII    =new ASCIIEncoding();

			InitializeComponent();

			BoardInfo[0] = new GSC_BOARD_INFO();
			// A setup failure is only logged; the form still opens and the threads still start.
			stat=setupChannels(BOARD_NUMBER, TX_CHANNEL, RX_CHANNEL);
			if (stat != 0)
			{
				stat=GscWin32.GscGetErrorString(stat, bResult);
				tbActivityLog.Text+=ASCII.GetString(bResult, 0, GetASCIIByteArrayLength(bResult));
				tbActivityLog.Text+=CrLf;
			} 
			
			stat=GscWin32.GscGetInfo(BOARD_NUMBER, BoardInfo[0]);
			tbActivityLog.Text+=String.Format("Board Type: {0} ", BoardInfo[0].BoardType);
			tbActivityLog.Text += "API Version: " + BoardInfo[0].apiVersion + ", Driver Version: " + BoardInfo[0].driverVersion +
							", FPGA Version: " + BoardInfo[0].fpgaVersion + CrLf;

			tbActivityLog.Text += "Packet Size: " + PACKET_SIZE + ", Burst Size: " + PACKET_BURST +
							   ", Inter-Burst Delay: " + PACKET_PAUSE + CrLf;

			GscWin32.GscSio4ChannelFifoSizes(BOARD_NUMBER, RX_CHANNEL, ref FifoBytes);
			// The FIFO size is in the lower 16 bits. Both bars share this maximum, so a fill level
			// can never exceed the bar range.
			pbRxCount.Maximum   =FifoBytes & 0xFFFF;
			pbMaxRxCount.Maximum=pbRxCount.Maximum; 

			ContinuousPacketTimer=new System.Timers.Timer();
			FifoProgressBarUpdateTimer=new System.Timers.Timer();

			this.rbSingle.Checked=true;

			xmitThread=new Thread(new ThreadStart(this.TransmitData));
			xmitThread.Start();

			fifoThread=new Thread(new ThreadStart(this.ProgressBarUpdate));
			fifoThread.Start();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if(disposing)
			{
				if (components != null) 
				{
					components.Dispose();
				}

				// Closing by the title bar ends the worker threads too, as Exit does, and the board
				// and the callbacks are released.
				fifoThread.Abort();
				xmitThread.Abort();
				GscWin32.GscClose(BOARD_NUMBER);
				if (gchError.IsAllocated)
					gchError.Free();
				if (gchRxComplete.IsAllocated)
					gchRxComplete.Free();
				if (gchCTS.IsAllocated)
					gchCTS.Free();
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.gbBurst = new System.Windows.Forms.GroupBox();
			this.rbContinuous = new System.Windows.Forms.RadioButton();
			this.rbSingle = new System.Windows.Forms.RadioButton();
			this.gbLogging = new System.Windows.Forms.GroupBox();
			this.bCTS = new System.Windows.Forms.Button();
			this.bDebug = new System.Windows.Forms.Button();
			this.gbCurrent = new System.Windows.Forms.GroupBox();
			this.lProgressBar = new System.Windows.Forms.Label();
			this.pbMaxRxCount = new System.Windows.Forms.ProgressBar();
			this.pbRxCount = new System.Windows.Forms.ProgressBar();
			this.tbRxCount = new System.Windows.Forms.TextBox();
			this.tbTxCount = new System.Windows.Forms.TextBox();
			this.lRxCount = new System.Windows.Forms.Label();
			this.lTxCount = new System.Windows.Forms.Label();
			this.bClear = new System.Windows.Forms.Button();
			this.bTransmit = new System.Windows.Forms.Button();
			this.bExit = new System.Windows.Forms.Button();
			this.tbActivityLog = new System.Windows.Forms.TextBox();
			this.gbBurst.SuspendLayout();
			this.gbLogging.SuspendLayout();
			this.gbCurrent.SuspendLayout();
			this.SuspendLayout();
			// 
			// gbBurst
			// 
			this.gbBurst.Controls.Add(this.rbContinuous);
			this.gbBurst.Controls.Add(this.rbSingle);
			this.gbBurst.Location = new System.Drawing.Point(16, 16);
			this.gbBurst.Name = "gbBurst";
			this.gbBurst.Size = new System.Drawing.Size(208, 64);
			this.gbBurst.TabIndex = 2;
			this.gbBurst.TabStop = false;
			this.gbBurst.Text = "Burst Mode";
			// 
			// rbContinuous
			// 
			this.rbContinuous.Location = new System.Drawing.Point(104, 24);
			this.rbContinuous.Name = "rbContinuous";
			this.rbContinuous.Size = new System.Drawing.Size(96, 24);
			this.rbContinuous.TabIndex = 1;
			this.rbContinuous.Text = "Continuous";
			// 
			// rbSingle
			// 
			this.rbSingle.Location = new System.Drawing.Point(16, 24);
			this.rbSingle.Name = "rbSingle";
			this.rbSingle.Size = new System.Drawing.Size(80, 24);
			this.rbSingle.TabIndex = 0;
			this.rbSingle.Text = "Single";
			// 
			// gbLogging
			// 
			this.gbLogging.Controls.Add(this.bCTS);
			this.gbLogging.Controls.Add(this.bDebug);
			this.gbLogging.Location = new System.Drawing.Point(16, 104);
			this.gbLogging.Name = "gbLogging";
			this.gbLogging.Size = new System.Drawing.Size(208, 79);
			this.gbLogging.TabIndex = 3;
			this.gbLogging.TabStop = false;
			this.gbLogging.Text = "Logging";
			// 
			// bCTS
			// 
			this.bCTS.Location = new System.Drawing.Point(112, 32);
			this.bCTS.Name = "bCTS";
			this.bCTS.TabIndex = 1;
			this.bCTS.Text = "CTS On";
			this.bCTS.Click += new System.EventHandler(this.bCTS_Click);
			// 
			// bDebug
			// 
			this.bDebug.Location = new System.Drawing.Point(16, 32);
			this.bDebug.Name = "bDebug";
			this.bDebug.TabIndex = 0;
			this.bDebug.Text = "Debug";
			this.bDebug.Click += new System.EventHandler(this.bDebug_Click);
			// 
			// gbCurrent
			// 
			this.gbCurrent.Controls.Add(this.lProgressBar);
			this.gbCurrent.Controls.Add(this.pbMaxRxCount);
			this.gbCurrent.Controls.Add(this.pbRxCount);
			this.gbCurrent.Controls.Add(this.tbRxCount);
			this.gbCurrent.Controls.Add(this.tbTxCount);
			this.gbCurrent.Controls.Add(this.lRxCount);
			this.gbCurrent.Controls.Add(this.lTxCount);
			this.gbCurrent.Location = new System.Drawing.Point(248, 24);
			this.gbCurrent.Name = "gbCurrent";
			this.gbCurrent.Size = new System.Drawing.Size(248, 159);
			this.gbCurrent.TabIndex = 4;
			this.gbCurrent.TabStop = false;
			this.gbCurrent.Text = "Channel Activity";
			// 
			// lProgressBar
			// 
			this.lProgressBar.Location = new System.Drawing.Point(208, 112);
			this.lProgressBar.Name = "lProgressBar";
			this.lProgressBar.Size = new System.Drawing.Size(24, 23);
			this.lProgressBar.TabIndex = 6;
			this.lProgressBar.Text = "RX";
			// 
			// pbMaxRxCount
			// 
			this.pbMaxRxCount.Location = new System.Drawing.Point(16, 128);
			this.pbMaxRxCount.Name = "pbMaxRxCount";
			this.pbMaxRxCount.Size = new System.Drawing.Size(184, 23);
			this.pbMaxRxCount.TabIndex = 5;
			// 
			// pbRxCount
			// 
			this.pbRxCount.Location = new System.Drawing.Point(16, 96);
			this.pbRxCount.Name = "pbRxCount";
			this.pbRxCount.Size = new System.Drawing.Size(184, 23);
			this.pbRxCount.TabIndex = 4;
			// 
			// tbRxCount
			// 
			this.tbRxCount.Location = new System.Drawing.Point(152, 57);
			this.tbRxCount.Name = "tbRxCount";
			this.tbRxCount.Size = new System.Drawing.Size(80, 22);
			this.tbRxCount.TabIndex = 3;
			this.tbRxCount.Text = "";
			// 
			// tbTxCount
			// 
			this.tbTxCount.Location = new System.Drawing.Point(152, 24);
			this.tbTxCount.Name = "tbTxCount";
			this.tbTxCount.Size = new System.Drawing.Size(80, 22);
			this.tbTxCount.TabIndex = 2;
			this.tbTxCount.Text = "";
			// 
			// lRxCount
			// 
			this.lRxCount.Location = new System.Drawing.Point(16, 57);
			this.lRxCount.Name = "lRxCount";
			this.lRxCount.Size = new System.Drawing.Size(136, 21);
			this.lRxCount.TabIndex = 1;
			this.lRxCount.Text = "Rx Message Count:";
			this.lRxCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lTxCount
			// 
			this.lTxCount.Location = new System.Drawing.Point(16, 24);
			this.lTxCount.Name = "lTxCount";
			this.lTxCount.Size = new System.Drawing.Size(128, 23);
			this.lTxCount.TabIndex = 0;
			this.lTxCount.Text = "Tx Message Count:";
			this.lTxCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// bClear
			// 
			this.bClear.Location = new System.Drawing.Point(512, 88);
			this.bClear.Name = "bClear";
			this.bClear.Size = new System.Drawing.Size(104, 23);
			this.bClear.TabIndex = 5;
			this.bClear.Text = "Clear Log";
			this.bClear.Click += new System.EventHandler(this.bClear_Click);
			// 
			// bTransmit
			// 
			this.bTransmit.Location = new System.Drawing.Point(512, 57);
			this.bTransmit.Name = "bTransmit";
			this.bTransmit.Size = new System.Drawing.Size(104, 21);
			this.bTransmit.TabIndex = 6;
			this.bTransmit.Text = "Start Transmit";
			this.bTransmit.Click += new System.EventHandler(this.bTransmit_Click);
			// 
			// bExit
			// 
			this.bExit.Location = new System.Drawing.Point(512, 120);
			this.bExit.Name = "bExit";
			this.bExit.Size = new System.Drawing.Size(104, 23);
			this.bExit.TabIndex = 7;
			this.bExit.Text = "Exit";
			this.bExit.Click += new System.EventHandler(this.bExit_Click);
			// 
			// tbActivityLog
			// 
			this.tbActivityLog.Location = new System.Drawing.Point(16, 200);
			this.tbActivityLog.Multiline = true;
			this.tbActivityLog.Name = "tbActivityLog";
			this.tbActivityLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.tbActivityLog.Size = new System.Drawing.Size(600, 192);
			this.tbActivityLog.TabIndex = 8;
			this.tbActivityLog.Text = "";
			// 
			// fViVista
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(632, 415);
			this.Controls.Add(this.tbActivityLog);
			this.Controls.Add(this.bExit);
			this.Controls.Add(this.bTransmit);
			this.Controls.Add(this.bClear);
			this.Controls.Add(this.gbCurrent);
			this.Controls.Add(this.gbLogging);
			this.Controls.Add(this.gbBurst);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.Name = "fViVista";
			this.Text = "Test";
			this.gbBurst.ResumeLayout(false);
			this.gbLogging.ResumeLayout(false);
			this.gbCurrent.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		[STAThread]
		static void Main() 
		{
			Application.Run(new fViVista());
		}

		// Get length of byte array that contains ASCII data
		// Length is determined by finding first null byte
		private int GetASCIIByteArrayLength(byte[] bytes)
		{
			int i;
			// Returns the full array length when there is no null byte.
			for (i = 0; i < bytes.Length && bytes[i] != 0; ++i) ;
			return i;
		}

		private void bExit_Click(object sender, System.EventArgs e)
		{
			// Both worker threads are foreground threads with endless loops. Without aborting
			// them, the process would stay alive after the form closes.
			fifoThread.Abort();
			xmitThread.Abort();
			xmitThread.Join(100);
	
			Close();
		}
		
		private void bClear_Click(object sender, System.EventArgs e)
		{
			tbActivityLog.Clear();
		}

		public void error_ISR(Int32 boardNumber, Int32 channel, Int32 interrupt)
		{
			if (interrupt == (int)GscWin32.GSC_INTR_TOKENS.GSC_INTR_TX_FIFO_FULL)
			{
				AppendControlText(tbActivityLog, "Tx FIFO Full Interrupt Occurred" + CrLf);
			}
			else if (interrupt == (int)GscWin32.GSC_INTR_TOKENS.GSC_INTR_RX_FIFO_FULL)
			{
				AppendControlText(tbActivityLog, "Rx FIFO Full Interrupt Occurred" + CrLf);
			}
			else
			{
				AppendControlText(tbActivityLog, "Unexpected Interrupt Occurred" + CrLf);
			}
		}

		private void cts_ISR(Int32 boardNumber, Int32 channel, Int32 interrupt)
		{
			int i=0;
			int status;

			status=GscWin32.GscSio4ChannelRegisterRead(boardNumber, channel, (int)GscWin32.GSC_ADDRESSES.USC_DCCR, ref i);
			if ((i & 0x02) != 0)
			{
				// Disable external interrupt while servicing 
				status=GscWin32.GscSio4ChannelRegisterWrite(boardNumber, channel, (int)GscWin32.GSC_ADDRESSES.USC_DCCR, 0xC282);

				status=GscWin32.GscSio4ChannelRegisterRead(boardNumber, channel, (int)GscWin32.GSC_ADDRESSES.USC_MISR, ref i);
				if ((i & 0x20) != 0)
				{
					AppendControlText(tbActivityLog, 
						"CTS " + (((i & 0x10) != 0) ? "Falling" : "Rising") + " edge");
					AppendControlText(tbActivityLog, CrLf);

					// Clear the external interrupt status bit before re-enabling
					status=GscWin32.GscSio4ChannelRegisterWrite(boardNumber, channel, (int)GscWin32.GSC_ADDRESSES.USC_MISR, 0x20);
				}

				// Re-enable interrupt once processing is complete
				status=GscWin32.GscSio4ChannelRegisterWrite(boardNumber, channel, (int)GscWin32.GSC_ADDRESSES.USC_DCCR, 0x8200);
			}
		}

		private void rxMessageComplete_ISR(Int32 boardNumber, Int32 channel, Int32 interrupt)
		{
			int i;
			int status, dataLength, transferStatus;
			byte[] bResult;
			byte[] receiveBuffer;
			ASCIIEncoding ASCII;

			bResult      =new byte[100];
			receiveBuffer=new byte[MAX_PACKET_SIZE];
			ASCII        =new ASCIIEncoding();

			// Drains every packet waiting in the FIFO on a single interrupt. The loop ends only on
			// a driver error or when a read returns zero bytes.
			do
			{
				transferStatus=0;
				// Refilled before every read so that no bytes from the previous packet remain in
				// the buffer.
				for (i=0; i<MAX_PACKET_SIZE; receiveBuffer[i++]=0xFF);
				// Passes the buffer capacity in; the driver writes back the number of bytes
				// actually received.
				dataLength=MAX_PACKET_SIZE;

				// Read all packets from fifo
				status=GscWin32.GscSio4ChannelReceivePacket(
					boardNumber, channel, receiveBuffer, ref dataLength, ref transferStatus);

				if (status!=0)
				{
					GscWin32.GscGetErrorString(status, bResult);
					AppendControlText(tbActivityLog, ASCII.GetString(bResult, 0, GetASCIIByteArrayLength(bResult)) + CrLf);
					return;
				}

				if (dataLength==0)
					return;

				if (transferStatus!=0)
					AppendControlText(tbActivityLog, String.Format("Transfer Status = {0,4:X}", transferStatus & 0xFFFF) + CrLf);
 
				// The header is big-endian: bytes 0 and 1 carry the length and bytes 2 and 3 the
				// packet number. With PACKET_SIZE 15, bytes 0x00,0x0F give 15.
				int reportedLength=(receiveBuffer[0]<<8)+receiveBuffer[1];
				int packetNumber=  (receiveBuffer[2]<<8)+receiveBuffer[3];

				// Validate size of packet received - should always be the same length
				// packet numbers should always be incrementing by one
				if (reportedLength != dataLength)
				{
					// The byte count from the driver is treated as the expected value, and the
					// length field in the header as the received value.
					AppendControlText(tbActivityLog, String.Format(
						"Message length Error. Expected 0x{0,2:X}, Received 0x{1,2:X}", dataLength, reportedLength) + CrLf);
				}
				else if (packetNumber != (rxPacketCount & 0xFFFF))
				{
					// Only the low 16 bits of the count go on the wire, so the count is masked the
					// same way. After 65536 packets the expected number is back to 0.
					AppendControlText(tbActivityLog, String.Format(
						"Message Number Error. Expected 0x{0,2:X}, Received 0x{1,2:X}",rxPacketCount,packetNumber) + CrLf);
				}
				else
					// Check the rest of the packet for correct progression
					for (i=4; i<dataLength; ++i)
					{
						// The payload rule matches the sender: byte i holds i truncated to a byte.
						// For a 15-byte packet, bytes 4 to 14 must read 0x04 to 0x0E.
						if (receiveBuffer[i] != (byte)i)
						{
							AppendControlText(tbActivityLog, String.Format("Error at {0,4:X}. Expected {1,2:X}, Received {2,2:X}", i, i, receiveBuffer[i]) + CrLf);
							// Only the first bad byte of a packet is logged.
							break;
						}
					}

				// Counted for every packet read, whether it passed the checks or not. After one
				// lost packet, every later packet reports a number error.
				++rxPacketCount;
				ChangeControlText(this.tbRxCount, rxPacketCount.ToString());
			} while (true);
		}

		// Timer used for periodic packet generation in continuous mode
		private void PacketTimerEventProcessor(Object sender, ElapsedEventArgs e)
		{
			WaitHndls[TimerHnd].Set();
		}

		// Timer used to time periodic graphing of number of bytes in Rx FIFO
		private void GraphTimerEventProcessor(Object sender, ElapsedEventArgs e)
		{
			ProgressBarUpdateHnd.Set();
		}

		// Thread to periodically update FIFO status of RX port
		private void ProgressBarUpdate()
		{
			int fifoCount=0;

			// Created on this thread before the timer is hooked up, so a timer tick always finds
			// the event.
			ProgressBarUpdateHnd=new AutoResetEvent(false);

			FifoProgressBarUpdateTimer.Elapsed+= new ElapsedEventHandler(GraphTimerEventProcessor);
			FifoProgressBarUpdateTimer.Interval=200;

			while (true)
			{
				// The 2 second timeout only lets the loop wake up. The bars are read only when the
				// 200 ms timer fires, and that timer runs only in continuous mode.
				if (ProgressBarUpdateHnd.WaitOne(2000, false))
				{
					GscWin32.GscSio4ChannelFifoCounts(BOARD_NUMBER, RX_CHANNEL, ref fifoCount);

					// The receive FIFO fill level is in the upper 16 bits. A raw value of
					// 0x00400000 gives 64 bytes.
					fifoCount=(System.Int32)((fifoCount & 0xFFFF0000) >> 16);

					ChangeProgressBarValue(this.pbRxCount, fifoCount);

					// Holds the peak fill level. It only ever grows, so the second bar shows the
					// worst case seen since start.
					if (fifoCount > MaxRxCount)
					{
						MaxRxCount=fifoCount;
						ChangeProgressBarValue(this.pbMaxRxCount, MaxRxCount);
					}
				}
			}
		}

		// Thread to transfer data to TX channel FIFO
		private void TransmitData()
		{
			int i, j, status, packetLength, transferStatus=0;
			byte[] packetBytes;
			byte[] bResult;
			ASCIIEncoding ASCII;
			int signaled=0;
			// The wait handles are created on this thread. The button handlers use them, so they
			// exist only after this thread has started running.
			WaitHndls=new AutoResetEvent[4];
			WaitHndls[SingleTransmitHnd]=new AutoResetEvent(false);
			WaitHndls[MultiTransmitHnd]=new AutoResetEvent(false);
			WaitHndls[TimerHnd]=new AutoResetEvent(false);
			WaitHndls[ExitHnd]=new AutoResetEvent(false);
	
			ContinuousPacketTimer.Elapsed+= new ElapsedEventHandler(PacketTimerEventProcessor);
			ContinuousPacketTimer.Interval=PACKET_PAUSE; // Delay between bursts

			txPacketCount=0;

			packetBytes=new byte[PACKET_SIZE];
			bResult    =new byte[256];
			ASCII      =new ASCIIEncoding();
	
			AppendControlText(tbActivityLog, "TxThread starting using board " + BOARD_NUMBER +
				" and channel " + TX_CHANNEL + CrLf);

			while (signaled!=ExitHnd)
			{
				// The 10 ms timeout keeps the loop polling. If several events are set at once,
				// WaitAny returns the lowest index, so the order of the handle constants matters.
				signaled=WaitHandle.WaitAny(WaitHndls, 10, false);

				if (signaled==WaitHandle.WaitTimeout)
					continue;

				if (signaled==MultiTransmitHnd)
				{
					// If currently sending toggle mode to stop
					if (ContinuousMode)
					{
						ContinuousMode=false;
						ContinuousPacketTimer.Stop();
						FifoProgressBarUpdateTimer.Stop();
					} // If not sending then start toggle
					else
					{
						ContinuousMode=true; 
						ContinuousPacketTimer.Start();
						FifoProgressBarUpdateTimer.Start();
					}
				}

				// Single presses and timer ticks always send. A continuous toggle sends one burst
				// at once when it turns sending on, and sends nothing when it turns sending off.
				if ((signaled!=MultiTransmitHnd) || ContinuousMode)
				{

					for (j=0; j<PACKET_BURST;++j)
					{
						i=0;
						packetLength=PACKET_SIZE;
						// The packet number is truncated to 16 bits big-endian. A txPacketCount of
						// 300 gives 0x01,0x2C.
						packetBytes[i++]=(byte)((packetLength & 0xFF00)>>8);
						packetBytes[i++]=(byte)(packetLength & 0xFF);
						packetBytes[i++]=(byte)((txPacketCount & 0xFF00)>>8);
						packetBytes[i++]=(byte)(txPacketCount & 0xFF);

						while (i<packetLength)
						{
							packetBytes[i]=(byte)(i & 0xFF);
							++i;
						}

						status=GscWin32.GscSio4ChannelTransmitDataAndWait(BOARD_NUMBER, TX_CHANNEL, 
							packetBytes, packetLength, 
							5000, ref transferStatus);
						if (status != 0)
						{
							status=GscWin32.GscGetErrorString(status, bResult);
							AppendControlText(tbActivityLog, ASCII.GetString(bResult, 0, GetASCIIByteArrayLength(bResult)) + CrLf);
							// A transmit failure ends this thread, so no more packets are sent
							// until the program restarts.
							return;
						}

						++txPacketCount;
						ChangeControlText(this.tbTxCount, txPacketCount.ToString());
					}
				}
			}

			tbActivityLog.Text+="TxThread terminating\n";
		}

		// Configure channel to operate in loopback mode and setup internal interrupts
		private int setupChannels(Int32 board, Int32 txChannel, Int32 rxChannel)
		{
			int status;
			GscWin32.GSC_HDLC_CONFIG HDLC;

			status=GscWin32.GscOpen(board, GscWin32.GSC_API_VERSION);
			if (status != 0)
				return status;

			HDLC=new GscWin32.GSC_HDLC_CONFIG();

			// Get Parameter defaults for HDLC operation
			// Any other method is also valid such as reading into the struct from a file
			// All parameters must be set for a transmit and a receive channel, even if some are ignored
			HDLC.bitRate=128000;
			status=GscWin32.GscSio4HdlcGetDefaults(ref HDLC);
			if (status != 0)
				return status;

			// *************************************
			//*** Configure the TX port channel ***
			// *************************************
			HDLC.bitRate=128000;

			// Various registers are cached by the library to speed up some functions.
			// These registers must be cleared if they are not going to be updated by
			// Calls to the library. Reset register also zero's all registers in chip
			// so this must be called before any other call to setup ports
			status=GscWin32.GscSio4ChannelReset(board, txChannel);
			if (status != 0)
				return status;

			// Setup the port characteristics
			status=GscWin32.GscSio4HdlcSetConfig(board, txChannel, HDLC);
			if (status != 0)
				return status;

			cbError=new GscCallback(error_ISR);
			// The GCHandle and the field keep the delegate reachable while native code holds the
			// callback. If it were collected, the next interrupt would call freed code.
			gchError=GCHandle.Alloc(cbError);

			// Allow interrupts to be generated when the TX Fifo is detected as full.
			status=GscWin32.GscSio4ChannelRegisterInterrupt(board, txChannel, 
				(int)GscWin32.GSC_INTR_TOKENS.GSC_INTR_TX_FIFO_FULL, (int)GscWin32.GSC_TOKENS.GSC_RISING_EDGE, cbError);
			if (status != 0)
				return status;

			// Allow interrupts to be generated when the TX FIFO is detected as empty.
			// This is done to prevent corrupt transmission when data underrun occurs.
			status=GscWin32.GscSio4ChannelRegisterInterrupt(board, txChannel, 
				0x02, (int)GscWin32.GSC_TOKENS.GSC_RISING_EDGE, cbError);
			if (status != 0)
				return status;

			// *************************************
			//*** Configure the RX port channel ***
			// *************************************

			// Reset all register contents
			status=GscWin32.GscSio4ChannelReset(board, rxChannel);
			if (status != 0)
				return status;

			// The RX channel reuses the TX configuration, with only these two fields changed.
			HDLC.ctsPinMode=(int)GscWin32.GSC_TOKENS.GSC_PIN_AUTO;
			HDLC.interfaceMode=(int)GscWin32.GSC_TOKENS.GSC_PIN_DCE;
			status=GscWin32.GscSio4HdlcSetConfig(board, rxChannel, HDLC);
			if (status != 0)
				return status;

			cbRxComplete=new GscCallback(rxMessageComplete_ISR);
			gchRxComplete=GCHandle.Alloc(cbRxComplete);

			// Allow interrupts to occur whenever a message is completely received by port
			// This is determined by byte count received or a closing flag being recognized
			// if receiver is still enabled
			status=GscWin32.GscSio4ChannelRegisterInterrupt(board, rxChannel, 
				(int)GscWin32.GSC_INTR_TOKENS.GSC_INTR_RX_TRANSFER_COMPLETE, (int)GscWin32.GSC_TOKENS.GSC_RISING_EDGE, cbRxComplete);
			if (status != 0)
				return status;

			// Allow interrupts to be generated when the RX Fifo is detected as full.
			// This used to detect the fifo full indicator since the message complete event can get
			// lost (overwritten) if multiple messages are left unprocessed at a time.
			status=GscWin32.GscSio4ChannelRegisterInterrupt(board, rxChannel, 
				(int)GscWin32.GSC_INTR_TOKENS.GSC_INTR_RX_FIFO_FULL, (int)GscWin32.GSC_TOKENS.GSC_RISING_EDGE, cbError);
			if (status != 0)
				return status;

			// Set External interrupt mask register to allow master and CTS/DCD interrupts to recognize
			// changes of state. Check Application notes for more exact details of how these interrupt
			// generate events based on the settings in these registers
			status=GscWin32.GscSio4ChannelRegisterWrite(board, rxChannel, 
				(int)GscWin32.GSC_ADDRESSES.USC_ICR, 0x80C2);
			if (status != 0)
				return status;

			// Configure External interrupt status register to allow master and CTS/DCD interrupts to recognize
			// changes of state. Check Application notes for more exact details of how these interrupt
			// generate events based on the settings in these registers
			status=GscWin32.GscSio4ChannelRegisterWrite(board, rxChannel, (int)GscWin32.GSC_ADDRESSES.USC_SICR, 
				0x30);
			if (status != 0)
				return status;

			cbCTS=new GscCallback(cts_ISR);
			gchCTS=GCHandle.Alloc(cbCTS);

			// Use external interrupt (CTS) from channel to detect toggling of CTS pin so that
			// an interrupt is generated.
			status=GscWin32.GscSio4ChannelRegisterInterrupt(board, rxChannel, (int)GscWin32.GSC_INTR_TOKENS.GSC_INTR_USC, 
				(int)GscWin32.GSC_TOKENS.GSC_RISING_EDGE, cbCTS);
			if (status != 0)
				return status;

			// Every failure has already returned, so this is always 0.
			return status;
		}

		private void bTransmit_Click(object sender, System.EventArgs e)
		{
			if (rbSingle.Checked)
				WaitHndls[SingleTransmitHnd].Set();
			else
			{
				// ContinuousMode still holds the old state here because the transmit thread flips
				// it. The button label is set to the state after the toggle.
				if (ContinuousMode) 
				{
					bTransmit.Text="Start Transmit";
					gbBurst.Enabled=true;
				}
				else
				{
					bTransmit.Text="Stop Transmit";
					gbBurst.Enabled=false;
				}
				WaitHndls[MultiTransmitHnd].Set();
			}
		}

		// Read some register used to generate interrupts
		private void bDebug_Click(object sender, System.EventArgs e)
		{
			int icr=0, icr2=0, cmr=0;

			GscWin32.GscSio4ChannelRegisterRead(BOARD_NUMBER, 
				RX_CHANNEL, (int)GscWin32.GSC_ADDRESSES.USC_ICR, ref icr);
			GscWin32.GscSio4ChannelRegisterRead(BOARD_NUMBER, 
				RX_CHANNEL, (int)GscWin32.GSC_ADDRESSES.USC_SICR, ref icr2);
			GscWin32.GscSio4ChannelRegisterRead(BOARD_NUMBER, 
				RX_CHANNEL, (int)GscWin32.GSC_ADDRESSES.USC_CMR, ref cmr);

			tbActivityLog.Text+=String.Format("ICR = {0,4:X}, SICR = {1,4:X}, CMR = {2,4:X}", icr, icr2, cmr);
			tbActivityLog.Text+=CrLf;
		}

		// Toggle state of CTS pin
		private void bCTS_Click(object sender, System.EventArgs e)
		{
			int value=0;

			GscWin32.GscSio4ChannelGetPinValue(BOARD_NUMBER, TX_CHANNEL, 
				(int)GscWin32.GSC_TOKENS.GSC_PIN_RTS, ref value);

			// Flips only bit 0 of the pin value read back.
			value=value^1;

			GscWin32.GscSio4ChannelSetPinValue(BOARD_NUMBER, TX_CHANNEL,
				(int)GscWin32.GSC_TOKENS.GSC_PIN_RTS, value);
		}

		public void AppendControlText(Control ctrl, string text) 
		{
			if (this.InvokeRequired) 
			{
				// Invoke runs the update on the UI thread and blocks the caller until it finishes,
				// so the interrupt and worker threads wait on the UI.
				ChangeCtrlTextDelegate d = new ChangeCtrlTextDelegate(AppendControlText);
				this.Invoke(d, new object[] {ctrl, text});
			} 
			else 
			{
				ctrl.Text=ctrl.Text + text;
			}
		}

		public void ChangeControlText(Control ctrl, string text) 
		{
			if (this.InvokeRequired) 
			{
				ChangeCtrlTextDelegate d = new ChangeCtrlTextDelegate(ChangeControlText);
				this.Invoke(d, new object[] {ctrl, text});
			} 
			else 
			{
				ctrl.Text=text;
			}
		}
		
		public void ChangeProgressBarValue(ProgressBar ctrl, int val) 
		{
			if (this.InvokeRequired) 
			{
				ChangePbValueDelegate d = new ChangePbValueDelegate(ChangeProgressBarValue);
				this.Invoke(d, new object[] {ctrl, val});
			} 
			else 
			{
				ctrl.Value=val;
			}
		}

	}

	// Delegates used to change text boxes/control. Necessary for events such as callbacks
	// since threads other than the UI thread may not access the UI directly.
	internal delegate void ChangeCtrlTextDelegate(Control ctrl, string text);
	internal delegate void ChangePbValueDelegate(ProgressBar ctrl, int value);
}
