/*
 * Stand-in for the serial board's native API (GscApi.dll), built as libGscApi.so.
 *
 * It simulates one four-channel board (board 1, channels 1 to 4) for the functions that the
 * programs call through SolvaRa.GscWin32, with the same signatures. Channels 1 and 2 are cabled
 * to each other, and 3 and 4; internal loopback echoes a channel's output to its own receiver.
 * Bytes leave at the channel's bit rate (10 bits a byte in ASYNC mode, 8 in the others), FIFOs
 * hold 32768 bytes, HDLC keeps each transmit call as one frame, and registered interrupt
 * callbacks are called from a thread of this library that ends when it has nothing left to do.
 */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define NCHAN 4
#define FIFO_SIZE 32768
#define NREGS 0x1000
#define NPINS 128
#define NOPTS 64
#define NXFER 256
#define NFRAMES 4096
#define NEVENTS 256

/* Option indices, tokens and interrupt bits, as SolvaRa.GscWin32 numbers them */
#define OPT_RXALMOST 8
#define OPT_LOOPBACK 9
#define MODE_ASYNC 1
#define MODE_HDLC 2
#define MODE_LAST 15
#define LOOP_INTERNAL 18
#define PIN_CTS 64
#define PIN_RTS 68
#define INTR_CTS 0x02
#define INTR_TX_FIFO_FULL 0x08
#define INTR_RX_FIFO_FULL 0x40
#define INTR_RX_ALMOST_FULL 0x80
#define INTR_TX_COMPLETE 0x100
#define INTR_RX_FRAME 0x200

enum { ERR_BOARD = 1, ERR_CHANNEL, ERR_NOT_OPEN, ERR_BIT_RATE, ERR_MODE, ERR_TIMEOUT, ERR_TRANSFER,
       ERR_ARGUMENT };

static const char *errors[] = {
    "No error",
    "Invalid board number",
    "Invalid channel number",
    "Board is not open",
    "Invalid bit rate",
    "Invalid mode",
    "Timeout waiting for the transfer to complete",
    "Invalid transfer ID",
    "Invalid argument",
};

typedef void (*GscCallback)(int boardNumber, int channel, int interrupt);

typedef struct { int busNumber, slotNumber, vendorId, deviceId; } GSC_DEVICES_STRUCT;
typedef struct { int BoardType, apiVersion, driverVersion, fpgaVersion; } GSC_BOARD_INFO;
typedef struct {
    int bitRate, encoding, protocol, termination, parity, crcMode, crcInitialValue, txStatus,
        txCharacterLength, txUnderRun, txPreamble, txPreamblePattern, txSharedZero, txClockSource,
        txIdleCondition, rxStatus, rxCharacterLength, rxAddrSearchMode, rxAddress, rxClockSource,
        rxReceiveStatusBlocks, interfaceMode, txDataPinMode, rxDataPinMode, txClockPinMode,
        rxClockPinMode, ctsPinMode, rtsPinMode, txUSCClockPinMode, loopbackMode, packetFraming,
        fifoTimetagByte, fifoParityErrorByte;
} GSC_HDLC_CONFIG;

struct transfer {
    int used, id, channel, tx, done;
    unsigned char *buf;         /* transmit: a copy of the caller's data; receive: the caller's */
    int count, moved;
};

struct channel {
    int mode, bitRate;
    int opts[NOPTS], regs[NREGS], pinMode[NPINS], pinValue[NPINS];
    unsigned char rx[FIFO_SIZE];
    int rxHead, rxCount;
    int frames[NFRAMES], frameHead, frameCount, frameLen; /* whole frames in the Rx FIFO, and
                                                             the bytes of the one arriving */
    int txQueued;               /* bytes waiting to leave */
    int rxWaiting;              /* receive transfers waiting for bytes */
    double nextByte;            /* when the next byte has left, in ns */
    GscCallback fn[16];
};

