/* Stand-in for the USB-CAN adapter's library (ECAN.dll) and for the motor drives on its bus,
   built as libECAN.so for Mono. One adapter, index 0. The bus is the file named by ECAN_BUS,
   read at each open (the drives' power-up), one drive a line, blank lines and # lines ignored:
       vendor product revision serial node kbit mark
   (the first four 8 hex digits, the rest decimal). Each drive is an LSS slave: master frames
   on 0x7E5, replies on 0x7E4; it hears and answers only at its own bit rate. Store (0x17)
   writes the pending node ID and rate into the file, marks are written at once; stored values
   become active at the next open. */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define OK 0
#define XMTFULL 1
#define MAX_DRIVES 64
#define MAX_LINES 256
#define MAX_REPLIES 1024

typedef struct {
    uint32_t ID;
    uint8_t Len, Msg_Lost, Reserved[2], Data[8];
    uint64_t Timestamp;
} CMSG;

typedef struct {
    uint32_t id[4];                  /* vendor, product, revision, serial */
    unsigned node, kbit, mark;       /* as stored in the file */
    unsigned active_node, active_kbit, pending_node, pending_kbit;
    int config, selected;            /* configuration mode; 0x40..0x43 matched in turn */
    uint32_t bound[6];               /* 0x46..0x4B: vendor, product, revision lo/hi, serial lo/hi */
    int line;
} Drive;

/* the 设定波特率 list, indexed as configure bit timing sends it */
static const unsigned rates[8] = { 1000, 800, 500, 250, 125, 100, 50, 20 };

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int is_open;
static unsigned adapter_kbit;
static char path[4096];
static char *lines[MAX_LINES];
static int nlines;
static Drive drives[MAX_DRIVES];
static int ndrives;
static CMSG replies[MAX_REPLIES];
static int rhead, rtail;

static int load_bus(void)
{
    const char *p = getenv("ECAN_BUS");
    char buf[512];
    FILE *f;
    if (!p || !(f = fopen(p, "r")))
        return 0;
    snprintf(path, sizeof path, "%s", p);
    for (int i = 0; i < nlines; i++)
        free(lines[i]);
    nlines = ndrives = 0;
    while (nlines < MAX_LINES && fgets(buf, sizeof buf, f)) {
        Drive *d = &drives[ndrives];
        char *s = buf + strspn(buf, " \t");
        lines[nlines] = strdup(buf);
        if (*s != '#' && ndrives < MAX_DRIVES &&
            sscanf(s, "%x %x %x %x %u %u %u", &d->id[0], &d->id[1], &d->id[2], &d->id[3],
                   &d->node, &d->kbit, &d->mark) == 7) {
            d->active_node = d->pending_node = d->node;
            d->active_kbit = d->pending_kbit = d->kbit;
            d->config = d->selected = 0;
            memset(d->bound, 0, sizeof d->bound);
            d->line = nlines;
            ndrives++;
        }
        nlines++;
    }
    fclose(f);
    return 1;
}

static void save_bus(void)
{
    FILE *f = fopen(path, "w");
    int j = 0;
    if (!f)
        return;
    for (int i = 0; i < nlines; i++) {
        if (j < ndrives && drives[j].line == i) {
            Drive *d = &drives[j++];
            fprintf(f, "%08X %08X %08X %08X %u %u %u\n", d->id[0], d->id[1], d->id[2], d->id[3],
                    d->node, d->kbit, d->mark);
        } else {
            fputs(lines[i], f);
        }
    }
    fclose(f);
}

static void reply(uint8_t cmd, uint8_t value)
{
    CMSG *m = &replies[rhead];
    if ((rhead + 1) % MAX_REPLIES == rtail)
        return;
    memset(m, 0, sizeof *m);
    m->ID = 0x7E4;
    m->Len = 8;
    m->Data[0] = cmd;
    m->Data[1] = value;
    rhead = (rhead + 1) % MAX_REPLIES;
}

