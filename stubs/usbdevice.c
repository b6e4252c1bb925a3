/*
 * Stand-in for the USB devices and their Windows DLLs: SiUSBXp.dll (the LR5091/LR5092 USB units
 * and the loggers behind them), CP210xManufacturing.dll and HiUsbB.dll (the 391x units).
 * BrilavelLR5000Comm.dll.config maps those DLL names to this library under Mono.
 *
 * The units, loggers and records come from a plain text device file named by the environment
 * variable BRILAVEL_DEVICE_FILE, read again whenever it changes (a unit that leaves the file is
 * unplugged). Without it, a built-in default is used: one LR5092 unit with a logger and one LR5091
 * unit with a logger. One line per item, "key=value" words, '#' starts a comment:
 *
 *   unit kind=5092 serial=200001 fw=103 sd=1          an LR5091 (kind=5091) or LR5092 unit
 *   logger kind=100 serial=500001 fw=100 battery=3 monitor=25.5,60.1 status=2 lr5021=1,2,3
 *                                                      the logger behind the last unit
 *   record id=1 start=2025-06-01T08:00:00 interval=60 samples=100 values=250,600
 *                                                      a record held by the last logger
 *   stored kind=100 serial=500001 id=1 start=... interval=60 samples=100 values=... collected=...
 *                                                      a record held by the last LR5092 unit
 * Records are listed newest first. A setting slot outside 1 to 16 is refused.
 *   u391x model=3913 serial=123456                     a 391x unit (HiUsbB MakeUSBList)
 *
 * Logger kinds are the numbers of Brilavel.LR5000.Lib.Define (LR5001 = 100 ... LR5049 = 109);
 * 100, 102 and 107 have two channels. The frames, FCS and replies follow the host code: see
 * shared/device-protocol.md. What the host writes is kept and read back.
 */
#include <ctype.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>

#define MAX_UNITS 16
#define MAX_RECORDS 32
#define FRAME_DATA 256          /* data bytes of one binary frame (even) */
#define SB_MAX (60 + 114 * 2)

typedef struct {
    uint8_t id;
    uint32_t start, interval, steps;
    int live;
    uint32_t collectedID, collectedLast, collectedTime;
    int kind, channels;
    int32_t serial;
    int nvalues;
    int16_t values[64];         /* sample codes, cycled over the items of each step */
    uint8_t sb[SB_MAX];
} Record;

typedef struct {
    int kind, channels;
    int32_t serial;
    int16_t fw;
    int64_t clock;              /* offset from the local clock, seconds */
    uint8_t status, battery;
    float monitor[2], lr5021[3];
    uint8_t sb[SB_MAX];
    Record rec[MAX_RECORDS];    /* newest first */
    int nrec;
    uint8_t adjust[128];
} Logger;

typedef struct {
    int present, used;
    int kind;                   /* 5091 or 5092 */
    char serial[32];
    int16_t fw;
    int64_t clock;
    uint8_t comment[42];
    uint32_t baseFlags;
    int32_t idnSerial;
    uint8_t sd;
    uint8_t *slot[17];
    int slotLen[17];
    Record store[MAX_RECORDS];
    int nstore;
    int hasLogger;
    Logger logger;
    /* I/O */
    uint8_t *rx;
    size_t rxLen, rxCap;
    uint8_t in[65536];
    size_t inLen;
    int inFrame, inEsc;
    uint8_t *pending;           /* rest of a binary reply waiting for the host's ACK */
    size_t pendLen, pendOff;
    uint8_t pendA;
} Unit;

typedef struct { int model; int32_t serial; } U391x;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Unit units[MAX_UNITS];
static int nunits;
static U391x u391x[MAX_UNITS];
static int nu391x;
static int loaded;
static struct timespec loadedMtime;
static off_t loadedSize;

static const char *DEFAULT_DEVICES =
    "unit kind=5092 serial=200001 fw=103 sd=1\n"
    "logger kind=100 serial=500001 fw=100 battery=3 monitor=25.5,60.1\n"
    "record id=1 start=2025-06-01T08:00:00 interval=60 samples=30 values=250,600\n"
    "stored kind=100 serial=500001 id=1 start=2025-06-01T08:00:00 interval=60 samples=30 values=250,600\n"
    "unit kind=5091 serial=100001\n"
    "logger kind=104 serial=500002 fw=100 battery=2 monitor=1.234,0\n";

/* ---------- time: seconds from 2000-01-01 00:00:00 on the local wall clock ---------- */

static int64_t days_from_civil(int y, int m, int d)
{
    y -= m <= 2;
    int64_t era = (y >= 0 ? y : y - 399) / 400;
    int64_t yoe = y - era * 400;
    int64_t doy = (153 * (m + (m > 2 ? -3 : 9)) + 2) / 5 + d - 1;
    int64_t doe = yoe * 365 + yoe / 4 - yoe / 100 + doy;
    return era * 146097 + doe - 719468;
}

static int64_t t2000(int y, int mo, int d, int h, int mi, int s)
{
    return (days_from_civil(y, mo, d) - days_from_civil(2000, 1, 1)) * 86400 + h * 3600 + mi * 60 + s;
}

