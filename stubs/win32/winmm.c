/* A stand-in for Windows' winmm.dll under Mono (built as libwinmm.so beside AldaRix.exe): MCI as a
 * device that makes no sound and draws no picture. Each alias keeps its state (open, playing,
 * paused, stopped), a position in milliseconds that moves with the clock while it plays, and a
 * length (and, for video, a frame size) read from the file's header: WAV, AVI, MP4/MOV, MP3 and
 * MIDI. A command with "notify" gets MM_MCINOTIFY posted to the callback window (the X11
 * ClientMessage path of x11post.h) when the play ends, is cut short or is superseded. */
#include "common.h"
#include "x11post.h"
#include <time.h>
#include <unistd.h>

#define MM_MCINOTIFY 0x3B9
#define NOTIFY_SUCCESSFUL 1
#define NOTIFY_SUPERSEDED 2
#define NOTIFY_ABORTED 4
/* MCI error numbers (mmsystem.h) */
#define MCIERR_UNRECOGNIZED_KEYWORD 259
#define MCIERR_UNRECOGNIZED_COMMAND 261
#define MCIERR_INVALID_DEVICE_NAME 263
#define MCIERR_CANNOT_LOAD_DRIVER 266
#define MCIERR_PARAM_OVERFLOW 268
#define MCIERR_BAD_INTEGER 270
#define MCIERR_MISSING_PARAMETER 273
#define MCIERR_UNSUPPORTED_FUNCTION 274
#define MCIERR_FILE_NOT_FOUND 275
#define MCIERR_OUTOFRANGE 282
#define MCIERR_DUPLICATE_ALIAS 289
#define MCIERR_BAD_TIME_FORMAT 293
#define MCIERR_NO_CLOSING_QUOTE 294
#define MCIERR_INVALID_FILE 296

enum { K_WAVE = 1, K_SEQ, K_MPEG, K_AVI };
enum { M_STOPPED, M_PLAYING, M_PAUSED };

typedef struct dev {
    uint32_t id;
    char alias[256];
    int kind, mode;
    uint64_t len, pos, to, t0;     /* pos is the position at clock t0 (ms) while playing */
    int w, h, put, dx, dy, dw, dh; /* frame size; destination set by "put" */
    uintptr_t notify, win;          /* window waiting for MM_MCINOTIFY; "window handle" */
    int gen;
    struct dev *next;
} dev;

static dev *g_devs;
static uint32_t g_next_id = 1;
static pthread_mutex_t g_lk = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t g_cv;

__attribute__((constructor)) static void mm_init(void)
{
    pthread_condattr_t a;
    pthread_condattr_init(&a);
    pthread_condattr_setclock(&a, CLOCK_MONOTONIC);
    pthread_cond_init(&g_cv, &a);
}

