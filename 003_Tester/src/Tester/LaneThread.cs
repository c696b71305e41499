/*
 * Writes a repeating four-step on/off pattern to two output pins of a serial board, with per-lane
 * settings entered on a Windows form. The form's constructor starts one LaneThread on a worker
 * thread, then opens board 1 and sets the transmit clock pin of channels 1 and 2 to GPIO mode. Run
 * fills the shared lanePattern and laneDelay tables from the text boxes and signals the thread's
 * AutoResetEvent. The thread then writes one step of its pattern row per pass until the next
 * signal pauses it. OK aborts the thread and closes the form, and Dispose also sets
 * abortLaneThread.
 */
using System;
using System.Threading;
using System.Windows.Forms;

using SolvaRa;

namespace Tester {

	/// <summary>
	/// Summary description for LaneThread.
	/// </summary>
	/// 
	public class LaneThread {

		public const double SENSOR_SPACING = 38.44;			// inches between the 2 sensors in each lane
		public const double SPEED_RATIO = 2.2176923076923076e+7;

		public const int MAX_LANES = 3;

		public bool abortLaneThread;
		public bool laneTestRunning;

		public int[] laneEnabled = new Int32[MAX_LANES];

		/// <summary>
		/// Rows are lanes and columns are the four steps. In each step bit 0 sets the channel 1 pin
		/// and bit 1 sets the channel 2 pin, so 3 drives both high and 0 drives both low.
		/// </summary>
		public int[,] lanePattern = new Int32[MAX_LANES, 4];

		/// <summary>
		/// Run fills this only for enabled lanes, always with negative values. Column 0 comes from
		/// the speed, column 1 from the pulse width, column 2 equals column 0, and column 3 comes
		/// from the time between pulses.
		/// </summary>
		public int[,] laneDelay = new Int32[MAX_LANES, 4];

		/// <summary>
		/// Selects which row of lanePattern this thread outputs; the form passes 0.
		/// </summary>
		private int laneNo;
		public AutoResetEvent pauseTestEvHnd;

		public LaneThread() {
			laneNo = 0;
		}

		public LaneThread(int lane) {
			laneNo = lane;
			abortLaneThread = false;
			laneTestRunning = false;
		}

		public void WritePinPattern() {
			int counter = 0;
			bool bPause = false;

			// The event is created here, on the lane thread, and the form's Run handler calls Set
			// on it from the UI thread.
			pauseTestEvHnd = new AutoResetEvent(false);

			// Each pass waits up to 10 ms on pauseTestEvHnd. WaitOne returns true only after Set
			// was called, and the AutoResetEvent clears itself, so one Set releases one pass.
			// A Set (Run or Pause) starts or stops the test; while it runs, each pass without one
			// writes the next step of the pattern.
			while (!abortLaneThread) {
				bPause = pauseTestEvHnd.WaitOne(10, false);
				if (laneTestRunning && bPause == false) {
					// The transmit clock pin is the one that the fTester constructor sets to GPIO mode on
					// both channels.
					if ((lanePattern[laneNo,counter] & 1) != 0)
						GscWin32.GscSio4ChannelSetPinValue(1, 1, (int)GscWin32.GSC_TOKENS.GSC_PIN_TX_CLOCK, 1);  // all lanes output on the measurement channel
					else
						GscWin32.GscSio4ChannelSetPinValue(1, 1, (int)GscWin32.GSC_TOKENS.GSC_PIN_TX_CLOCK, 0);
					if ((lanePattern[laneNo,counter] & 2) != 0)
						GscWin32.GscSio4ChannelSetPinValue(1, 2, (int)GscWin32.GSC_TOKENS.GSC_PIN_TX_CLOCK, 1);  // all lanes output on the count channel
					else
						GscWin32.GscSio4ChannelSetPinValue(1, 2, (int)GscWin32.GSC_TOKENS.GSC_PIN_TX_CLOCK, 0);
					// Steps advance once per pass, so each step lasts about the 10 ms wait timeout
					// plus the two pin calls. The counter wraps from 3 to 0 to repeat the pattern.
					if (++counter >= 4)
						counter = 0;
				}
				else if (laneTestRunning) {
					// A signal while running only stops the output. The pins keep their last
					// values and counter keeps its place, so a later start resumes at the next
					// step.
					laneTestRunning = false;
				}
				else if (bPause) {
					// A signal while stopped only starts the test. The first step is written on
					// the next pass that times out, about 10 ms later.
					laneTestRunning = true;
				}
			}
		}
	}
	/// <summary>
	/// Summary description for fTester.
	/// </summary>
	/// 
	public class fTester : System.Windows.Forms.Form {

