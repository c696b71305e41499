using System;
using System.Runtime.InteropServices;
using SolvaRa;
using System.Threading;
using System.Timers;
using System.Text;

namespace Multithread
{
	/// <summary>
	/// Holds the transmit and receive loops for one channel pair. TxMessage and RxMessage each run
	/// on their own thread and report through F1.
	/// </summary>
	public class iothread
	{
		#region Constants
		/// <summary>
		/// Indexes into WaitHndls. WaitAny returns the index of the event that fired, and the
		/// switch in TxMessage matches on it.
		/// </summary>
		public const int SingleTransmitHnd = 0;
		public const int MultiTransmitHnd = 1;
		private const int TimerHnd = 2;
		public const int ExitHnd = 3;

		/// <summary>
		/// 268 bytes make 67 four-byte words. Each word carries the packet number and its own word
		/// index.
		/// </summary>
		private const int PACKET_SIZE = 268;
		/// <summary>
		/// Also used as the shift count for the third byte of each word, so changing it changes the
		/// pattern on both the sending and checking side.
		/// </summary>
		private const int PACKET_PERIOD = 10;
		private const int PROTOCOL = 2;
		private const int BIT_RATE = 1600000;
		private const char Cr = (char)13;
		private const char Lf = (char)10;
		#endregion

		#region Private Members
		private string CrLf = Cr.ToString() + Lf.ToString();
		/// <summary>
		/// Created inside TxMessage, so it is null until the transmit thread has started. Other
		/// threads set it, and only TxMessage waits on it.
		/// </summary>
		public AutoResetEvent[] WaitHndls;
		public AutoResetEvent ProgressBarUpdateHnd;
		public Form1 F1;
		/// <summary>
		/// Flipped only by the transmit thread. The form reads it to label the continuous button.
		/// </summary>
		public bool continuousTransfersInProgress;
		private GscCallback cbTxFifoFull;
		private GscCallback cbRxFifoFull;
		/// <summary>
		/// These handles keep the callback delegates reachable while the driver may still call
		/// them.
		/// </summary>
		private GCHandle gchTxFifoFull;
		private GCHandle gchRxFifoFull;
		private System.Timers.Timer ContinuousPacketTimer;
		private int TxBoard;
		private int TxChannel;
		private int RxBoard;
		private int RxChannel;

		#endregion

		#region Timer Functions
		/// <summary>
		/// Timer callback from when the high-perf timer at 10msec has elapsed.  Send the 
		/// multi-packet event.  
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void PacketTimerEventProcessor(Object sender, ElapsedEventArgs e)
		{
			// Each tick sends one packet while continuous mode runs. An AutoResetEvent holds a
			// single signal, so ticks that arrive before the next wait collapse into one.
			WaitHndls[TimerHnd].Set();
		}

		/// <summary>
		/// Windows returns a normal C string, terminated with a NULL character.  Return the
		/// length of this NULL terminated byte array.
		/// </summary>
		/// <param name="bytes"></param>
		/// <returns></returns>
		private int GetASCIIByteArrayLength(byte[] bytes)
		{
			// Returns the index of the first zero byte, or the full length if there is none. An
			// empty array gives 0.
			int index = 0;

			while (index < bytes.Length && bytes[index] != 0)
			{
				index ++;
			}

			return index;
		}

		#endregion
		#region CC Driver Functions
		#region Void
		/// <summary>
		/// Both return nonzero on success.
		/// </summary>
		[DllImport("Kernel32")]
		public static extern short QueryPerformanceCounter(ref Int64 X);

		[DllImport("Kernel32")]
		public static extern short QueryPerformanceFrequency(ref Int64 X);
		#endregion

		#region iothread Constructor
		public iothread ()
		{
		}

		public iothread (int txbd, int txchn, int rxbd, int rxchn)
		{
			TxBoard = txbd;
			RxBoard = rxbd;
			TxChannel = txchn;
			RxChannel = rxchn;
		
			// create a timer just in-case
			ContinuousPacketTimer = new System.Timers.Timer();
			continuousTransfersInProgress = false;
		}
		#endregion