static int64_t local_t2000(void)
{
    time_t now = time(NULL);
    struct tm tm;
    localtime_r(&now, &tm);
    return t2000(tm.tm_year + 1900, tm.tm_mon + 1, tm.tm_mday, tm.tm_hour, tm.tm_min, tm.tm_sec);
}

static uint32_t now_of(int64_t offset) { return (uint32_t)(local_t2000() + offset); }

static uint32_t parse_time(const char *v)
{
    int y, mo, d, h = 0, mi = 0, s = 0;
    if (sscanf(v, "%d-%d-%dT%d:%d:%d", &y, &mo, &d, &h, &mi, &s) >= 3)
        return (uint32_t)t2000(y, mo, d, h, mi, s);
    return (uint32_t)strtoul(v, NULL, 10);
}

/* ---------- little-endian helpers ---------- */

static void put16(uint8_t *p, uint32_t v) { p[0] = v; p[1] = v >> 8; }
static void put32(uint8_t *p, uint32_t v) { p[0] = v; p[1] = v >> 8; p[2] = v >> 16; p[3] = v >> 24; }
static uint32_t get32(const uint8_t *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }
static void putf(uint8_t *p, float f) { uint32_t v; memcpy(&v, &f, 4); put32(p, v); }

/* ---------- device file ---------- */

static const uint32_t INTERVALS[] = {1, 2, 5, 10, 15, 20, 30, 60, 120, 300, 600, 900, 1200, 1800, 3600, 86400};

static int channels_of(int kind) { return kind == 100 || kind == 102 || kind == 107 ? 2 : 1; }
static int sb_len(int channels) { return 60 + 114 * channels; }

static const char *word(const char *line, const char *key)
{
    size_t n = strlen(key);
    for (const char *p = line; (p = strstr(p, key)) != NULL; p += n)
        if ((p == line || isspace((unsigned char)p[-1])) && p[n] == '=')
            return p + n + 1;
    return NULL;
}

static long num(const char *line, const char *key, long def)
{
    const char *v = word(line, key);
    return v ? strtol(v, NULL, 10) : def;
}

static int floats(const char *line, const char *key, float *out, int max)
{
    const char *v = word(line, key);
    int n = 0;
    while (v && n < max) {
        char *end;
        out[n++] = strtof(v, &end);
        if (*end != ',')
            break;
        v = end + 1;
    }
    return n;
}

static void parse_record(const char *line, Record *r, int kind, int32_t serial, const uint8_t *sb, const float *monitor)
{
    memset(r, 0, sizeof *r);
    r->id = (uint8_t)num(line, "id", 1);
    const char *st = word(line, "start");
    r->start = st ? parse_time(st) : (uint32_t)local_t2000();
    r->interval = (uint32_t)num(line, "interval", 1);
    if (r->interval == 0)
        r->interval = 1;
    r->steps = (uint32_t)num(line, "samples", 1);
    r->kind = (int)num(line, "kind", kind);
    r->serial = (int32_t)num(line, "serial", serial);
    r->channels = channels_of(r->kind);
    float v[64];
    int n = floats(line, "values", v, 64);
    for (int i = 0; i < n; i++)
        r->values[i] = (int16_t)v[i];
    r->nvalues = n;
    if (n == 0 && monitor) {
        for (int i = 0; i < r->channels; i++)
            r->values[i] = (int16_t)(monitor[i] + (monitor[i] < 0 ? -0.5f : 0.5f));
        r->nvalues = r->channels;
    }
    if (sb)
        memcpy(r->sb, sb, SB_MAX);
    for (int c = 0; c < 16; c++)
        if (INTERVALS[c] == r->interval)
            r->sb[44] = (uint8_t)c;
    const char *col = word(line, "collected");
    r->collectedTime = col ? parse_time(col) : 0;
}

static Unit *unit_by_serial(const char *serial)
{
    for (int i = 0; i < nunits; i++)
        if (units[i].used && strcmp(units[i].serial, serial) == 0)
            return &units[i];
    return NULL;
}