struct event { int channel, interrupt; };

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t wake = PTHREAD_COND_INITIALIZER;      /* new work for the engine */
static pthread_cond_t finished = PTHREAD_COND_INITIALIZER;  /* a transfer ended */
static int isOpen, engineRunning, nextId = 1;
static struct channel chans[NCHAN];
static struct transfer xfers[NXFER];
static struct event events[NEVENTS];
static int eventHead, eventCount;

static double now_ns(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1e9 + ts.tv_nsec;
}

static void wait_until(pthread_cond_t *cond, double deadline)
{
    struct timespec ts;
    double real = deadline - now_ns();
    clock_gettime(CLOCK_REALTIME, &ts);
    real += ts.tv_sec * 1e9 + ts.tv_nsec;
    ts.tv_sec = (time_t)(real / 1e9);
    ts.tv_nsec = (long)(real - ts.tv_sec * 1e9);
    pthread_cond_timedwait(cond, &lock, &ts);
}

static double byte_time(struct channel *ch)
{
    return (ch->mode == MODE_ASYNC ? 10 : 8) * 1e9 / ch->bitRate;
}

static int check(int board, int channel)
{
    if (board != 1)
        return ERR_BOARD;
    if (channel < 1 || channel > NCHAN)
        return ERR_CHANNEL;
    return isOpen ? 0 : ERR_NOT_OPEN;
}

static int destination(int c)
{
    return chans[c].opts[OPT_LOOPBACK] == LOOP_INTERNAL ? c : c ^ 1;
}

static void *engine(void *arg);

static void kick(void)
{
    pthread_t thread;
    if (engineRunning) {
        pthread_cond_signal(&wake);
        return;
    }
    engineRunning = 1;
    pthread_create(&thread, NULL, engine, NULL);
    pthread_detach(thread);
}

static void raise_interrupt(int c, int interrupt)
{
    int bit;
    for (bit = 0; bit < 16 && !(interrupt >> bit & 1); bit++)
        ;
    if (bit == 16 || !chans[c].fn[bit] || eventCount == NEVENTS)
        return;
    events[(eventHead + eventCount++) % NEVENTS] = (struct event){ c, interrupt };
    kick();
}

/* Oldest transfer of the channel in the given direction that is still going */
static struct transfer *pending(int c, int tx)
{
    struct transfer *best = NULL;
    for (int i = 0; i < NXFER; i++) {
        struct transfer *t = &xfers[i];
        if (t->used && !t->done && t->channel == c && t->tx == tx && (!best || t->id < best->id))
            best = t;
    }
    return best;
}

static struct transfer *find(int c, int id)
{
    for (int i = 0; i < NXFER; i++)
        if (xfers[i].used && xfers[i].channel == c && xfers[i].id == id)
            return &xfers[i];
    return NULL;
}

static struct transfer *allocate(int c, int tx, int count)
{
    struct transfer *t = NULL;
    for (int i = 0; i < NXFER && !t; i++)
        if (!xfers[i].used)
            t = &xfers[i];
    for (int i = 0; i < NXFER && !t; i++)   /* else reuse one that ended and nobody waited for */
        if (xfers[i].done)
            t = &xfers[i];
    if (!t)
        return NULL;
    *t = (struct transfer){ 1, nextId++, c, tx, count <= 0, NULL, count, 0 };
    return t;
}

static void release(struct transfer *t)
{
    if (t->tx && !t->done)
        chans[t->channel].txQueued -= t->count - t->moved;
    if (!t->tx && !t->done)
        chans[t->channel].rxWaiting--;
    if (t->tx)
        free(t->buf);
    t->used = 0;
    pthread_cond_broadcast(&finished);
}

/* Takes n bytes from the head of the Rx FIFO; they leave the frames that held them */
static void take(struct channel *ch, unsigned char *dst, int n)
{
    for (int i = 0; i < n; i++)
        dst[i] = ch->rx[(ch->rxHead + i) % FIFO_SIZE];
    ch->rxHead = (ch->rxHead + n) % FIFO_SIZE;
    ch->rxCount -= n;
    while (n > 0 && ch->frameCount > 0) {
        int k = n < ch->frames[ch->frameHead] ? n : ch->frames[ch->frameHead];
        n -= k;
        if ((ch->frames[ch->frameHead] -= k) == 0) {
            ch->frameHead = (ch->frameHead + 1) % NFRAMES;
            ch->frameCount--;
        }
    }
    ch->frameLen -= n;
}