		#region TxMessage
		public void TxMessage()
		{
            byte[] errorString = new byte[100];
            int err = 0;
            byte[] txBuffer = new byte[PACKET_SIZE];
            bool quit = false;
            int retIndex = 0;
            int i = 0;
            int waitRet;

		    // create ASCII converter
		    ASCIIEncoding AE = new ASCIIEncoding();

			// create an array of wait handles
			WaitHndls = new AutoResetEvent[4];

			// main thread will start transmit activity
			WaitHndls[SingleTransmitHnd] = new AutoResetEvent(false);
			WaitHndls[MultiTransmitHnd] = new AutoResetEvent(false);
			WaitHndls[TimerHnd] = new AutoResetEvent(false);
			WaitHndls[ExitHnd] = new AutoResetEvent(false);

			// setup the timer to increment every 10msec
			// turn on the timer, we will compare millisecond counts in
			// the count method, so it really doesn't matter when the periodic timer runs, just as
			// long as its close to 10msec.  We do not break timer resolution down to less than 1
			// msec in software.
			ContinuousPacketTimer.Elapsed +=new ElapsedEventHandler(PacketTimerEventProcessor);
			// The timer stays stopped until the first continuous toggle starts it.
			ContinuousPacketTimer.Interval = PACKET_PERIOD;




			//General Initialization for the transmit channel

			err = GscWin32.GscOpen(TxBoard, GscWin32.GSC_API_VERSION);
			// Each setup step that fails logs the driver's error text and ends the transmit
			// thread.
			if (err != 0)
			{
			    GscWin32.GscGetErrorString(err, errorString);
			    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
			    return;
			}

			err = GscWin32.GscSio4ChannelReset(TxBoard, TxChannel);
			if (err != 0)
			{
			    GscWin32.GscGetErrorString(err, errorString);
			    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
			    GscWin32.GscClose(TxBoard);
			    return;
			}

			err = GscWin32.GscSio4ChannelSetMode(TxBoard, TxChannel, PROTOCOL, BIT_RATE);
			if (err != 0)
			{
			    GscWin32.GscGetErrorString(err, errorString);
			    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
			    GscWin32.GscClose(TxBoard);
			    return;
			}

			cbTxFifoFull = new GscCallback(this.txFifoFull_ISR);
			gchTxFifoFull = GCHandle.Alloc(cbTxFifoFull);
		
			err = GscWin32.GscSio4ChannelRegisterInterrupt(TxBoard, TxChannel, (int)GscWin32.GSC_INTR_TOKENS.GSC_INTR_TX_FIFO_FULL,
			                                               (int)GscWin32.GSC_TOKENS.GSC_RISING_EDGE, cbTxFifoFull);
			if (err != 0)
			{
			    GscWin32.GscGetErrorString(err, errorString);
			    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
			    GscWin32.GscClose(TxBoard);
			    gchTxFifoFull.Free();
			    return;
			}

			// send user feedback
			F1.AppendControlText(F1.txtLog, "Tx Thread for Board #" + TxBoard + ", Channel #" + TxChannel + " started." + CrLf);

			// wait for main thread to either set the single Tx event or the quit event
			do
			{
				// wait untilsomething to happen: either Tx single packet,
				// Tx a Stream of packets or a Quit command.
				waitRet = AutoResetEvent.WaitAny(WaitHndls, 1000, false);

				// if event has not timed-out
				if (waitRet != WaitHandle.WaitTimeout)
				{
					// Every event, including the continuous toggle in either direction, falls
					// through to send one packet after the switch.
					switch (waitRet)
					{
						// goodbye, clean-up time
						case ExitHnd:
						    ContinuousPacketTimer.Stop();
						    err = GscWin32.GscClose(TxBoard);
						    gchTxFifoFull.Free();
						    if (err != 0)
						    {
						        GscWin32.GscGetErrorString(err, errorString);
						        F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
						    }

						    F1.AppendControlText(F1.txtLog, "Tx Thread Terminated" + CrLf);
						    return; 

						// stream of packets, setup a timer
						case MultiTransmitHnd:

						    // The same event both starts and stops continuous mode.
						    if (continuousTransfersInProgress)
						    {
						        // packets running, so we need to stop
						        continuousTransfersInProgress = false;
						        ContinuousPacketTimer.Stop();
						    }
						    else
						    {
						        // turn on continuous traffic and start timer
						        continuousTransfersInProgress = true;
						        ContinuousPacketTimer.Start();
						    }
						    break;

						// single packet to transmit, no action
						case SingleTransmitHnd:
						    break;
					}

					// build a packet of size PACKET_SIZE bytes
					for (i = 0; i < PACKET_SIZE; i += 4)
					{
						// The first two bytes hold bits 15..8 and 7..0 of the packet number, so
						// numbers repeat every 65536 packets. For example, packet 300 (0x012C) at
						// i = 8 gives 01 2C 00 02.
						txBuffer[i] = (byte)(retIndex >> 8);
						txBuffer[i+1] = (byte)(retIndex);
						// i >> 10 is 0 for every i below 1024, so this byte is 0 throughout a
						// 268-byte packet.
						txBuffer[i+2] = (byte)(i >> PACKET_PERIOD);
						// This is the word index: i = 8 gives 2, and the last word (i = 264) gives
						// 66.
						txBuffer[i+3] = (byte)(i >> 2);
					}

					// send this a buffer of PACKET_SIZE bytes and ignore retransmit count
					err = GscWin32.GscSio4ChannelTransmitData(TxBoard, TxChannel, txBuffer, PACKET_SIZE, ref i);
					// A failed send ends the transmit thread, and later button presses then send
					// nothing.
					if (err != 0)
					{
					    GscWin32.GscGetErrorString(err, errorString);
					    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
					    ContinuousPacketTimer.Stop();
					    return;
					}

					// The count advances only after a successful send.
					retIndex++;
					F1.ChangeControlText(F1.txtTxCount, retIndex.ToString());
				}
			}while(!quit);
		}