/* Reads the device file. Units keep their state while they stay in it. */
static void load_devices(void)
{
    const char *path = getenv("BRILAVEL_DEVICE_FILE");
    char *text = NULL;
    if (path && *path) {
        struct stat st;
        if (stat(path, &st) != 0) {
            text = strdup("");
        } else {
            if (loaded && st.st_mtim.tv_sec == loadedMtime.tv_sec &&
                st.st_mtim.tv_nsec == loadedMtime.tv_nsec && st.st_size == loadedSize)
                return;
            loadedMtime = st.st_mtim;
            loadedSize = st.st_size;
            FILE *f = fopen(path, "r");
            text = calloc(1, st.st_size + 1);
            if (f) {
                size_t got = fread(text, 1, st.st_size, f);
                text[got] = 0;
                fclose(f);
            }
        }
    } else {
        if (loaded)
            return;
        text = strdup(DEFAULT_DEVICES);
    }
    loaded = 1;
    for (int i = 0; i < nunits; i++)
        units[i].present = 0;
    nu391x = 0;
    Unit *u = NULL;
    int fresh = 0;
    for (char *line = strtok(text, "\n"); line; line = strtok(NULL, "\n")) {
        char *hash = strchr(line, '#');
        if (hash)
            *hash = 0;
        while (isspace((unsigned char)*line))
            line++;
        if (strncmp(line, "unit", 4) == 0) {
            char serial[32];
            snprintf(serial, sizeof serial, "%ld", num(line, "serial", 100001));
            u = unit_by_serial(serial);
            fresh = u == NULL;
            if (fresh) {
                if (nunits == MAX_UNITS)
                    break;
                u = &units[nunits++];
                memset(u, 0, sizeof *u);
                u->used = 1;
                strcpy(u->serial, serial);
                u->kind = (int)num(line, "kind", 5092);
                u->fw = (int16_t)num(line, "fw", 103);
                u->idnSerial = (int32_t)atol(serial);
                u->sd = (uint8_t)num(line, "sd", 1);
            }
            u->present = 1;
        } else if (strncmp(line, "logger", 6) == 0 && u && fresh) {
            Logger *g = &u->logger;
            u->hasLogger = 1;
            g->kind = (int)num(line, "kind", 100);
            g->channels = channels_of(g->kind);
            g->serial = (int32_t)num(line, "serial", 500001);
            g->fw = (int16_t)num(line, "fw", 100);
            g->battery = (uint8_t)num(line, "battery", 3);
            g->status = (uint8_t)num(line, "status", 2);
            floats(line, "monitor", g->monitor, 2);
            floats(line, "lr5021", g->lr5021, 3);
        } else if (strncmp(line, "record", 6) == 0 && u && fresh && u->hasLogger) {
            Logger *g = &u->logger;
            if (g->nrec < MAX_RECORDS)
                parse_record(line, &g->rec[g->nrec++], g->kind, g->serial, g->sb, g->monitor);
        } else if (strncmp(line, "stored", 6) == 0 && u && fresh) {
            if (u->nstore < MAX_RECORDS)
                parse_record(line, &u->store[u->nstore++], 100, 500001, NULL,
                             u->hasLogger ? u->logger.monitor : NULL);
        } else if (strncmp(line, "u391x", 5) == 0 && nu391x < MAX_UNITS) {
            u391x[nu391x].model = (int)num(line, "model", 3913);
            u391x[nu391x].serial = (int32_t)num(line, "serial", 1);
            nu391x++;
        }
    }
    free(text);
}

static Unit *present_unit(int index)
{
    for (int i = 0; i < nunits; i++)
        if (units[i].present && index-- == 0)
            return &units[i];
    return NULL;
}

static int present_count(void)
{
    int n = 0;
    for (int i = 0; i < nunits; i++)
        n += units[i].present;
    return n;
}

static Unit *by_handle(uint32_t h)
{
    if (h < 0x100 || h >= 0x100 + (uint32_t)nunits || !units[h - 0x100].used)
        return NULL;
    return &units[h - 0x100];
}

/* ---------- frames ---------- */

static uint16_t fcs_update(uint16_t fcs, const uint8_t *p, size_t n)
{
    while (n--) {
        fcs ^= *p++;
        for (int i = 0; i < 8; i++)
            fcs = (fcs & 1) ? (fcs >> 1) ^ 0x8408 : fcs >> 1;
    }
    return fcs;
}

static void rx_put(Unit *u, uint8_t b)
{
    if (u->rxLen == u->rxCap) {
        u->rxCap = u->rxCap ? u->rxCap * 2 : 4096;
        u->rx = realloc(u->rx, u->rxCap);
    }
    u->rx[u->rxLen++] = b;
}

static void rx_esc(Unit *u, uint8_t b)
{
    rx_put(u, b);
    if (b == 0x7D)
        rx_put(u, 0x5D);
}

/* Queues one frame: 7D E0, the escaped payload and FCS (low byte first), 7D E1. */
static void send_frame(Unit *u, const uint8_t *payload, size_t n)
{
    uint16_t fcs = fcs_update(0xFFFF, payload, n) ^ 0xFFFF;
    rx_put(u, 0x7D);
    rx_put(u, 0xE0);
    for (size_t i = 0; i < n; i++)
        rx_esc(u, payload[i]);
    rx_esc(u, fcs & 0xFF);
    rx_esc(u, fcs >> 8);
    rx_put(u, 0x7D);
    rx_put(u, 0xE1);
}

/* A normal response: [A, 03, 80, echo, data...]. */
static void reply(Unit *u, uint8_t a, uint8_t echo, const uint8_t *data, size_t n)
{
    uint8_t f[1024];
    f[0] = a;
    f[1] = 0x03;
    f[2] = 0x80;
    f[3] = echo;
    memcpy(f + 4, data, n);
    send_frame(u, f, n + 4);
}

static void ack(Unit *u, uint8_t a, uint8_t echo)
{
    uint8_t zero = 0;
    reply(u, a, echo, &zero, 1);
}

