/* A stand-in for Windows' user32.dll under Mono (built as libuser32.so beside AldaRix.exe).
 * Real work: PostMessage/SendMessage reach a Mono window as an X11 ClientMessage (x11post.h);
 * SetTimer posts WM_TIMER from a thread until KillTimer or the window's end; one monitor of the X screen's size
 * (EnumDisplayDevices, EnumDisplaySettings, MonitorFromPoint, GetMonitorInfo, GetSystemMetrics,
 * SystemParametersInfo work area); window rectangles, pointer position and modifier keys from
 * X; the foreground window (the X focus; a shown one raised and activated), window titles and processes,
 * and win-event hooks called when the focus or its title changes. Everything else answers plainly and
 * changes nothing. */
#include "common.h"
#include "x11post.h"
#include <time.h>
#include <unistd.h>

typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct { int32_t x, y; } POINT;

/* ---------------------------------------------------------------- messages */
#define WM_TIMER 0x113
#define EM_SETCUEBANNER 0x1501

EXPORT BOOL PostMessageW(uintptr_t hwnd, uint32_t msg, uintptr_t wp, uintptr_t lp)
{
    /* lParam of EM_SETCUEBANNER is a string that is gone once the call returns: not posted */
    if (msg == EM_SETCUEBANNER) return TRUE;
    return post_msg(hwnd, msg, wp, lp);
}
/* Sent messages are posted: the caller gets 0 back at once. */
EXPORT intptr_t SendMessageW(uintptr_t hwnd, uint32_t msg, uintptr_t wp, uintptr_t lp)
{
    if (msg != EM_SETCUEBANNER) post_msg(hwnd, msg, wp, lp);
    return 0;
}

/* The same name gives the same message (0xC000-0xFFFF) in every process, as on Windows. */
EXPORT uint32_t RegisterWindowMessageW(const WCHAR *name)
{
    if (!name || !*name) { SET_ERR(ERROR_INVALID_PARAMETER); return 0; }
    uint32_t h = 2166136261u;
    for (; *name; name++) h = (h ^ fold(*name)) * 16777619u;
    return 0xC000 + h % 0x3FFF;
}

/* ---------------------------------------------------------------- timers */
typedef struct tmr {
    uintptr_t hwnd, id;
    uint32_t ms;
    int stop, gen;
    pthread_t th;
    struct tmr *next;
} tmr;
static tmr *g_timers;
static pthread_mutex_t g_tlk = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t g_tcv;

__attribute__((constructor)) static void u32_init(void)
{
    pthread_condattr_t a;
    pthread_condattr_init(&a);
    pthread_condattr_setclock(&a, CLOCK_MONOTONIC);
    pthread_cond_init(&g_tcv, &a);
}

