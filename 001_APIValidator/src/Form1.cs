/*
 * A Windows Forms test harness that runs up to three checks on serial board channels through the
 * GscWin32 wrapper: transfer throughput, data integrity, and receive-FIFO interrupt latency. Each
 * test's settings live in a TestDef held by the form. TestSetup dialogs edit a copy, and
 * UpdateSetupParameters copies the result back. "Run Single Pass" calls RunSinglePass, which runs
 * each checked test in turn on the UI thread. Each test opens and configures its boards through
 * setupChannels and closes them when it ends. Interrupt callbacks write timing fields that
 * RunInterruptLatencyTest reads after a fixed sleep.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using SolvaRa;

namespace APIValidator
{
	public class Form1 : System.Windows.Forms.Form
	{
		private const char Cr = (char) 13;
		private const char Lf = (char) 10;
		/// <summary>
		/// Line break for multi-line label text, built from the carriage return and line feed
		/// constants above.
		/// </summary>
		private string CrLf = Cr.ToString () + Lf.ToString ();
		/// <summary>
		/// Each TestDef is created once in the constructor. The configure handlers overwrite its
		/// fields in place, so the tests always read the latest settings from these same objects.
		/// </summary>
		public TestDef ThruTest;
		public TestDef DataTest;
		public TestDef IntLatTest;
		public static SolvaRa.GscWin32 gscb;

		private System.Windows.Forms.Button bExit;
		private System.Windows.Forms.GroupBox gbThroughput;
		private System.Windows.Forms.Button button2;
		private System.Windows.Forms.GroupBox gbData;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.CheckBox chkThroughput;
		private System.Windows.Forms.CheckBox chkData;
		private System.Windows.Forms.CheckBox chkIntLat;
		private System.Windows.Forms.Button bCfgThroughput;
		private System.Windows.Forms.Button bCfgData;
		private System.Windows.Forms.Button bCfgIntLat;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.Label label6;
		private System.Windows.Forms.Label label9;
		private System.Windows.Forms.Label label10;
		private System.Windows.Forms.Label lbThruStatus;
		private System.Windows.Forms.Label lbThruCfg;
		private System.Windows.Forms.Label lbDataCfg;
		private System.Windows.Forms.Label lbDataStatus;
		private System.Windows.Forms.Label lbIntLatCfg;
		private System.Windows.Forms.Label lbIntLatStatus;
		private System.Windows.Forms.Button bRunSingle;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		/// <summary>
		/// Timing uses the high-resolution counter: QueryPerformanceFrequency gives ticks per
		/// second, and the tests divide counter differences by a scaled frequency.
		/// </summary>
		[DllImport("Kernel32")] 
		public static extern short QueryPerformanceCounter (ref long X); 
		[DllImport("Kernel32")] 
		public static extern short QueryPerformanceFrequency (ref long X); 
		/// <summary> 
		/// Constructor 
		/// </summary> 
		public Form1()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			gscb = new SolvaRa.GscWin32();

			// Default throughput settings: transmit and receive on board 1, channel 1, so
			// setupChannels puts the channel in loop-back mode.
			ThruTest = new TestDef ();
			ThruTest.txBoard = 1;
			ThruTest.txChannel = 1;
			ThruTest.rxBoard = 1;
			ThruTest.rxChannel = 1;
			ThruTest.packetSize = 128;
			ThruTest.bitRate = 115200;
			ThruTest.protocol = 1;
			ThruTest.encoding = (int) SolvaRa.GscWin32.ENCODING.NRZ;
			ThruTest.loops = 100;
			// Expected time for one packet in ms, at 10 bits per byte for protocol 1: 10 × 128 ×
			// 1000 / 115200 ≈ 11.11 ms.
			ThruTest.packetTransferTime = 10.0 * ThruTest.packetSize * 1000.0 / ThruTest.bitRate;
			DisplaySetupParameters (lbThruCfg, ThruTest);

			DataTest = new TestDef ();
			DataTest.txBoard = 1;
			DataTest.txChannel = 1;
			DataTest.rxBoard = 1;
			DataTest.rxChannel = 1;
			DataTest.packetSize = 1024;
			DataTest.bitRate = 19200;
			DataTest.protocol = 2;
			DataTest.encoding = (int) SolvaRa.GscWin32.ENCODING.NRZ;
			DataTest.loops = 1;
			// Expected time at 8 bits per byte for protocol 2: 8 × 1024 × 1000 / 19200 ≈ 426.67
			// ms.
			DataTest.packetTransferTime = 8.0 * DataTest.packetSize * 1000.0 / DataTest.bitRate;
			DisplaySetupParameters (lbDataCfg, DataTest);

			IntLatTest = new TestDef ();
			IntLatTest.txBoard = 1;
			IntLatTest.txChannel = 1;
			IntLatTest.rxBoard = 1;
			IntLatTest.rxChannel = 1;
			IntLatTest.packetSize = 32768;
			IntLatTest.bitRate = 10000000;
			IntLatTest.protocol = 2;
			IntLatTest.encoding = (int) SolvaRa.GscWin32.ENCODING.NRZ;
			IntLatTest.loops = 10;
			// 8 × 32768 × 1000 / 10000000 ≈ 26.21 ms.
			IntLatTest.packetTransferTime = 8.0 * IntLatTest.packetSize * 1000.0 / IntLatTest.bitRate;
			DisplaySetupParameters (lbIntLatCfg, IntLatTest);
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if( components != null )
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.bExit = new System.Windows.Forms.Button ();
			this.gbThroughput = new System.Windows.Forms.GroupBox ();
			this.lbThruStatus = new System.Windows.Forms.Label ();
			this.lbThruCfg = new System.Windows.Forms.Label ();
			this.label2 = new System.Windows.Forms.Label ();
			this.label1 = new System.Windows.Forms.Label ();
			this.bCfgThroughput = new System.Windows.Forms.Button ();
			this.chkThroughput = new System.Windows.Forms.CheckBox ();
			this.bRunSingle = new System.Windows.Forms.Button ();
			this.button2 = new System.Windows.Forms.Button ();
			this.gbData = new System.Windows.Forms.GroupBox ();
			this.bCfgData = new System.Windows.Forms.Button ();
			this.chkData = new System.Windows.Forms.CheckBox ();
			this.label5 = new System.Windows.Forms.Label ();
			this.lbDataCfg = new System.Windows.Forms.Label ();
			this.label9 = new System.Windows.Forms.Label ();
			this.lbDataStatus = new System.Windows.Forms.Label ();
			this.groupBox1 = new System.Windows.Forms.GroupBox ();
			this.bCfgIntLat = new System.Windows.Forms.Button ();
			this.chkIntLat = new System.Windows.Forms.CheckBox ();
			this.label6 = new System.Windows.Forms.Label ();
			this.lbIntLatCfg = new System.Windows.Forms.Label ();
			this.label10 = new System.Windows.Forms.Label ();
			this.lbIntLatStatus = new System.Windows.Forms.Label ();
			this.gbThroughput.SuspendLayout ();
			this.gbData.SuspendLayout ();
			this.groupBox1.SuspendLayout ();
			this.SuspendLayout ();
			// 
			// bExit
			// 
			this.bExit.Location = new System.Drawing.Point (568, 456);
			this.bExit.Name = "bExit";
			this.bExit.Size = new System.Drawing.Size (120, 23);
			this.bExit.TabIndex = 2;
			this.bExit.Text = "Exit";
			this.bExit.Click += new System.EventHandler (this.bExit_Click);
			// 
			// gbThroughput
			// 
			this.gbThroughput.Controls.Add (this.lbThruStatus);
			this.gbThroughput.Controls.Add (this.lbThruCfg);
			this.gbThroughput.Controls.Add (this.label2);
			this.gbThroughput.Controls.Add (this.label1);
			this.gbThroughput.Controls.Add (this.bCfgThroughput);
			this.gbThroughput.Controls.Add (this.chkThroughput);
			this.gbThroughput.Location = new System.Drawing.Point (16, 16);
			this.gbThroughput.Name = "gbThroughput";
			this.gbThroughput.Size = new System.Drawing.Size (711, 130);
			this.gbThroughput.TabIndex = 3;
			this.gbThroughput.TabStop = false;
			this.gbThroughput.Text = "Transfer Throughput Test";
			// 
			// lbThruStatus
			// 
			this.lbThruStatus.BackColor = System.Drawing.SystemColors.Info;
			this.lbThruStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbThruStatus.Location = new System.Drawing.Point (416, 48);
			this.lbThruStatus.Name = "lbThruStatus";
			this.lbThruStatus.Size = new System.Drawing.Size (280, 68);
			this.lbThruStatus.TabIndex = 5;
			// 
			// lbThruCfg
			// 
			this.lbThruCfg.BackColor = System.Drawing.SystemColors.Info;
			this.lbThruCfg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbThruCfg.Location = new System.Drawing.Point (115, 48);
			this.lbThruCfg.Name = "lbThruCfg";
			this.lbThruCfg.Size = new System.Drawing.Size (280, 68);
			this.lbThruCfg.TabIndex = 4;
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point (416, 24);
			this.label2.Name = "label2";
			this.label2.TabIndex = 3;
			this.label2.Text = "Current Status:";
			this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point (115, 24);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size (152, 23);
			this.label1.TabIndex = 2;
			this.label1.Text = "Current Configuration:";
			this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// bCfgThroughput
			// 
			this.bCfgThroughput.Location = new System.Drawing.Point (16, 56);
			this.bCfgThroughput.Name = "bCfgThroughput";
			this.bCfgThroughput.TabIndex = 1;
			this.bCfgThroughput.Text = "Configure";
			this.bCfgThroughput.Click += new System.EventHandler (this.bCfgThroughput_Click);
			// 
			// chkThroughput
			// 
			this.chkThroughput.Checked = true;
			this.chkThroughput.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkThroughput.Location = new System.Drawing.Point (16, 24);
			this.chkThroughput.Name = "chkThroughput";
			this.chkThroughput.TabIndex = 0;
			this.chkThroughput.Text = "Run Test";
			// 
			// bRunSingle
			// 
			this.bRunSingle.Location = new System.Drawing.Point (312, 456);
			this.bRunSingle.Name = "bRunSingle";
			this.bRunSingle.Size = new System.Drawing.Size (120, 23);
			this.bRunSingle.TabIndex = 0;
			this.bRunSingle.Text = "Run Single Pass";
			this.bRunSingle.Click += new System.EventHandler (this.button1_Click);
			// 
			// button2
			// 
			this.button2.Enabled = false;
			this.button2.Location = new System.Drawing.Point (440, 456);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size (120, 23);
			this.button2.TabIndex = 1;
			this.button2.Text = "Run Continuously";
			// 
			// gbData
			// 
			this.gbData.Controls.Add (this.bCfgData);
			this.gbData.Controls.Add (this.chkData);
			this.gbData.Controls.Add (this.label5);
			this.gbData.Controls.Add (this.lbDataCfg);
			this.gbData.Controls.Add (this.label9);
			this.gbData.Controls.Add (this.lbDataStatus);
			this.gbData.Location = new System.Drawing.Point (16, 160);
			this.gbData.Name = "gbData";
			this.gbData.Size = new System.Drawing.Size (711, 130);
			this.gbData.TabIndex = 4;
			this.gbData.TabStop = false;
			this.gbData.Text = "Data Transfer Test";
			// 
			// bCfgData
			// 
			this.bCfgData.Location = new System.Drawing.Point (16, 56);
			this.bCfgData.Name = "bCfgData";
			this.bCfgData.TabIndex = 1;
			this.bCfgData.Text = "Configure";
			this.bCfgData.Click += new System.EventHandler (this.bCfgData_Click);
			// 
			// chkData
			// 
			this.chkData.Checked = true;
			this.chkData.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkData.Location = new System.Drawing.Point (16, 24);
			this.chkData.Name = "chkData";
			this.chkData.Size = new System.Drawing.Size (88, 24);
			this.chkData.TabIndex = 0;
			this.chkData.Text = "Run Test";
			// 
			// label5
			// 
			this.label5.Location = new System.Drawing.Point (112, 24);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size (152, 23);
			this.label5.TabIndex = 6;
			this.label5.Text = "Current Configuration:";
			this.label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lbDataCfg
			// 
			this.lbDataCfg.BackColor = System.Drawing.SystemColors.Info;
			this.lbDataCfg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbDataCfg.Location = new System.Drawing.Point (112, 48);
			this.lbDataCfg.Name = "lbDataCfg";
			this.lbDataCfg.Size = new System.Drawing.Size (280, 68);
			this.lbDataCfg.TabIndex = 6;
			// 
			// label9
			// 
			this.label9.Location = new System.Drawing.Point (416, 24);
			this.label9.Name = "label9";
			this.label9.TabIndex = 6;
			this.label9.Text = "Current Status:";
			this.label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lbDataStatus
			// 
			this.lbDataStatus.BackColor = System.Drawing.SystemColors.Info;
			this.lbDataStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbDataStatus.Location = new System.Drawing.Point (416, 48);
			this.lbDataStatus.Name = "lbDataStatus";
			this.lbDataStatus.Size = new System.Drawing.Size (280, 68);
			this.lbDataStatus.TabIndex = 6;
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add (this.bCfgIntLat);
			this.groupBox1.Controls.Add (this.chkIntLat);
			this.groupBox1.Controls.Add (this.label6);
			this.groupBox1.Controls.Add (this.lbIntLatCfg);
			this.groupBox1.Controls.Add (this.label10);
			this.groupBox1.Controls.Add (this.lbIntLatStatus);
			this.groupBox1.Location = new System.Drawing.Point (16, 304);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size (711, 130);
			this.groupBox1.TabIndex = 5;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Interrupt Latency Test";
			// 
			// bCfgIntLat
			// 
			this.bCfgIntLat.Location = new System.Drawing.Point (16, 56);
			this.bCfgIntLat.Name = "bCfgIntLat";
			this.bCfgIntLat.TabIndex = 1;
			this.bCfgIntLat.Text = "Configure";
			this.bCfgIntLat.Click += new System.EventHandler (this.bCfgIntLat_Click);
			// 
			// chkIntLat
			// 
			this.chkIntLat.Checked = true;
			this.chkIntLat.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkIntLat.Location = new System.Drawing.Point (16, 24);
			this.chkIntLat.Name = "chkIntLat";
			this.chkIntLat.Size = new System.Drawing.Size (88, 24);
			this.chkIntLat.TabIndex = 0;
			this.chkIntLat.Text = "Run Test";
			// 
			// label6
			// 
			this.label6.Location = new System.Drawing.Point (112, 24);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size (152, 23);
			this.label6.TabIndex = 7;
			this.label6.Text = "Current Configuration:";
			this.label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lbIntLatCfg
			// 
			this.lbIntLatCfg.BackColor = System.Drawing.SystemColors.Info;
			this.lbIntLatCfg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbIntLatCfg.Location = new System.Drawing.Point (112, 48);
			this.lbIntLatCfg.Name = "lbIntLatCfg";
			this.lbIntLatCfg.Size = new System.Drawing.Size (280, 68);
			this.lbIntLatCfg.TabIndex = 7;
			// 
			// label10
			// 
			this.label10.Location = new System.Drawing.Point (416, 24);
			this.label10.Name = "label10";
			this.label10.TabIndex = 7;
			this.label10.Text = "Current Status:";
			this.label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lbIntLatStatus
			// 
			this.lbIntLatStatus.BackColor = System.Drawing.SystemColors.Info;
			this.lbIntLatStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbIntLatStatus.Location = new System.Drawing.Point (416, 48);
			this.lbIntLatStatus.Name = "lbIntLatStatus";
			this.lbIntLatStatus.Size = new System.Drawing.Size (280, 68);
			this.lbIntLatStatus.TabIndex = 7;
			// 
			// Form1
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size (6, 15);
			this.ClientSize = new System.Drawing.Size (744, 496);
			this.Controls.Add (this.gbThroughput);
			this.Controls.Add (this.bExit);
			this.Controls.Add (this.bRunSingle);
			this.Controls.Add (this.button2);
			this.Controls.Add (this.gbData);
			this.Controls.Add (this.groupBox1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.Name = "Form1";
			this.Text = "API Validator";
			this.gbThroughput.ResumeLayout (false);
			this.gbData.ResumeLayout (false);
			this.groupBox1.ResumeLayout (false);
			this.ResumeLayout (false);

		}
		#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		static void Main()
		{
			Application.Run(new Form1());
		}

		private void bCfgThroughput_Click (object sender, System.EventArgs e)
		{
			// The dialog is given the current settings. Only OK copies its edited TestDef back and
			// refreshes the summary label; any other result leaves the test unchanged.
			TestSetup ts = new TestSetup (ThruTest);

			ts.ShowDialog ();
			if (ts.DialogResult == DialogResult.OK)
			{
				UpdateSetupParameters (ThruTest, ts.tdef);
				DisplaySetupParameters (lbThruCfg, ThruTest);
			}
		}

		private void bCfgData_Click (object sender, System.EventArgs e)
		{
			TestSetup ts = new TestSetup (DataTest);

			ts.ShowDialog ();
			if (ts.DialogResult == DialogResult.OK)
			{
				UpdateSetupParameters (DataTest, ts.tdef);
				DisplaySetupParameters (lbDataCfg, DataTest);
			}
		}

		private void bCfgIntLat_Click (object sender, System.EventArgs e)
		{
			TestSetup ts = new TestSetup (IntLatTest);

			ts.ShowDialog ();
			if (ts.DialogResult == DialogResult.OK)
			{
				UpdateSetupParameters (IntLatTest, ts.tdef);
				DisplaySetupParameters (lbIntLatCfg, IntLatTest);
			}
		}

		private void bExit_Click (object sender, System.EventArgs e)
		{
			this.Close ();		
		}

		/// <summary>
		/// Marks every checked test as pending. Refresh forces a repaint now, because RunSinglePass
		/// blocks the UI thread until all tests finish.
		/// </summary>
		private void button1_Click (object sender, System.EventArgs e)
		{
			if (chkThroughput.Checked)
				lbThruStatus.Text = "Pending...";
			if (chkData.Checked)
				lbDataStatus.Text = "Pending...";
			if (chkIntLat.Checked)
				lbIntLatStatus.Text = "Pending...";

			Refresh ();
			RunSinglePass ();
		}

		/// <summary>
		/// Runs throughput, then data transfer, then interrupt latency, skipping any unchecked
		/// test. A failing test does not stop the later ones. On a nonzero code, the driver's
		/// formatted error text replaces that test's status. The method itself always returns 0.
		/// </summary>
		private int RunSinglePass ()
		{
			int result = 0;
			// Filled by GscSio4GetLastError. The ASCII decode converts the whole 100 bytes, so any
			// unused tail becomes part of the label text.
			byte[]	fmtmsg = new byte [100];
			byte[]	errmsg = new byte[200];
			System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();

			if (chkThroughput.Checked)
			{
				lbThruStatus.Text = "Working...";
				lbThruStatus.Refresh ();
				result = RunThroughputTest ();
				if (result != 0)
				{
					SolvaRa.GscWin32.GscSio4GetLastError (ThruTest.rxBoard, ThruTest.txChannel, 
															result, fmtmsg, errmsg);
					lbThruStatus.Text = enc.GetString (fmtmsg);
					// A test that fails leaves the boards it opened to be closed here.
					SolvaRa.GscWin32.GscClose (ThruTest.txBoard);
					if (ThruTest.txBoard != ThruTest.rxBoard)
						SolvaRa.GscWin32.GscClose (ThruTest.rxBoard);
				}
			}
			else
				lbThruStatus.Text = "Skipped";

			if (chkData.Checked)
			{
				lbDataStatus.Text = "Working...";
				lbDataStatus.Refresh ();
				result = RunDataTransferTest ();
				if (result != 0)
				{
					SolvaRa.GscWin32.GscSio4GetLastError (DataTest.rxBoard, DataTest.txChannel, 
															result, fmtmsg, errmsg);
					lbDataStatus.Text = enc.GetString (fmtmsg);
					SolvaRa.GscWin32.GscClose (DataTest.txBoard);
					if (DataTest.txBoard != DataTest.rxBoard)
						SolvaRa.GscWin32.GscClose (DataTest.rxBoard);
				}
			}
			else
				lbDataStatus.Text = "Skipped";

			if (chkIntLat.Checked)
			{
				lbIntLatStatus.Text = "Working...";
				lbIntLatStatus.Refresh ();
				result = RunInterruptLatencyTest ();
				if (result != 0)
				{
					SolvaRa.GscWin32.GscSio4GetLastError (IntLatTest.rxBoard, IntLatTest.txChannel, 
															result, fmtmsg, errmsg);
					lbIntLatStatus.Text = enc.GetString (fmtmsg);
					SolvaRa.GscWin32.GscClose (IntLatTest.txBoard);
					if (IntLatTest.txBoard != IntLatTest.rxBoard)
						SolvaRa.GscWin32.GscClose (IntLatTest.rxBoard);
				}
			}
			else
				lbIntLatStatus.Text = "Skipped";

			return 0;
		}

		/// <summary>
		/// Sends and receives one packet per loop, waiting for each receive to finish before the
		/// next send. It times the whole run and reports measured packets per second against the
		/// theoretical rate.
		/// </summary>
		private int RunThroughputTest ()
		{
			long		startTime = 0;
			long		endTime = 0;
			long		freq = 0;
			int			status = 0;
			int			i;
			int			bytesQueued = 0;		// Number of bytes Rx has in its buffer
			int			buffIdx = 0;
			int			buffIdxCnt = 0;
			System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();
			long		ms;

			// Setup the hardware
			status = setupChannels (ref ThruTest);
			if (status != 0)
				return status;

			//  Now allocate buffers for transmitting & receiving data
			byte[]		txBuffer = new byte [ThruTest.packetSize];
			// The fill loop writes four bytes per step, so packetSize must be a multiple of 4 or
			// the index i + 3 runs past the buffer end.
			byte[]		rxBuffer = new byte [ThruTest.packetSize];

			// Load tx buffer with a 4 byte sequence
			for (i = 0; i < ThruTest.packetSize; i+=4)
			{
				// Each 4-byte group is 0xAA, 0x55, then the group number's high and low bytes. For
				// example, i = 8 gives AA 55 00 02.
				txBuffer [i] = 0xAA;
				txBuffer [i + 1] = 0x55;
				txBuffer [i + 2] = (byte) (i >> 10);
				txBuffer [i + 3] = (byte) (i >> 2);
			}

			QueryPerformanceFrequency (ref freq);
			// Converts the frequency to ticks per millisecond. For example, 10,000,000 ticks/s
			// becomes 10,000 ticks/ms.
			freq /= 1000;

			QueryPerformanceCounter (ref startTime);
			for (i=0; i<ThruTest.loops; i++)
			{
				status = SolvaRa.GscWin32.GscSio4ChannelTransmitData (ThruTest.txBoard, ThruTest.txChannel,
													  txBuffer, ThruTest.packetSize, ref buffIdx);
				if (status != 0)
					return status;
				status = SolvaRa.GscWin32.GscSio4ChannelReceiveData (ThruTest.rxBoard, ThruTest.rxChannel,
													 rxBuffer, ThruTest.packetSize, ref buffIdxCnt);
				if (status != 0)
					return status;
				// The wait allows ten times the expected packet time, about 111 ms with the
				// defaults.
				status = SolvaRa.GscWin32.GscSio4ChannelWaitForTransfer (ThruTest.rxBoard, ThruTest.rxChannel,
															 (int) (10.0 * ThruTest.packetTransferTime),
															 buffIdxCnt, ref bytesQueued);
				if (status != 0)
				{
					byte[] errStr = new byte [80];
					SolvaRa.GscWin32.GscGetErrorString (status, errStr);
					lbThruStatus.Text = enc.GetString (errStr);
					SolvaRa.GscWin32.GscClose (ThruTest.txBoard);
					if (ThruTest.txBoard != ThruTest.rxBoard)
						SolvaRa.GscWin32.GscClose (ThruTest.rxBoard);
					// Returns 0 after closing the boards itself, so RunSinglePass keeps the error
					// string written here and does not close the boards again.
					return 0;
				}
			}
			QueryPerformanceCounter (ref endTime);

			// Elapsed whole milliseconds, truncated by integer division.
			ms = (endTime - startTime)/freq;

			// The figure in parentheses is the ideal rate. For example, 1000 / 11.11 ms gives
			// 90.00 packets/sec.
			lbThruStatus.Text = " Throughput = " + 
				String.Format ("{0:###.00}", ThruTest.loops * 1000.0 / ms) + " packets/sec (" +
				String.Format ("{0:###.00}", 1000.0 / ThruTest.packetTransferTime) + ")";
			lbThruStatus.Refresh ();

			SolvaRa.GscWin32.GscClose (ThruTest.txBoard);
			if (ThruTest.txBoard != ThruTest.rxBoard)
				SolvaRa.GscWin32.GscClose (ThruTest.rxBoard);

			return 0;
		}

		/// <summary>
		/// Runs each loop by sending a packet, receiving it with a timeout, and comparing bytes.
		/// Failed loops are counted without stopping the test, and a summary line is appended at
		/// the end.
		/// </summary>
		private int RunDataTransferTest ()
		{
			String	spc = new String (' ', 1);
			int		result = 0;
			int		buffIdx = 0;
			int		buffIdxCnt = 0;
			int		i;


			result = setupChannels (ref DataTest);
			if (result != 0)
				return result;

			// 400 spare bytes leave room for the 4-byte prefix written ahead of the pattern.
			byte[] txBuffer = new byte [DataTest.packetSize + 400];
			byte[] rxBuffer = new byte [DataTest.packetSize + 400];
			int j;
			int loopErrCount = 0;

			lbDataStatus.Text = "";

			for (j=0; j<DataTest.loops; j++)
			{
				// Clear the received buffer
				for (i=0; i<rxBuffer.Length; i++)
					rxBuffer [i] = 0;

				// Load tx buffer with a 4 byte sequence
				int txIdx = 0;
				txBuffer [txIdx++] = 0x00;	// Dummy characters to see if they are ignored
				txBuffer [txIdx++] = 0x00;
				// Packet size stored low byte first. For example, 1024 becomes 0x00, 0x04.
				txBuffer [txIdx++] = (byte) (DataTest.packetSize & 0xFF);
				txBuffer [txIdx++] = (byte) ((DataTest.packetSize>>8) & 0xFF);
				for (i = 0; i < DataTest.packetSize; i+=4)
				{
					txBuffer [txIdx++] = 0xAA;
					txBuffer [txIdx++] = 0x55;
					txBuffer [txIdx++] = (byte) (i >> 10);
					txBuffer [txIdx++] = (byte) (i >> 2);
				}

				// Now send the data in the tx buffer
				result = SolvaRa.GscWin32.GscSio4ChannelTransmitData (DataTest.txBoard, DataTest.txChannel,
																		txBuffer,
									DataTest.packetSize, ref buffIdx);
				if (result != 0)
					return result;

				result = SolvaRa.GscWin32.GscSio4ChannelReceiveDataAndWait (DataTest.rxBoard, DataTest.rxChannel,
																rxBuffer, DataTest.packetSize,
							(int) (10.0 * DataTest.packetTransferTime), ref buffIdxCnt);

				if (result != 0)
				{
					// Shows how many bytes arrived before the receive failed. Each value is in
					// hex, padded to 4 places and followed by a literal X, so 0x400 shows as "
					// 400X". The loop then skips the comparison.
					lbDataStatus.Text = String.Format("Loop {0}: {1,4:X}X bytes out of {2,4:X}X transfered", j+1, 
															buffIdxCnt, DataTest.packetSize) + CrLf;
					loopErrCount += 1;
					lbDataStatus.Refresh ();
					continue;
				}

				// Now check the buffer for errors
				int errCount = 0;
				// Compares byte by byte at the same offsets in both buffers, over the first
				// packetSize bytes.
				for (i=0; i<DataTest.packetSize; i++)
            		{
					if (txBuffer[i] != rxBuffer[i])
						errCount++;
				}

				if (errCount != 0)
				{
					// Each loop replaces the label text rather than appending, so only the latest
					// loop's line stays above the final summary.
					lbDataStatus.Text = String.Format("Loop {0} - {1:X}X errors detected", j+1, errCount);
					lbDataStatus.Text += CrLf;
					loopErrCount++;
				}
				else
				{
					lbDataStatus.Text = String.Format ("Loop {0} completed without errors", j+1);
					lbDataStatus.Text += CrLf;
				}
				lbDataStatus.Refresh ();
			}

			if (loopErrCount == 0)
				lbDataStatus.Text += "Test Completed with no errors.";
			else
				lbDataStatus.Text += String.Format ("Test Completed. {0} out of {1} loops had errors",
													loopErrCount, DataTest.loops);
			lbDataStatus.Refresh ();

			SolvaRa.GscWin32.GscClose (DataTest.txBoard);
			if (DataTest.txBoard != DataTest.rxBoard)
				SolvaRa.GscWin32.GscClose (DataTest.rxBoard);

			return 0;
		}

		/// <summary>
		/// Fills the receive FIFO with one transmission per loop and timestamps the almost-full and
		/// full interrupts from their callbacks. It averages each latency over all loops, but only
		/// when every loop saw both interrupts.
		/// </summary>
		private int RunInterruptLatencyTest ()
		{
			int		result = 0;
			int		i;
			long	startTime = 0;
			long	freq = 0;
			QueryPerformanceFrequency (ref freq);
			// Ticks per 0.01 ms, so the differences below count hundredths of a millisecond. The
			// /100.0 in the report turns them back into ms.
			freq /= 100000;		// Setup to have a resolution of .01ms

			txCompleteCount = 0;

			// Setup the hardware
			result = setupChannels (ref IntLatTest);
			if (result != 0)
				return result;

			// Create a buffer as large as the Rx fifo
			int rxfifoSize = 0;
			SolvaRa.GscWin32.GscSio4ChannelFifoSizes (IntLatTest.rxBoard, IntLatTest.rxChannel, ref rxfifoSize);
			// Only the low 16 bits of the reported value are used as the receive FIFO size.
			rxfifoSize &= 0xffff;
			int bufSize = rxfifoSize;

			byte[] txBuffer = new byte [bufSize];

			int buffIdx = 0;
			// Load tx buffer with a 4 byte sequence
			for (i = 0; i < bufSize; i+=4)
			{
				txBuffer [i] = 0xAA;
				txBuffer [i + 1] = 0x55;
				txBuffer [i + 2] = (byte) (i >> 10);
				txBuffer [i + 3] = (byte) (i >> 2);
			}

			// The delegates are kept in fields and pinned with GCHandle, so the garbage collector
			// cannot reclaim them while native code still holds the callback pointers.
			cbRxAlmost = new GscCallback (rxFifoAlmostFull);
			cbRxFull = new GscCallback (rxFifoFull);
			gchRxAlmost = GCHandle.Alloc (cbRxAlmost);
			gchRxFull = GCHandle.Alloc (cbRxFull);
			SolvaRa.GscWin32.GscSio4ChannelRegisterInterrupt (IntLatTest.rxBoard, IntLatTest.rxChannel, 
					(int) SolvaRa.GscWin32.INTERRUPT.RX_ALMOST_FULL, 
					(int) SolvaRa.GscWin32.INTERRUPT_PRIORITY.TIME_CRITICAL,
					cbRxAlmost);
			SolvaRa.GscWin32.GscSio4ChannelRegisterInterrupt (IntLatTest.rxBoard, IntLatTest.rxChannel, 
					(int) SolvaRa.GscWin32.INTERRUPT.RX_FIFO_FULL,
					(int) SolvaRa.GscWin32.INTERRUPT_PRIORITY.TIME_CRITICAL,
					cbRxFull);
			cbTxComplete = new GscCallback (txComplete);
			gchTxComplete = GCHandle.Alloc (cbTxComplete);
			SolvaRa.GscWin32.GscSio4ChannelRegisterInterrupt (IntLatTest.txBoard, IntLatTest.txChannel, 
					(int) SolvaRa.GscWin32.INTERRUPT.TX_COMPLETE,
					(int) SolvaRa.GscWin32.INTERRUPT_PRIORITY.TIME_CRITICAL,
					cbTxComplete);

			// Despite its name, this is the time in ms to fill the whole FIFO. For example, a
			// 32768-byte FIFO at 10 Mbps with 8 bits per byte takes 3.2768 × 8 ≈ 26.21 ms, which
			// makes halfFifoTime ≈ 13.11 ms.
			double bytetime = rxfifoSize * 1000.0 / IntLatTest.bitRate;
			if (IntLatTest.protocol == 1)
				bytetime *= 10;
			else
				bytetime *= 8;
			double halfFifoTime = bytetime / 2.0;

			long		rxAlmostTime = 0;
			long		rxFullTime = 0;

			for (i=0; i<IntLatTest.loops; i++)
			{
				SolvaRa.GscWin32.GscSio4ChannelResetRxFifo (IntLatTest.rxBoard, IntLatTest.rxChannel);
				// Sets the interrupt level to half the FIFO size, shifted into the upper 16 bits
				// of the option value. A 32768-byte FIFO gives 16384 << 16.
				SolvaRa.GscWin32.GscSio4SetOption (IntLatTest.rxBoard, IntLatTest.rxChannel, 
											SolvaRa.GscWin32.GSC_OPTION_NAME.RX_INTERRUPT_LEVEL,
											(rxfifoSize / 2) << 16);
				// Flags are cleared before each transmission, so only interrupts from this loop
				// count.
				almostFullOccurred = false;
				fullOccurred = false;

				QueryPerformanceCounter (ref startTime);
				result = SolvaRa.GscWin32.GscSio4ChannelTransmitData (IntLatTest.txBoard, IntLatTest.txChannel,
											txBuffer, bufSize, ref buffIdx);
				if (result != 0)
				{
					// RunSinglePass closes the boards; until then the fields keep the delegates.
					gchRxAlmost.Free ();
					gchRxFull.Free ();
					gchTxComplete.Free ();
					return result;
				}

				if ((10.0 * bytetime) < 100)
					System.Threading.Thread.Sleep (200);
				else
					System.Threading.Thread.Sleep (200);

				// A pass in which an interrupt did not occur has no time of it to measure, and ends
				// the test.
				if (!almostFullOccurred || !fullOccurred)
				{
					lbIntLatStatus.Text = "Loop " + Convert.ToString(i+1) + ": the Rx FIFO " +
						(almostFullOccurred ? "full" : "almost full") + " interrupt did not occur";
					break;
				}

				// Adds this loop's latencies from the start of the transmit call, in 0.01 ms
				// units.
				rxAlmostTime += (almostFullTime - startTime) / freq;
				rxFullTime += (fullTime - startTime) / freq;
				lbIntLatStatus.Text = "Loop " + Convert.ToString(i+1) + " completed" + CrLf;
				lbIntLatStatus.Refresh ();
			}

			// i equals the loop count only when no loop hit the break above.
			if (i == IntLatTest.loops)
			{
				rxAlmostTime /= IntLatTest.loops;
				rxFullTime /= IntLatTest.loops;

				lbIntLatStatus.Text += String.Format (" Almost Time: {0,6:N} ms ({1,6:N} ms)", rxAlmostTime / 100.0,
														halfFifoTime) + CrLf;
				lbIntLatStatus.Text += String.Format (" Full Time  : {0,6:N} ms ({1,6:N} ms)", rxFullTime / 100.0, 
														bytetime) + CrLf;
				lbIntLatStatus.Text += String.Format (" Tx Count: {0}", txCompleteCount);
			}

			lbIntLatStatus.Refresh ();

			SolvaRa.GscWin32.GscClose (IntLatTest.txBoard);
			if (IntLatTest.txBoard != IntLatTest.rxBoard)
				SolvaRa.GscWin32.GscClose (IntLatTest.rxBoard);

			gchRxAlmost.Free ();
			gchRxFull.Free ();
			gchTxComplete.Free ();

			return 0;
		}

		/// <summary>
		/// Opens the transmit board, and the receive board if it differs. It then resets the
		/// transmit channel and sets its mode, rate and encoding. It returns the first nonzero
		/// driver status, leaving already-opened boards for the caller to close.
		/// </summary>
		private int setupChannels (ref TestDef tdef)
		{
			int status;

			status = SolvaRa.GscWin32.GscOpen (tdef.txBoard, (int) (SolvaRa.GscWin32.BUS.PCI | SolvaRa.GscWin32.BUS.PCI_EXPRESS));
			if (status != 0)
				return status;
			if (tdef.txBoard != tdef.rxBoard)
			{
				status = SolvaRa.GscWin32.GscOpen (tdef.rxBoard, (int) (SolvaRa.GscWin32.BUS.PCI | SolvaRa.GscWin32.BUS.PCI_EXPRESS));
				if (status != 0)
					return status;
			}

			// Setup the channel to use
			status = SolvaRa.GscWin32.GscSio4ChannelReset (tdef.txBoard, tdef.txChannel);
			if (status != 0)
				return status;
			status = SolvaRa.GscWin32.GscSio4ChannelSetMode (tdef.txBoard, tdef.txChannel, tdef.protocol, tdef.bitRate);
			if (status != 0)
				return status;
			status = SolvaRa.GscWin32.GscSio4SetOption (tdef.txBoard, tdef.txChannel, 
											SolvaRa.GscWin32.GSC_OPTION_NAME.ENCODING, tdef.encoding);
			if (status != 0)
				return status;

			// When transmit and receive are the same board and channel, loop-back mode stands in
			// for a second channel. Otherwise the receive channel gets the same setup.
			if ((tdef.rxBoard == tdef.txBoard) && (tdef.rxChannel == tdef.txChannel))
			{
				// Tell the board to echo the data
				status = SolvaRa.GscWin32.GscSio4SetOption (tdef.txBoard, tdef.txChannel, 
												SolvaRa.GscWin32.GSC_OPTION_NAME.TEST_MODE,
												(int) SolvaRa.GscWin32.TEST_MODE.LOOP_BACK);
				if (status != 0)
					return status;
			}
			else
			{
				status = SolvaRa.GscWin32.GscSio4ChannelReset (tdef.rxBoard, tdef.rxChannel);
				if (status != 0)
					return status;
				status = SolvaRa.GscWin32.GscSio4ChannelSetMode (tdef.rxBoard, tdef.rxChannel, tdef.protocol, tdef.bitRate);
				if (status != 0)
					return status;
				status = SolvaRa.GscWin32.GscSio4SetOption (tdef.rxBoard, tdef.rxChannel, 
												SolvaRa.GscWin32.GSC_OPTION_NAME.ENCODING, tdef.encoding);
				if (status != 0)
					return status;
				// Tell the Rx device to not insert null bytes in gaps.
				SolvaRa.GscWin32.GscSio4SetOption (tdef.rxBoard, tdef.rxChannel, 
												SolvaRa.GscWin32.GSC_OPTION_NAME.ABORT_CHARACTERS,
											 	58);
			}
			return 0;
		}

		/// <summary>
		/// Copies field by field into the existing object instead of replacing it, so the form's
		/// reference stays valid. Transfer time is recomputed from bits per byte: 10 for protocol 1
		/// and unknown protocols, 8 for 2, 4 and 5. For example, 128 bytes at 115200 with protocol
		/// 1 gives ≈ 11.11 ms.
		/// </summary>
		private void UpdateSetupParameters (TestDef destdef, TestDef srcdef)
		{
			destdef.txBoard = srcdef.txBoard;
			destdef.txChannel = srcdef.txChannel;
			destdef.rxBoard = srcdef.rxBoard;
			destdef.rxChannel = srcdef.rxChannel;
			destdef.packetSize = srcdef.packetSize;
			destdef.bitRate = srcdef.bitRate;
			destdef.protocol = srcdef.protocol;
			destdef.encoding = srcdef.encoding;
			destdef.loops = srcdef.loops;

			switch (destdef.protocol)
			{
				case 1:
					destdef.packetTransferTime = 10.0;
					break;
				case 2:
					destdef.packetTransferTime = 8.0;
					break;
				case 4:
					destdef.packetTransferTime = 8.0;
					break;
				case 5:
					destdef.packetTransferTime = 8.0;
					break;
				default:
					destdef.packetTransferTime = 10.0;
					break;
			}
			destdef.packetTransferTime *= destdef.packetSize * 1000.0 / destdef.bitRate;
		}

		private void DisplaySetupParameters (Label lb, TestDef test)
		{
			// Looks up display names for the protocol and encoding by finding each key's index in
			// the wrapper's name tables, then fetching the entry at that index.
			lb.Text = "Tx: " +
						"\t" +
						"Board " + test.txBoard +
						" - Channel " + test.txChannel +
						", " + SolvaRa.GscWin32.ModeStrings.GetByIndex (SolvaRa.GscWin32.ModeStrings.IndexOfKey(test.protocol)) +
						" mode, " + Cr + Lf +
						"      " +
						test.packetSize + " bytes @ " +
						test.bitRate + " bps (" +
						test.loops + " loops)" + Cr + Lf + Cr + Lf +

						"Rx: " +
						"Board #" + test.rxBoard +
						" - Channel #" + test.rxChannel +
						", " + SolvaRa.GscWin32.EncodingStrings.GetByIndex (SolvaRa.GscWin32.EncodingStrings.IndexOfKey(test.encoding)) +
						" encoding";
		}

		/// <summary>
		/// Use to measure the time it takes to handle an rx fifo half full interrupt
		/// </summary>
		private void rxFifoAlmostFull (int boardNumber, int channel, int interrupt)
		{
			// Runs on the driver's callback thread. It takes the timestamp before reading the FIFO
			// count, so the count read does not add to the measured time.
			QueryPerformanceCounter (ref almostFullTime);
			SolvaRa.GscWin32.GscSio4ChannelFifoCounts (boardNumber, channel, ref almostCount);
			almostFullOccurred = true;
		}

		/// <summary>
		/// Use to measure the time it takes to handle an rx fifo full interrupt
		/// </summary>
		private void rxFifoFull (int boardNumber, int channel, int interrupt)
		{
			QueryPerformanceCounter (ref fullTime);
			SolvaRa.GscWin32.GscSio4ChannelFifoCounts (boardNumber, channel, ref fullCount);
			fullOccurred = true;
		}

		/// <summary>
		/// Written by the interrupt callbacks and read on the UI thread after the fixed sleep in
		/// each latency loop.
		/// </summary>
		private long	almostFullTime;
		private long	fullTime;
		private bool	almostFullOccurred;
		private bool	fullOccurred;
		private int		almostCount;
		private int		fullCount;

		private int		txCompleteCount;
		private GscCallback cbRxAlmost;
		private GscCallback cbRxFull;
		private GscCallback cbTxComplete;
		private GCHandle gchRxAlmost;
		private GCHandle gchRxFull;
		private GCHandle gchTxComplete;

		private void txComplete (int boardNumber, int channel, int interrupt)
		{
			// Counts transmit-complete interrupts. The count is reset at the start of each latency
			// test and reported at its end.
			txCompleteCount++;
		}

 	}
}