/* Sends one group of at most 16 binary frames from the pending reply. */
static void send_group(Unit *u)
{
    for (int seq = 0; seq < 16; seq++) {
        size_t left = u->pendLen - u->pendOff;
        size_t n = left < FRAME_DATA ? left : FRAME_DATA;
        int last = n == left;
        uint8_t f[FRAME_DATA + 3];
        f[0] = u->pendA;
        f[1] = 0x03;
        f[2] = (uint8_t)(seq | (last ? 0x40 : 0));
        memcpy(f + 3, u->pending + u->pendOff, n);
        u->pendOff += n;
        send_frame(u, f, n + 3);
        if (last) {
            free(u->pending);
            u->pending = NULL;
            return;
        }
    }
}

/* A binary response; a reply longer than one group waits for the host's ACK between groups. */
static void binary(Unit *u, uint8_t a, const uint8_t *data, size_t n)
{
    free(u->pending);
    u->pending = malloc(n ? n : 1);
    if (n)
        memcpy(u->pending, data, n);
    u->pendLen = n;
    u->pendOff = 0;
    u->pendA = a;
    send_group(u);
}

/* Inspection: [echo, sub, 00], none for sub FF. Memory read: the bytes (addr + i) & FF. */
static void factory(Unit *u, uint8_t a, uint8_t echo, const uint8_t *p, size_t n)
{
    if ((echo & 0xFC) == 0xC0) {
        uint8_t out[2] = {n ? p[0] : 0, 0};
        if (out[0] != 0xFF)
            reply(u, a, echo, out, 2);
        return;
    }
    uint32_t addr = n >= 8 ? get32(p) : 0, len = n >= 8 ? get32(p + 4) : 0;
    if (len > 1 << 20)
        len = 1 << 20;
    uint8_t *buf = malloc(len + 1);
    for (uint32_t i = 0; i < len; i++)
        buf[i] = (uint8_t)(addr + i);
    binary(u, a, buf, len);
    free(buf);
}

/* ---------- records ---------- */

static int items_per_step(const Record *r)
{
    int enabled = 0;
    for (int c = 0; c < r->channels; c++)
        enabled += r->sb[60 + 114 * c] == 0;
    return enabled * (r->sb[42] == 1 ? 4 : 1);
}

static uint32_t steps_of(Record *r, int64_t clock)
{
    if (r->live) {
        uint32_t now = now_of(clock);
        r->steps = now >= r->start ? (now - r->start) / r->interval + 1 : 1;
    }
    return r->steps;
}

static int16_t sample(const Record *r, uint32_t step, int item)
{
    if (r->nvalues == 0)
        return 0;
    return r->values[(step * items_per_step(r) + item) % r->nvalues];
}

/* Samples of the steps whose time lies in [from, to]; returns the bytes written after out. */
static size_t samples(Record *r, int64_t clock, uint32_t from, uint32_t to, uint8_t **out, uint32_t *first, size_t head)
{
    uint32_t steps = steps_of(r, clock);
    int items = items_per_step(r);
    uint32_t s0 = steps, s1 = 0;
    for (uint32_t s = 0; s < steps; s++) {
        uint32_t t = r->start + s * r->interval;
        if (t >= from && t <= to) {
            if (s0 == steps)
                s0 = s;
            s1 = s + 1;
        }
    }
    size_t n = s0 < s1 ? (size_t)(s1 - s0) * items * 2 : 0;
    *out = calloc(1, head + n + 1);
    *first = s0 < s1 ? r->start + s0 * r->interval : 0;
    uint8_t *p = *out + head;
    for (uint32_t s = s0; s < s1; s++)
        for (int i = 0; i < items; i++, p += 2)
            put16(p, (uint16_t)sample(r, s, i));
    return n;
}

static Record *logger_record(Logger *g, uint8_t id)
{
    for (int i = 0; i < g->nrec; i++)
        if (g->rec[i].id == id)
            return &g->rec[i];
    return NULL;
}

/* ---------- logger (A = 0x49, replies 0x48) ---------- */

