/*
 * Lets the user edit one transmit-and-receive test, held as a TestDef, in a modal dialog. The
 * constructor fills the board, channel, encoding and protocol lists, then shows the given test's
 * values. bOK_Click checks the entries and writes them back into that same TestDef before closing
 * with OK. Encoding and protocol lists are filled from the GscWin32 sorted tables in stored order,
 * so a list position and a table index match both ways.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Text;
using System.Net.NetworkInformation;
using SolvaRa;

namespace APIValidator
{
#region definitions

	/// <summary>
	/// Holds one test: board and channel numbers are 1-based, and protocol and encoding hold keys
	/// of the GscWin32 mode and encoding tables.
	/// </summary>
	public class TestDef
	{
	public TestDef()
		{
		}
	public int txBoard;
	public int txChannel;
	public int rxBoard;
	public int rxChannel;
	public int packetSize;
	public int bitRate;
	public int loops;
	public int protocol;
	public string protocolString;
	public int encoding;
	public string encodingString;
	public double packetTransferTime;

	}
#endregion

	public class TestSetup : System.Windows.Forms.Form
	{
		public TestDef tdef;
		private Label lbPacketSize;
		private TextBox tbPacketSize;
		private Label lbBitRate;
		private TextBox tbBitRate;
		private Label lbProtocol;
		private ComboBox cbProtocol;
		private Label lbEncoding;
		private ComboBox cbEncoding;
		private Label lbLoops;
		private TextBox tbLoops;
		private System.ComponentModel.Container components = null;
		/// <summary>
		/// Channels in def must be 1 to 4, since they become list indexes by subtracting one; an
		/// encoding or protocol key absent from its table leaves that list unselected.
		/// </summary>
		public TestSetup( TestDef def )
		{
			int i;
			// The form designer calls this
			InitializeComponent();

			// Now load up the comboboxes with strings and ints as needed
			// The board numbers:
			for (i=1;i<=Form1.gscb.nBoards;i++)
				{
				this.cbXmitBoard.Items.Add(i);
				this.cbRecvBoard.Items.Add(i);
				}
			// The channel numbers:
			for (i=1;i<=4;i++)
				{
				this.cbXmitChan.Items.Add(i);
				this.cbRecvChan.Items.Add(i);
				}

			// The encodings
			string [] encodingStringArray = new string[GscWin32.EncodingStrings.Count];
			GscWin32.EncodingStrings.Values.CopyTo(encodingStringArray, 0);

			// And the modes (protocols)
			string [] modeStringArray = new string[GscWin32.ModeStrings.Count];
			GscWin32.ModeStrings.Values.CopyTo(modeStringArray, 0);

			cbEncoding.Items.AddRange(encodingStringArray);
			cbProtocol.Items.AddRange(modeStringArray);

			tdef = new TestDef();   // Define a new test
			// tdef now refers to the caller's object, so values taken on OK reach the caller
			// without copying.
			tdef = def;    // overwrite with the one that was passed

			// Now show the existing or defaulted test values on the dialog
			this.cbXmitBoard.Text = def.txBoard.ToString();
			// Channel 1 maps to index 0, channel 4 to index 3.
			this.cbXmitChan.SelectedIndex = def.txChannel-1;
			this.cbRecvBoard.Text = def.rxBoard.ToString();
			this.cbRecvChan.SelectedIndex = def.rxChannel-1;
			this.tbPacketSize.Text = def.packetSize.ToString();
			this.tbBitRate.Text = def.bitRate.ToString();
			this.tbLoops.Text = def.loops.ToString();

			if (GscWin32.EncodingStrings.ContainsKey(def.encoding) == true)
			{
				// IndexOfKey gives the key's position in the table, the same as its list position
				// because the list was filled from Values in that order.
				this.cbEncoding.SelectedIndex = GscWin32.EncodingStrings.IndexOfKey(def.encoding);
			}
			if (GscWin32.ModeStrings.ContainsKey(def.protocol) == true)
			{
				this.cbProtocol.SelectedIndex = GscWin32.ModeStrings.IndexOfKey(def.protocol);
			}
			return;
		}




		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}



		/// <summary>
		/// Only the OK button gets a click handler here; Cancel closes the dialog with
		/// DialogResult.Cancel by itself.
		/// </summary>
		private void InitializeComponent()
		{
			this.gbTransmitter = new System.Windows.Forms.GroupBox();
			this.cbXmitChan = new System.Windows.Forms.ComboBox();
			this.cbXmitBoard = new System.Windows.Forms.ComboBox();
			this.lbXmitChan = new System.Windows.Forms.Label();
			this.lbXmitBoard = new System.Windows.Forms.Label();
			this.gbReceiver = new System.Windows.Forms.GroupBox();
			this.cbRecvChan = new System.Windows.Forms.ComboBox();
			this.cbRecvBoard = new System.Windows.Forms.ComboBox();
			this.lbRecvChan = new System.Windows.Forms.Label();
			this.lbRecvBoard = new System.Windows.Forms.Label();
			this.bOK = new System.Windows.Forms.Button();
			this.bCancel = new System.Windows.Forms.Button();
			this.panel1 = new System.Windows.Forms.Panel();
			this.tbLoops = new System.Windows.Forms.TextBox();
			this.lbLoops = new System.Windows.Forms.Label();
			this.cbEncoding = new System.Windows.Forms.ComboBox();
			this.lbEncoding = new System.Windows.Forms.Label();
			this.cbProtocol = new System.Windows.Forms.ComboBox();
			this.lbProtocol = new System.Windows.Forms.Label();
			this.tbBitRate = new System.Windows.Forms.TextBox();
			this.lbBitRate = new System.Windows.Forms.Label();
			this.tbPacketSize = new System.Windows.Forms.TextBox();
			this.lbPacketSize = new System.Windows.Forms.Label();
			this.gbTransmitter.SuspendLayout();
			this.gbReceiver.SuspendLayout();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			//
			// gbTransmitter
			//
			this.gbTransmitter.Controls.Add(this.cbXmitChan);
			this.gbTransmitter.Controls.Add(this.cbXmitBoard);
			this.gbTransmitter.Controls.Add(this.lbXmitChan);
			this.gbTransmitter.Controls.Add(this.lbXmitBoard);
			this.gbTransmitter.Location = new System.Drawing.Point(24, 16);
			this.gbTransmitter.Name = "gbTransmitter";
			this.gbTransmitter.Size = new System.Drawing.Size(176, 96);
			this.gbTransmitter.TabIndex = 0;
			this.gbTransmitter.TabStop = false;
			this.gbTransmitter.Text = "Transmitter";
			//
			// cbXmitChan
			//
			this.cbXmitChan.Location = new System.Drawing.Point(96, 56);
			this.cbXmitChan.Name = "cbXmitChan";
			this.cbXmitChan.Size = new System.Drawing.Size(64, 24);
			this.cbXmitChan.TabIndex = 3;
			//
			// cbXmitBoard
			//
			this.cbXmitBoard.Location = new System.Drawing.Point(96, 24);
			this.cbXmitBoard.Name = "cbXmitBoard";
			this.cbXmitBoard.Size = new System.Drawing.Size(64, 24);
			this.cbXmitBoard.TabIndex = 2;
			//
			// lbXmitChan
			//
			this.lbXmitChan.Location = new System.Drawing.Point(16, 56);
			this.lbXmitChan.Name = "lbXmitChan";
			this.lbXmitChan.Size = new System.Drawing.Size(72, 23);
			this.lbXmitChan.TabIndex = 1;
			this.lbXmitChan.Text = "Channel #:";
			this.lbXmitChan.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			//
			// lbXmitBoard
			//
			this.lbXmitBoard.Location = new System.Drawing.Point(16, 24);
			this.lbXmitBoard.Name = "lbXmitBoard";
			this.lbXmitBoard.Size = new System.Drawing.Size(72, 23);
			this.lbXmitBoard.TabIndex = 0;
			this.lbXmitBoard.Text = "Board #:";
			this.lbXmitBoard.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			//
			// gbReceiver
			//
			this.gbReceiver.Controls.Add(this.cbRecvChan);
			this.gbReceiver.Controls.Add(this.cbRecvBoard);
			this.gbReceiver.Controls.Add(this.lbRecvChan);
			this.gbReceiver.Controls.Add(this.lbRecvBoard);
			this.gbReceiver.Location = new System.Drawing.Point(24, 128);
			this.gbReceiver.Name = "gbReceiver";
			this.gbReceiver.Size = new System.Drawing.Size(176, 96);
			this.gbReceiver.TabIndex = 1;
			this.gbReceiver.TabStop = false;
			this.gbReceiver.Text = "Receiver";
			//
			// cbRecvChan
			//
			this.cbRecvChan.Location = new System.Drawing.Point(96, 56);
			this.cbRecvChan.Name = "cbRecvChan";
			this.cbRecvChan.Size = new System.Drawing.Size(64, 24);
			this.cbRecvChan.TabIndex = 3;
			//
			// cbRecvBoard
			//
			this.cbRecvBoard.Location = new System.Drawing.Point(96, 24);
			this.cbRecvBoard.Name = "cbRecvBoard";
			this.cbRecvBoard.Size = new System.Drawing.Size(64, 24);
			this.cbRecvBoard.TabIndex = 2;
			//
			// lbRecvChan
			//
			this.lbRecvChan.Location = new System.Drawing.Point(16, 56);
			this.lbRecvChan.Name = "lbRecvChan";
			this.lbRecvChan.Size = new System.Drawing.Size(80, 23);
			this.lbRecvChan.TabIndex = 1;
			this.lbRecvChan.Text = "Channel #:";
			this.lbRecvChan.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			//
			// lbRecvBoard
			//
			this.lbRecvBoard.Location = new System.Drawing.Point(16, 24);
			this.lbRecvBoard.Name = "lbRecvBoard";
			this.lbRecvBoard.Size = new System.Drawing.Size(80, 23);
			this.lbRecvBoard.TabIndex = 0;
			this.lbRecvBoard.Text = "Board #:";
			this.lbRecvBoard.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			//
			// bOK
			//
			this.bOK.Location = new System.Drawing.Point(216, 248);
			this.bOK.Name = "bOK";
			this.bOK.TabIndex = 2;
			this.bOK.Text = "OK";
			this.bOK.Click += new System.EventHandler(this.bOK_Click);
			//
			// bCancel
			//
			this.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.bCancel.Location = new System.Drawing.Point(312, 248);
			this.bCancel.Name = "bCancel";
			this.bCancel.TabIndex = 3;
			this.bCancel.Text = "Cancel";
			//
			// panel1
			//
			this.panel1.Controls.Add(this.tbLoops);
			this.panel1.Controls.Add(this.lbLoops);
			this.panel1.Controls.Add(this.cbEncoding);
			this.panel1.Controls.Add(this.lbEncoding);
			this.panel1.Controls.Add(this.cbProtocol);
			this.panel1.Controls.Add(this.lbProtocol);
			this.panel1.Controls.Add(this.tbBitRate);
			this.panel1.Controls.Add(this.lbBitRate);
			this.panel1.Controls.Add(this.tbPacketSize);
			this.panel1.Controls.Add(this.lbPacketSize);
			this.panel1.Location = new System.Drawing.Point(216, 24);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(192, 200);
			this.panel1.TabIndex = 4;
			//
			// tbLoops
			//
			this.tbLoops.Location = new System.Drawing.Point(104, 160);
			this.tbLoops.Name = "tbLoops";
			this.tbLoops.Size = new System.Drawing.Size(72, 22);
			this.tbLoops.TabIndex = 9;
			this.tbLoops.Text = "";
			//
			// lbLoops
			//
			this.lbLoops.Location = new System.Drawing.Point(16, 160);
			this.lbLoops.Name = "lbLoops";
			this.lbLoops.Size = new System.Drawing.Size(72, 23);
			this.lbLoops.TabIndex = 8;
			this.lbLoops.Text = "Loops:";
			this.lbLoops.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			//
			// cbEncoding
			//
			this.cbEncoding.Location = new System.Drawing.Point(104, 128);
			this.cbEncoding.Name = "cbEncoding";
			this.cbEncoding.Size = new System.Drawing.Size(72, 24);
			this.cbEncoding.TabIndex = 7;
			//
			// lbEncoding
			//
			this.lbEncoding.Location = new System.Drawing.Point(16, 128);
			this.lbEncoding.Name = "lbEncoding";
			this.lbEncoding.Size = new System.Drawing.Size(80, 23);
			this.lbEncoding.TabIndex = 6;
			this.lbEncoding.Text = "Encoding:";
			this.lbEncoding.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			//
			// cbProtocol
			//
			this.cbProtocol.Location = new System.Drawing.Point(104, 96);
			this.cbProtocol.Name = "cbProtocol";
			this.cbProtocol.Size = new System.Drawing.Size(72, 24);
			this.cbProtocol.TabIndex = 5;
			//
			// lbProtocol
			//
			this.lbProtocol.Location = new System.Drawing.Point(16, 96);
			this.lbProtocol.Name = "lbProtocol";
			this.lbProtocol.Size = new System.Drawing.Size(80, 23);
			this.lbProtocol.TabIndex = 4;
			this.lbProtocol.Text = "Protocol:";
			this.lbProtocol.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			//
			// tbBitRate
			//
			this.tbBitRate.Location = new System.Drawing.Point(104, 48);
			this.tbBitRate.Name = "tbBitRate";
			this.tbBitRate.Size = new System.Drawing.Size(72, 22);
			this.tbBitRate.TabIndex = 3;
			this.tbBitRate.Text = "";
			//
			// lbBitRate
			//
			this.lbBitRate.Location = new System.Drawing.Point(16, 48);
			this.lbBitRate.Name = "lbBitRate";
			this.lbBitRate.Size = new System.Drawing.Size(80, 23);
			this.lbBitRate.TabIndex = 2;
			this.lbBitRate.Text = "Bit Rate:";
			this.lbBitRate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			//
			// tbPacketSize
			//
			this.tbPacketSize.Location = new System.Drawing.Point(104, 16);
			this.tbPacketSize.Name = "tbPacketSize";
			this.tbPacketSize.Size = new System.Drawing.Size(72, 22);
			this.tbPacketSize.TabIndex = 1;
			this.tbPacketSize.Text = "";
			//
			// lbPacketSize
			//
			this.lbPacketSize.Location = new System.Drawing.Point(16, 16);
			this.lbPacketSize.Name = "lbPacketSize";
			this.lbPacketSize.Size = new System.Drawing.Size(88, 23);
			this.lbPacketSize.TabIndex = 0;
			this.lbPacketSize.Text = "Packet Size:";
			this.lbPacketSize.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			//
			// TestSetup
			//
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(424, 288);
			this.Controls.Add(this.panel1);
			this.Controls.Add(this.bCancel);
			this.Controls.Add(this.bOK);
			this.Controls.Add(this.gbReceiver);
			this.Controls.Add(this.gbTransmitter);
			this.Name = "TestSetup";
			this.Text = "TestSetup";
			this.gbTransmitter.ResumeLayout(false);
			this.gbReceiver.ResumeLayout(false);
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);

		}

		private System.Windows.Forms.GroupBox gbTransmitter;
		private System.Windows.Forms.GroupBox gbReceiver;
		private System.Windows.Forms.Label lbXmitBoard;
		private System.Windows.Forms.Label lbXmitChan;
		private System.Windows.Forms.ComboBox cbXmitBoard;
		private System.Windows.Forms.ComboBox cbXmitChan;
		private System.Windows.Forms.Button bOK;
		private System.Windows.Forms.Button bCancel;
		private System.Windows.Forms.Label lbRecvBoard;
		private System.Windows.Forms.Label lbRecvChan;
		private System.Windows.Forms.ComboBox cbRecvBoard;
		private System.Windows.Forms.ComboBox cbRecvChan;
		private System.Windows.Forms.Panel panel1;
		private void bOK_Click(object sender, System.EventArgs e)
		{
			// number only receives parse results; the text is converted again below once all three
			// parse.
			int number;
			// Text that is no number, or no encoding or protocol chosen, keeps the dialog open and
			// the test as it was.
			if (!int.TryParse(this.tbLoops.Text, out number) || !int.TryParse(this.tbBitRate.Text, out number) ||
				!int.TryParse(this.tbPacketSize.Text, out number) || this.cbEncoding.SelectedIndex < 0 ||
				this.cbProtocol.SelectedIndex < 0)
			{
				MessageBox.Show("You must supply valid values for all test parameters.", "Parameter Entry Error",
					MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			// Adding one turns list positions back into 1-based numbers, e.g. index 2 gives board
			// 3.
			this.tdef.rxBoard = this.cbRecvBoard.SelectedIndex + 1;
			this.tdef.rxChannel = this.cbRecvChan.SelectedIndex+1;
			this.tdef.txBoard = this.cbXmitBoard.SelectedIndex+1;
			this.tdef.txChannel = this.cbXmitChan.SelectedIndex+1;
			// Cannot fail here, since TryParse accepted the same text above.
			this.tdef.loops = Convert.ToInt32(this.tbLoops.Text);
			this.tdef.bitRate = Convert.ToInt32(this.tbBitRate.Text);
			this.tdef.packetSize = Convert.ToInt32(this.tbPacketSize.Text);
			// GetKey maps the chosen position back to its table key, the reverse of IndexOfKey in
			// the constructor.
			this.tdef.encoding = (int)GscWin32.EncodingStrings.GetKey(this.cbEncoding.SelectedIndex);
			this.tdef.protocol = (int)GscWin32.ModeStrings.GetKey(this.cbProtocol.SelectedIndex);
			// OK is the dialog's result only once the values are taken.
			this.DialogResult = DialogResult.OK;
			this.Close();
		return;
		}
	}
}