/* Moves received bytes into the receive transfers waiting for them */
static void feed(int c)
{
    struct channel *ch = &chans[c];
    struct transfer *t;
    while (ch->rxCount > 0 && ch->rxWaiting > 0 && (t = pending(c, 0))) {
        int n = t->count - t->moved < ch->rxCount ? t->count - t->moved : ch->rxCount;
        take(ch, t->buf + t->moved, n);
        if ((t->moved += n) == t->count) {
            t->done = 1;
            ch->rxWaiting--;
            pthread_cond_broadcast(&finished);
        }
    }
}

static void receive_byte(int c, unsigned char b, int frameEnd)
{
    struct channel *ch = &chans[c];
    int level = ch->opts[OPT_RXALMOST] >> 16;
    if (ch->rxCount < FIFO_SIZE) {   /* a full FIFO loses the byte */
        ch->rx[(ch->rxHead + ch->rxCount++) % FIFO_SIZE] = b;
        ch->frameLen++;
        feed(c);
        if (level > 0 && ch->rxCount == level)
            raise_interrupt(c, INTR_RX_ALMOST_FULL);
        if (ch->rxCount == FIFO_SIZE)
            raise_interrupt(c, INTR_RX_FIFO_FULL);
    }
    if (frameEnd && ch->frameLen > 0 && ch->frameCount < NFRAMES) {
        ch->frames[(ch->frameHead + ch->frameCount++) % NFRAMES] = ch->frameLen;
        ch->frameLen = 0;
        raise_interrupt(c, INTR_RX_FRAME);
    }
}

/* Sends every byte whose time has come */
static void advance(double now)
{
    for (int c = 0; c < NCHAN; c++) {
        struct channel *ch = &chans[c];
        struct transfer *t = NULL;
        while (ch->txQueued > 0 && ch->nextByte <= now) {
            int last;
            if (!t)
                t = pending(c, 1);
            last = ++t->moved == t->count;
            ch->txQueued--;
            receive_byte(destination(c), t->buf[t->moved - 1], last && ch->mode == MODE_HDLC);
            if (last) {
                t->done = 1;
                free(t->buf);
                t->buf = NULL;
                t = NULL;
                pthread_cond_broadcast(&finished);
                raise_interrupt(c, INTR_TX_COMPLETE);
            }
            ch->nextByte += byte_time(ch);
        }
    }
}

/* When the next byte that ends a transfer or a frame, or reaches a FIFO level, has left */
static double next_wake(double now)
{
    double when = now + 50e6;
    for (int c = 0; c < NCHAN; c++) {
        struct channel *ch = &chans[c], *rx = &chans[destination(c)];
        struct transfer *t = pending(c, 1), *r = pending(destination(c), 0);
        int level = rx->opts[OPT_RXALMOST] >> 16, k;
        if (!ch->txQueued || !t)
            continue;
        k = t->count - t->moved;
        if (r && r->count - r->moved < k)
            k = r->count - r->moved;
        if (level > rx->rxCount && level - rx->rxCount < k)
            k = level - rx->rxCount;
        if (rx->rxCount < FIFO_SIZE && FIFO_SIZE - rx->rxCount < k)
            k = FIFO_SIZE - rx->rxCount;
        if (ch->nextByte + (k - 1) * byte_time(ch) < when)
            when = ch->nextByte + (k - 1) * byte_time(ch);
    }
    return when;
}

static int busy(void)
{
    for (int c = 0; c < NCHAN; c++)
        if (chans[c].txQueued > 0)
            return 1;
    return 0;
}