static void logger_command(Unit *u, Logger *g, uint8_t echo, const uint8_t *p, size_t n)
{
    const uint8_t A = 0x48;
    uint8_t cmd = echo & 0xFC, out[160];
    int sbn = sb_len(g->channels);
    switch (cmd) {
    case 0x00:
        out[0] = (uint8_t)g->kind;
        put32(out + 1, (uint32_t)g->serial);
        put16(out + 5, (uint16_t)g->fw);
        reply(u, A, echo, out, 7);
        break;
    case 0x04:
        reply(u, A, echo, &g->status, 1);
        break;
    case 0x0C:
        reply(u, A, echo, &g->battery, 1);
        break;
    case 0x10:
        if (n >= 4)
            g->clock = (int64_t)get32(p) - local_t2000();
        ack(u, A, echo);
        break;
    case 0x14:
        put32(out, now_of(g->clock));
        reply(u, A, echo, out, 4);
        break;
    case 0x20: {
        /* id, 16 data bytes: the slice of the settings block of that id */
        static const struct { uint8_t id; int off, len; } map[] = {
            {0, 0, 16}, {1, 16, 16}, {2, 32, 10}, {3, 42, 5}, {4, 48, 12}, {6, 0, 6}, {7, 6, 16},
            {8, 22, 16}, {9, 38, 10}, {10, 48, 12}, {11, 60, 16}, {12, 76, 16}, {13, 92, 6}, {14, 98, 16}};
        uint8_t id = n ? p[0] : 0xFF;
        int base = 0;
        if (id >= 22 && id <= 30) {
            id -= 16;
            base = 174;
        } else if (id >= 6 && id <= 14) {
            base = 60;
        }
        for (size_t i = 0; i < sizeof map / sizeof map[0]; i++)
            if (map[i].id == id && n >= 1 + (size_t)map[i].len && base + map[i].off + map[i].len <= SB_MAX)
                memcpy(g->sb + base + map[i].off, p + 1, map[i].len);
        ack(u, A, echo);
        break;
    }
    case 0x24:
        binary(u, A, g->sb, sbn);
        break;
    case 0x30:
    case 0x34:
        putf(out, g->monitor[0]);
        putf(out + 4, g->monitor[1]);
        reply(u, A, echo, out, 8);
        break;
    case 0x40: {
        uint8_t id = g->nrec ? (uint8_t)(g->rec[0].id % 255 + 1) : 1;
        if (g->nrec == MAX_RECORDS)
            g->nrec--;
        memmove(&g->rec[1], &g->rec[0], sizeof(Record) * g->nrec);
        g->nrec++;
        Record *r = &g->rec[0];
        memset(r, 0, sizeof *r);
        r->id = id;
        r->start = now_of(g->clock);
        uint8_t code = g->sb[44];
        r->interval = code < 16 ? INTERVALS[code] : 1;
        r->live = 1;
        r->kind = g->kind;
        r->serial = g->serial;
        r->channels = g->channels;
        memcpy(r->sb, g->sb, SB_MAX);
        /* Samples are the logger's monitor values as codes: value / 10^AD_Exp of each channel. */
        int k = 0;
        for (int c = 0; c < g->channels; c++) {
            if (r->sb[60 + 114 * c] != 0)
                continue;
            double v = g->monitor[c];
            for (int e = (int8_t)r->sb[60 + 114 * c + 3]; e < 0; e++)
                v *= 10;
            for (int e = (int8_t)r->sb[60 + 114 * c + 3]; e > 0; e--)
                v /= 10;
            for (int i = 0; i < (r->sb[42] == 1 ? 4 : 1); i++)
                r->values[k++] = (int16_t)(v + (v < 0 ? -0.5 : 0.5));
        }
        r->nvalues = k;
        g->status = 5;
        ack(u, A, echo);
        break;
    }
    case 0x44:
        if (g->nrec && g->rec[0].live) {
            steps_of(&g->rec[0], g->clock);
            g->rec[0].live = 0;
        }
        g->status = 2;
        ack(u, A, echo);
        break;
    case 0x50: {
        uint8_t bank = n ? p[0] : 0;
        memset(out, 0, 25);
        if (bank < g->nrec) {
            Record *r = &g->rec[bank];
            uint32_t steps = steps_of(r, g->clock);
            out[0] = r->id;
            put32(out + 1, r->start);
            put32(out + 5, r->start);
            put32(out + 9, r->start + r->interval * (steps - 1));
            put32(out + 13, steps);
            put32(out + 17, r->collectedID);
            put32(out + 21, r->collectedLast);
        }
        reply(u, A, echo, out, 25);
        break;
    }
    case 0x54: {
        Record *r = n ? logger_record(g, p[0]) : NULL;
        if (!r) {
            binary(u, A, out, 0);
            break;
        }
        uint8_t buf[18 + SB_MAX] = {0};
        put32(buf, r->start);
        buf[4] = r->id;
        buf[10] = (uint8_t)r->kind;
        memcpy(buf + 18, r->sb, sbn);
        binary(u, A, buf, 18 + sbn);
        break;
    }
    case 0x58: {
        Record *r = n >= 9 ? logger_record(g, p[0]) : NULL;
        if (!r) {
            binary(u, A, out, 0);
            break;
        }
        uint8_t *buf;
        uint32_t first;
        size_t len = samples(r, g->clock, get32(p + 1), get32(p + 5), &buf, &first, 16);
        put32(buf, first);
        binary(u, A, buf, 16 + len);
        free(buf);
        break;
    }
    case 0x5C: {
        Record *r = n >= 9 ? logger_record(g, p[0]) : NULL;
        if (r) {
            r->collectedID = get32(p + 1);
            r->collectedLast = get32(p + 5);
            r->collectedTime = now_of(g->clock);
        }
        ack(u, A, echo);
        break;
    }
    case 0xC0:
    case 0xC4:
        factory(u, A, echo, p, n);
        break;
    case 0xCC:
        break;
    case 0xD4:
        g->nrec = 0;
        g->status = 2;
        ack(u, A, echo);
        break;
    case 0xD8:
        for (int i = 0; i < 3; i++)
            putf(out + 4 * i, g->lr5021[i]);
        reply(u, A, echo, out, 12);
        break;
    case 0xE0:
    case 0xF0:
        if (n && p[0] == 2)
            break;
        ack(u, A, echo);
        break;
    case 0xF4:
        if (n >= 17 && p[0] < 8)
            memcpy(g->adjust + p[0] * 16, p + 1, 16);
        ack(u, A, echo);
        break;
    case 0xFC:
        out[0] = out[1] = 0;
        memcpy(out + 2, g->adjust, 128);
        reply(u, A, echo, out, 130);
        break;
    default: /* 0xD0 reset, 0xE4/0xE8 firmware, 0xF8 adjust value */
        ack(u, A, echo);
        break;
    }
}