        #endregion

		#region RxMessage
		public void RxMessage()
        {
            byte[] errorString = new byte[100];
            int err = 0;
            byte[] rxBuffer = new byte[PACKET_SIZE];
            int len = 0;
            int actualLen = 0;
            Int64 oldTimeCount = 0;
            Int64 hz = 0;
            bool quit = false;
            int finalCount = 0;
            Int64 newTimeCount = 0;

            // create ASCII converter
		    ASCIIEncoding AE = new ASCIIEncoding();

			// Reset and mode setup here assume the board is already open from TxMessage.
			err = GscWin32.GscSio4ChannelReset(RxBoard, RxChannel);
			if (err != 0)
			{
			    GscWin32.GscGetErrorString(err, errorString);
			    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
			    return;
			}

			// The receiver must use the same protocol and bit rate as the transmitter.
			err = GscWin32.GscSio4ChannelSetMode(RxBoard, RxChannel, PROTOCOL, BIT_RATE);
			if (err != 0)
			{
			    GscWin32.GscGetErrorString(err, errorString);
			    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
			    return;
			}

			err = GscWin32.GscSio4SetOption(RxBoard, RxChannel,
				GscWin32.GSC_OPTION_NAME.SIO_FIFO_THRESHOLD,
				58);
			if (err != 0)
			{
			    GscWin32.GscGetErrorString(err, errorString);
			    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
			    return;
			}
			// determine the number of counts per msec.  We'll use this to compute the
			// time difference between receive transfers
		
			// frequency is determined in counts-per-sec.  We need a factor at the msec level, so divide
			// by 100000
			QueryPerformanceFrequency(ref hz);
			// After the division, hz is counts per 10 µs, so time_delta below is in 10 µs units.
			// For example, a 10 MHz counter gives hz = 100, and 100000 counts become 1000 units,
			// shown as 10.00 ms.
			hz /= 100000;
			// Starting from zero means the first time shown is the counter's full reading, not a
			// gap between packets.
			oldTimeCount = 0;

			cbRxFifoFull = new GscCallback(this.rxFifoFull_ISR);
			gchRxFifoFull = GCHandle.Alloc(cbRxFifoFull);
		
			err = GscWin32.GscSio4ChannelRegisterInterrupt(RxBoard, RxChannel, (int)GscWin32.GSC_INTR_TOKENS.GSC_INTR_RX_FIFO_FULL,
			                                         (int)GscWin32.GSC_TOKENS.GSC_RISING_EDGE, cbRxFifoFull);
			if (err != 0)
			{
			    GscWin32.GscGetErrorString(err, errorString);
			    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
			    gchRxFifoFull.Free();
			    return;
			}

			// send user feedback
			F1.AppendControlText(F1.txtLog, "Rx Thread for Board #" + RxBoard + ", Channel #" + RxChannel +
			                     " started." + Cr + Lf);

			// continue to receive packets unitl the quit messages is sent.  Packets to receive
			// originate on the other end of a buffer-to-buffer link that is constantly in a send-packet
			// state
			do
			{
				// A failed receive request is only logged, and the wait below still runs.
				err = GscWin32.GscSio4ChannelReceiveData(RxBoard, RxChannel, rxBuffer, PACKET_SIZE, ref len);
				if (err != 0)
				{
				    GscWin32.GscGetErrorString(err, errorString);
				    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
				}

				// wait for receive transfer
				err = GscWin32.GscSio4ChannelWaitForTransfer(RxBoard, RxChannel, 5000,
				                                             len, ref actualLen);
				// A failed wait is logged, and the loop starts the next receive without counting
				// or checking a packet.
				if (err != 0)
				{
				    GscWin32.GscGetErrorString(err, errorString);
				    F1.AppendControlText(F1.txtLog, AE.GetString(errorString, 0, GetASCIIByteArrayLength(errorString)) + CrLf);
				    continue;
				}

				// get a head count on received packets
				finalCount++;
				F1.ChangeControlText(F1.txtRxCount, finalCount.ToString());

				// use the high-perf counter to compute elapsed msec between receive calls
				if (QueryPerformanceCounter(ref newTimeCount) != 0)
				{
					Int64 time_delta = (newTimeCount - oldTimeCount)/hz;
					// Dividing by 100 turns 10 µs units into ms with two decimals; for example,
					// 1234 shows as 12.34.
					F1.ChangeControlText(F1.txtTime, String.Format("{0,4:00.00}", ((double)time_delta)/100));
					oldTimeCount = newTimeCount;
				}
				else
					return;

				// get the first two bytes of a packet, this should all match
				byte[] last = {rxBuffer[0], rxBuffer[1]};

				// look at all of the bytes in this packet
				for (int i = 0; i < PACKET_SIZE; i += 4)
				{
					// Every word must repeat the first word's packet number. Checking stays within
					// one packet and does not compare against the previous one.
					if (rxBuffer[i] != last[0])
					{
						F1.AppendControlText(F1.txtLog,
						                     String.Format("Error at {0,4:X}. Expected {1,2:X}, Received {2,2:X}",
						                                   i, last[0], rxBuffer[i]) + CrLf);
						// Only the first mismatch in a packet is logged.
						break;
					}

					if (rxBuffer[i+1] != last[1])
					{
						F1.AppendControlText(F1.txtLog,
						                     String.Format("Error at {0,4:X}. Expected {1,2:X}, Received {2,2:X}",
						                                   i+1, last[1], rxBuffer[i+1]) + CrLf);
						break;
					}

					// This must match the sender's pattern: 0 in the third byte and the word index
					// in the fourth.
					if (rxBuffer[i+2] != (byte)(i >> PACKET_PERIOD))
					{
						F1.AppendControlText(F1.txtLog,
						                     String.Format("Error at {0,4:X}. Expected {1,2:X}, Received {2,2:X}",
						                                   i+2, (i >> PACKET_PERIOD), rxBuffer[i+2]) + CrLf);
						break;
					}

					if (rxBuffer[i+3] != (byte)(i >> 2))
					{
						F1.AppendControlText(F1.txtLog,
						                     String.Format("Error at {0,4:X}. Expected {1,2:X}, Received {2,2:X}",
						                                   i+3, (i >> 2), rxBuffer[i+3]) + CrLf);
						break;
					}
				}
			} while(quit == false); 
        }
		#endregion
		#endregion

        #region rxFifoFull_ISR
		/// <summary>
		/// Driver callbacks log through AppendControlText, which marshals to the UI thread when
		/// needed.
		/// </summary>
		private void rxFifoFull_ISR(int boardNumber, int channel, int interrupt)
		{
			F1.AppendControlText(F1.txtLog, "Rx FIFO Full Interrupt Occurred" + CrLf);
		}
		#endregion

        #region txFifoFull_ISR
		private void txFifoFull_ISR(int boardNumber, int channel, int interrupt)
		{
			F1.AppendControlText(F1.txtLog, "Tx FIFO Full Interrupt Occurred" + CrLf);
		}
		#endregion
	}
}