static void *engine(void *arg)
{
    (void)arg;
    pthread_mutex_lock(&lock);
    for (;;) {
        double now = now_ns();
        advance(now);
        if (eventCount > 0) {
            struct event e = events[eventHead];
            GscCallback fn = NULL;
            int bit;
            eventHead = (eventHead + 1) % NEVENTS;
            eventCount--;
            for (bit = 0; !(e.interrupt >> bit & 1); bit++)
                ;
            fn = chans[e.channel].fn[bit];
            pthread_mutex_unlock(&lock);
            if (fn)
                fn(1, e.channel + 1, e.interrupt);
            pthread_mutex_lock(&lock);
            continue;
        }
        if (!busy())
            break;
        wait_until(&wake, next_wake(now));
    }
    engineRunning = 0;
    pthread_mutex_unlock(&lock);
    return NULL;
}

static void reset_transfers(int c)
{
    for (int i = 0; i < NXFER; i++)
        if (xfers[i].used && xfers[i].channel == c)
            release(&xfers[i]);
}

static void reset_rx_fifo(struct channel *ch)
{
    ch->rxHead = ch->rxCount = 0;
    ch->frameHead = ch->frameCount = ch->frameLen = 0;
}

static int transmit(int c, unsigned char *buffer, int count, int *id)
{
    struct channel *ch = &chans[c];
    struct transfer *t;
    int before = ch->txQueued < FIFO_SIZE;
    if (ch->bitRate <= 0)
        return ERR_BIT_RATE;
    if (!(t = allocate(c, 1, count)))
        return ERR_TRANSFER;
    *id = t->id;
    if (count <= 0)
        return 0;
    t->buf = malloc(count);
    memcpy(t->buf, buffer, count);
    if (ch->txQueued == 0)
        ch->nextByte = now_ns() + byte_time(ch);
    ch->txQueued += count;
    if (before && ch->txQueued >= FIFO_SIZE)
        raise_interrupt(c, INTR_TX_FIFO_FULL);
    kick();
    return 0;
}

static int receive(int c, unsigned char *buffer, int count, int *id)
{
    struct transfer *t = allocate(c, 0, count);
    if (!t)
        return ERR_TRANSFER;
    t->buf = buffer;
    *id = t->id;
    chans[c].rxWaiting += !t->done;
    feed(c);
    return 0;
}

static int wait_transfer(int c, int timeout, int id, int *bytesTransferred)
{
    double deadline = now_ns() + timeout * 1e6;
    struct transfer *t;
    int status;
    while ((t = find(c, id)) && !t->done && now_ns() < deadline)
        wait_until(&finished, deadline);
    if (!t)
        return ERR_TRANSFER;
    *bytesTransferred = t->moved;
    status = t->done ? 0 : ERR_TIMEOUT;
    release(t);
    return status;
}

static void error_text(int errorCode, char *text)
{
    int n = sizeof errors / sizeof errors[0];
    strcpy(text, errorCode >= 0 && errorCode < n ? errors[errorCode] : "Unknown error");
}

#define BEGIN(board, channel)                   \
    int status;                                 \
    pthread_mutex_lock(&lock);                  \
    if ((status = check(board, channel)) != 0)  \
        goto end;
#define END                                     \
    end:                                        \
    pthread_mutex_unlock(&lock);                \
    return status;

int GscFindBoards(int *boardCount, GSC_DEVICES_STRUCT *results)
{
    *boardCount = 1;
    results[0] = (GSC_DEVICES_STRUCT){ 1, 0, 0x10B5, 0x9056 };
    return 0;
}

int GscGetErrorString(int errorCode, char *errorString)
{
    error_text(errorCode, errorString);
    return 0;
}

int GscOpen(int board, int apiVersion)
{
    (void)apiVersion;
    if (board != 1)
        return ERR_BOARD;
    pthread_mutex_lock(&lock);
    isOpen = 1;
    pthread_mutex_unlock(&lock);
    return 0;
}

int GscClose(int board)
{
    BEGIN(board, 1)
    isOpen = 0;
    for (int c = 0; c < NCHAN; c++) {
        reset_transfers(c);
        memset(chans[c].fn, 0, sizeof chans[c].fn);
    }
    END
}