/* ---------- LR5092 unit (A = 0x51, replies 0x50) ---------- */

typedef struct {
    uint8_t command, fileKind, kind, recID;
    int32_t serial;
    uint32_t start, first, last, collected;
} ListRecord;

static void put_entry(uint8_t *p, const ListRecord *e, int size)
{
    p[0] = e->command;
    p[1] = e->fileKind;
    p[2] = e->kind;
    p[3] = e->recID;
    put32(p + 4, (uint32_t)e->serial);
    put32(p + 8, e->start);
    put32(p + 12, e->first);
    put32(p + 16, e->last);
    if (size == 24)
        put32(p + 20, e->collected);
}

static int matches(const Record *r, const ListRecord *q)
{
    return r->kind == q->kind && r->serial == q->serial && r->id == q->recID && r->start == q->start;
}

static void unit_list(Unit *u, const ListRecord *q)
{
    int size = q->command == 7 || q->command == 8 ? 24 : 20;
    uint8_t *buf = calloc(MAX_RECORDS + 1, 24);
    size_t n = 0;
    for (int i = 0; i < u->nstore; i++) {
        Record *r = &u->store[i];
        ListRecord e = {q->command, 0, (uint8_t)r->kind, r->id, r->serial, r->start, r->start,
                        r->start + r->interval * (r->steps - 1), r->collectedTime};
        int take = 0, dup = 0;
        switch (q->command) {
        case 1:
            for (int j = 0; j < i; j++)
                dup |= u->store[j].kind == r->kind && u->store[j].serial == r->serial;
            take = !dup;
            break;
        case 2:
            for (int j = 0; j < i; j++)
                dup |= u->store[j].id == r->id && u->store[j].start == r->start &&
                       u->store[j].kind == r->kind && u->store[j].serial == r->serial;
            take = !dup && r->kind == q->kind && r->serial == q->serial;
            break;
        case 3:
        case 7:
            take = matches(r, q);
            break;
        case 5:
        case 8:
            take = 1;
            break;
        }
        if (take) {
            put_entry(buf + n, &e, size);
            n += size;
        }
    }
    binary(u, 0x50, buf, n);
    free(buf);
}

/* The LR10 setting file or the LR11 data file of a stored record. */
static void unit_file(Unit *u, const ListRecord *q)
{
    Record *r = NULL;
    for (int i = 0; i < u->nstore && !r; i++)
        if (matches(&u->store[i], q))
            r = &u->store[i];
    if (!r) {
        binary(u, 0x50, NULL, 0);
        return;
    }
    int items = items_per_step(r), enabled = r->sb[42] == 1 ? items / 4 : items;
    if (q->fileKind == 1) {
        int len = 50 + sb_len(r->channels);
        uint8_t buf[50 + SB_MAX] = {0};
        memcpy(buf, "LR10", 4);
        put16(buf + 4, 100);
        buf[16] = (uint8_t)r->kind;
        put32(buf + 32, r->start);
        buf[36] = r->id;
        buf[37] = (uint8_t)enabled;
        buf[38] = (uint8_t)(items * 2);
        buf[42] = (uint8_t)r->kind;
        buf[44] = (uint8_t)r->channels;
        buf[45] = 4;
        put32(buf + 46, (uint32_t)r->serial);
        memcpy(buf + 50, r->sb, sb_len(r->channels));
        binary(u, 0x50, buf, len);
        return;
    }
    uint8_t *buf;
    uint32_t first;
    size_t n = samples(r, 0, q->first, q->last, &buf, &first, 32);
    memcpy(buf, "LR11", 4);
    put16(buf + 4, 100);
    if (n) {
        put32(buf + 16, first);
        put32(buf + 20, first + r->interval * (uint32_t)(n / 2 / items - 1));
        buf[24] = (uint8_t)enabled;
        buf[25] = (uint8_t)(items * 2);
    }
    binary(u, 0x50, buf, 32 + n);
    free(buf);
}

