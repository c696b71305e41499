/* get the necessary header files */
using System;
using System.Runtime.InteropServices;

namespace SolvaRa
{
    /*
     * define the GscWin32 class
     */
    public class GscWin32
    {
        // global GSC API constants
        public const int GSC_API_VERSION = 0x00010606;

        // Maximum number of boards
        public const int MAXIMUM_NUMBER_OF_BOARDS = 10;

        // Maximum number of channels supported
        public const int NUMBER_OF_CHANNELS = 4;

        /// <summary>
        /// Finds boards once, at construction; boards added after that are not seen unless
        /// GscFindBoards is called again.
        /// </summary>
        public GscWin32()
        {
            // Fills every slot before the native call, because the native side writes into the
            // elements of this array in place.
            int i;

            /* Initialize the array */
            for (i = 0; i < MAXIMUM_NUMBER_OF_BOARDS; i++)
            {
                // GSC_DEVICES_STRUCT is marshalled as an in/out array element, so each of the ten
                // slots needs an instance for the native side to fill.
                devs[i]=new GSC_DEVICES_STRUCT();
            }

            /* Find installed boards */
            GscFindBoards(ref nBoards, devs);

            // The lists are static: each new instance fills them anew, so that a second one finds
            // no key already there.
            EncodingStrings.Clear();
            ModeStrings.Clear();

            // Keys are the integer token values and the list keeps them in ascending key order, so
            // enumeration runs NRZ (71) through Diff BiPhase Level (78), not the order of these
            // Add calls.
            EncodingStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_ENCODING_BIPHASE_LEVEL), "BiPhase Level" );
            EncodingStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_ENCODING_BIPHASE_MARK), "BiPhase Mark" );
            EncodingStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_ENCODING_BIPHASE_SPACE), "BiPhase Space" );
            EncodingStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_ENCODING_DIFF_BIPHASE_LEVEL), "Diff BiPhase Level" );
            EncodingStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_ENCODING_NRZ), "NRZ" );
            EncodingStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_ENCODING_NRZB), "NRZB" );
            EncodingStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_ENCODING_NRZI_MARK), "NRZI Mark" );
            EncodingStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_ENCODING_NRZI_SPACE), "NRZI Space" );

            // Only four of the sixteen mode tokens get a name; a lookup by any other mode value,
            // such as GSC_MODE_SYNC_ENV, returns null from the SortedList indexer.
            ModeStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_MODE_ASYNC), "ASYNC" );
            ModeStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_MODE_BISYNC), "BISYNC" );
            ModeStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_MODE_HDLC), "HDLC" );
            ModeStrings.Add((int)(GscWin32.GSC_TOKENS.GSC_MODE_SYNC), "SYNC" );


        }
        /*
         * Addresses of the SIO-4 Hardware Registers that are not accessible from
         * PLX registers.
         */
        public enum GSC_ADDRESSES
        {
            /* Universal Registers */
            FW_REVISION_REG = 0x00,       /* Firmware Revision Register  (r) */
            /// <summary>
            /// Universal registers sit 4 bytes apart, one 32-bit word each, from 0x00 through 0x1C.
            /// </summary>
            BOARD_CONTROL_REG = 0x04,       /* Board Control Register      (r/w) */
            BOARD_STATUS_REG = 0x08,       /* Board Status Register       (r) */
            CLOCK_CONTROL_REG = 0x0C,       /* SIO-4 Clock Control Register (r/w) */
            /// <summary>
            /// Names ending in BASE_REG give the channel 0 address; a per-channel copy is expected
            /// at a fixed stride from this base.
            /// </summary>
            TX_ALMOST_BASE_REG = 0x10,       /* Transmit Almost Register    (r/w) */
            RX_ALMOST_BASE_REG = 0x14,       /* Receive Almost Register     (r/w) */
            /// <summary>
            /// Data moves in and out of the channel FIFO through this one address; the other
            /// registers are control, status or counts.
            /// </summary>
            DATA_FIFO_BASE_REG = 0x18,       /* Data FIFO Register          (r/w) */
            CONTROL_STATUS_BASE_REG = 0x1C,       /* Control Status Register     (r/w) */

            /* USC Control Registers, Channel 0 */
            SYNC_CHARACTER_BASE_REG = 0x50,       /* SYNC Character Registers     (r/w) */

            /* Interrupt Control Registers */
            INTERRUPT_CONTROL_REG = 0x60,       /* Interrupt Control Register   (r/w) */
            /// <summary>
            /// Read-only; the flags read here match the GSC_INTR_TOKENS bit values.
            /// </summary>
            INTERRUPT_STATUS_REG = 0x64,       /* Interrupt Status Register    (r) */
            /// <summary>
            /// Per-interrupt bits choose edge or level triggering; INTERRUPT_HI_LO_REG sets the
            /// polarity of the same bits.
            /// </summary>
            INTERRUPT_EDGE_LEVEL_REG = 0x68,       /* Interrupt Edge/Level Regiser (r/w) */
            INTERRUPT_HI_LO_REG = 0x6C,       /* Interrupt High/Low Register  (r/w) */

            /* Count Control Registers */
            MAX_RX_COUNT_BASE_REG = 0x70,       /* Maximum Rx Count Register    (r/w) */

            /* Configurable PIN Control Registers */
            PIN_SOURCE_BASE_REG = 0x80,       /* Pin Source Register          (r/w) */
            /// <summary>
            /// PIN_SOURCE_BASE_REG and PIN_STATUS_BASE_REG are 0x10 apart, leaving room for four
            /// 32-bit channel entries each.
            /// </summary>
            PIN_STATUS_BASE_REG = 0x90,       /* Pin Status Register          (r) */

            /* POSC RAM Control Registers */
            POSC_RAM_ADDRESS_REG = 0xA0,       /* POSC RAM Address Register  (r/w) */
            /// <summary>
            /// RAM address and data form a pair: write the address first, then read or write data
            /// at that address.
            /// </summary>
            POSC_RAM_DATA_REG = 0xA4,       /* POSC RAM Data Register     (r/w) */
            POSC_CONTROL_STATUS_REG = 0xA8,       /* POSC Control/Status Reg    (r/w) */
            POSC_RAM2_DATA_REG = 0xAC,       /* POSC RAM2 Data Register    (r/w) */

            /* Count Status Registers */
            TX_COUNT_BASE_REG = 0xB0,       /* Transmit Count Register    (r) */
            RX_COUNT_BASE_REG = 0xC0,       /* Receive Count Register     (r) */
            FIFO_COUNT_BASE_REG = 0xD0,       /* Fifo Count Register        (r) */

            /// <summary>
            /// Listed as read/write; FIFO sizes for a channel can also be read through
            /// GscSio4ChannelFifoSizes.
            /// </summary>
            FIFO_SIZE_BASE_REG = 0xE0,       /* Fifo Size Register         (r/w) */
            FEATURES_REG =0xFC,              /* Features Register          (r/w)  */

            /* Universal Serial Controller Registers (USC) */
            USC_CCAR = 0x00,   /* Channel Command/Address Register */
            /// <summary>
            /// USC registers are 16 bits wide, so their offsets step by 2 rather than 4.
            /// </summary>
            USC_CMR = 0x02,   /* Channel Mode Register            */
            USC_CCSR = 0x04,   /* Channel Command/Status Register  */
            USC_CCR = 0x06,   /* Channel Control Register         */
            USC_TMDR = 0x0C,   /* Test Mode Data Register          */
            USC_TMCR = 0x0E,   /* Test Mode Control Register       */
            USC_CMCR = 0x10,   /* Clock Mode Control Register      */
            USC_HCR = 0x12,   /* Hardware Configuration Register  */
            USC_IVR = 0x14,   /* Interrupt Vector Register        */
            USC_IOCR = 0x16,   /* Input/Output Control Register    */
            USC_ICR = 0x18,   /* Interrupt Control Register       */
            USC_DCCR = 0x1A,   /* Daisy Chain Control Register      */
            USC_MISR = 0x1C,   /* Misc Interrupt Status Register    */
            USC_SICR = 0x1E,   /* State Interrupt Control Register  */

            /// <summary>
            /// Receive registers start at 0x20 and transmit registers at 0x30, mirroring each other
            /// register for register.
            /// </summary>
            USC_RDR = 0x20,   /* Receive Data Register            */
            USC_RMR = 0x22,   /* Receive Mode Register            */
            USC_RCSR = 0x24,   /* Receive Command/Status Register    */
            USC_RICR = 0x26,   /* Receive Interrupt Control Register  */
            USC_RSR = 0x28,   /* Receive Synch Register            */
            USC_RCLR = 0x2A,   /* Receive Count Limit Register        */
            USC_RCCR = 0x2C,   /* Receive Char. Count Register        */

            /// <summary>
            /// No description is given for USC_TC0R or USC_TC1R; they fill 0x2E and 0x3E just
            /// before each transmit block.
            /// </summary>
            USC_TC0R = 0x2E,
            USC_TDR = 0x30,   /* Transmit Dat Register            */
            USC_TMR = 0x32,   /* Transmit Mode Register            */
            USC_TCSR = 0x34,   /* Transmit Command/Status Register     */
            USC_TICR = 0x36,   /* Transmit Interrupt Control Register  */
            USC_TSR = 0x38,   /* Transmit Synch Register         */
            USC_TCLR = 0x3A,   /* Transmit Count Limit Register        */
            USC_TCCR = 0x3C,   /* Transmit Character Count Register     */
            USC_TC1R = 0x3E,

            /* CTC Timer Registers */
            CTC_TIMER_CONTROL_REG = 0x800,  /* Timer Control Register      (r/w) */
            CTC_TIMER_HILO_REG = 0x804,     /* Timer Count High/Low Register (r) */
            CTC_TIMER_USEC_REG = 0x808,     /* Clock Count Register (r) */
                                            /* CTC Control Registers */
            CTC_CONTROL_REG = 0x0000,    /* CTC Control Register         (r/w) */
            CTC_FRAME_SIZE_REG = 0x0018, /* CTC Frame Size Register      (r/w) */
            CTC_TX_FRAME_START_REG = 0x001C, /* CTC Tx Frame Start Register  (r/w) */
            CTC_TX_HEADER_OFFSET_REG = 0x0030, /* CTC Tx Frame Header Offset Register(r/w) */
            CTC_TX_HEADER_DATA_REG = 0x0034, /* CTC Tx Frame Header Data Register  (r/w) */
            CTC_TX_BUFFER_OFFSET_REG = 0x0038, /* CTC Tx Frame Buffer Offset Register(r/w) */
            CTC_TX_BUFFER_DATA_REG = 0x003C, /* CTC Tx Frame Buffer Data Register  (r/w) */
            /// <summary>
            /// Read-only, unlike the writable header data register at 0x0034.
            /// </summary>
            CTC_TX_HEADER_CURRENT_REG = 0x0040, /* CTC Tx Frame Header Data Register (r) */
            CTC_TX_MAX_FRAMESIZE_REG = 0x0044, /* CTC Tx Max Frame Size Register (r/w) */
            CTC_RX_HEADER_FIFOCOUNT_REG = 0x0058, /* CTC Rx Frame Header Fifo Count Register(r) */
            CTC_RX_FRAME_FIFOCOUNT_REG = 0x005C, /* CTC Rx Frame Count (r) */
            CTC_RX_FRAME_ERRORCOUNT_REG = 0x0060, /* CTC Rx Frame Error Count (r) */
            /// <summary>
            /// Sits just after the timer group, in the 0x800 range, not in the control block.
            /// </summary>
            CTC_TEST_REG = 0x0810  /*The Test Register */
        }


        /// <summary>
        /// Passed by value and by ref to the native library, so field order and count must match
        /// the native layout; every field is a 32-bit int.
        /// </summary>
        public struct GSC_ANALOG_CONFIG
        {
            /// <summary>
            /// Input mode, type, range, data format and data width take GSC_TOKENS analog values,
            /// such as GSC_ANA_SINGLE_ENDED or GSC_ANA_BIP_10_0.
            /// </summary>
            public int inputMode;
            public int inputType;
            public int inputRange;
            public int dataFormat;
            public int externalSync;
            public int dataWidth;
            public int dataPacking;
            public int scanMarkingMode;
            public int scanMarkingValue;
            public int sampleClockSource;
            public int masterClockFrequency;
        }

        /*
         * Structure for the ASYNC Configuration
         */
        public struct GSC_ASYNC_CONFIG
        {
            /// <summary>
            /// Field order and count must match the native struct exactly, because the struct is
            /// copied field by field across P/Invoke.
            /// </summary>
            public int bitRate;
            public int encoding;
            public int protocol;
            public int termination;
            public int parity;
            public int stopBits;
            public int txStatus;
            public int txCharacterLength;
            public int txClockSource;
            public int rxStatus;
            public int rxCharacterLength;
            public int rxClockSource;
            public int interfaceMode;
            public int txDataPinMode;
            public int rxDataPinMode;
            public int txClockPinMode;
            public int rxClockPinMode;
            public int ctsPinMode;
            public int rtsPinMode;
            public int loopbackMode;
            /// <summary>
            /// Kept private but still laid out and marshalled; deleting these fields would shrink
            /// the struct and misalign the native copy.
            /// </summary>
            private int fifoTimetagByte;
            private int fifoParityErrorByte;
        }

        /*
         * The 16 bit BiSync Configuration Structure
         */
        public struct GSC_BISYNC16_CONFIG
        {
            /// <summary>
            /// The native layout fixes the field order; adding, removing or reordering a field
            /// shifts every later field on the native side.
            /// </summary>
            public int bitRate;
            public int encoding;
            public int protocol;
            public int termination;
            public int txStatus;
            public int txIdleCondition;
            public int txSyncWord;
            public int txBitOrder;
            public int txByteOrder;
            public int rxStatus;
            public int rxSyncWord;
            public int maxRxCount;
            public int interfaceMode;
            public int txDataPinMode;
            public int rxDataPinMode;
            public int txClockPinMode;
            public int rxClockPinMode;
            public int ctsPinMode;
            public int rtsPinMode;
            public int loopbackMode;
        }

        /*
         * The Standard BiSync Configuration Structure
         */
        public struct GSC_BISYNC_CONFIG
        {
            /// <summary>
            /// The native layout fixes the field order; this struct is the largest of the serial
            /// configs at 32 ints.
            /// </summary>
            public int bitRate;
            public int encoding;
            public int protocol;
            public int termination;
            public int parity;
            /// <summary>
            /// Takes a GSC_CRC_* token; crcInitialValue takes GSC_CRC_INIT_0 or GSC_CRC_INIT_1.
            /// </summary>
            public int crcMode;
            public int crcInitialValue;
            public int txStatus;
            public int txCharacterLength;
            public int txClockSource;
            public int txIdleCondition;
            public int txSyncWord;
            public int txUnderRun;
            public int txPreamble;
            public int txPreambleLength;
            public int txPreamblePattern;
            public int txShortSync;
            public int rxStatus;
            public int rxClockSource;
            public int rxCharacterLength;
            public int rxSyncWord;
            public int rxSyncStrip;
            public int rxShortSync;
            public int interfaceMode;
            public int txDataPinMode;
            public int rxDataPinMode;
            public int txClockPinMode;
            public int rxClockPinMode;
            public int ctsPinMode;
            public int rtsPinMode;
            public int loopbackMode;
            public int packetFraming;
        }

        /*
         * The HDLC Configuration Structure
         */
        public struct GSC_HDLC_CONFIG
        {
            /// <summary>
            /// The native layout fixes the field order; the trailing private fields are part of the
            /// native size.
            /// </summary>
            public int bitRate;
            public int encoding;
            public int protocol;
            public int termination;
            public int parity;
            public int crcMode;
            public int crcInitialValue;
            public int txStatus;
            public int txCharacterLength;
            public int txUnderRun;
            public int txPreamble;
            public int txPreamblePattern;
            public int txSharedZero;
            public int txClockSource;
            public int txIdleCondition;
            public int rxStatus;
            public int rxCharacterLength;
            public int rxAddrSearchMode;
            public int rxAddress;
            public int rxClockSource;
            public int rxReceiveStatusBlocks;
            public int interfaceMode;
            public int txDataPinMode;
            public int rxDataPinMode;
            public int txClockPinMode;
            public int rxClockPinMode;
            public int ctsPinMode;
            public int rtsPinMode;
            /// <summary>
            /// Only this config carries a separate pin mode for the internal transmit USC clock,
            /// matching GSC_PIN_TX_USCCLOCK.
            /// </summary>
            public int txUSCClockPinMode;
            public int loopbackMode;
            public int packetFraming;
            /// <summary>
            /// Private, but marshalled like the public fields; the struct's size depends on them.
            /// </summary>
            private int fifoTimetagByte;
            private int fifoParityErrorByte;
        }
        /*
        * The interrupt tokens
        */
        public enum GSC_INTR_TOKENS
        {
            /// <summary>
            /// Several tokens share a bit value. SYNC_DETECT, CTC_RX_FIFO_OVF and RX_ENVELOPE are
            /// all 0x0001, so the meaning of a set bit depends on the channel's mode.
            /// </summary>
            GSC_INTR_SYNC_DETECT = (0x0001),        /* Only valid for ASYNC Mode */

            /// <summary>
            /// CTC values reuse the low bits of the serial tokens, so the mode decides whether
            /// 0x0001 is a CTC overflow or a sync detect.
            /// </summary>
            GSC_INTR_CTC_RX_FIFO_OVF = (0x0001),             /* CTC Receiver FIFO overflowed */
            GSC_INTR_USC = (0x0002),   /* USC Interrupt */
            /// <summary>
            /// Same value as GSC_INTR_USC; the bit means a received CTC frame only when the channel
            /// is in CTC mode.
            /// </summary>
            GSC_INTR_CTC_RX_FRAME_RECV = (0x0002),           /* CTC One full frame has been received*/
            GSC_INTR_TX_FIFO_EMPTY = (0x0004),   /* TXFIFO has completely emptied */
            /// <summary>
            /// Each FIFO token is a separate power of two, so several can be ORed into one
            /// interrupt mask.
            /// </summary>
            GSC_INTR_TX_FIFO_FULL = (0x0008),
            GSC_INTR_TX_FIFO_ALMOST_EMPTY = (0x0010),
            /// <summary>
            /// Same value as GSC_INTR_TX_FIFO_ALMOST_EMPTY.
            /// </summary>
            GSC_INTR_CTC_RX_FRAME_ERR = (0x0010),            /* CTC One frame with Rx error has been received*/
            GSC_INTR_RX_FIFO_EMPTY = (0x0020),
            /// <summary>
            /// Same value as GSC_INTR_TX_FIFO_EMPTY, and listed out of order among the receive
            /// tokens.
            /// </summary>
            GSC_INTR_CTC_RX_HEADER_OVFLOW = (0x0004),        /* CTC Tx - RX Header Overflow*/
            GSC_INTR_RX_FIFO_FULL = (0x0040),
            GSC_INTR_RX_FIFO_ALMOST_FULL = (0x0080),
            GSC_INTR_TX_TRANSFER_COMPLETE = (0x0100),    /* Transmitt Transfer has completed */
            GSC_INTR_RX_TRANSFER_COMPLETE = (0x0200),    /* Receive Transfer has completed */
            /// <summary>
            /// Reuses 0x0001 again, so a test for this bit also matches a sync detect or a CTC
            /// overflow.
            /// </summary>
            GSC_INTR_RX_ENVELOPE = (0x0001),             /* Rx ENV has been detected to be active */
            /// <summary>
            /// The analog tokens start at 0x0400 and step in powers of two up to 0x4000; they do
            /// not overlap the serial FIFO or transfer bits.
            /// </summary>
            GSC_INTR_ANA_AUTOCALCOMPLETED = (0x0400),    /* Auto Calibrator routine has completed */
            GSC_INTR_ANA_THRESHOLDLOWTOHIGH = (0x0800),  /* Threshold crossing from low to high */
            GSC_INTR_ANA_THRESHOLDHIGHTOLOW = (0x1000),  /* Threshold crossing from high to low */
            GSC_INTR_ANA_OVERUNDERFLOW = (0x2000),       /* Analog - Overflow or Underflow has occurred */
            GSC_INTR_ANA_CHANNELSREADY = (0x4000)        /* Analog - Scan Completed one new channel or group of ch.*/
        }

        /// <summary>
        /// Values are implicit, 0 upward in declaration order, and the native library takes them as
        /// option indices; inserting or reordering a member changes every value after it.
        /// </summary>
        public enum GSC_OPTION_NAME
        {
            GSC_SIO_DATASIZE,
            GSC_SIO_GAPSIZE,
            GSC_SIO_ENCODING,
            GSC_SIO_PROTOCOL,
            GSC_SIO_PARITY,
            GSC_SIO_STOPBITS,
            GSC_SIO_DTEDCE,
            GSC_SIO_TXALMOST,
            GSC_SIO_RXALMOST,
            GSC_SIO_LOOPBACK,
            GSC_SIO_TXDATAPINMODE,
            GSC_SIO_RXDATAPINMODE,
            GSC_SIO_TXCLOCKPINMODE,
            GSC_SIO_RXCLOCKPINMODE,
            GSC_SIO_CTSPINMODE,
            GSC_SIO_RTSPINMODE,
            GSC_SIO_CLOCKSOURCE,
            GSC_SIO_RECEIVER,
            GSC_SIO_TRANSMITTER,
            GSC_SIO_TXUNDERRUN,
            GSC_SIO_TXPREAMBLE,
            GSC_SIO_TXIDLECONDITION,
            GSC_SIO_CRCMODE,
            GSC_SIO_TXSHAREDZERO,
            GSC_SIO_RXADDRSEARCH,
            GSC_SIO_MSBLSBORDER,
            GSC_SIO_CLOCKEDGE,
            GSC_SIO_TXCLOCKIDLECONDITION,
            GSC_SIO_ENVELOPEPOLARITY,
            GSC_SIO_SYNCWORD,
            GSC_SIO_TXPREAMBLELEN,
            GSC_SIO_TXPREAMBLEPATTERN,
            GSC_SIO_TXSHORTSYNC,
            GSC_SIO_RXSYNCSTRIP,
            GSC_SIO_RXSHORTSYNC,
            GSC_SIO_ORDERING,
            GSC_SIO_MAXRXCOUNT,
            GSC_SIO_FIFO_TIMETAG_BYTE,
            GSC_SIO_FIFO_PARITYERROR_BYTE,
            /// <summary>
            /// The analog options continue the same count, so GSC_ANA_INPUT_MODE is 39; the SIO
            /// options take 0 to 38.
            /// </summary>
            GSC_ANA_INPUT_MODE,
            GSC_ANA_INPUT_TYPE,
            GSC_ANA_INPUT_RANGE,
            GSC_ANA_DATA_FORMAT,
            GSC_ANA_EXTERNAL_SYNC,
            GSC_ANA_DATA_PACKING,
            GSC_ANA_SCAN_MARKING,
            GSC_ANA_SCAN_MARKING_VALUE,
            GSC_ANA_CLOCK_SOURCE,
            GSC_ANA_MASTER_CLOCK,
            GSC_ANA_DATA_WIDTH,
            GSC_ANA_SAMPLE_RATE,
            GSC_ANA_NUMACTIVECHANNELS,
            GSC_ANA_MAXCHANNELS,
            GSC_ANA_SINGLEACTIVECHANNEL,
            GSC_ANA_RATEGEN,
            GSC_ANA_INPUTBUFFER,
            GSC_ANA_CLEARBUFFER_ON_SYNC,
            GSC_ANA_DMA_DEMANDMODE,

            /* Names the programs use for the options above */
            ENCODING = GSC_SIO_ENCODING,
            TEST_MODE = GSC_SIO_LOOPBACK,
            RX_INTERRUPT_LEVEL = GSC_SIO_RXALMOST,
            ABORT_CHARACTERS = GSC_SIO_DTEDCE,
            SIO_FIFO_THRESHOLD = GSC_SIO_DTEDCE
        }

        /*
         * Names the programs use for tokens and flags
         */
        public enum ENCODING
        {
            NRZ = GSC_TOKENS.GSC_ENCODING_NRZ
        }

        public enum BUS
        {
            PCI = 0x01,
            PCI_EXPRESS = 0x02
        }

        public enum INTERRUPT
        {
            RX_FIFO_FULL = GSC_INTR_TOKENS.GSC_INTR_RX_FIFO_FULL,
            RX_ALMOST_FULL = GSC_INTR_TOKENS.GSC_INTR_RX_FIFO_ALMOST_FULL,
            TX_COMPLETE = GSC_INTR_TOKENS.GSC_INTR_TX_TRANSFER_COMPLETE
        }

        public enum INTERRUPT_PRIORITY
        {
            TIME_CRITICAL = 15
        }

        public enum TEST_MODE
        {
            LOOP_BACK = GSC_TOKENS.GSC_LOOP_INTERNAL
        }
        /*
         * The Synchronous Configuration Structure
         */
        public struct GSC_SYNC_CONFIG
        {
            /// <summary>
            /// The native layout fixes the field order; the gap between rxMsbLsb and interfaceMode
            /// is only blank lines, with no padding field.
            /// </summary>
            public int bitRate;
            public int encoding;
            public int protocol;
            public int termination;
            public int txStatus;
            public int txCharacterLength;
            public int txGapLength;
            public int txClockSource;
            public int txClockEdge;
            public int txEnvPolarity;
            public int txIdleCondition;
            public int txClockIdleCondition;
            public int txMsbLsb;
            public int rxStatus;
            public int rxClockSource;
            public int rxClockEdge;
            public int rxEnvPolarity;
            public int rxMsbLsb;

            public int interfaceMode;
            public int txDataPinMode;
            public int rxDataPinMode;
            public int txClockPinMode;
            public int rxClockPinMode;
            public int txEnvPinMode;
            public int rxEnvPinMode;
            public int loopbackMode;
            public int packetFraming;
        }

        /*
        * The tokens
        */
        public enum GSC_TOKENS
        {
            /* Modes */
            GSC_MODE_UNINITIALIZED = (0),
            /// <summary>
            /// Mode tokens 0 to 16 share one numbering with every other token below, so no two
            /// token groups overlap, except the pin aliases.
            /// </summary>
            GSC_MODE_ASYNC = (1),
            GSC_MODE_HDLC = (2),
            GSC_MODE_EXT_SYNC = (3),
            GSC_MODE_SYNC = (4),
            GSC_MODE_SYNC_ENV = (5),
            GSC_MODE_ISO = (6),
            GSC_MODE_ASYNC_CV = (7),
            GSC_MODE_MONOSYNC = (8),
            GSC_MODE_BISYNC = (9),
            GSC_MODE_BISYNC16 = (10),
            GSC_MODE_TRANS_BISYNC = (11),
            GSC_MODE_NBIF = (12),
            GSC_MODE_802_3 = (13),
            GSC_MODE_RASYNC = (14),
            GSC_MODE_CTC = (15),
            /// <summary>
            /// GSC_MODE_LAST_MODE (16) marks the end of the mode range, and the loopback tokens
            /// carry on from 17.
            /// </summary>
            GSC_MODE_LAST_MODE = (16),

            /* Data Loopback Control */
            GSC_LOOP_NONE = (17),
            GSC_LOOP_INTERNAL = (18),
            GSC_LOOP_EXTERNAL = (19),

            /* Char Bit Patterns */
            GSC_ABORT = (20),        /* ASYNC Data - Done in HDLC mode */
            GSC_EXTENDED_ABORT = (21),   /* Extended HDLC ABORT */
            GSC_FLAG = (22),         /* flag for Monosync because the other syncs handle*/
                                     /* bit stuffing internally */

            GSC_CRC_FLAG = (23),
            GSC_ADDR_ONLY = (24),
            GSC_ADDR_CONTROL1 = (25),
            GSC_ADDR_CONTROL2 = (26),
            GSC_EXT_ADDR_CONTROL1 = (27),
            GSC_EXT_ADDR_CONTROL2 = (28),
            GSC_EXT_ADDR_EXT_CONTROL1 = (29),
            GSC_EXT_ADDR_EXT_CONTROL2 = (30),
            GSC_SYN1 = (31),
            GSC_SYN0_SYN1 = (32),
            GSC_CRC_SYN1 = (33),
            GSC_CRC_SYN0_SYN1 = (34),

            /* Preambles */
            GSC_PREAMBLE_8BITS = (35),
            GSC_PREAMBLE_16BITS = (36),
            GSC_PREAMBLE_32BITS = (37),
            GSC_PREAMBLE_64BITS = (38),

            GSC_PREAMBLE_ALL_0 = (39),
            GSC_PREAMBLE_ALL_1 = (40),
            GSC_PREAMBLE_ALL_1_0 = (41),
            GSC_PREAMBLE_ALL_0_1 = (42),

            /* Controls */
            GSC_ENABLED = (43),
            GSC_DISABLED = (44),
            GSC_ENABLED_WITHAUTOENABLE = (45),

            GSC_DATA_TRANSMIT = (46),
            GSC_DATA_RECEIVE = (47),

            GSC_IDLE_FLAGS = (48),
            GSC_IDLE_ALTERNATING_01 = (49),
            GSC_IDLE_ALL_0 = (50),
            GSC_IDLE_ALL_1 = (51),

            GSC_IDLE_ALTERNATING_MARK_SPACE = (52),
            GSC_IDLE_ALL_SPACE = (53),
            GSC_IDLE_ALL_MARK = (54),

            GSC_IDLE_ACTIVE = (55),
            GSC_IDLE_NOT_ACTIVE = (56),

            /* PINs */
            GSC_PIN_DTE = (57),
            GSC_PIN_DCE = (58),
            GSC_PIN_AUTO = (59),
            GSC_PIN_GPIO = (60),

            /* These values are added to the above mode settings to select
             * polarity reversal.  To complement the current state, use:
             * GSC_PIN_DTE | GSC_PIN_CLOCK_REVERSEPOLARITY */
            GSC_PIN_CLOCK_REVERSEPOLARITY = (61),

            /* The direction of these pins is software selectable per the
             * the value set in the protocal PIC */
            GSC_PIN_RX_CLOCK = (62),
            GSC_PIN_RX_DATA = (63),
            GSC_PIN_CTS = (64),
            /// <summary>
            /// Same value as GSC_PIN_CTS; the channel's mode decides which pin 64 means.
            /// </summary>
            GSC_PIN_RX_ENV = (64),   /* settings are the same */
            GSC_PIN_DCD = (65),
            GSC_PIN_TX_CLOCK = (66),
            GSC_PIN_TX_DATA = (67),
            GSC_PIN_RTS = (68),
            /// <summary>
            /// Same value as GSC_PIN_RTS, on the same terms as the receive envelope alias.
            /// </summary>
            GSC_PIN_TX_ENV = (68),   /* settings are the same */

            /* This mode selects Aux Clock output on the Clock Pin and Data out
             * on the Data pin. Use this mode for testing or maintenance purposes.
             * Only valid when the auxiliary clock oscillator is installed */
            GSC_PIN_AUXCLK = (69),

            /* If True, the Tx Clock pin will have the Internal TX USC Clock
             * connected to it */
            GSC_PIN_TX_USCCLOCK = (70),

            /// <summary>
            /// Only these eight encoding tokens get names in EncodingStrings; any other value finds
            /// no entry there.
            /// </summary>
            GSC_ENCODING_NRZ = (71),
            GSC_ENCODING_NRZB = (72),
            GSC_ENCODING_NRZI_MARK = (73),
            GSC_ENCODING_NRZI_SPACE = (74),
            GSC_ENCODING_BIPHASE_MARK = (75),
            GSC_ENCODING_BIPHASE_SPACE = (76),
            GSC_ENCODING_BIPHASE_LEVEL = (77),
            GSC_ENCODING_DIFF_BIPHASE_LEVEL = (78),

            GSC_PROTOCOL_RS422_RS485 = (79),
            GSC_PROTOCOL_RS423 = (80),
            GSC_PROTOCOL_RS232 = (81),
            GSC_PROTOCOL_RS530_1 = (82),
            GSC_PROTOCOL_RS530_2 = (83),
            GSC_PROTOCOL_V35_1 = (84),
            GSC_PROTOCOL_V35_2 = (85),
            GSC_PROTOCOL_RS422_RS423_1 = (86),
            GSC_PROTOCOL_RS422_RS423_2 = (87),

            GSC_TERMINATION_ENABLED = (88),
            GSC_TERMINATION_DISABLED = (89),

            GSC_PARITY_NONE = (90),
            GSC_PARITY_EVEN = (91),
            GSC_PARITY_ODD = (92),
            GSC_PARITY_MARK = (93),
            GSC_PARITY_SPACE = (94),

            /// <summary>
            /// Stop bits of 0 through 2 use tokens 95 to 98, not the counts themselves; pass the
            /// token, not a number of bits.
            /// </summary>
            GSC_STOP_BITS_0 = (95),
            GSC_STOP_BITS_1 = (96),
            GSC_STOP_BITS_1_5 = (97),
            GSC_STOP_BITS_2 = (98),

            GSC_CRC_NONE = (99),
            GSC_CRC_16 = (100),
            GSC_CRC_32 = (101),
            GSC_CRC_CCITT = (102),

            GSC_CRC_INIT_0 = (103),
            GSC_CRC_INIT_1 = (104),

            GSC_RISING_EDGE = (105),
            GSC_FALLING_EDGE = (106),

            GSC_HIGH_TRUE = (107),
            GSC_LOW_TRUE = (108),

            GSC_CLOCK_INTERNAL = (109),
            GSC_CLOCK_EXTERNAL = (110),

            GSC_LSB_FIRST = (111),
            GSC_MSB_FIRST = (112),

            GSC_CIRCUIT_AUTO = (113),
            GSC_CIRCUIT_A = (114),
            GSC_CIRCUIT_B = (115),
            GSC_CIRCUIT_C = (116),
            GSC_CIRCUIT_D = (117),

            /* Analog Tokens */

            /* GSC_ANA_SOURCE */
            GSC_ANA_BIP_2_5 = (118),
            GSC_ANA_BIP_5_0 = (119),
            GSC_ANA_BIP_10_0 = (120),
            GSC_ANA_UNI_5_0 = (121),
            GSC_ANA_UNI_10_0 = (122),

            /* GSC_ANA_INPUT_MODE */
            GSC_ANA_SINGLE_ENDED = (123),
            GSC_ANA_PSEUDO_DIFF = (124),
            GSC_ANA_DIFFERENTIAL = (125),
            GSC_ANA_NORMAL = (126),
            GSC_ANA_VREF = (127),
            GSC_ANA_ZERO = (128),

            /* GSC_ANA_DATA_FORMAT */
            GSC_ANA_OFFSET_BINARY = (129),
            GSC_ANA_TWOS_COMPLEMENT = (130),

            /* GSC_ANA_CLOCK_SOURCE */
            GSC_ANA_CLOCK_INTERNAL = (131),
            GSC_ANA_CLOCK_SECONDARY = (132),
            GSC_ANA_CLOCK_EXTERNAL = (133),

            GSC_ANA_CLOCK_MANUAL = (134),

            /* GSC_ANA_DATA_WIDTH */
            GSC_ANA_DATAWIDTH_16 = (135),
            GSC_ANA_DATAWIDTH_18 = (136),
            GSC_ANA_DATAWIDTH_20 = (137),
            GSC_ANA_DATAWIDTH_24 = (138),
            GSC_ANA_DATAWIDTH_32 = (139),

            /* GSC_ANA_EXTERNAL_SYNC */
            GSC_ANA_SYNCTARGET = (140),
            GSC_ANA_SYNCINITIATOR = (141),

            /* GSC_ANA_DMA_DEMANDMODE */
            GSC_ANA_DMA_AUTONOMOUS = (142),
            GSC_ANA_DMA_THRESHOLD = (143),

            /* GSC_CTC_TIMER_FORMAT */
            GSC_CTC_TIMER_BIN = (144),
            GSC_CTC_TIMER_BCD = (145)

        }

        /// <summary>
        /// Sized to MAXIMUM_NUMBER_OF_BOARDS; GscFindBoards writes into this array, so its length
        /// caps how many boards can be reported.
        /// </summary>
        public GSC_DEVICES_STRUCT[] devs = new GSC_DEVICES_STRUCT[GscWin32.MAXIMUM_NUMBER_OF_BOARDS];
        /// <summary>
        /// Set by GscFindBoards in the constructor; only the first nBoards entries of devs hold
        /// detected boards. The return code of that call is not checked, so this stays 0 if the
        /// search fails.
        /// </summary>
        public int nBoards;
        /* 
         * GscFindBoards; Polulate the array of GscWin32 devices structures with installed/detected 
         * GscWin32 devices.
         * 
         * In;      boardCount, Total physical boards detected in the system
         * Out;     results, populated with the pci information for the first 
         *          'boardCount' boards
         */
        [DllImport("GscApi.dll")]
        public static extern int GscFindBoards(ref int boardCount, [MarshalAs(UnmanagedType.LPArray), Out, In]
           GSC_DEVICES_STRUCT[] results);

        /* 
         * GscGetErrorString; Returns the error string associated with
         *                  the particular GSC library error code
         * 
         * In;      errorCode, the error to be translated
         *
         * Return:  errorString, buffer
         */
        [DllImport("GscApi.dll")]
        public static extern int GscGetErrorString(
            int errorCode,
            [MarshalAs(UnmanagedType.LPArray, SizeConst=100), Out, In]Byte[] errorString);

        /******** Using a Win32 API WinDriver ********/
        /* 
         * GscAllocPhysicalMemory; This function will allocate a non-pageable and non-cacheable 44MB chunk of 
         *      physical memory on the PC. When the WinDriver API is provided.
         * 
         *      pciMem.pPhysicalAddr  - will be the low 32bit address of the allocated memory segment
         *      pciMem.pPhysicalAddrHi - will be the high 32bit address of the allocated memory segment
         *      pciMem.u32Size  - will be the requested size of the memory, should equal 44MB

         *      For 64 bit systems, both pciMem.pPhysicalAddr and pciMem.pPhysicalAddrHi are valid.
         *      For 32 bit systems, only pciMem.pPhysicalAddr is valid. 
         * 
         * In;      boardNumber, boardCount referenced from GscFindBoards()
         * Out:     pciMem, pointer to a PLX_PHYSICAL_MEM structure to receive memory to be allocated
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAllocPhysicalMemory(
            int boardNumber,
            [MarshalAs(UnmanagedType.LPStruct), Out, In]PLX_PHYSICAL_MEM pciMem);

        /********************************************/
        /* 
         * GscMapPhysicalMemory; This function will map a chunk of 
         *      physical memory on the PC. If a WinDriver Provider is in use, the physical
         *      memory will just be mapped, not allocated
         * 
         * In;      boardNumber, boardCount referenced from GscFindBoards()
         * Out;     pciMem, pointer to a PLX_PHYSICAL_MEM structure to receive memory to be allocated
         */
        [DllImport("GscApi.dll")]
        public static extern int GscMapPhysicalMemory(
            int boardNumber,
            [MarshalAs(UnmanagedType.LPStruct), Out, In]PLX_PHYSICAL_MEM pciMem);

        /******** Using a Win32 API WinDriver ********/
        /****** Not Mapped using a WinDriver API, GscMapPhysicalMemory should succeed ******/
        /* 
         * GscUnmapPhysicalMemory; This function will unmap a chunk of 
         *      physical memory on the PC. If a WinDriver Provider is in use, the physical
         *      memory will just be unmapped, not released
         * 
         * In;      boardNumber, boardCount referenced from GscFindBoards()
         * Out;     pciMem, pointer to a PLX_PHYSICAL_MEM structure to receive memory to be allocated
         */
        [DllImport("GscApi.dll")]
        public static extern int GscUnmapPhysicalMemory(
           int boardNumber,
           [MarshalAs(UnmanagedType.LPStruct), Out, In]PLX_PHYSICAL_MEM pciMem);

        /*****************************************/
        /* 
         * GscOpen; Used to obtain a handle to the GscWin32 device
         * int boardNo : The logical board number 0 - 9 (not instance number)
         * int apiVersion : Constant for checking compatibility of the DLLs
         *                  Usually GSC_API_VERSION
         */
        [DllImport("GscApi.dll")]
        public static extern int GscOpen(int board, int apiVersion);

        /*
         * GscClose; Used to close the GscWin32 device
         * boardNumber : The logical board number 0 - 9 (not instance number)
         */
        [DllImport("GscApi.dll")]
        public static extern int GscClose(int boardNumber);

        /*
         * GscGetInfo; Fills the GSC_BOARD_INFO structure with info for the specified
         *      board number.
         * 
         * boardNumber      : The logical board number 0 - 9 (not instance number)
         * GSC_BOARD_INFO info : structure to populate with information on specified board
         */
        [DllImport("GscApi.dll")]
        public static extern int GscGetInfo(int board, [MarshalAs(UnmanagedType.LPStruct), Out, In]GSC_BOARD_INFO info);
        /*
         * GscGetVersions; Retrieves DLL version information
         * 
         * boardNumber : The logical board number 0 - 9 (not instance number)
         * int *libVersion : Library version
         * int *driverVersion : Driver version
         * int *fpgaVersion : FPGA version
         */
        [DllImport("GscApi.dll")]
        public static extern int GscGetVersions(
            int boardNumber,
            ref int libVersion,
            ref int driverVersion,
            ref int fpgaVersion);

        /* borrowed from GscApi.h */

        /*
         * Access the Bases on the Local Bus
         * Should almost NEVER be used.  For Debugging and
         * Initialization Purposes ONLY
         *
         *    reg    = register address in Hex, like    0x005     for BASE0
         *    result = register value of the specific register
         *    value  = sets register to value
         */
        [DllImport("GscApi.dll")]
        public static extern int GscLocalRegisterRead(int boardNumber, int reg, ref int result);

        /// <summary>
        /// Writes the register at offset reg directly, bypassing the driver's configuration calls.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscLocalRegisterWrite(int boardNumber, int reg, int value);

        /******************* GSC SIO-4 API Begins Here ****************/

        /*
         * Set a SIO-4 configurable option
         *
         * Must call GscSioSetMode() first
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4SetOption(
           int boardNumber,
           int channelNumber,
           GSC_OPTION_NAME option,
           int value);

        /*
         * Get a SIO-4 configurable option
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4GetOption(
           int boardNumber,
           int channelNumber,
           GSC_OPTION_NAME option,
           [In, Out]int[] value);

        /*
         * resets everything on the the channel
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelReset(
           int boardNumber,
           int channel);

        /// <summary>
        /// Resets only the receive FIFO; GscSio4ChannelReset resets the whole channel.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelResetRxFifo(
           int boardNumber,
           int channel);

        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelResetTxFifo(
           int boardNumber,
           int channel);

        /*
         * Read SIO-4 channel registers (escape)
         *
         * reg    = register value in Hex, like    0x005     for BASE0
         * result = register value of the specific register
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelRegisterRead(
           int boardNumber,
           int channel,
           int reg,
           ref int value);

        /// <summary>
        /// Writes a channel register directly; the value sent is not checked against the current
        /// mode.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelRegisterWrite(
           int boardNumber,
           int channel,
           int reg,
           int value);

        /*
         *  Error handling
         *
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4GetLastError(
           int boardNumber,
           int channel,
           int errorCode,
           [In, Out][MarshalAs(UnmanagedType.LPArray)] Byte[] errorString,
           [In, Out][MarshalAs(UnmanagedType.LPArray)] Byte[] detailString);

        /*
         * Get/Set the current operational mode of the SIO-4 Channel
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelGetMode(
           int boardNumber,
           int channel,
           ref int mode,
           ref int bitRate);

        /// <summary>
        /// Takes a GSC_TOKENS mode value as an int; option calls on the channel require this mode
        /// to be set first.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelSetMode(
           int boardNumber,
           int channel,
           int mode,
           int bitRate);

        /*
         * Get/Set the almost full/empty values of the SIO-4 Channel
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelGetTxAlmost(
           int boardNumber,
           int channel,
           ref int almostValue);

        /// <summary>
        /// almostValue sets the transmit almost-empty level that the matching interrupt token
        /// reports on.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelSetTxAlmost(
           int boardNumber,
           int channel,
           int almostValue);

        /// <summary>
        /// Reads into the ref argument; the int return value is the library status code.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelGetRxAlmost(
           int boardNumber,
           int channel,
           ref int almostValue);

        /// <summary>
        /// Sets the receive almost-full level that GSC_INTR_RX_FIFO_ALMOST_FULL reports on.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelSetRxAlmost(
           int boardNumber,
           int channel,
           int almostValue);

        /*
         * Directly sets the Clock Frequency of the specified channel.
         * Will override the bitRate used in GscSioSetMode.  The only
         * appropriate use of this function is initial channel setup.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelSetClock(
           int boardNumber,
           int channel,
           int frequency);

        /*  Only valid for ASYNC Receiver.  If a SYNC detect interrupt has occurred,
         *  the data in the receive FIFO must be checked for the SYNC character.
         *  This routine will read the receive FIFO until the SYNC character is detected.
         *  The function will return TRUE, if the SYNC character is detected, or FALSE if
         *  the Receiver FIFO is empty before the sync character is located.  If the SYNC
         *  character is found, the data read is placed in the user supplied buffer, count
         *  shows the number of bytes read.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelCheckForData(
           int boardNumber,
           int channel,
           [In, Out][MarshalAs(UnmanagedType.LPArray)] Byte[] buffer,
           ref int count);
        /*
         * Used to receive a packet of data; with Buttefly Mode
         * frames are 26 bytes, 24 byte payload, 2 Byte CTC packet data
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelReceivePacket(
           int boardNumber,
           int channel,
           [In, Out][MarshalAs(UnmanagedType.LPArray)] Byte[] buffer,
           ref int count,
           ref int transferStatus);

        /*
         * Used to receive data.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelReceiveData(
           int boardNumber,
           int channel,
           [In, Out] Byte[] buffer,
           int count,
           ref int id);

        /*
         * Used when receive data from a physically contiguous image(usually a memory map)
         * uses BusMaster-DMA  .
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelReceivePlxPhysData(
           int boardNumber,
           int channel,
           [In, Out][MarshalAs(UnmanagedType.LPStruct)] PLX_PHYSICAL_MEM buffer,
           int count,
           ref int id);

        /*
         * Used to receive data into a user space buffer and wait for completion
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelReceiveDataAndWait(
           int boardNumber,
           int channel,
           [In, Out][MarshalAs(UnmanagedType.LPArray)] Byte[] buffer,
           int count,
           int timeout,
           ref int bytesTransferred);

        /*
         * Used when receiving data from a physically contiguous image(usually a memory map)
         * uses BusMaster-DMA
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelReceivePlxPhysDataAndWait(
           int boardNumber,
           int channel,
           [In, Out][MarshalAs(UnmanagedType.LPStruct)] PLX_PHYSICAL_MEM buffer,
           int count,
           int timeout,
           ref int bytesTransferred);

        /*
         * Let the code know to transmit one packet upon the next
         * GscSio4ChannelTransmitData call
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelTransmitSinglePacket(
           int boardNumber,
           int channel,
           [In, Out] byte[] buffer,
           int count,
           ref int id);

        /*
         * Used when really trying to write all out all their data;
         * Asynchronous Tx Data.
         * Default bit rate of 38400
         * 2800 Hz to 5.0 MHz, ASYNC Mode only MAX of 1.5MHz
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelTransmitData(
           int boardNumber,
           int channel,
           [In, Out] byte[] buffer,
           int count,
           ref int id);

        /*
         * Used to transmit data from contiguous physical memory
         * using BusMaster-DMA
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelTransmitPlxPhysData(
           int boardNumber,
           int channel,
           [In, Out][MarshalAs(UnmanagedType.LPStruct)] PLX_PHYSICAL_MEM buffer,
           int count,
           ref int id);

        /*
         * Used to to transmit data from user space buffer
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelTransmitDataAndWait(
           int boardNumber,
           int channel,
           [In, Out][MarshalAs(UnmanagedType.LPArray)] byte[] buffer,
           int count,
           int timeout,
           ref int bytesTransferred);

        /*
         * Used to to transmit data from contiguous physical memory
         * using BusMaster-DMA
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelTransmitPlxPhysDataAndWait(
           int boardNumber,
           int channel,
           [In, Out][MarshalAs(UnmanagedType.LPStruct)] PLX_PHYSICAL_MEM buffer,
           int count,
           int timeout,
           ref int bytesTransferred);

        /*
         * retrieves the count values of the number of byte in
         * all four of the fifos on the specified channel.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelFifoCounts(
           int boardNumber,
           int channel,
           ref int counts);

        /*
         * retrieves the total size in bytes of each of the fifos
         * on the specified channel
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelFifoSizes(
           int boardNumber,
           int channel,
           ref int sizes);

        /*
         * This routine will obtain the current transfer status
         * based on the ID returned in the call to GscSio4ChannelReceiveData
         * or GscSio4ChannelTransmitData
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelQueryTransfer(
           int boardNumber,
           int channel,
           ref int stat,
           int id);

        /*
         * Waits for a particular data transfer to complete.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelWaitForTransfer(
           int boardNumber,
           int channel,
           int timeout,
           int id,
           ref int bytesTransferred);

        /// <summary>
        /// Same signature as GscSio4ChannelWaitForTransfer, but bound to a separate native export.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelWaitForTransfer_A(
           int boardNumber,
           int channel,
           int timeout,
           int id,
           ref int bytesTransferred);

        /*
         * This routine will terminate any transfer based on the ID
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelFlushTransfer(
           int boardNumber,
           int channel,
           int id);

        /*
         * Remove the ID and return how many bytes were transferred.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelRemoveTransfer(
           int boardNumber,
           int channel,
           int id,
           ref int bytesTransferred);

        /*
         * function handles either enabling or disabling the SIO-4 channel's
         * receiver.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelReceiverControl(
           int boardNumber,
           int channel,
           int rxMode);

        /*
         * function handles either enabling or disabling the SIO-4 channel's
         * transmitter.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelTransmitterControl(
           int boardNumber,
           int channel,
           int txMode);

        /*
         * Interrupt Registering
         *
         *  Register the interrupt for this mode(both for SIO-4 and A/D's)
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelRegisterInterrupt(
           int boardNumber,
           int channel,
           int interrupt,
           int type,
           GscCallback fn);
        /* 
         * USC Pins
         *
         * Allows setting and getting the mode (DTE, DCE, Auto, GPIO)
         * and setting the value of the pin when in GPIO mode.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelGetPinMode(
           int boardNumber,
           int channel,
           int pinName,
           ref int mode);

        /// <summary>
        /// mode takes a GSC_PIN_* mode token; a pin value can only be set when the pin is in GPIO
        /// mode.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelSetPinMode(
           int boardNumber,
           int channel,
           int pinName,
           int mode);

        /// <summary>
        /// pinName takes a GSC_PIN_* pin token such as GSC_PIN_RTS; the pin value is returned
        /// through value.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelGetPinValue(
           int boardNumber,
           int channel,
           int pinName,
           ref int value);

        /// <summary>
        /// Sets the level of a pin in GPIO mode; in other pin modes the channel drives the pin.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4ChannelSetPinValue(
           int boardNumber,
           int channel,
           int pinName,
           int val);

        /*
         * Resets configuration to defaults
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4AsyncGetDefaults(ref GSC_ASYNC_CONFIG config);

        /// <summary>
        /// The config struct is passed by value, so the native side gets a copy and cannot change
        /// the caller's struct.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4AsyncSetConfig(
           int boardNumber,
           int channel,
           GSC_ASYNC_CONFIG config);

        /// <summary>
        /// By ref, so the native side writes the current configuration back into the caller's
        /// struct.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4AsyncGetConfig(
           int boardNumber,
           int channel,
           ref GSC_ASYNC_CONFIG config);

        /*
         * Resets configuration to defaults
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4HdlcGetDefaults(ref GSC_HDLC_CONFIG config);

        /// <summary>
        /// Passed by value; start from GscSio4HdlcGetDefaults so that unset fields hold valid
        /// tokens rather than zero.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4HdlcSetConfig(
           int boardNumber,
           int channel,
           GSC_HDLC_CONFIG config);

        /// <summary>
        /// Filled by the native side through the ref argument.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4HdlcGetConfig(
           int boardNumber,
           int channel,
           ref GSC_HDLC_CONFIG config);

        /*
         * Resets  configuration to defaults
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4BiSyncGetDefaults(ref GSC_BISYNC_CONFIG config);

        /// <summary>
        /// Passed by value; fill it from GscSio4BiSyncGetDefaults before changing fields.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4BiSyncSetConfig(
           int boardNumber,
           int channel,
           GSC_BISYNC_CONFIG config);

        /// <summary>
        /// Filled by the native side through the ref argument.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4BiSyncGetConfig(
           int boardNumber,
           int channel,
           ref GSC_BISYNC_CONFIG config);

        /*
         * Resets configuration to defaults
         */
        [DllImport("GscApi.dll")]
        public static extern int GscSio4SyncGetDefaults(ref GSC_SYNC_CONFIG config);

        /// <summary>
        /// Passed by value; fill it from GscSio4SyncGetDefaults before changing fields.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4SyncSetConfig(
           int boardNumber,
           int channel,
           GSC_SYNC_CONFIG config);

        /// <summary>
        /// Filled by the native side through the ref argument.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscSio4SyncGetConfig(
           int boardNumber,
           int channel,
           ref GSC_SYNC_CONFIG config);

        /*
         * Get Analog Configurations; Defaults
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaGetDefaults(
           int boardNumber,
           ref GSC_ANALOG_CONFIG config);

        /*
         * Configuration set the analog subsystem configuration
         * 
         * Equates to GscAnaSetOption
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaSetConfig(
           int boardNumber,
           GSC_ANALOG_CONFIG config);

        /*
         * Configuration get the analog subsystem configuration
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaGetConfig(
           int boardNumber,
           ref GSC_ANALOG_CONFIG config);

        /*
         * GscAnaOption; set analog subsytem option
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaSetOption(
           int boardNumber,
           GSC_OPTION_NAME optionName,
           int value);

        /*
         * GscAnaGetOption; acquire analog subsytem option
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaGetOption(
           int boardNumber,
           GSC_OPTION_NAME optionName,
           [In, Out]int[] value);

        /*
         * performs a single, blocking transfer.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaScanInputs(
           int boardNumber,
           int samples,
           double samplesPerSecond,
           int firstChannel,
           int lastChannel,
           [In, Out][MarshalAs(UnmanagedType.LPArray)] byte[] buffer);

        /*
         * This routine will initate the auto Calibration process on GSC ADC
         * The AD624 is a self-calibrating,high speed, 16-bit, 4- channel, 
         * analog-to-digital converter.
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaAutoCal(int boardNumber, int waitForCompletion);

        /*
         * Register the interupt for a A/D operations
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaRegisterInterrupt(
           int boardNumber,
           int interrupt,
           GscCallback fn);

        /*
         * Get  data from the FIFO buffer...
         * This should be called upon a streaming transfer that is in progress.
         * Can optionally call it upon completion .
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaReceiveScan(
           int boardNumber,
           [In, Out][MarshalAs(UnmanagedType.LPArray)] byte[] buffer,
           ref int count,
           ref int transferStatus);


        /*
         * Get  data from the FIFO buffer...
         * This should be called upon a streaming transfer that is in progress.
         * Can optionally call it upon completion.  
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaReceiveScanPhys(
           int boardNumber,
           [In, Out][MarshalAs(UnmanagedType.LPStruct)] PLX_PHYSICAL_MEM buffer,
           ref int count,
           ref int transferStatus);

        /*
         * Access the Bases on the Local Bus
         * Should almost NEVER be used.  For Debugging and
         * Initialization Purposes ONLY
         *
         *    reg    = register address in Hex, like 0x005 for BASE0
         *    result = register value of the specific register
         *    value  = sets register to value
         */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaLocalRegisterRead(int boardNumber, int reg, ref int result);
        /// <summary>
        /// Writes the analog register at offset reg directly; the same debugging-only warning as
        /// the read applies.
        /// </summary>
        [DllImport("GscApi.dll")]
        public static extern int GscAnaLocalRegisterWrite(int boardNumber, int reg, int value);


        /* ANALOG-ONLY CALLS */
        /* Provides a default configuration */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaInitializeBoard(int BoardNo);
        /* Checks to see if board is self-calibrated */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaGetAutoCalStatus(int BoardNo, ref int sts);

        /* For clearing analog input buffer */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaClearInputBuffer(int BoardNo);

        /* For getting the count of samples within the analog input buffer */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaGetInputBufferCount(int BoardNo, ref int BuffSize);

        /* For setting the threshold of the A/D sample queue */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaSetInputBufferThreshold(int BoardNo, int threshold);

        /* For synchronizing multiple boards */
        [DllImport("GscApi.dll")]
        public static extern int GscAnaSoftwareSync(int BoardNo);
        /// <summary>
        /// Static, so every GscWin32 instance adds to the same two lists; SortedList.Add throws
        /// ArgumentException on a duplicate key, so constructing a second instance throws.
        /// </summary>
        public static System.Collections.SortedList EncodingStrings = new System.Collections.SortedList();
        /// <summary>
        /// Keyed by GSC_TOKENS mode values cast to int, so callers must cast the same way before
        /// looking up a name.
        /// </summary>
        public static System.Collections.SortedList ModeStrings = new System.Collections.SortedList();
    }

    /*
     * Interrupt callback: the board, channel and interrupt bit that occurred
     */
    public delegate void GscCallback(int boardNumber, int channel, int interrupt);

    /*
     * PCI location of a board found by GscFindBoards
     */
    public struct GSC_DEVICES_STRUCT
    {
        public int busNumber;
        public int slotNumber;
        public int vendorId;
        public int deviceId;
    }

    /*
     * Board information filled by GscGetInfo
     */
    [StructLayout(LayoutKind.Sequential)]
    public class GSC_BOARD_INFO
    {
        public int BoardType;
        public int apiVersion;
        public int driverVersion;
        public int fpgaVersion;
    }

    /*
     * Physical memory segment: low and high 32 bits of its address, and its size
     */
    [StructLayout(LayoutKind.Sequential)]
    public class PLX_PHYSICAL_MEM
    {
        public uint pPhysicalAddr;
        public uint pPhysicalAddrHi;
        public uint u32Size;
    }


}