		LaneThread oPinPattern;
		Thread tLane1;

		/// <summary>
		/// Mirrors the thread's laneTestRunning from the form's side. Each Run press flips it and
		/// makes one Set, which flips the thread's flag.
		/// </summary>
		bool testRunning;

		/// <summary>
		/// These arrays let bRun_Click reach the three lanes' controls by index 0 to 2.
		/// </summary>
		System.Windows.Forms.CheckBox[] EnabledCheckBoxes;
		System.Windows.Forms.CheckBox[] FromRightCheckBoxes;
		System.Windows.Forms.TextBox[] SpeedTextBoxes;
		System.Windows.Forms.TextBox[] WidthTextBoxes;
		System.Windows.Forms.TextBox[] TimeTextBoxes;

		private System.Windows.Forms.GroupBox gbLane1;
		private System.Windows.Forms.GroupBox gbLane2;
		private System.Windows.Forms.GroupBox gbLane3;
		private System.Windows.Forms.Button bRun;
		private System.Windows.Forms.Button bOK;
		private System.Windows.Forms.CheckBox chkEnable1;
		private System.Windows.Forms.CheckBox chkRight1;
		private System.Windows.Forms.TextBox tbSpeed1;
		private System.Windows.Forms.TextBox tbWidth1;
		private System.Windows.Forms.TextBox tbTime1;
		private System.Windows.Forms.Label lbSpeed1;
		private System.Windows.Forms.Label lbWidth1;
		private System.Windows.Forms.Label lbTime1;
		private System.Windows.Forms.CheckBox chkEnable2;
		private System.Windows.Forms.CheckBox chkRight2;
		private System.Windows.Forms.TextBox tbSpeed2;
		private System.Windows.Forms.TextBox tbWidth2;
		private System.Windows.Forms.TextBox tbTime2;
		private System.Windows.Forms.Label lbSpeed2;
		private System.Windows.Forms.Label lbWidth2;
		private System.Windows.Forms.Label lbTime2;
		private System.Windows.Forms.CheckBox chkEnable3;
		private System.Windows.Forms.CheckBox chkRight3;
		private System.Windows.Forms.TextBox tbSpeed3;
		private System.Windows.Forms.TextBox tbWidth3;
		private System.Windows.Forms.TextBox tbTime3;
		private System.Windows.Forms.Label lbSpeed3;
		private System.Windows.Forms.Label lbWidth3;
		private System.Windows.Forms.Label lbTime3;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public fTester() {
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			testRunning = false;

			EnabledCheckBoxes = new System.Windows.Forms.CheckBox[3];
			EnabledCheckBoxes[0] = chkEnable1;
			EnabledCheckBoxes[1] = chkEnable2;
			EnabledCheckBoxes[2] = chkEnable3;
			FromRightCheckBoxes = new System.Windows.Forms.CheckBox[3];
			FromRightCheckBoxes[0] = chkRight1;
			FromRightCheckBoxes[1] = chkRight2;
			FromRightCheckBoxes[2] = chkRight3;
			SpeedTextBoxes = new System.Windows.Forms.TextBox[3];
			SpeedTextBoxes[0] = tbSpeed1;
			SpeedTextBoxes[1] = tbSpeed2;
			SpeedTextBoxes[2] = tbSpeed3;
			WidthTextBoxes = new System.Windows.Forms.TextBox[3];
			WidthTextBoxes[0] = tbWidth1;
			WidthTextBoxes[1] = tbWidth2;
			WidthTextBoxes[2] = tbWidth3;
			TimeTextBoxes = new System.Windows.Forms.TextBox[3];
			TimeTextBoxes[0] = tbTime1;
			TimeTextBoxes[1] = tbTime2;
			TimeTextBoxes[2] = tbTime3;

			chkEnable1.Checked = true;	// a few initial values to get us going
			tbSpeed1.Text = "40";
			tbWidth1.Text = "20";
			tbTime1.Text = "10000";

			// Only one thread is made, for lane index 0, so only row 0 of lanePattern reaches the
			// pins.
			oPinPattern = new LaneThread(0);

			tLane1 = new Thread(new ThreadStart(oPinPattern.WritePinPattern));
			tLane1.Start();

			// The board is opened after the thread starts. The thread writes no pin until Run
			// signals it, and Run can only be pressed once Main starts the message loop after this
			// constructor returns.
			GscWin32.GscOpen(1, GscWin32.GSC_API_VERSION);

			GscWin32.GscSio4ChannelReset(1, 1);					// reset the SW module parameters
			GscWin32.GscSio4ChannelSetMode(1, 1, 1, 9600);		// do SW module specific initializations, must call this
			GscWin32.GscSio4ChannelSetPinMode(1, 1, (int)GscWin32.GSC_TOKENS.GSC_PIN_TX_CLOCK, (int)GscWin32.GSC_TOKENS.GSC_PIN_GPIO);

			GscWin32.GscSio4ChannelReset(1, 2);					// reset the SW module parameters
			GscWin32.GscSio4ChannelSetMode(1, 2, 1, 9600);		// do SW module specific initializations, must call this
			GscWin32.GscSio4ChannelSetPinMode(1, 2, (int)GscWin32.GSC_TOKENS.GSC_PIN_TX_CLOCK, (int)GscWin32.GSC_TOKENS.GSC_PIN_GPIO);
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing ) {
			if( disposing ) {
				if (components != null) {
					components.Dispose();
				}
				// Closing by the title bar ends the lane thread too, as OK does.
				oPinPattern.abortLaneThread = true;
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
			this.gbLane1 = new System.Windows.Forms.GroupBox();
			this.lbTime1 = new System.Windows.Forms.Label();
			this.lbWidth1 = new System.Windows.Forms.Label();
			this.lbSpeed1 = new System.Windows.Forms.Label();
			this.tbTime1 = new System.Windows.Forms.TextBox();
			this.tbWidth1 = new System.Windows.Forms.TextBox();
			this.tbSpeed1 = new System.Windows.Forms.TextBox();
			this.chkRight1 = new System.Windows.Forms.CheckBox();
			this.chkEnable1 = new System.Windows.Forms.CheckBox();
			this.gbLane2 = new System.Windows.Forms.GroupBox();
			this.lbTime2 = new System.Windows.Forms.Label();
			this.lbSpeed2 = new System.Windows.Forms.Label();
			this.tbTime2 = new System.Windows.Forms.TextBox();
			this.tbWidth2 = new System.Windows.Forms.TextBox();
			this.tbSpeed2 = new System.Windows.Forms.TextBox();
			this.chkRight2 = new System.Windows.Forms.CheckBox();
			this.chkEnable2 = new System.Windows.Forms.CheckBox();
			this.lbWidth2 = new System.Windows.Forms.Label();
			this.gbLane3 = new System.Windows.Forms.GroupBox();
			this.lbTime3 = new System.Windows.Forms.Label();
			this.lbWidth3 = new System.Windows.Forms.Label();
			this.lbSpeed3 = new System.Windows.Forms.Label();
			this.tbTime3 = new System.Windows.Forms.TextBox();
			this.tbWidth3 = new System.Windows.Forms.TextBox();
			this.tbSpeed3 = new System.Windows.Forms.TextBox();
			this.chkRight3 = new System.Windows.Forms.CheckBox();
			this.chkEnable3 = new System.Windows.Forms.CheckBox();
			this.bRun = new System.Windows.Forms.Button();
			this.bOK = new System.Windows.Forms.Button();
			this.gbLane1.SuspendLayout();
			this.gbLane2.SuspendLayout();
			this.gbLane3.SuspendLayout();
			this.SuspendLayout();
			// 
			// gbLane1
			// 
			this.gbLane1.Controls.AddRange(new System.Windows.Forms.Control[] {
																				  this.lbTime1,
																				  this.lbWidth1,
																				  this.lbSpeed1,
																				  this.tbTime1,
																				  this.tbWidth1,
																				  this.tbSpeed1,
																				  this.chkRight1,
																				  this.chkEnable1});
			this.gbLane1.Location = new System.Drawing.Point(24, 16);
			this.gbLane1.Name = "gbLane1";
			this.gbLane1.Size = new System.Drawing.Size(344, 167);
			this.gbLane1.TabIndex = 0;
			this.gbLane1.TabStop = false;
			this.gbLane1.Text = "Lane 1";
			// 
			// lbTime1
			// 
			this.lbTime1.Location = new System.Drawing.Point(56, 122);
			this.lbTime1.Name = "lbTime1";
			this.lbTime1.Size = new System.Drawing.Size(174, 23);
			this.lbTime1.TabIndex = 7;
			this.lbTime1.Text = "Time Between Pulses (ms):";
			this.lbTime1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lbWidth1
			// 
			this.lbWidth1.Location = new System.Drawing.Point(56, 90);
			this.lbWidth1.Name = "lbWidth1";
			this.lbWidth1.Size = new System.Drawing.Size(117, 23);
			this.lbWidth1.TabIndex = 6;
			this.lbWidth1.Text = "Pulse Width (ft):";
			this.lbWidth1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lbSpeed1
			// 
			this.lbSpeed1.Location = new System.Drawing.Point(56, 58);
			this.lbSpeed1.Name = "lbSpeed1";
			this.lbSpeed1.Size = new System.Drawing.Size(144, 23);
			this.lbSpeed1.TabIndex = 5;
			this.lbSpeed1.Text = "Desired Speed (MPH):";
			this.lbSpeed1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// tbTime1
			// 
			this.tbTime1.Location = new System.Drawing.Point(232, 122);
			this.tbTime1.Name = "tbTime1";
			this.tbTime1.Size = new System.Drawing.Size(80, 22);
			this.tbTime1.TabIndex = 4;
			this.tbTime1.Text = "";
			// 
			// tbWidth1
			// 
			this.tbWidth1.Location = new System.Drawing.Point(232, 90);
			this.tbWidth1.Name = "tbWidth1";
			this.tbWidth1.Size = new System.Drawing.Size(80, 22);
			this.tbWidth1.TabIndex = 3;
			this.tbWidth1.Text = "";
			// 
			// tbSpeed1
			// 
			this.tbSpeed1.Location = new System.Drawing.Point(232, 58);
			this.tbSpeed1.Name = "tbSpeed1";
			this.tbSpeed1.Size = new System.Drawing.Size(80, 22);
			this.tbSpeed1.TabIndex = 2;
			this.tbSpeed1.Text = "";
			// 
			// chkRight1
			// 
			this.chkRight1.Location = new System.Drawing.Point(120, 24);
			this.chkRight1.Name = "chkRight1";
			this.chkRight1.Size = new System.Drawing.Size(120, 24);
			this.chkRight1.TabIndex = 1;
			this.chkRight1.Text = "From the Right";
			// 
			// chkEnable1
			// 
			this.chkEnable1.Location = new System.Drawing.Point(24, 24);
			this.chkEnable1.Name = "chkEnable1";
			this.chkEnable1.Size = new System.Drawing.Size(88, 24);
			this.chkEnable1.TabIndex = 0;
			this.chkEnable1.Text = "Enabled";
			// 
			// gbLane2
			// 
			this.gbLane2.Controls.AddRange(new System.Windows.Forms.Control[] {
																				  this.lbTime2,
																				  this.lbSpeed2,
																				  this.tbTime2,
																				  this.tbWidth2,
																				  this.tbSpeed2,
																				  this.chkRight2,
																				  this.chkEnable2,
																				  this.lbWidth2});
			this.gbLane2.Location = new System.Drawing.Point(24, 200);
			this.gbLane2.Name = "gbLane2";
			this.gbLane2.Size = new System.Drawing.Size(344, 168);
			this.gbLane2.TabIndex = 1;
			this.gbLane2.TabStop = false;
			this.gbLane2.Text = "Lane 2";
			// 
			// lbTime2
			// 
			this.lbTime2.Location = new System.Drawing.Point(56, 120);
			this.lbTime2.Name = "lbTime2";
			this.lbTime2.Size = new System.Drawing.Size(174, 23);
			this.lbTime2.TabIndex = 6;
			this.lbTime2.Text = "Time Between Pulses (ms):";
			this.lbTime2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lbSpeed2
			// 
			this.lbSpeed2.Location = new System.Drawing.Point(56, 57);
			this.lbSpeed2.Name = "lbSpeed2";
			this.lbSpeed2.Size = new System.Drawing.Size(144, 21);
			this.lbSpeed2.TabIndex = 5;
			this.lbSpeed2.Text = "Desired Speed (MPH):";
			this.lbSpeed2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// tbTime2
			// 
			this.tbTime2.Location = new System.Drawing.Point(232, 120);
			this.tbTime2.Name = "tbTime2";
			this.tbTime2.Size = new System.Drawing.Size(80, 22);
			this.tbTime2.TabIndex = 4;
			this.tbTime2.Text = "";
			// 
			// tbWidth2
			// 
			this.tbWidth2.Location = new System.Drawing.Point(232, 88);
			this.tbWidth2.Name = "tbWidth2";
			this.tbWidth2.Size = new System.Drawing.Size(80, 22);
			this.tbWidth2.TabIndex = 3;
			this.tbWidth2.Text = "";
			// 
			// tbSpeed2
			// 
			this.tbSpeed2.Location = new System.Drawing.Point(232, 57);
			this.tbSpeed2.Name = "tbSpeed2";
			this.tbSpeed2.Size = new System.Drawing.Size(80, 22);
			this.tbSpeed2.TabIndex = 2;
			this.tbSpeed2.Text = "";
			// 
			// chkRight2
			// 
			this.chkRight2.Location = new System.Drawing.Point(120, 24);
			this.chkRight2.Name = "chkRight2";
			this.chkRight2.Size = new System.Drawing.Size(128, 24);
			this.chkRight2.TabIndex = 1;
			this.chkRight2.Text = "From the Right";
			// 
			// chkEnable2
			// 
			this.chkEnable2.Location = new System.Drawing.Point(24, 24);
			this.chkEnable2.Name = "chkEnable2";
			this.chkEnable2.TabIndex = 0;
			this.chkEnable2.Text = "Enabled";
			// 
			// lbWidth2
			// 
			this.lbWidth2.Location = new System.Drawing.Point(56, 88);
			this.lbWidth2.Name = "lbWidth2";
			this.lbWidth2.Size = new System.Drawing.Size(117, 23);
			this.lbWidth2.TabIndex = 5;
			this.lbWidth2.Text = "Pulse Width (ft):";
			this.lbWidth2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// gbLane3
			// 
			this.gbLane3.Controls.AddRange(new System.Windows.Forms.Control[] {
																				  this.lbTime3,
																				  this.lbWidth3,
																				  this.lbSpeed3,
																				  this.tbTime3,
																				  this.tbWidth3,
																				  this.tbSpeed3,
																				  this.chkRight3,
																				  this.chkEnable3});
			this.gbLane3.Location = new System.Drawing.Point(24, 384);
			this.gbLane3.Name = "gbLane3";
			this.gbLane3.Size = new System.Drawing.Size(344, 168);
			this.gbLane3.TabIndex = 2;
			this.gbLane3.TabStop = false;
			this.gbLane3.Text = "Lane 3";
			// 
			// lbTime3
			// 
			this.lbTime3.Location = new System.Drawing.Point(56, 120);
			this.lbTime3.Name = "lbTime3";
			this.lbTime3.Size = new System.Drawing.Size(174, 23);
			this.lbTime3.TabIndex = 7;
			this.lbTime3.Text = "Time Between Pulses (ms):";
			this.lbTime3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lbWidth3
			// 
			this.lbWidth3.Location = new System.Drawing.Point(56, 88);
			this.lbWidth3.Name = "lbWidth3";
			this.lbWidth3.Size = new System.Drawing.Size(104, 23);
			this.lbWidth3.TabIndex = 6;
			this.lbWidth3.Text = "Pulse Width (ft):";
			this.lbWidth3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lbSpeed3
			// 
			this.lbSpeed3.Location = new System.Drawing.Point(56, 57);
			this.lbSpeed3.Name = "lbSpeed3";
			this.lbSpeed3.Size = new System.Drawing.Size(144, 21);
			this.lbSpeed3.TabIndex = 5;
			this.lbSpeed3.Text = "Desired Speed (MPH):";
			this.lbSpeed3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// tbTime3
			// 
			this.tbTime3.Location = new System.Drawing.Point(232, 120);
			this.tbTime3.Name = "tbTime3";
			this.tbTime3.Size = new System.Drawing.Size(80, 22);
			this.tbTime3.TabIndex = 4;
			this.tbTime3.Text = "";
			// 
			// tbWidth3
			// 
			this.tbWidth3.Location = new System.Drawing.Point(232, 88);
			this.tbWidth3.Name = "tbWidth3";
			this.tbWidth3.Size = new System.Drawing.Size(80, 22);
			this.tbWidth3.TabIndex = 3;
			this.tbWidth3.Text = "";
			// 
			// tbSpeed3
			// 
			this.tbSpeed3.Location = new System.Drawing.Point(232, 57);
			this.tbSpeed3.Name = "tbSpeed3";
			this.tbSpeed3.Size = new System.Drawing.Size(80, 22);
			this.tbSpeed3.TabIndex = 2;
			this.tbSpeed3.Text = "";
			// 
			// chkRight3
			// 
			this.chkRight3.Location = new System.Drawing.Point(120, 24);
			this.chkRight3.Name = "chkRight3";
			this.chkRight3.Size = new System.Drawing.Size(120, 24);
			this.chkRight3.TabIndex = 1;
			this.chkRight3.Text = "From the Right";
			// 
			// chkEnable3
			// 
			this.chkEnable3.Location = new System.Drawing.Point(24, 24);
			this.chkEnable3.Name = "chkEnable3";
			this.chkEnable3.Size = new System.Drawing.Size(88, 24);
			this.chkEnable3.TabIndex = 0;
			this.chkEnable3.Text = "Enabled";
			// 
			// bRun
			// 
			this.bRun.Location = new System.Drawing.Point(192, 568);
			this.bRun.Name = "bRun";
			this.bRun.Size = new System.Drawing.Size(74, 23);
			this.bRun.TabIndex = 3;
			this.bRun.Text = "Run";
			this.bRun.Click += new System.EventHandler(this.bRun_Click);
			// 
			// bOK
			// 
			this.bOK.Location = new System.Drawing.Point(288, 568);
			this.bOK.Name = "bOK";
			this.bOK.Size = new System.Drawing.Size(74, 23);
			this.bOK.TabIndex = 4;
			this.bOK.Text = "OK";
			this.bOK.Click += new System.EventHandler(this.bOK_Click);
			// 
			// fTester
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(393, 609);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.bOK,
																		  this.bRun,
																		  this.gbLane1,
																		  this.gbLane2,
																		  this.gbLane3});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.Name = "fTester";
			this.Text = "Tester";
			this.gbLane1.ResumeLayout(false);
			this.gbLane2.ResumeLayout(false);
			this.gbLane3.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		static void Main() {
			Application.Run(new fTester());
		}