int GscGetInfo(int board, GSC_BOARD_INFO *info)
{
    if (board != 1)
        return ERR_BOARD;
    *info = (GSC_BOARD_INFO){ 4, 0x00010606, 0x00010200, 0x0107 };
    return 0;
}

int GscSio4SetOption(int board, int channel, int option, int value)
{
    BEGIN(board, channel)
    if (option < 0 || option >= NOPTS)
        status = ERR_ARGUMENT;
    else
        chans[channel - 1].opts[option] = value;
    END
}

int GscSio4ChannelReset(int board, int channel)
{
    BEGIN(board, channel)
    struct channel *ch = &chans[channel - 1];
    reset_transfers(channel - 1);
    reset_rx_fifo(ch);
    memset(ch->opts, 0, sizeof ch->opts);
    memset(ch->regs, 0, sizeof ch->regs);
    memset(ch->pinMode, 0, sizeof ch->pinMode);
    memset(ch->pinValue, 0, sizeof ch->pinValue);
    END
}

int GscSio4ChannelResetRxFifo(int board, int channel)
{
    BEGIN(board, channel)
    reset_rx_fifo(&chans[channel - 1]);
    END
}

int GscSio4ChannelRegisterRead(int board, int channel, int reg, int *value)
{
    BEGIN(board, channel)
    if (reg < 0 || reg >= NREGS)
        status = ERR_ARGUMENT;
    else
        *value = chans[channel - 1].regs[reg];
    END
}

int GscSio4ChannelRegisterWrite(int board, int channel, int reg, int value)
{
    BEGIN(board, channel)
    if (reg < 0 || reg >= NREGS)
        status = ERR_ARGUMENT;
    else
        chans[channel - 1].regs[reg] = value;
    END
}

int GscSio4GetLastError(int board, int channel, int errorCode, char *errorString, char *detailString)
{
    error_text(errorCode, errorString);
    sprintf(detailString, "Board %d, channel %d, error %d", board, channel, errorCode);
    return 0;
}

int GscSio4ChannelSetMode(int board, int channel, int mode, int bitRate)
{
    BEGIN(board, channel)
    if (mode < MODE_ASYNC || mode > MODE_LAST)
        status = ERR_MODE;
    else if (bitRate <= 0)
        status = ERR_BIT_RATE;
    else {
        chans[channel - 1].mode = mode;
        chans[channel - 1].bitRate = bitRate;
    }
    END
}

int GscSio4HdlcGetDefaults(GSC_HDLC_CONFIG *config)
{
    *config = (GSC_HDLC_CONFIG){
        .bitRate = 9600, .encoding = 71, .protocol = 79, .termination = 88, .parity = 90,
        .crcMode = 102, .crcInitialValue = 104, .txStatus = 43, .txCharacterLength = 8,
        .txUnderRun = 23, .txPreamble = 44, .txPreamblePattern = 39, .txSharedZero = 44,
        .txClockSource = 109, .txIdleCondition = 48, .rxStatus = 43, .rxCharacterLength = 8,
        .rxAddrSearchMode = 44, .rxClockSource = 110, .rxReceiveStatusBlocks = 44,
        .interfaceMode = 57, .txDataPinMode = 57, .rxDataPinMode = 57, .txClockPinMode = 57,
        .rxClockPinMode = 57, .ctsPinMode = 57, .rtsPinMode = 57, .txUSCClockPinMode = 44,
        .loopbackMode = 17, .packetFraming = 43,
    };
    return 0;
}

int GscSio4HdlcSetConfig(int board, int channel, GSC_HDLC_CONFIG config)
{
    return GscSio4ChannelSetMode(board, channel, MODE_HDLC, config.bitRate);
}

int GscSio4ChannelTransmitData(int board, int channel, unsigned char *buffer, int count, int *id)
{
    BEGIN(board, channel)
    status = transmit(channel - 1, buffer, count, id);
    END
}