static uint64_t now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (uint64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

/* ------------------------------------------------------------ reading the file's header */
static uint32_t le32(const unsigned char *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }
static uint32_t be32(const unsigned char *p) { return (uint32_t)p[0] << 24 | p[1] << 16 | p[2] << 8 | p[3]; }
static uint64_t be64(const unsigned char *p) { return (uint64_t)be32(p) << 32 | be32(p + 4); }

/* WAV: the data chunk's size over the fmt chunk's bytes per second. */
static int read_wav(const unsigned char *b, size_t n, uint64_t *len)
{
    if (n < 12 || memcmp(b, "RIFF", 4) || memcmp(b + 8, "WAVE", 4)) return 0;
    uint32_t rate = 0;
    for (size_t o = 12; o + 8 <= n;) {
        uint32_t sz = le32(b + o + 4);
        if (!memcmp(b + o, "fmt ", 4) && o + 16 <= n) rate = le32(b + o + 16);
        if (!memcmp(b + o, "data", 4)) {
            if (!rate) return 0;
            *len = (uint64_t)sz * 1000 / rate;
            return 1;
        }
        o += 8 + (uint64_t)sz + (sz & 1);
    }
    return 0;
}

/* AVI: frames times microseconds per frame, and the frame size, from the main header "avih". */
static int read_avi(const unsigned char *b, size_t n, uint64_t *len, int *w, int *h)
{
    if (n < 12 || memcmp(b, "RIFF", 4) || memcmp(b + 8, "AVI ", 4)) return 0;
    for (size_t o = 12; o + 48 <= n; o++)
        if (!memcmp(b + o, "avih", 4)) {
            const unsigned char *a = b + o + 8;
            *len = (uint64_t)le32(a) * le32(a + 16) / 1000;
            *w = (int)le32(a + 32); *h = (int)le32(a + 36);
            return 1;
        }
    return 0;
}

/* MP4/MOV: the movie header's duration over its time scale; the first track header with a size. */
static void mp4_walk(const unsigned char *b, size_t s, size_t e, uint64_t *len, int *w, int *h, int *ok)
{
    while (s + 8 <= e) {
        uint64_t sz = be32(b + s);
        size_t hd = 8;
        if (sz == 1 && s + 16 <= e) { sz = be64(b + s + 8); hd = 16; }
        else if (sz == 0) sz = e - s;
        if (sz < hd || s + sz > e) return;
        const unsigned char *t = b + s + 4, *d = b + s + hd;
        if (!memcmp(t, "moov", 4) || !memcmp(t, "trak", 4)) mp4_walk(b, s + hd, s + sz, len, w, h, ok);
        else if (!memcmp(t, "mvhd", 4) && sz >= hd + 32) {
            uint32_t scale = d[0] == 1 ? be32(d + 20) : be32(d + 12);
            uint64_t dur = d[0] == 1 ? be64(d + 24) : be32(d + 16);
            if (scale) { *len = dur * 1000 / scale; *ok = 1; }
        } else if (!memcmp(t, "tkhd", 4) && sz >= hd + 84 && !*w) {
            *w = (int)(be32(b + s + sz - 8) >> 16); *h = (int)(be32(b + s + sz - 4) >> 16);
        }
        s += sz;
    }
}
static int read_mp4(FILE *f, const unsigned char *b, size_t n, uint64_t *len, int *w, int *h)
{
    static const char *top[] = {"ftyp", "moov", "mdat", "wide", "free", "skip"};
    int ok = 0, known = 0;
    for (int i = 0; i < 6; i++) if (n >= 8 && !memcmp(b + 4, top[i], 4)) known = 1;
    if (!known) return 0;
    /* the top-level boxes are read from the file, since "moov" often comes after the media data */
    unsigned char hd[16];
    for (uint64_t o = 0; !ok && fseeko(f, (off_t)o, SEEK_SET) == 0 && fread(hd, 1, 16, f) >= 8;) {
        uint64_t sz = be32(hd);
        if (sz == 1) sz = be64(hd + 8);
        if (sz < 8) break;
        if (!memcmp(hd + 4, "moov", 4) && sz < (64u << 20)) {
            unsigned char *m = malloc(sz);
            if (m && fseeko(f, (off_t)o, SEEK_SET) == 0 && fread(m, 1, sz, f) == sz) mp4_walk(m, 0, sz, len, w, h, &ok);
            free(m);
        }
        o += sz;
    }
    return ok;
}

/* MP3: the file's size after any ID3v2 tag over the first frame's bit rate (constant rate). */
static int read_mp3(const unsigned char *b, size_t n, uint64_t fsize, uint64_t *len)
{
    static const int r1[16] = {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320, 0};
    static const int r2[16] = {0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160, 0};
    size_t o = 0;
    if (n >= 10 && !memcmp(b, "ID3", 3)) o = 10 + ((b[6] & 127) << 21 | (b[7] & 127) << 14 | (b[8] & 127) << 7 | (b[9] & 127));
    for (; o + 4 <= n; o++)
        if (b[o] == 0xFF && (b[o + 1] & 0xE6) == 0xE2) {   /* frame sync, layer III */
            int kbps = ((b[o + 1] >> 3) & 3) == 3 ? r1[b[o + 2] >> 4] : r2[b[o + 2] >> 4];
            if (!kbps) continue;
            *len = (fsize - o) * 8 / kbps;
            return 1;
        }
    return 0;
}

/* MIDI: the last event's tick, through the tempo changes of all tracks. */
static uint32_t vlq(const unsigned char *b, size_t e, size_t *o)
{
    uint32_t v = 0;
    while (*o < e) { unsigned char c = b[(*o)++]; v = v << 7 | (c & 127); if (!(c & 128)) break; }
    return v;
}
static int read_midi(const unsigned char *b, size_t n, uint64_t *len)
{
    if (n < 14 || memcmp(b, "MThd", 4)) return 0;
    unsigned div = b[12] << 8 | b[13];
    uint64_t ticks[256], last = 0;
    uint32_t tempo[256];
    int nt = 0;
    for (size_t o = 8 + be32(b + 4); o + 8 <= n;) {
        size_t e = o + 8 + be32(b + o + 4);
        if (e > n) e = n;
        if (memcmp(b + o, "MTrk", 4)) { o = e; continue; }
        uint64_t t = 0;
        unsigned char run = 0;
        for (size_t p = o + 8; p < e;) {
            t += vlq(b, e, &p);
            if (p >= e) break;
            unsigned char st = b[p];
            if (st & 128) p++; else st = run;
            if (st == 0xFF && p < e) {
                unsigned char ty = b[p++];
                uint32_t l = vlq(b, e, &p);
                if (ty == 0x51 && l == 3 && p + 3 <= e && nt < 256) { ticks[nt] = t; tempo[nt++] = b[p] << 16 | b[p + 1] << 8 | b[p + 2]; }
                p += l;
            } else if (st == 0xF0 || st == 0xF7) p += vlq(b, e, &p);
            else if (st & 128) { run = st; p += ((st & 0xE0) == 0xC0) ? 1 : 2; }
            else break;
        }
        if (t > last) last = t;
        o = e;
    }
    if (div & 0x8000) { *len = last * 1000 / ((256 - (div >> 8)) * (div & 255) ?: 1); return 1; }
    if (!div) return 0;
    for (int i = 1; i < nt; i++) for (int j = i; j > 0 && ticks[j] < ticks[j - 1]; j--) {   /* by tick */
        uint64_t a = ticks[j]; ticks[j] = ticks[j - 1]; ticks[j - 1] = a;
        uint32_t c = tempo[j]; tempo[j] = tempo[j - 1]; tempo[j - 1] = c;
    }
    uint64_t us = 0, at = 0;
    uint32_t cur = 500000;
    for (int i = 0; i < nt && ticks[i] < last; i++) { us += (ticks[i] - at) * cur / div; at = ticks[i]; cur = tempo[i]; }
    us += (last - at) * cur / div;
    *len = us / 1000;
    return 1;
}

/* What the device type can read of the file: 0 on success or an MCI error. */
static uint32_t read_media(const char *path, int kind, dev *d)
{
    FILE *f = fopen(path, "rb");
    if (!f) return MCIERR_FILE_NOT_FOUND;
    static unsigned char b[1 << 20];
    size_t n = fread(b, 1, sizeof b, f);
    fseeko(f, 0, SEEK_END);
    uint64_t fsize = (uint64_t)ftello(f);
    int ok = 0;
    if (kind == K_WAVE) ok = read_wav(b, n, &d->len);
    else if (kind == K_SEQ) ok = read_midi(b, n, &d->len);
    else if (kind == K_AVI) ok = read_avi(b, n, &d->len, &d->w, &d->h);
    else ok = read_wav(b, n, &d->len) || read_avi(b, n, &d->len, &d->w, &d->h) || read_mp4(f, b, n, &d->len, &d->w, &d->h)
              || read_midi(b, n, &d->len) || read_mp3(b, n, fsize, &d->len);
    fclose(f);
    return ok ? 0 : MCIERR_INVALID_FILE;
}

/* ------------------------------------------------------------ the devices */
static dev *find(const char *alias)
{
    for (dev *d = g_devs; d; d = d->next) if (u8_caseeq(d->alias, alias)) return d;
    return NULL;
}
static dev *find_id(uint32_t id)
{
    for (dev *d = g_devs; d; d = d->next) if (d->id == id) return d;
    return NULL;
}
static uint64_t cur_pos(dev *d)
{
    if (d->mode != M_PLAYING) return d->pos;
    uint64_t p = d->pos + (now_ms() - d->t0);
    return p < d->to ? p : d->to;
}
static void notify(dev *d, uintptr_t code)
{
    if (!d->notify) return;
    post_msg(d->notify, MM_MCINOTIFY, code, d->id);
    d->notify = 0;
}
/* A play that has reached its end stops there and tells the window waiting for it. */
static void tick(dev *d)
{
    if (d->mode == M_PLAYING && cur_pos(d) >= d->to) {
        d->pos = d->to; d->mode = M_STOPPED;
        notify(d, NOTIFY_SUCCESSFUL);
    }
}
/* Posts the success notification when the play ends, though no command comes in meanwhile. */
static void *watch(void *arg)
{
    uint32_t id = (uint32_t)(uintptr_t)arg;
    pthread_mutex_lock(&g_lk);
    dev *d = find_id(id);
    int gen = d ? d->gen : 0;
    while ((d = find_id(id)) && d->gen == gen && d->notify) {
        tick(d);
        if (!d->notify) break;
        struct timespec ts;
        clock_gettime(CLOCK_MONOTONIC, &ts);
        uint64_t due = (uint64_t)ts.tv_sec * 1000 + ts.tv_nsec / 1000000
                       + (d->mode == M_PLAYING ? d->to - cur_pos(d) : 1000);
        ts.tv_sec = due / 1000; ts.tv_nsec = (long)(due % 1000) * 1000000;
        pthread_cond_timedwait(&g_cv, &g_lk, &ts);
    }
    pthread_mutex_unlock(&g_lk);
    return NULL;
}
/* The window now waiting for this device's notification (or none). */
static void set_notify(dev *d, int want, uintptr_t cb)
{
    notify(d, want ? NOTIFY_SUPERSEDED : NOTIFY_ABORTED);
    d->gen++;
    pthread_cond_broadcast(&g_cv);
    if (!want || !cb) return;
    d->notify = cb;
    pthread_t th;
    pthread_attr_t a;
    pthread_attr_init(&a);
    pthread_attr_setdetachstate(&a, PTHREAD_CREATE_DETACHED);
    if (pthread_create(&th, &a, watch, (void *)(uintptr_t)d->id) != 0) d->notify = 0;
    pthread_attr_destroy(&a);
}

/* ------------------------------------------------------------ the command string */
#define MAXTOK 24
static int split(char *s, char **tok)
{
    int n = 0;
    while (*s && n < MAXTOK) {
        while (*s == ' ' || *s == '\t') s++;
        if (!*s) break;
        if (*s == '"') {
            tok[n++] = ++s;
            while (*s && *s != '"') s++;
            if (!*s) return -1;
            *s++ = 0;
        } else {
            tok[n++] = s;
            while (*s && *s != ' ' && *s != '\t') s++;
            if (*s) *s++ = 0;
        }
    }
    return n;
}
static int is(const char *a, const char *b) { return a && !strcasecmp(a, b); }
static int num(const char *s, uint64_t *v)
{
    char *e;
    if (!s || !*s) return 0;
    *v = strtoull(s, &e, 10);
    return !*e;
}
static uint32_t reply(WCHAR *ret, uint32_t len, const char *s)
{
    if (!ret) return 0;
    if (strlen(s) + 1 > len) return MCIERR_PARAM_OVERFLOW;
    utf8_to_w(s, ret, len);
    return 0;
}

static uint32_t cmd_open(char **t, int n)
{
    const char *alias = NULL, *type = NULL;
    if (n < 2) return MCIERR_MISSING_PARAMETER;
    for (int i = 2; i < n; i++) {
        if (is(t[i], "type") && i + 1 < n) type = t[++i];
        else if (is(t[i], "alias") && i + 1 < n) alias = t[++i];
        else if (!is(t[i], "wait") && !is(t[i], "shareable") && !is(t[i], "notify")) return MCIERR_UNRECOGNIZED_KEYWORD;
    }
    int kind;
    const char *dot = strrchr(t[1], '.');
    if (!type) type = dot && (is(dot, ".wav")) ? "waveaudio" : dot && (is(dot, ".mid") || is(dot, ".midi") || is(dot, ".rmi")) ? "sequencer" : "mpegvideo";
    if (is(type, "waveaudio")) kind = K_WAVE;
    else if (is(type, "sequencer")) kind = K_SEQ;
    else if (is(type, "mpegvideo")) kind = K_MPEG;
    else if (is(type, "avivideo")) kind = K_AVI;
    else return MCIERR_CANNOT_LOAD_DRIVER;
    if (!alias) alias = t[1];
    if (find(alias) || strlen(alias) >= sizeof g_devs->alias) return MCIERR_DUPLICATE_ALIAS;
    WCHAR *wp = utf8_to_w_alloc(t[1]);
    char *path = w_path(wp);
    free(wp);
    dev *d = calloc(1, sizeof *d);
    d->kind = kind;
    uint32_t r = read_media(path, kind, d);
    free(path);
    if (r) { free(d); return r; }
    strcpy(d->alias, alias);
    d->id = g_next_id++;
    d->to = d->len;
    d->next = g_devs; g_devs = d;
    return 0;
}

static uint32_t cmd_play(dev *d, char **t, int n, uintptr_t cb)
{
    uint64_t from = cur_pos(d), to = d->len;
    int want = 0, wait = 0;
    for (int i = 2; i < n; i++) {
        if (is(t[i], "from") && i + 1 < n) { if (!num(t[++i], &from)) return MCIERR_BAD_INTEGER; }
        else if (is(t[i], "to") && i + 1 < n) { if (!num(t[++i], &to)) return MCIERR_BAD_INTEGER; }
        else if (is(t[i], "notify")) want = 1;
        else if (is(t[i], "wait")) wait = 1;
        else if (!is(t[i], "fullscreen") && !is(t[i], "window")) return MCIERR_UNRECOGNIZED_KEYWORD;
    }
    if (from > d->len || to > d->len || to < from) return MCIERR_OUTOFRANGE;
    set_notify(d, want, cb);
    d->pos = from; d->to = to; d->t0 = now_ms(); d->mode = M_PLAYING;
    if (wait) {
        uint32_t id = d->id;
        while ((d = find_id(id)) && d->mode == M_PLAYING) {
            uint64_t left = d->to - cur_pos(d);
            pthread_mutex_unlock(&g_lk);
            usleep((useconds_t)(left < 50 ? left + 1 : 50) * 1000);
            pthread_mutex_lock(&g_lk);
            if ((d = find_id(id))) tick(d);
        }
    }
    return 0;
}

static uint32_t cmd_status(dev *d, char **t, int n, WCHAR *ret, uint32_t len)
{
    char b[64];
    if (n < 3) return MCIERR_MISSING_PARAMETER;
    if (is(t[2], "length")) snprintf(b, sizeof b, "%llu", (unsigned long long)d->len);
    else if (is(t[2], "position")) snprintf(b, sizeof b, "%llu", (unsigned long long)cur_pos(d));
    else if (is(t[2], "mode")) strcpy(b, d->mode == M_PLAYING ? "playing" : d->mode == M_PAUSED ? "paused" : "stopped");
    else if (is(t[2], "ready")) strcpy(b, "true");
    else if (is(t[2], "time") && n > 3 && is(t[3], "format")) strcpy(b, "milliseconds");
    else return MCIERR_UNRECOGNIZED_KEYWORD;
    return reply(ret, len, b);
}

static uint32_t run(char **t, int n, WCHAR *ret, uint32_t len, uintptr_t cb)
{
    if (n < 1) return MCIERR_UNRECOGNIZED_COMMAND;
    if (ret && len) ret[0] = 0;
    const char *v = t[0];
    if (is(v, "open")) return cmd_open(t, n);
    if (n < 2) return MCIERR_MISSING_PARAMETER;
    if (is(v, "close") && is(t[1], "all")) {
        while (g_devs) { dev *d = g_devs; g_devs = d->next; set_notify(d, 0, 0); free(d); }
        return 0;
    }
    dev *d = find(t[1]);
    if (!d) return MCIERR_INVALID_DEVICE_NAME;
    tick(d);
    int video = d->kind >= K_MPEG, want = 0;
    for (int i = 2; i < n; i++) if (is(t[i], "notify")) want = 1;
    if (is(v, "close")) {
        set_notify(d, 0, 0);
        for (dev **p = &g_devs; *p; p = &(*p)->next) if (*p == d) { *p = d->next; break; }
        free(d);
        return 0;
    }
    if (is(v, "play")) return cmd_play(d, t, n, cb);
    if (is(v, "status")) return cmd_status(d, t, n, ret, len);
    if (is(v, "pause")) {
        if (d->mode == M_PLAYING) { d->pos = cur_pos(d); d->mode = M_PAUSED; }
        return 0;
    }
    if (is(v, "resume")) {
        if (d->mode == M_PAUSED) { d->t0 = now_ms(); d->mode = M_PLAYING; pthread_cond_broadcast(&g_cv); }
        return 0;
    }
    if (is(v, "stop")) {
        set_notify(d, want, cb);
        d->pos = cur_pos(d); d->mode = M_STOPPED;
        return 0;
    }
    if (is(v, "seek")) {
        uint64_t to = 0;
        if (n < 4 || !is(t[2], "to")) return MCIERR_MISSING_PARAMETER;
        if (is(t[3], "end")) to = d->len;
        else if (!is(t[3], "start") && !num(t[3], &to)) return MCIERR_BAD_INTEGER;
        if (to > d->len) return MCIERR_OUTOFRANGE;
        set_notify(d, want, cb);
        d->pos = to; d->to = d->len; d->mode = M_STOPPED;
        return 0;
    }
    if (is(v, "set")) {
        for (int i = 2; i < n; i++) {
            if (is(t[i], "time") && i + 2 < n && is(t[i + 1], "format")) {
                if (!is(t[i + 2], "milliseconds") && !is(t[i + 2], "ms")) return MCIERR_BAD_TIME_FORMAT;
                i += 2;
            } else if (is(t[i], "seek") && i + 2 < n && is(t[i + 1], "exactly") && video) i += 2;
            else if ((is(t[i], "audio") || is(t[i], "video")) && i + 1 < n) i += is(t[i + 1], "all") ? 2 : 1;
            else if (!is(t[i], "wait") && !is(t[i], "notify")) return MCIERR_UNRECOGNIZED_KEYWORD;
        }
        return 0;
    }
    if (!video) {
        if (is(v, "setaudio") || is(v, "window") || is(v, "put") || is(v, "where") || is(v, "update")) return MCIERR_UNSUPPORTED_FUNCTION;
        return MCIERR_UNRECOGNIZED_COMMAND;
    }
    if (is(v, "setaudio")) return 0;
    if (is(v, "window")) {
        uint64_t h;
        if (n >= 4 && is(t[2], "handle")) { if (is(t[3], "default")) h = 0; else if (!num(t[3], &h)) return MCIERR_BAD_INTEGER; d->win = (uintptr_t)h; }
        return 0;
    }
    if (is(v, "put")) {
        uint64_t r[4];
        if (n >= 8 && is(t[2], "destination") && is(t[3], "at")) {
            for (int i = 0; i < 4; i++) if (!num(t[4 + i], &r[i])) return MCIERR_BAD_INTEGER;
            d->put = 1; d->dx = (int)r[0]; d->dy = (int)r[1]; d->dw = (int)r[2]; d->dh = (int)r[3];
        }
        return 0;
    }
    if (is(v, "where")) {
        char b[64];
        if (d->w <= 0 || d->h <= 0) return MCIERR_UNSUPPORTED_FUNCTION;   /* no picture in the file */
        if (n >= 3 && is(t[2], "destination") && d->put) snprintf(b, sizeof b, "%d %d %d %d", d->dx, d->dy, d->dw, d->dh);
        else snprintf(b, sizeof b, "0 0 %d %d", d->w, d->h);
        return reply(ret, len, b);
    }
    if (is(v, "update")) return 0;   /* draws nothing */
    return MCIERR_UNRECOGNIZED_COMMAND;
}

EXPORT uint32_t mciSendStringW(const WCHAR *cmd, WCHAR *ret, uint32_t len, uintptr_t cb)
{
    char *s = w_to_utf8(cmd), *tok[MAXTOK];
    if (!s) return MCIERR_UNRECOGNIZED_COMMAND;
    pthread_mutex_lock(&g_lk);
    int n = split(s, tok);
    uint32_t r = n < 0 ? MCIERR_NO_CLOSING_QUOTE : run(tok, n, ret, len, cb);
    pthread_mutex_unlock(&g_lk);
    free(s);
    return r;
}

EXPORT uint32_t mciGetDeviceIDW(const WCHAR *name)
{
    char *s = w_to_utf8(name);
    if (!s) return 0;
    pthread_mutex_lock(&g_lk);
    dev *d = find(s);
    uint32_t id = d ? d->id : is(s, "all") ? 0xFFFFFFFFu : 0;
    pthread_mutex_unlock(&g_lk);
    free(s);
    return id;
}