static void unit_command(Unit *u, uint8_t echo, const uint8_t *p, size_t n)
{
    const uint8_t A = 0x50;
    uint8_t cmd = echo & 0xFC, out[64];
    switch (cmd) {
    case 0x00:
        out[0] = 151;
        put32(out + 1, (uint32_t)u->idnSerial);
        put16(out + 5, (uint16_t)u->fw);
        reply(u, A, echo, out, 7);
        break;
    case 0x08:
        memset(out, 0, 17);
        out[0] = u->sd;
        reply(u, A, echo, out, 17);
        break;
    case 0x0C:
        out[0] = u->hasLogger ? 1 : 0;
        put32(out + 1, u->hasLogger ? (uint32_t)u->logger.serial : 0);
        reply(u, A, echo, out, 5);
        break;
    case 0x10:
        if (n >= 4)
            u->clock = (int64_t)get32(p) - local_t2000();
        ack(u, A, echo);
        break;
    case 0x14:
        put32(out, now_of(u->clock));
        reply(u, A, echo, out, 4);
        break;
    case 0x20:
        memset(u->comment, 0, 42);
        memcpy(u->comment, p, n < 42 ? n : 42);
        ack(u, A, echo);
        break;
    case 0x24:
        reply(u, A, echo, u->comment, 42);
        break;
    case 0x30:
        if (n < 1 || p[0] < 1 || p[0] > 16) {
            out[0] = 1;     /* no such slot: refused */
            reply(u, A, echo, out, 1);
            break;
        }
        free(u->slot[p[0]]);
        u->slot[p[0]] = malloc(n);
        memcpy(u->slot[p[0]], p + 1, n - 1);
        u->slotLen[p[0]] = (int)n - 1;
        ack(u, A, echo);
        break;
    case 0x34: {
        int s = n ? p[0] : 0;
        if (s >= 1 && s <= 16 && u->slot[s])
            reply(u, A, echo, u->slot[s], u->slotLen[s]);
        else
            reply(u, A, echo, NULL, 0);
        break;
    }
    case 0x3C:
        for (int s = 1; s <= 16; s++)
            if (n && (p[0] == 0xFF || p[0] == s)) {
                free(u->slot[s]);
                u->slot[s] = NULL;
            }
        ack(u, A, echo);
        break;
    case 0x40:
    case 0x44: {
        if (n < 20) {
            binary(u, A, NULL, 0);
            break;
        }
        ListRecord q = {p[0], p[1], p[2], p[3], (int32_t)get32(p + 4), get32(p + 8), get32(p + 12),
                        get32(p + 16), 0};
        if (cmd == 0x40)
            unit_list(u, &q);
        else
            unit_file(u, &q);
        break;
    }
    case 0x80:
        if (n >= 8)
            u->baseFlags = get32(p + 4);
        ack(u, A, echo);
        break;
    case 0x84:
        put32(out, u->baseFlags);
        reply(u, A, echo, out, 4);
        break;
    case 0xC0:
    case 0xC4:
        factory(u, A, echo, p, n);
        break;
    case 0xD4:
        u->nstore = 0;
        for (int s = 1; s <= 16; s++) {
            free(u->slot[s]);
            u->slot[s] = NULL;
        }
        ack(u, A, echo);
        break;
    case 0xEC:
        /* The unit takes the new serial number and language, and does not answer. */
        if (n >= 5) {
            u->idnSerial = (int32_t)get32(p);
            u->baseFlags = (u->baseFlags & ~1u) | (p[4] == 1);
        }
        break;
    default: /* 0xD0 reset, 0x70/0x8C IrDA timeout */
        ack(u, A, echo);
        break;
    }
}

/* One frame from the host, FCS checked and removed. */
static void dispatch(Unit *u, const uint8_t *f, size_t n)
{
    if (n >= 3 && (f[0] == 0x48 || f[0] == 0x50) && f[1] == 0x03 && f[2] == 0x50) {
        if (u->pending)
            send_group(u);
        return;
    }
    free(u->pending);
    u->pending = NULL;
    if (n >= 10 && f[0] == 0xFF && f[1] == 0x93) {
        if (u->kind == 5091 && u->hasLogger) {
            uint8_t r[10] = {0xFE, 0x63};
            put32(r + 2, (uint32_t)u->logger.serial);
            memcpy(r + 6, f + 2, 4);
            send_frame(u, r, 10);
        }
        return;
    }
    if (n < 4 || f[1] != 0x13 || f[2] != 0x80)
        return;     /* disconnect and anything unknown get no reply */
    if (f[0] == 0x49 && u->hasLogger)
        logger_command(u, &u->logger, f[3], f + 4, n - 4);
    else if (f[0] == 0x51 && u->kind == 5092)
        unit_command(u, f[3], f + 4, n - 4);
}

/* Splits what the host writes into frames. */
static void host_bytes(Unit *u, const uint8_t *p, size_t n)
{
    for (size_t i = 0; i < n; i++) {
        uint8_t b = p[i];
        if (u->inEsc) {
            u->inEsc = 0;
            if (b == 0xE0) {
                u->inFrame = 1;
                u->inLen = 0;
            } else if (b == 0xE1 && u->inFrame) {
                u->inFrame = 0;
                if (u->inLen >= 2 && fcs_update(0xFFFF, u->in, u->inLen) == 0xF0B8)
                    dispatch(u, u->in, u->inLen - 2);
            } else if (b == 0x5D && u->inFrame && u->inLen < sizeof u->in) {
                u->in[u->inLen++] = 0x7D;
            }
        } else if (b == 0x7D) {
            u->inEsc = 1;
        } else if (u->inFrame && u->inLen < sizeof u->in) {
            u->in[u->inLen++] = b;
        }
    }
}

/* ---------- SiUSBXp.dll ---------- */