int GscSio4ChannelTransmitDataAndWait(int board, int channel, unsigned char *buffer, int count,
                                      int timeout, int *bytesTransferred)
{
    int id;
    BEGIN(board, channel)
    if ((status = transmit(channel - 1, buffer, count, &id)) == 0)
        status = wait_transfer(channel - 1, timeout, id, bytesTransferred);
    END
}

int GscSio4ChannelReceiveData(int board, int channel, unsigned char *buffer, int count, int *id)
{
    BEGIN(board, channel)
    status = receive(channel - 1, buffer, count, id);
    END
}

int GscSio4ChannelReceiveDataAndWait(int board, int channel, unsigned char *buffer, int count,
                                     int timeout, int *bytesTransferred)
{
    int id;
    BEGIN(board, channel)
    if ((status = receive(channel - 1, buffer, count, &id)) == 0)
        status = wait_transfer(channel - 1, timeout, id, bytesTransferred);
    END
}

int GscSio4ChannelReceivePacket(int board, int channel, unsigned char *buffer, int *count,
                                int *transferStatus)
{
    BEGIN(board, channel)
    struct channel *ch = &chans[channel - 1];
    int n = ch->frameCount > 0 ? ch->frames[ch->frameHead] : 0;
    if (n > *count)
        n = *count;
    take(ch, buffer, n);
    *count = n;
    *transferStatus = 0;
    END
}

int GscSio4ChannelWaitForTransfer(int board, int channel, int timeout, int id, int *bytesTransferred)
{
    BEGIN(board, channel)
    status = wait_transfer(channel - 1, timeout, id, bytesTransferred);
    END
}

int GscSio4ChannelFifoCounts(int board, int channel, int *counts)
{
    BEGIN(board, channel)
    struct channel *ch = &chans[channel - 1];
    int tx = ch->txQueued < FIFO_SIZE ? ch->txQueued : FIFO_SIZE;
    *counts = (int)((uint32_t)ch->rxCount << 16 | (uint32_t)tx);
    END
}

int GscSio4ChannelFifoSizes(int board, int channel, int *sizes)
{
    BEGIN(board, channel)
    *sizes = (int)((uint32_t)FIFO_SIZE << 16 | FIFO_SIZE);
    END
}

int GscSio4ChannelRegisterInterrupt(int board, int channel, int interrupt, int type, GscCallback fn)
{
    (void)type;
    BEGIN(board, channel)
    for (int bit = 0; bit < 16; bit++)
        if (interrupt >> bit & 1)
            chans[channel - 1].fn[bit] = fn;
    END
}

int GscSio4ChannelSetPinMode(int board, int channel, int pinName, int mode)
{
    BEGIN(board, channel)
    if (pinName < 0 || pinName >= NPINS)
        status = ERR_ARGUMENT;
    else
        chans[channel - 1].pinMode[pinName] = mode;
    END
}

int GscSio4ChannelGetPinValue(int board, int channel, int pinName, int *value)
{
    BEGIN(board, channel)
    if (pinName < 0 || pinName >= NPINS)
        status = ERR_ARGUMENT;
    else
        *value = chans[channel - 1].pinValue[pinName];
    END
}

int GscSio4ChannelSetPinValue(int board, int channel, int pinName, int val)
{
    BEGIN(board, channel)
    struct channel *ch = &chans[channel - 1], *other = &chans[(channel - 1) ^ 1];
    int changed;
    if (pinName < 0 || pinName >= NPINS) {
        status = ERR_ARGUMENT;
        goto end;
    }
    changed = !ch->pinValue[pinName] != !val;
    ch->pinValue[pinName] = val;
    if (pinName == PIN_RTS && changed) {
        /* the cable carries RTS to the other channel's CTS, whose change latches in its
           registers 26 (bit 0x02) and 28 (0x20, and 0x10 while CTS is low) */
        other->pinValue[PIN_CTS] = val;
        other->regs[26] |= 0x02;
        other->regs[28] = (other->regs[28] | 0x20 | 0x10) & ~(val ? 0x10 : 0);
        raise_interrupt((channel - 1) ^ 1, INTR_CTS);
    }
    END
}