static uint64_t mono_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (uint64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

/* A window's timers end when the window is destroyed, as on Windows: SetTimer watches the window
 * for its DestroyNotify on the stand-in's connection, and each tick reads what came (under g_tlk). */
static void end_destroyed_timers(void)
{
    Display *d = post_dpy();
    XEvent ev;
    if (!d) return;
    XSync(d, False);
    while (XPending(d)) {
        XNextEvent(d, &ev);
        if (ev.type != DestroyNotify) continue;
        for (tmr **pt = &g_timers, *t; (t = *pt); )
            if (t->hwnd == (uintptr_t)ev.xdestroywindow.window) { *pt = t->next; t->stop = 1; }
            else pt = &t->next;
    }
}

static void *timer_thread(void *arg)
{
    tmr *t = arg;
    pthread_mutex_lock(&g_tlk);
    int gen = t->gen;
    uint64_t due = mono_ms() + t->ms;
    while (!t->stop) {
        if (t->gen != gen) { gen = t->gen; due = mono_ms() + t->ms; }
        uint64_t now = mono_ms();
        if (now < due) {
            struct timespec ts = { (time_t)(due / 1000), (long)(due % 1000) * 1000000 };
            pthread_cond_timedwait(&g_tcv, &g_tlk, &ts);
            continue;
        }
        if (t->hwnd) end_destroyed_timers();
        if (t->stop) break;
        uintptr_t h = t->hwnd, id = t->id;
        pthread_mutex_unlock(&g_tlk);
        post_msg(h, WM_TIMER, id, 0);
        pthread_mutex_lock(&g_tlk);
        due += t->ms;
        if (due < mono_ms()) due = mono_ms() + t->ms;
    }
    pthread_mutex_unlock(&g_tlk);
    free(t);
    return NULL;
}

EXPORT uintptr_t SetTimer(uintptr_t hwnd, uintptr_t id, uint32_t ms, void *proc)
{
    (void)proc;
    static uintptr_t next_id = 0x7000;
    if (ms < 10) ms = 10;
    if (ms > 0x7FFFFFFF) ms = 0x7FFFFFFF;
    pthread_mutex_lock(&g_tlk);
    if (!hwnd) id = ++next_id;
    for (tmr *t = g_timers; t; t = t->next) if (t->hwnd == hwnd && t->id == id) {
        t->ms = ms; t->gen++;
        pthread_cond_broadcast(&g_tcv);
        pthread_mutex_unlock(&g_tlk);
        return id ? id : 1;
    }
    tmr *t = calloc(1, sizeof *t);
    t->hwnd = hwnd; t->id = id; t->ms = ms;
    if (hwnd && post_dpy()) XSelectInput(post_dpy(), (Window)hwnd, StructureNotifyMask);
    pthread_attr_t a;
    pthread_attr_init(&a);
    pthread_attr_setdetachstate(&a, PTHREAD_CREATE_DETACHED);
    if (pthread_create(&t->th, &a, timer_thread, t) != 0) { pthread_mutex_unlock(&g_tlk); free(t); return 0; }
    pthread_attr_destroy(&a);
    t->next = g_timers; g_timers = t;
    pthread_mutex_unlock(&g_tlk);
    return id ? id : 1;
}
EXPORT BOOL KillTimer(uintptr_t hwnd, uintptr_t id)
{
    pthread_mutex_lock(&g_tlk);
    tmr **pt = &g_timers, *t;
    while ((t = *pt) && !(t->hwnd == hwnd && t->id == id)) pt = &t->next;
    if (t) { *pt = t->next; t->stop = 1; pthread_cond_broadcast(&g_tcv); }
    pthread_mutex_unlock(&g_tlk);
    return t != NULL;
}

/* ---------------------------------------------------------------- displays */
#define FAKE_MONITOR ((void *)(uintptr_t)0x10001)

EXPORT int GetSystemMetrics(int i)
{
    int w, h;
    switch (i) {
    case 0: case 16: case 61: case 78: screen_size(&w, &h); return w;      /* SM_CXSCREEN, FULLSCREEN, MAXIMIZED, VIRTUALSCREEN */
    case 1: case 17: case 62: case 79: screen_size(&w, &h); return h;
    case 2: case 3: case 20: case 21: return 17;                          /* scroll bars */
    case 4: return 23;                                                    /* SM_CYCAPTION */
    case 5: case 6: return 1;                                             /* borders */
    case 7: case 8: return 3;
    case 11: case 12: case 13: case 14: return 32;                        /* icons, cursors */
    case 15: return 20;                                                   /* SM_CYMENU */
    case 19: return 1;                                                    /* SM_MOUSEPRESENT */
    case 32: case 33: return 4;                                           /* SM_CXFRAME */
    case 36: case 37: case 68: case 69: return 4;                         /* double click, drag */
    case 43: return 3;                                                    /* SM_CMOUSEBUTTONS */
    case 49: case 50: return 16;                                          /* small icons */
    case 71: case 72: return 13;                                          /* SM_CXMENUCHECK */
    case 80: return 1;                                                    /* SM_CMONITORS */
    case 81: return 1;                                                    /* SM_SAMEDISPLAYFORMAT */
    case 92: return 4;                                                    /* SM_CXPADDEDBORDER */
    default: return 0;                                                    /* incl. 0x1000 SM_REMOTESESSION */
    }
}

EXPORT BOOL SystemParametersInfoW(uint32_t action, uint32_t param, void *pv, uint32_t ini)
{
    (void)param; (void)ini;
    if (action == 48 && pv) {   /* SPI_GETWORKAREA */
        int w, h;
        screen_size(&w, &h);
        RECT r = { 0, 0, w, h };
        memcpy(pv, &r, sizeof r);
    }
    return TRUE;
}

static void put_w(WCHAR *dst, size_t cap, const char *s) { utf8_to_w(s, dst, cap); }

/* DISPLAY_DEVICEW: cb, DeviceName[32], DeviceString[128], StateFlags, DeviceID[128], DeviceKey[128] */
#pragma pack(push, 4)
typedef struct { DWORD cb; WCHAR name[32]; WCHAR str[128]; DWORD flags; WCHAR id[128]; WCHAR key[128]; } DISPLAY_DEVICE;
typedef struct {
    WCHAR devname[32]; uint16_t spec, drv, size, extra; DWORD fields;
    int32_t x, y; DWORD orient, fixed;
    int16_t color, duplex, yres, tt, collate;
    WCHAR form[32]; uint16_t logpixels;
    DWORD bpp, width, height, dflags, freq, icm, intent, media, dither, r1, r2, pw, ph;
} DEVMODE;
#pragma pack(pop)
_Static_assert(sizeof(DISPLAY_DEVICE) == 840, "DISPLAY_DEVICEW");
_Static_assert(sizeof(DEVMODE) == 220, "DEVMODEW");

EXPORT BOOL EnumDisplayDevicesW(const WCHAR *device, DWORD index, DISPLAY_DEVICE *dd, DWORD flags)
{
    (void)flags;
    if (!dd || index != 0) return FALSE;
    DWORD cb = dd->cb;
    memset(dd, 0, sizeof *dd);
    dd->cb = cb ? cb : sizeof *dd;
    if (!device || !*device) {
        put_w(dd->name, 32, "\\\\.\\DISPLAY1");
        put_w(dd->str, 128, "X11 screen");
        dd->flags = 5;   /* ATTACHED_TO_DESKTOP | PRIMARY_DEVICE */
        put_w(dd->id, 128, "PCI\\XSCREEN");
        return TRUE;
    }
    char *d = w_to_utf8(device);
    int ok = !strcasecmp(d, "\\\\.\\DISPLAY1");
    free(d);
    if (!ok) return FALSE;
    put_w(dd->name, 32, "\\\\.\\DISPLAY1\\Monitor0");
    put_w(dd->str, 128, "Generic monitor");
    dd->flags = 3;       /* ACTIVE | ATTACHED */
    put_w(dd->id, 128, "MONITOR\\XSCREEN");
    return TRUE;
}

EXPORT BOOL EnumDisplaySettingsW(const WCHAR *device, DWORD mode, DEVMODE *dm)
{
    (void)device;
    if (!dm || (mode != 0xFFFFFFFFu && mode != 0xFFFFFFFEu && mode != 0)) return FALSE;
    int w, h;
    screen_size(&w, &h);
    uint16_t extra = dm->extra;
    memset(dm, 0, sizeof *dm);
    put_w(dm->devname, 32, "\\\\.\\DISPLAY1");
    dm->spec = 0x401; dm->size = sizeof *dm; dm->extra = extra;
    dm->fields = 0x20 | 0x40000 | 0x80000 | 0x100000 | 0x200000 | 0x400000;
    dm->bpp = 24; dm->width = w; dm->height = h; dm->freq = 60; dm->logpixels = 96;
    return TRUE;
}

EXPORT void *MonitorFromPoint(POINT pt, DWORD flags)
{
    int w, h;
    screen_size(&w, &h);
    if (pt.x >= 0 && pt.y >= 0 && pt.x < w && pt.y < h) return FAKE_MONITOR;
    return flags ? FAKE_MONITOR : NULL;   /* MONITOR_DEFAULTTONULL is 0 */
}
EXPORT void *MonitorFromWindow(uintptr_t hwnd, DWORD flags) { (void)hwnd; (void)flags; return FAKE_MONITOR; }

EXPORT BOOL GetMonitorInfoW(void *mon, void *info)
{
    if (mon != FAKE_MONITOR || !info) return FALSE;
    DWORD cb;
    memcpy(&cb, info, 4);
    int w, h;
    screen_size(&w, &h);
    RECT r = { 0, 0, w, h };
    DWORD primary = 1;
    memcpy((char *)info + 4, &r, 16);
    memcpy((char *)info + 20, &r, 16);
    memcpy((char *)info + 36, &primary, 4);
    if (cb >= 104) put_w((WCHAR *)((char *)info + 40), 32, "\\\\.\\DISPLAY1");
    return TRUE;
}

/* ---------------------------------------------------------------- windows */
EXPORT uintptr_t GetDesktopWindow(void)
{
    Display *d = post_dpy();
    return d ? (uintptr_t)DefaultRootWindow(d) : 0x10010;
}

static int win_origin(uintptr_t hwnd, int *x, int *y, int *w, int *h)
{
    Display *d = post_dpy();
    if (!d) { *x = *y = 0; screen_size(w, h); return hwnd == 0 || hwnd == 0x10010; }
    Window root = DefaultRootWindow(d), child;
    if (!hwnd || hwnd == (uintptr_t)root) { *x = *y = 0; screen_size(w, h); return 1; }
    XWindowAttributes a;
    if (!XGetWindowAttributes(d, (Window)hwnd, &a)) return 0;
    if (!XTranslateCoordinates(d, (Window)hwnd, root, 0, 0, x, y, &child)) return 0;
    *w = a.width; *h = a.height;
    return 1;
}

EXPORT BOOL GetWindowRect(uintptr_t hwnd, RECT *r)
{
    int x, y, w, h;
    if (!r || !win_origin(hwnd, &x, &y, &w, &h)) { SET_ERR(1400); return FALSE; }
    r->left = x; r->top = y; r->right = x + w; r->bottom = y + h;
    return TRUE;
}

/* Returns the offset as Windows does (low word x, high word y); 1 instead of a zero offset, so a
 * caller taking 0 for failure goes on. */
EXPORT int MapWindowPoints(uintptr_t from, uintptr_t to, POINT *pts, uint32_t n)
{
    int fx, fy, tx, ty, w, h;
    if (!win_origin(from, &fx, &fy, &w, &h) || !win_origin(to, &tx, &ty, &w, &h)) { SET_ERR(1400); return 0; }
    int dx = fx - tx, dy = fy - ty;
    for (uint32_t i = 0; pts && i < n; i++) { pts[i].x += dx; pts[i].y += dy; }
    int r = (dx & 0xFFFF) | (dy << 16);
    return r ? r : 1;
}

EXPORT BOOL GetCursorPos(POINT *p)
{
    Display *d = post_dpy();
    if (!p) return FALSE;
    p->x = p->y = 0;
    if (d) {
        Window r, c; int rx, ry, wx, wy; unsigned m;
        if (XQueryPointer(d, DefaultRootWindow(d), &r, &c, &rx, &ry, &wx, &wy, &m)) { p->x = rx; p->y = ry; }
    }
    return TRUE;
}

/* High bit set while the key or button is down (from the X pointer's modifier state). */
EXPORT int16_t GetKeyState(int vk)
{
    Display *d = post_dpy();
    if (!d) return 0;
    Window r, c; int rx, ry, wx, wy; unsigned m = 0;
    XQueryPointer(d, DefaultRootWindow(d), &r, &c, &rx, &ry, &wx, &wy, &m);
    unsigned bit = 0;
    switch (vk) {
    case 1: bit = Button1Mask; break;
    case 2: bit = Button3Mask; break;
    case 4: bit = Button2Mask; break;
    case 16: case 0xA0: case 0xA1: bit = ShiftMask; break;
    case 17: case 0xA2: case 0xA3: bit = ControlMask; break;
    case 18: case 0xA4: case 0xA5: bit = Mod1Mask; break;
    case 20: {
        char keys[32];
        XQueryKeymap(d, keys);
        KeyCode kc = XKeysymToKeycode(d, 0xFFE5 /* Caps_Lock */);
        int down = kc && (keys[kc / 8] & (1 << (kc % 8)));
        return (int16_t)((down ? 0x8000 : 0) | ((m & LockMask) ? 1 : 0));
    }
    default: return 0;
    }
    return (m & bit) ? (int16_t)0x8000 : 0;
}

/* ---------------------------------------------------------------- foreground window */
/* The foreground window is the top-level X window holding the input focus; its title is its
 * _NET_WM_NAME or WM_NAME, its process the one the X server knows for the window's client
 * (X-Resource QueryClientIds). SetWinEventHook's EVENT_SYSTEM_FOREGROUND (3) and
 * EVENT_OBJECT_NAMECHANGE (0x800C) procs are called from a thread that follows the focus. */
#define BOOL XBOOL          /* Xmd.h has a BOOL of its own */
#include <X11/Xlibint.h>
#include <X11/extensions/XResproto.h>
#undef BOOL

static Window top_level(Display *d, Window w)
{
    Window root, parent, *kids;
    unsigned n;
    while (w > 1 && XQueryTree(d, w, &root, &parent, &kids, &n)) {
        if (kids) XFree(kids);
        if (parent == root || !parent) return w;
        w = parent;
    }
    return 0;
}

static char *win_title(Display *d, Window w)
{
    Atom type, utf8 = XInternAtom(d, "UTF8_STRING", False); int format; unsigned long n, after; unsigned char *v = NULL; char *r = NULL;
    /* a _NET_WM_NAME of another type (xdotool writes STRING) leaves it to WM_NAME */
    if (XGetWindowProperty(d, w, XInternAtom(d, "_NET_WM_NAME", False), 0, 4096, False, utf8,
                           &type, &format, &n, &after, &v) == Success && v && type == utf8 && format == 8) r = strndup((char *)v, n);
    if (v) XFree(v);
    XTextProperty tp; char **list; int count;
    if (!r && XGetWMName(d, w, &tp)) {
        if (Xutf8TextPropertyToTextList(d, &tp, &list, &count) >= Success && count > 0) { r = strdup(list[0]); XFreeStringList(list); }
        XFree(tp.value);
    }
    return r ? r : strdup("");
}

EXPORT uintptr_t GetForegroundWindow(void)
{
    Display *d = post_dpy();
    Window f; int rev;
    if (!d) return 0;
    XGetInputFocus(d, &f, &rev);
    return top_level(d, f);
}

/* A shown window comes to the front and is activated on its own thread (WM_ACTIVATE, WA_ACTIVE), where
 * the framework gives it the keyboard focus, as on Windows. A window not shown cannot take the foreground. */
EXPORT BOOL SetForegroundWindow(uintptr_t h)
{
    Display *d = post_dpy();
    XWindowAttributes a;
    if (!d || !h || !XGetWindowAttributes(d, (Window)h, &a) || a.map_state != IsViewable) return FALSE;
    XRaiseWindow(d, top_level(d, (Window)h));
    return post_msg(h, 6 /* WM_ACTIVATE */, 1, 0);
}

EXPORT DWORD GetWindowThreadProcessId(uintptr_t h, DWORD *pid)
{
    Display *dpy = post_dpy();
    int op, ev, er;
    DWORD p = 0;
    if (dpy && h && XQueryExtension(dpy, "X-Resource", &op, &ev, &er)) {
        xXResQueryClientIdsReq *req;
        xXResQueryClientIdsReply rep;
        LockDisplay(dpy);
        GetReqExtra(XResQueryClientIds, sz_xXResClientIdSpec, req);
        req->reqType = op; req->XResReqType = X_XResQueryClientIds; req->numSpecs = 1;
        xXResClientIdSpec *spec = (xXResClientIdSpec *)(req + 1);
        spec->client = (CARD32)h; spec->mask = X_XResLocalClientPIDMask;
        if (_XReply(dpy, (xReply *)&rep, 0, xFalse)) {
            long left = (long)rep.length << 2;
            for (CARD32 i = 0; i < rep.numIds && left >= sz_xResClientIdValue; i++) {
                xXResClientIdValue v;
                _XRead(dpy, (char *)&v, sz_xResClientIdValue);
                left -= sz_xResClientIdValue + v.length;
                if ((v.spec.mask & X_XResLocalClientPIDMask) && v.length == 4) { CARD32 x; _XRead(dpy, (char *)&x, 4); p = x; }
                else _XEatData(dpy, v.length);
            }
            if (left > 0) _XEatData(dpy, (unsigned long)left);
        }
        UnlockDisplay(dpy);
        SyncHandle();
    }
    if (pid) *pid = p;
    return p;
}

EXPORT BOOL IsWindowVisible(uintptr_t h)
{
    Display *d = post_dpy();
    XWindowAttributes a;
    return d && h && XGetWindowAttributes(d, (Window)h, &a) && a.map_state == IsViewable;
}

EXPORT int GetWindowTextW(uintptr_t h, WCHAR *b, int n)
{
    Display *d = post_dpy();
    if (!b || n <= 0) return 0;
    b[0] = 0;
    if (!d || !h) return 0;
    char *t = win_title(d, (Window)h);
    int r = (int)utf8_to_w(t, b, (size_t)n);
    free(t);
    return r;
}
EXPORT int GetWindowTextLengthW(uintptr_t h)
{
    WCHAR b[4096];
    return GetWindowTextW(h, b, 4096);
}

typedef void (*WINEVENTPROC)(void *hook, DWORD ev, uintptr_t hwnd, int32_t obj, int32_t child, DWORD thread, DWORD time);
typedef struct hook { uint32_t min, max; WINEVENTPROC cb; struct hook *next; } hook;
static hook *g_hooks;
static pthread_mutex_t g_hlk = PTHREAD_MUTEX_INITIALIZER;

typedef struct { uint32_t ev; Window w; } event;
static void *fire_thread(void *arg)
{
    event *e = arg;
    pthread_mutex_lock(&g_hlk);
    int n = 0;
    struct { hook *h; WINEVENTPROC cb; } due[16];
    for (hook *h = g_hooks; h && n < 16; h = h->next) if (e->ev >= h->min && e->ev <= h->max) { due[n].h = h; due[n++].cb = h->cb; }
    pthread_mutex_unlock(&g_hlk);
    for (int i = 0; i < n; i++) due[i].cb(due[i].h, e->ev, (uintptr_t)e->w, 0, 0, 0, (DWORD)mono_ms());
    return NULL;
}
/* The procs are called from a thread that ends after them, so the runtime lets go of it (an
 * AppDomain can unload); the watching thread waits for it, keeping the events in order. */
static void fire(uint32_t ev, Window w)
{
    event e = { ev, w };
    pthread_t t;
    if (pthread_create(&t, NULL, fire_thread, &e) == 0) pthread_join(t, NULL);
}

/* Follows the focus: a new top-level window is a foreground change, a new title of the same one a
 * name change. */
static void *focus_thread(void *arg)
{
    (void)arg;
    Display *d = XOpenDisplay(NULL);
    Window last = 0;
    char *title = NULL;
    if (!d) return NULL;
    for (;;) {
        usleep(200000);
        Window f; int rev;
        XGetInputFocus(d, &f, &rev);
        Window w = f > 1 ? top_level(d, f) : 0;
        if (!w || w == DefaultRootWindow(d)) continue;    /* focus back on the desktop: no window came to the front */
        char *t = win_title(d, w);
        if (w != last) { last = w; free(title); title = t; fire(3, w); }
        else if (strcmp(t, title)) { free(title); title = t; fire(0x800C, w); }
        else free(t);
    }
    return NULL;
}

EXPORT void *SetWinEventHook(uint32_t a, uint32_t b, void *m, void *cb, int pid, int tid, uint32_t f)
{
    (void)m; (void)pid; (void)tid; (void)f;
    static pthread_t th;
    if (!cb || !post_dpy()) return NULL;
    hook *h = calloc(1, sizeof *h);
    h->min = a; h->max = b; h->cb = (WINEVENTPROC)cb;
    pthread_mutex_lock(&g_hlk);
    h->next = g_hooks; g_hooks = h;
    if (!th) pthread_create(&th, NULL, focus_thread, NULL);
    pthread_mutex_unlock(&g_hlk);
    return h;
}
EXPORT BOOL UnhookWinEvent(void *p)
{
    pthread_mutex_lock(&g_hlk);
    hook **ph = &g_hooks, *h;
    while ((h = *ph) && h != p) ph = &h->next;
    if (h) *ph = h->next;
    pthread_mutex_unlock(&g_hlk);
    return h != NULL;    /* the hook stays allocated: the thread may be calling it */
}

/* ---------------------------------------------------------------- plain answers */
EXPORT BOOL SetWindowPos(uintptr_t h, uintptr_t a, int x, int y, int cx, int cy, uint32_t f) { (void)h; (void)a; (void)x; (void)y; (void)cx; (void)cy; (void)f; return TRUE; }
EXPORT BOOL ShowWindowAsync(uintptr_t h, int c) { (void)h; (void)c; return TRUE; }
EXPORT BOOL ValidateRect(uintptr_t h, void *r) { (void)h; (void)r; return TRUE; }
EXPORT BOOL UpdateLayeredWindow(uintptr_t h, void *a, void *b, void *c, void *d, void *e, uint32_t k, void *f, uint32_t g) { (void)h; (void)a; (void)b; (void)c; (void)d; (void)e; (void)k; (void)f; (void)g; return TRUE; }
EXPORT int32_t SetWindowLongW(uintptr_t h, int i, int32_t v) { (void)h; (void)i; (void)v; return 0; }
EXPORT void *SetCursor(void *c) { (void)c; return NULL; }
EXPORT void *LoadCursorW(void *inst, const WCHAR *name) { (void)inst; return (void *)(0x20000 + ((uintptr_t)name & 0xFFFF)); }
EXPORT BOOL ReleaseCapture(void) { return TRUE; }
/* No device context can be had for Mono: Graphics.FromHdcInternal would take a handle for
 * the X display of System.Drawing. Callers check for zero. */
EXPORT void *GetDC(uintptr_t h) { (void)h; return NULL; }
EXPORT void *GetWindowDC(uintptr_t h) { (void)h; return NULL; }
EXPORT int ReleaseDC(uintptr_t h, void *dc) { (void)h; (void)dc; return 1; }
EXPORT BOOL DestroyIcon(void *i) { (void)i; return TRUE; }
EXPORT BOOL DrawIconEx(void *dc, int x, int y, void *i, int cx, int cy, uint32_t s, void *b, uint32_t f) { (void)dc; (void)x; (void)y; (void)i; (void)cx; (void)cy; (void)s; (void)b; (void)f; return FALSE; }
EXPORT void *CreateIconFromResourceEx(void *bits, DWORD n, BOOL icon, DWORD v, int cx, int cy, uint32_t f) { (void)bits; (void)n; (void)icon; (void)v; (void)cx; (void)cy; (void)f; return NULL; }
EXPORT uint32_t RealGetWindowClassW(uintptr_t h, WCHAR *b, uint32_t n) { (void)h; if (b && n) b[0] = 0; return 0; }
EXPORT BOOL SetProcessDPIAware(void) { return TRUE; }
EXPORT BOOL SetProcessDefaultLayout(DWORD l) { (void)l; return TRUE; }
EXPORT BOOL ShutdownBlockReasonCreate(uintptr_t h, const WCHAR *r) { (void)h; (void)r; return TRUE; }
EXPORT BOOL ShutdownBlockReasonDestroy(uintptr_t h) { (void)h; return TRUE; }
EXPORT uintptr_t FindWindowExW(uintptr_t p, uintptr_t a, const WCHAR *c, const WCHAR *t) { (void)p; (void)a; (void)c; (void)t; return 0; }
EXPORT BOOL GetComboBoxInfo(uintptr_t h, void *info) { (void)h; (void)info; return FALSE; }
EXPORT BOOL SetMenuItemBitmaps(void *m, int p, uint32_t f, void *u, void *c) { (void)m; (void)p; (void)f; (void)u; (void)c; return TRUE; }
EXPORT BOOL TrackPopupMenuEx(void *m, uint32_t f, int x, int y, uintptr_t h, void *p) { (void)m; (void)f; (void)x; (void)y; (void)h; (void)p; return FALSE; }
/* Windows hooks are taken and never called. */
EXPORT void *SetWindowsHookExW(int t, void *p, void *i, uint32_t m) { (void)t; (void)p; (void)i; (void)m; return (void *)(uintptr_t)0x30002; }
EXPORT intptr_t CallNextHookEx(void *h, int c, uintptr_t w, intptr_t l) { (void)h; (void)c; (void)w; (void)l; return 0; }
EXPORT BOOL UnhookWindowsHookEx(void *h) { (void)h; return TRUE; }