		private void bRun_Click(object sender, EventArgs e) {

			int speed;					// desired speed in MPH
			int pulse_width;			// width of pulse in inches
			bool bErrorOnRun = false;

			// A press while running signals the lane thread once and shows Run again. A press
			// while stopped fills the tables and signals the thread to start.
			if (testRunning) {
				oPinPattern.pauseTestEvHnd.Set();
				testRunning = false;
				bRun.Text = "Run";
				return;
			}

			// Patterns are written for every lane, enabled or not; delays are written only for
			// enabled lanes.
			for (int i=0; i<3; i++) {
				if (FromRightCheckBoxes[i].Checked) {
					// From the right, channel 2 goes high first, then both, then channel 1 alone,
					// then neither. The other branch is the mirror, with channel 1 first.
					oPinPattern.lanePattern[i,0] = 2;
					oPinPattern.lanePattern[i,1] = 3;
					oPinPattern.lanePattern[i,2] = 1;
					oPinPattern.lanePattern[i,3] = 0;
				}
				else {
					oPinPattern.lanePattern[i,0] = 1;
					oPinPattern.lanePattern[i,1] = 3;
					oPinPattern.lanePattern[i,2] = 2;
					oPinPattern.lanePattern[i,3] = 0;
				}

				if (EnabledCheckBoxes[i].Checked) {
					try {
						// Convert.ToInt32 throws FormatException on empty or non-numeric text and
						// OverflowException beyond the int range; both are caught below.
						speed = Convert.ToInt32(SpeedTextBoxes[i].Text);
						// A speed of 0 overflows here and is reported like text that is no number.
						oPinPattern.laneDelay[i,0] = -checked((int) (LaneThread.SPEED_RATIO / speed));
			
						// The label asks for feet, so multiplying by 12 gives inches, the unit of
						// SENSOR_SPACING.
						pulse_width = Convert.ToInt32(WidthTextBoxes[i].Text) * 12;
						// Column 1 scales column 0 by pulse width over sensor spacing. With column
						// 0 at -554423 and a 20 ft width (240 in), -554423 * 240 / 38.44 =
						// -3461537.98, which the cast truncates toward zero to -3461537.
						oPinPattern.laneDelay[i,1] = (int) (oPinPattern.laneDelay[i,0] * pulse_width / LaneThread.SENSOR_SPACING);
						oPinPattern.laneDelay[i,2] = oPinPattern.laneDelay[i,0];		// same speed, so delay2 == delay0
			
						// time between pulses
						oPinPattern.laneDelay[i,3] = checked((-10000) * Convert.ToInt32(TimeTextBoxes[i].Text));

					} catch (Exception ex) when (ex is FormatException || ex is OverflowException) {
						MessageBox.Show("You must supply valid values for all lane" + (i+1) + " parameters.",
							"Parameter Entry Error", 
							MessageBoxButtons.OK,
							MessageBoxIcon.Warning);
						// The break leaves later lanes unprocessed while earlier lanes keep their
						// new values, and the thread is not signaled.
						bErrorOnRun = true;
						break;
					}
				}
			}

			// we only want to start the test if the user entered reasonable parameters
			if (!bErrorOnRun) {
				oPinPattern.pauseTestEvHnd.Set();
				testRunning = true;
				bRun.Text = "Pause";
			}
		}

		private void bOK_Click(object sender, EventArgs e) {
			// Abort ends the loop without waiting for a pass to see abortLaneThread. Join then
			// waits at most 1000 ms, and Close runs whether or not the thread has ended.
			tLane1.Abort();
			tLane1.Join(1000);		// await thread termination with an arbitrary timeout of 1 second
			this.Close();			// close the form
		}

	}
}