int SI_GetNumDevices(int32_t *num)
{
    pthread_mutex_lock(&lock);
    load_devices();
    *num = present_count();
    pthread_mutex_unlock(&lock);
    return 0;
}

int SI_GetProductString(int32_t dev, char *buf, int32_t flags)
{
    pthread_mutex_lock(&lock);
    load_devices();
    Unit *u = present_unit(dev);
    int ret = 0;
    if (!u)
        ret = 0xFF;
    else if (flags == 0)
        snprintf(buf, 256, "%s", u->serial);
    else if (flags == 1)
        snprintf(buf, 256, "LR%d stand-in", u->kind);
    else if (flags == 2)
        snprintf(buf, 256, "usb-standin-%s", u->serial);
    else if (flags == 3)
        snprintf(buf, 256, "108F");
    else if (flags == 4)
        snprintf(buf, 256, "%d", u->kind);
    else
        ret = 0xFF;
    pthread_mutex_unlock(&lock);
    return ret;
}

int SI_Open(uint32_t dev, uint32_t *handle)
{
    pthread_mutex_lock(&lock);
    Unit *u = present_unit((int)dev);
    if (u)
        *handle = 0x100 + (uint32_t)(u - units);
    pthread_mutex_unlock(&lock);
    return u ? 0 : 0xFF;
}

int SI_Close(uint32_t h)
{
    pthread_mutex_lock(&lock);
    Unit *u = by_handle(h);
    if (u) {
        u->rxLen = 0;
        free(u->pending);
        u->pending = NULL;
    }
    pthread_mutex_unlock(&lock);
    return u ? 0 : 1;
}

int SI_Read(uint32_t h, uint8_t *buf, int32_t n, int32_t *got, int32_t ovl)
{
    pthread_mutex_lock(&lock);
    Unit *u = by_handle(h);
    *got = 0;
    if (u) {
        size_t k = u->rxLen < (size_t)n ? u->rxLen : (size_t)n;
        memcpy(buf, u->rx, k);
        memmove(u->rx, u->rx + k, u->rxLen - k);
        u->rxLen -= k;
        *got = (int32_t)k;
    }
    pthread_mutex_unlock(&lock);
    return u ? 0 : 1;
}

int SI_Write(uint32_t h, const uint8_t *buf, int32_t n, int32_t *put, int32_t ovl)
{
    pthread_mutex_lock(&lock);
    Unit *u = by_handle(h);
    *put = 0;
    if (u && u->present) {
        host_bytes(u, buf, (size_t)n);
        *put = n;
    }
    pthread_mutex_unlock(&lock);
    return u ? 0 : 1;
}

int SI_CheckRXQueue(uint32_t h, uint32_t *nbytes, uint32_t *status)
{
    pthread_mutex_lock(&lock);
    Unit *u = by_handle(h);
    *nbytes = u ? (uint32_t)u->rxLen : 0;
    *status = *nbytes ? 2 : 0;
    pthread_mutex_unlock(&lock);
    return u ? 0 : 1;
}

int SI_FlushBuffers(uint32_t h, uint8_t tx, uint8_t rx)
{
    pthread_mutex_lock(&lock);
    Unit *u = by_handle(h);
    if (u && rx)
        u->rxLen = 0;
    pthread_mutex_unlock(&lock);
    return u ? 0 : 1;
}

int SI_SetTimeouts(int32_t rd, int32_t wr) { return 0; }
int SI_SetBaudRate(uint32_t h, int32_t baud) { return 0; }
int SI_SetLineControl(uint32_t h, int32_t lc) { return 0; }
int SI_SetFlowControl(uint32_t h, uint8_t a, uint8_t b, uint8_t c, uint8_t d, uint8_t e, uint8_t f) { return 0; }
int SI_WriteLatch(uint32_t h, uint8_t mask, uint8_t latch) { return 0; }

/* ---------- CP210xManufacturing.dll ---------- */

int CP210x_GetNumDevices(int32_t *num) { return SI_GetNumDevices(num); }
int CP210x_Open(uint32_t dev, uint32_t *handle) { *handle = 0x100 + dev; return 0; }
int CP210x_Close(uint32_t h) { return 0; }
int CP210x_Reset(uint32_t h) { return 0; }

/* ---------- HiUsbB.dll: the 391x units ---------- */

void InitUSBDll(int32_t fWUtil) {}
void EndUSBDll(void) {}

/* Fills 272-byte records (path[260], useFlag, vendor, product, serial) for the units of a model. */
int MakeUSBList(int16_t model, int32_t sn, uint8_t *list)
{
    pthread_mutex_lock(&lock);
    load_devices();
    int n = 0;
    for (int i = 0; i < nu391x; i++) {
        if (u391x[i].model != model)
            continue;
        uint8_t *r = list + 272 * n++;
        memset(r, 0, 272);
        snprintf((char *)r, 260, "usb-standin-%d-%d", model, (int)u391x[i].serial);
        put32(r + 260, 1);
        put16(r + 264, 0x108F);
        put16(r + 266, (uint16_t)model);
        put32(r + 268, (uint32_t)u391x[i].serial);
    }
    pthread_mutex_unlock(&lock);
    return n;
}