/* One LSS master frame, as drive d hears it. */
static void lss(Drive *d, const uint8_t *f)
{
    uint32_t v = f[1] | f[2] << 8 | f[3] << 16 | (uint32_t)f[4] << 24;
    int k = f[0] - 0x40;
    switch (f[0]) {
    case 0x04:
        d->config = f[1] == 1;
        break;
    case 0x40: case 0x41: case 0x42: case 0x43:
        d->selected = (k == 0 || d->selected == k) && v == d->id[k] ? k + 1 : 0;
        if (d->selected == 4) {
            d->config = 1;
            d->selected = 0;
            reply(0x44, 0);
        }
        break;
    case 0x46: case 0x47: case 0x48: case 0x49: case 0x4A: case 0x4B:
        d->bound[f[0] - 0x46] = v;
        if (f[0] == 0x4B && d->bound[0] == d->id[0] && d->bound[1] == d->id[1] &&
            d->bound[2] <= d->id[2] && d->id[2] <= d->bound[3] &&
            d->bound[4] <= d->id[3] && d->id[3] <= d->bound[5])
            reply(0x4F, 0);
        break;
    case 0x5E:
        if (d->config)
            reply(0x5E, d->active_node);
        break;
    case 0x11:
        if (!d->config)
            break;
        if (f[1] >= 1 && f[1] <= 127) {
            d->pending_node = f[1];
            reply(0x11, 0);
        } else if (f[1] >= 200 && f[1] <= 202) {
            d->mark = f[1];
            save_bus();
            reply(0x11, 0);
        } else {
            reply(0x11, 1);
        }
        break;
    case 0x13:
        if (!d->config)
            break;
        if (f[1] == 0 && f[2] < 8) {
            d->pending_kbit = rates[f[2]];
            reply(0x13, 0);
        } else {
            reply(0x13, 1);
        }
        break;
    case 0x17:
        if (!d->config)
            break;
        d->node = d->pending_node;
        d->kbit = d->pending_kbit;
        save_bus();
        reply(0x17, 0);
        break;
    }
}

unsigned CanOpen(unsigned dev, unsigned mode, unsigned tx_timeout, unsigned rx_timeout,
                 unsigned tx_size, unsigned rx_size, unsigned *com)
{
    int ok;
    (void)mode; (void)tx_timeout; (void)rx_timeout; (void)tx_size; (void)rx_size; (void)com;
    if (dev != 0)
        return XMTFULL;
    pthread_mutex_lock(&lock);
    ok = load_bus();
    is_open = ok;
    adapter_kbit = 0;
    rhead = rtail = 0;
    pthread_mutex_unlock(&lock);
    return ok ? OK : XMTFULL;
}

unsigned CanClose(unsigned dev)
{
    (void)dev;
    pthread_mutex_lock(&lock);
    is_open = 0;
    pthread_mutex_unlock(&lock);
    return OK;
}

unsigned CanIoCtl(unsigned dev, unsigned channel, unsigned cmd, unsigned long long param)
{
    (void)channel; (void)cmd; (void)param;
    return is_open && dev == 0 ? OK : XMTFULL;
}

unsigned CanSetBaudrate(unsigned dev, unsigned channel, unsigned code)
{
    static const unsigned kbit[13] = { 1000, 800, 0, 500, 0, 250, 0, 125, 100, 0, 50, 0, 20 };
    (void)channel;
    if (!is_open || dev != 0 || code > 12 || !kbit[code])
        return XMTFULL;
    adapter_kbit = kbit[code];
    return OK;
}

/* OK when some drive runs at the adapter's rate and so acknowledges the frames. */
unsigned CanSend(unsigned dev, unsigned channel, const CMSG *msgs, unsigned count)
{
    unsigned res = XMTFULL;
    (void)channel;
    pthread_mutex_lock(&lock);
    for (int i = 0; is_open && dev == 0 && i < ndrives; i++)
        if (drives[i].active_kbit == adapter_kbit)
            res = OK;
    for (unsigned n = 0; res == OK && n < count; n++)
        if (msgs[n].ID == 0x7E5 && (msgs[n].Len & 0xF) == 8)
            for (int i = 0; i < ndrives; i++)
                if (drives[i].active_kbit == adapter_kbit)
                    lss(&drives[i], msgs[n].Data);
    pthread_mutex_unlock(&lock);
    return res;
}

/* One queued reply per call. */
unsigned CanReadT(unsigned dev, unsigned channel, CMSG *msg, unsigned *count, void *overlapped)
{
    unsigned res = XMTFULL;
    (void)dev; (void)channel; (void)overlapped;
    pthread_mutex_lock(&lock);
    *count = 0;
    if (is_open && rtail != rhead) {
        *msg = replies[rtail];
        rtail = (rtail + 1) % MAX_REPLIES;
        *count = 1;
        res = OK;
    }
    pthread_mutex_unlock(&lock);
    return res;
}
