/* A stand-in for Windows' kernel32.dll under Mono (built as libkernel32.so beside AldaRix.exe).
 * Real work with POSIX calls where a job's result comes from it: file enumeration
 * (FindFirstFile*, FindNextFileW, GetFileAttributesExW), named file mappings shared between
 * processes (/dev/shm files held by flock, so a mapping vanishes with its last user), events and
 * waits, process handles, timer-queue timers (callback from a thread), change notifications and
 * ReadDirectoryChangesW over inotify, GlobalAlloc, GetTickCount. The rest answers plainly. */
#include "common.h"
#include <pthread.h>
#include <time.h>
#include <unistd.h>
#include <fcntl.h>
#include <poll.h>
#include <signal.h>
#include <stdio.h>
#include <sys/mman.h>
#include <sys/file.h>
#include <dlfcn.h>
#include <sys/inotify.h>

#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 258
#define WAIT_FAILED 0xFFFFFFFFu
#define INFINITE 0xFFFFFFFFu
#define STILL_ACTIVE 259

/* ---------------------------------------------------------------- handles */
enum { H_EVENT = 1, H_CHANGE, H_PROCESS, H_FILE, H_MAPPING, H_FIND, H_TIMER };

typedef struct rec { uint32_t action; WCHAR *name; uint32_t bytes; } rec;

/* An inotify watch over a folder (and its subfolders when subtree). */
typedef struct watch {
    int ifd, pipefd[2], subtree, filter, stop;
    uint32_t mask;
    char *root;
    int *wds; char **rels; int nw, cw;
    rec *q; int nq, cq;                 /* records not yet handed out */
    pthread_mutex_t m; pthread_cond_t c;
    pthread_t th; int has_th;
    /* the pending overlapped ReadDirectoryChangesW */
    unsigned char *req_buf; DWORD req_len; uintptr_t *req_ovl; HANDLE req_event;
} watch;

typedef struct obj {
    int type, refs;
    int signaled, manual;               /* events, change notifications */
    pid_t pid;                          /* processes */
    int fd; char *path;                 /* files, mappings (path: named mapping) */
    uint64_t size;
    watch *w;                           /* folders watched (files), change notifications */
    DIR *dir; char *pattern; int first_done; /* find */
    /* timers */
    void (*cb)(void *, int); void *param; DWORD due, period; int cancel, done, running;
    pthread_t tth; HANDLE complete_ev;
} obj;

#define MAXH 65536
#define HBASE 0x40000
static obj *g_tab[MAXH];
static int g_next;
static pthread_mutex_t g_lk = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t g_cv;

__attribute__((constructor)) static void k32_init(void)
{
    pthread_condattr_t a;
    pthread_condattr_init(&a);
    pthread_condattr_setclock(&a, CLOCK_MONOTONIC);
    pthread_cond_init(&g_cv, &a);
}

static HANDLE h_new(obj *o)  /* g_lk held */
{
    for (int i = 0; i < MAXH; i++) {
        int k = (g_next + i) % MAXH;
        if (!g_tab[k]) { g_tab[k] = o; g_next = k + 1; return (HANDLE)(uintptr_t)(HBASE + (k + 1) * 4); }
    }
    return NULL;
}
static int h_index(HANDLE h)
{
    uintptr_t v = (uintptr_t)h;
    if (v < HBASE + 4 || (v - HBASE) % 4) return -1;
    long k = (long)((v - HBASE) / 4) - 1;
    return (k >= 0 && k < MAXH) ? (int)k : -1;
}
static obj *h_get(HANDLE h, int type)  /* g_lk held */
{
    int k = h_index(h);
    if (k < 0 || !g_tab[k]) return NULL;
    if (type && g_tab[k]->type != type) return NULL;
    return g_tab[k];
}
static HANDLE h_add(obj *o)
{
    pthread_mutex_lock(&g_lk);
    o->refs++;
    HANDLE h = h_new(o);
    if (!h) o->refs--;
    pthread_mutex_unlock(&g_lk);
    return h;
}

static uint64_t now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (uint64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}
static void ts_at(struct timespec *ts, uint64_t ms) { ts->tv_sec = ms / 1000; ts->tv_nsec = (ms % 1000) * 1000000; }

static int proc_alive(pid_t pid)
{
    if (pid <= 0) return 0;
    if (kill(pid, 0) != 0 && errno != EPERM) return 0;
    char p[64], buf[512];
    snprintf(p, sizeof p, "/proc/%d/stat", (int)pid);
    FILE *f = fopen(p, "r");
    if (!f) return 1;
    size_t n = fread(buf, 1, sizeof buf - 1, f);
    fclose(f);
    buf[n] = 0;
    char *r = strrchr(buf, ')');
    return !(r && r[1] == ' ' && (r[2] == 'Z' || r[2] == 'X'));
}

static void watch_free(watch *w);

static void obj_destroy(obj *o)  /* no lock held; last reference gone */
{
    switch (o->type) {
    case H_FILE:
    case H_CHANGE:
        if (o->w) watch_free(o->w);
        if (o->fd >= 0) close(o->fd);
        break;
    case H_MAPPING:
        if (o->path) {
            /* the last user anywhere takes the name away */
            struct stat a, b;
            if (flock(o->fd, LOCK_EX | LOCK_NB) == 0 && stat(o->path, &a) == 0 && fstat(o->fd, &b) == 0 &&
                a.st_ino == b.st_ino && a.st_dev == b.st_dev) unlink(o->path);
        }
        if (o->fd >= 0) close(o->fd);
        break;
    case H_FIND:
        if (o->dir) closedir(o->dir);
        free(o->pattern);
        break;
    }
    free(o->path);
    free(o);
}
static void obj_unref(obj *o)  /* g_lk held; drops it */
{
    int last = --o->refs == 0;
    pthread_mutex_unlock(&g_lk);
    if (last) obj_destroy(o);
}

static obj *obj_new(int type)
{
    obj *o = calloc(1, sizeof *o);
    o->type = type;
    o->fd = -1;
    return o;
}

EXPORT BOOL CloseHandle(HANDLE h)
{
    pthread_mutex_lock(&g_lk);
    int k = h_index(h);
    obj *o = k >= 0 ? g_tab[k] : NULL;
    if (!o || o->type == H_FIND || o->type == H_TIMER) { pthread_mutex_unlock(&g_lk); SET_ERR(ERROR_INVALID_HANDLE); return FALSE; }
    g_tab[k] = NULL;
    if (o->w) {
        /* wakes a thread reading the folder; it stops before the caller frees its buffer */
        pthread_mutex_lock(&o->w->m);
        o->w->stop = 1;
        pthread_cond_broadcast(&o->w->c);
        pthread_mutex_unlock(&o->w->m);
        if (write(o->w->pipefd[1], "x", 1) < 0) {}
    }
    if (o->type == H_CHANGE) { o->signaled = 1; pthread_cond_broadcast(&g_cv); }
    obj_unref(o);
    return TRUE;
}

EXPORT HANDLE GetCurrentProcess(void) { return INVALID_HANDLE; }

EXPORT BOOL DuplicateHandle(HANDLE sp, HANDLE src, HANDLE tp, HANDLE *tgt, DWORD access, BOOL inherit, DWORD opts)
{
    (void)sp; (void)tp; (void)access; (void)inherit;
    HANDLE h = NULL;
    if (src == INVALID_HANDLE) {
        obj *o = obj_new(H_PROCESS);
        o->pid = getpid();
        h = h_add(o);
    } else {
        pthread_mutex_lock(&g_lk);
        obj *o = h_get(src, 0);
        if (o && o->type != H_FIND && o->type != H_TIMER) { o->refs++; h = h_new(o); if (!h) o->refs--; }
        pthread_mutex_unlock(&g_lk);
        if (h && (opts & 1)) CloseHandle(src);
    }
    if (tgt) *tgt = h;
    if (!h) { SET_ERR(ERROR_INVALID_HANDLE); return FALSE; }
    return TRUE;
}

/* ---------------------------------------------------------------- events and waits */
EXPORT HANDLE CreateEventW(void *sa, BOOL manual, BOOL initial, const WCHAR *name)
{
    (void)sa; (void)name;
    obj *o = obj_new(H_EVENT);
    o->manual = manual != 0;
    o->signaled = initial != 0;
    HANDLE h = h_add(o);
    if (!h) free(o);
    SET_ERR(0);
    return h;
}

static BOOL event_setto(HANDLE h, int v)
{
    pthread_mutex_lock(&g_lk);
    obj *o = h_get(h, 0);
    if (!o || (o->type != H_EVENT && o->type != H_CHANGE)) { pthread_mutex_unlock(&g_lk); SET_ERR(ERROR_INVALID_HANDLE); return FALSE; }
    o->signaled = v;
    if (v) pthread_cond_broadcast(&g_cv);
    pthread_mutex_unlock(&g_lk);
    return TRUE;
}
/* A change-notification handle takes SetEvent too, so a thread waiting on one can be released. */
EXPORT BOOL SetEvent(HANDLE h) { return event_setto(h, 1); }
EXPORT BOOL ResetEvent(HANDLE h) { return event_setto(h, 0); }

static int is_signaled(obj *o)  /* g_lk held */
{
    switch (o->type) {
    case H_EVENT: case H_CHANGE: return o->signaled;
    case H_PROCESS: return !proc_alive(o->pid);
    case H_TIMER: return o->done;
    default: return 1;
    }
}
static void consume(obj *o) { if (o->type == H_EVENT && !o->manual) o->signaled = 0; }

/* At exit Windows ends every thread where it waits. Mono instead aborts its background threads and
 * waits for each to come back from native code, so a wait ends once Mono shuts down. */
static int process_ending(void)
{
    static int (*down)(void);
    if (!down) down = (int (*)(void))dlsym(RTLD_DEFAULT, "mono_runtime_is_shutting_down");
    return down && down();
}

static DWORD wait_many(DWORD n, const HANDLE *hs, BOOL all, DWORD ms)
{
    if (n == 0 || n > 64) { SET_ERR(ERROR_INVALID_PARAMETER); return WAIT_FAILED; }
    obj *os[64];
    uint64_t end = ms == INFINITE ? 0 : now_ms() + ms;
    pthread_mutex_lock(&g_lk);
    for (DWORD i = 0; i < n; i++) {
        os[i] = hs[i] == INVALID_HANDLE ? NULL : h_get(hs[i], 0);
        if (hs[i] != INVALID_HANDLE && (!os[i] || os[i]->type == H_MAPPING || os[i]->type == H_FIND)) {
            pthread_mutex_unlock(&g_lk); SET_ERR(ERROR_INVALID_HANDLE); return WAIT_FAILED;
        }
    }
    for (DWORD i = 0; i < n; i++) if (os[i]) os[i]->refs++;
    DWORD r = WAIT_TIMEOUT;
    for (;;) {
        int polling = 0, ready = 0; DWORD first = 0;
        for (DWORD i = 0; i < n; i++) {
            if (!os[i]) continue;   /* the current process never ends while it waits */
            if (os[i]->type == H_PROCESS) polling = 1;
            if (is_signaled(os[i])) { if (!ready) first = i; ready++; }
        }
        if (all ? ready == (int)n : ready > 0) {
            if (all) { for (DWORD i = 0; i < n; i++) consume(os[i]); r = WAIT_OBJECT_0; }
            else { consume(os[first]); r = WAIT_OBJECT_0 + first; }
            break;
        }
        uint64_t t = now_ms();
        if (ms != INFINITE && t >= end) break;
        if (process_ending()) { r = WAIT_FAILED; break; }
        uint64_t until = ms == INFINITE || end > t + 500 ? t + 500 : end;
        if (polling && until > t + 50) until = t + 50;
        struct timespec ts; ts_at(&ts, until);
        pthread_cond_timedwait(&g_cv, &g_lk, &ts);
    }
    obj *dead[64]; int nd = 0;
    for (DWORD i = 0; i < n; i++) if (os[i] && --os[i]->refs == 0) dead[nd++] = os[i];
    pthread_mutex_unlock(&g_lk);
    for (int i = 0; i < nd; i++) obj_destroy(dead[i]);
    return r;
}
EXPORT DWORD WaitForSingleObject(HANDLE h, DWORD ms) { return wait_many(1, &h, FALSE, ms); }
EXPORT DWORD WaitForMultipleObjects(DWORD n, const HANDLE *hs, BOOL all, DWORD ms) { return wait_many(n, hs, all, ms); }

/* ---------------------------------------------------------------- processes */
EXPORT HANDLE OpenProcess(DWORD access, BOOL inherit, DWORD pid)
{
    (void)access; (void)inherit;
    if ((int)pid <= 0 || !proc_alive((pid_t)pid)) { SET_ERR(ERROR_INVALID_PARAMETER); return NULL; }
    obj *o = obj_new(H_PROCESS);
    o->pid = (pid_t)pid;
    HANDLE h = h_add(o);
    if (!h) free(o);
    return h;
}
EXPORT BOOL GetExitCodeProcess(HANDLE h, DWORD *code)
{
    if (h == INVALID_HANDLE) { if (code) *code = STILL_ACTIVE; return TRUE; }
    pthread_mutex_lock(&g_lk);
    obj *o = h_get(h, H_PROCESS);
    int alive = o ? proc_alive(o->pid) : -1;
    pthread_mutex_unlock(&g_lk);
    if (alive < 0) { SET_ERR(ERROR_INVALID_HANDLE); return FALSE; }
    if (code) *code = alive ? STILL_ACTIVE : 0;
    return TRUE;
}

/* ---------------------------------------------------------------- time, memory, libraries */
EXPORT DWORD GetTickCount(void) { return (DWORD)now_ms(); }
EXPORT void *GlobalAlloc(DWORD flags, size_t n) { (void)flags; void *p = calloc(1, n ? n : 1); if (!p) SET_ERR(ERROR_NOT_ENOUGH_MEMORY); return p; }
EXPORT void *GlobalFree(void *p) { free(p); return NULL; }
/* Windows modules and their resources are not to be had here. */
EXPORT void *LoadLibraryExW(const WCHAR *path, HANDLE file, DWORD flags) { (void)path; (void)file; (void)flags; SET_ERR(126); return NULL; }
EXPORT BOOL FreeLibrary(void *m) { (void)m; return TRUE; }
EXPORT BOOL EnumResourceNamesW(void *m, void *type, void *cb, void *p) { (void)m; (void)type; (void)cb; (void)p; SET_ERR(1813); return FALSE; }
EXPORT void *FindResourceW(void *m, const WCHAR *name, void *type) { (void)m; (void)name; (void)type; SET_ERR(1813); return NULL; }
EXPORT void *LoadResource(void *m, void *r) { (void)m; (void)r; return NULL; }
EXPORT DWORD SizeofResource(void *m, void *r) { (void)m; (void)r; return 0; }

/* ---------------------------------------------------------------- timer-queue timers */
static void *timer_thread(void *arg)
{
    obj *o = arg;
    pthread_mutex_lock(&g_lk);
    uint64_t due = now_ms() + o->due;
    while (!o->cancel) {
        struct timespec ts; ts_at(&ts, due);
        if (now_ms() < due) { pthread_cond_timedwait(&g_cv, &g_lk, &ts); continue; }
        o->running = 1;
        pthread_mutex_unlock(&g_lk);
        o->cb(o->param, 1);
        pthread_mutex_lock(&g_lk);
        o->running = 0;
        if (!o->period) break;
        due += o->period;
        if (due < now_ms()) due = now_ms();
    }
    o->done = 1;
    HANDLE ev = o->complete_ev;
    pthread_cond_broadcast(&g_cv);
    obj_unref(o);
    if (ev) SetEvent(ev);
    return NULL;
}
EXPORT BOOL CreateTimerQueueTimer(HANDLE *out, HANDLE queue, void (*cb)(void *, int), void *param, DWORD due, DWORD period, DWORD flags)
{
    (void)queue; (void)flags;
    if (!out || !cb) { SET_ERR(ERROR_INVALID_PARAMETER); return FALSE; }
    obj *o = obj_new(H_TIMER);
    o->cb = cb; o->param = param; o->due = due; o->period = period;
    pthread_mutex_lock(&g_lk);
    o->refs = 2;   /* the handle and the thread */
    HANDLE h = h_new(o);
    if (!h) { pthread_mutex_unlock(&g_lk); free(o); SET_ERR(ERROR_NOT_ENOUGH_MEMORY); return FALSE; }
    pthread_attr_t a;
    pthread_attr_init(&a);
    pthread_attr_setdetachstate(&a, PTHREAD_CREATE_DETACHED);
    if (pthread_create(&o->tth, &a, timer_thread, o) != 0) { g_tab[h_index(h)] = NULL; pthread_mutex_unlock(&g_lk); free(o); return FALSE; }
    pthread_attr_destroy(&a);
    *out = h;
    pthread_mutex_unlock(&g_lk);
    return TRUE;
}
/* completionEvent: NULL returns at once, INVALID_HANDLE_VALUE waits for a running callback, an
 * event is set once the callback is done. */
EXPORT BOOL DeleteTimerQueueTimer(HANDLE queue, HANDLE t, HANDLE completion)
{
    (void)queue;
    pthread_mutex_lock(&g_lk);
    int k = h_index(t);
    obj *o = k >= 0 ? g_tab[k] : NULL;
    if (!o || o->type != H_TIMER) { pthread_mutex_unlock(&g_lk); SET_ERR(ERROR_INVALID_PARAMETER); return FALSE; }
    g_tab[k] = NULL;
    o->cancel = 1;
    pthread_cond_broadcast(&g_cv);
    if (completion == INVALID_HANDLE) {
        if (!pthread_equal(pthread_self(), o->tth)) while (!o->done) pthread_cond_wait(&g_cv, &g_lk);
    } else if (completion) {
        if (o->done) { pthread_mutex_unlock(&g_lk); SetEvent(completion); pthread_mutex_lock(&g_lk); }
        else o->complete_ev = completion;
    }
    obj_unref(o);
    return TRUE;
}

/* ---------------------------------------------------------------- files and folders */
#pragma pack(push, 4)
typedef struct {
    DWORD attrs;
    uint32_t ctime[2], atime[2], mtime[2];
    DWORD size_hi, size_lo;
    DWORD r0, r1;
    WCHAR name[260];
    WCHAR alt[14];
} FIND_DATA;                                /* WIN32_FIND_DATAW, 592 bytes */
typedef struct {
    DWORD attrs;
    uint32_t ctime[2], atime[2], mtime[2];
    DWORD size_hi, size_lo;
} ATTR_DATA;                                /* WIN32_FILE_ATTRIBUTE_DATA, 36 bytes */
#pragma pack(pop)
_Static_assert(sizeof(FIND_DATA) == 592, "WIN32_FIND_DATAW");
_Static_assert(sizeof(ATTR_DATA) == 36, "WIN32_FILE_ATTRIBUTE_DATA");

static void put_ft(uint32_t *d, uint64_t v) { d[0] = (uint32_t)v; d[1] = (uint32_t)(v >> 32); }

/* Attributes and times of a path; name is its last part (for the hidden dot-name rule). */
static int stat_attr(const char *path, const char *name, ATTR_DATA *a)
{
    struct statx sx;
    struct stat st;
    if (stat(path, &st) != 0 && lstat(path, &st) != 0) return 0;
    memset(a, 0, sizeof *a);
    a->attrs = S_ISDIR(st.st_mode) ? 0x10 : 0x20;
    if (name && name[0] == '.' && strcmp(name, ".") && strcmp(name, "..")) a->attrs |= 0x2;
    if (!S_ISDIR(st.st_mode) && access(path, W_OK) != 0 && errno == EACCES) a->attrs |= 0x1;
    uint64_t mt = to_filetime(st.st_mtim.tv_sec, st.st_mtim.tv_nsec);
    uint64_t ct = mt;
    if (statx(AT_FDCWD, path, 0, STATX_BTIME, &sx) == 0 && (sx.stx_mask & STATX_BTIME))
        ct = to_filetime(sx.stx_btime.tv_sec, sx.stx_btime.tv_nsec);
    else if (st.st_ctim.tv_sec < st.st_mtim.tv_sec) ct = to_filetime(st.st_ctim.tv_sec, st.st_ctim.tv_nsec);
    put_ft(a->ctime, ct);
    put_ft(a->atime, to_filetime(st.st_atim.tv_sec, st.st_atim.tv_nsec));
    put_ft(a->mtime, mt);
    if (!S_ISDIR(st.st_mode)) { a->size_hi = (DWORD)((uint64_t)st.st_size >> 32); a->size_lo = (DWORD)st.st_size; }
    return 1;
}

EXPORT BOOL GetFileAttributesExW(const WCHAR *wpath, int level, ATTR_DATA *data)
{
    (void)level;
    char *p = w_path(wpath);
    if (!p) { SET_ERR(ERROR_INVALID_PARAMETER); return FALSE; }
    const char *slash = strrchr(p, '/');
    ATTR_DATA a;
    int ok = stat_attr(p, slash ? slash + 1 : p, &a);
    free(p);
    if (!ok) { SET_ERR(ERROR_FILE_NOT_FOUND); return FALSE; }
    if (data) *data = a;
    return TRUE;
}

static int find_fill(obj *o, FIND_DATA *d)
{
    struct dirent *e;
    const char *n;
    /* "." and ".." come first, as Windows lists them (though it promises no order). */
    while (o->first_done < 2 || (e = readdir(o->dir))) {
        if (o->first_done < 2) n = o->first_done++ ? ".." : ".";
        else if (!strcmp(n = e->d_name, ".") || !strcmp(n, "..")) continue;
        if (!wild_match(o->pattern, n)) continue;
        size_t L = strlen(o->path) + strlen(n) + 2;
        char *full = malloc(L);
        snprintf(full, L, "%s%s%s", o->path, o->path[strlen(o->path) - 1] == '/' ? "" : "/", n);
        ATTR_DATA a;
        int ok = stat_attr(full, n, &a);
        free(full);
        if (!ok) continue;
        memset(d, 0, sizeof *d);
        memcpy(d, &a, sizeof a);
        utf8_to_w(n, d->name, 260);
        return 1;
    }
    return 0;
}

EXPORT HANDLE FindFirstFileExW(const WCHAR *wpath, int level, FIND_DATA *data, int op, void *filter, DWORD flags)
{
    (void)level; (void)op; (void)filter; (void)flags;
    char *p = w_path(wpath);
    if (!p || !*p || p[strlen(p) - 1] == '/') { free(p); SET_ERR(ERROR_FILE_NOT_FOUND); return INVALID_HANDLE; }
    char *slash = strrchr(p, '/');
    char *dir, *pat;
    if (!slash) { dir = strdup("."); pat = strdup(p); }
    else { pat = strdup(slash + 1); *slash = 0; dir = resolve_case(*p ? p : "/"); }
    free(p);
    obj *o = obj_new(H_FIND);
    o->path = dir; o->pattern = pat;
    o->dir = opendir(dir);
    if (!o->dir) { obj_destroy(o); SET_ERR(ERROR_PATH_NOT_FOUND); return INVALID_HANDLE; }
    FIND_DATA d;
    if (!find_fill(o, &d)) { obj_destroy(o); SET_ERR(ERROR_FILE_NOT_FOUND); return INVALID_HANDLE; }
    HANDLE h = h_add(o);
    if (!h) { obj_destroy(o); return INVALID_HANDLE; }
    if (data) *data = d;
    return h;
}
EXPORT HANDLE FindFirstFileW(const WCHAR *wpath, FIND_DATA *data) { return FindFirstFileExW(wpath, 0, data, 0, NULL, 0); }
EXPORT BOOL FindNextFileW(HANDLE h, FIND_DATA *data)
{
    pthread_mutex_lock(&g_lk);
    obj *o = h_get(h, H_FIND);
    if (o) o->refs++;
    pthread_mutex_unlock(&g_lk);
    if (!o) { SET_ERR(ERROR_INVALID_HANDLE); return FALSE; }
    FIND_DATA d;
    int ok = find_fill(o, &d);
    if (ok && data) *data = d;
    pthread_mutex_lock(&g_lk);
    obj_unref(o);
    if (!ok) { SET_ERR(ERROR_NO_MORE_FILES); return FALSE; }
    return TRUE;
}
EXPORT BOOL FindClose(HANDLE h)
{
    pthread_mutex_lock(&g_lk);
    int k = h_index(h);
    obj *o = k >= 0 ? g_tab[k] : NULL;
    if (!o || o->type != H_FIND) { pthread_mutex_unlock(&g_lk); SET_ERR(ERROR_INVALID_HANDLE); return FALSE; }
    g_tab[k] = NULL;
    obj_unref(o);
    return TRUE;
}

/* Opens a file or (with FILE_FLAG_BACKUP_SEMANTICS) a folder; a folder handle can be read
 * with ReadDirectoryChangesW. */
EXPORT HANDLE CreateFileW(const WCHAR *wpath, DWORD access, DWORD share, void *sa, DWORD disp, DWORD flags, HANDLE tmpl)
{
    (void)share; (void)sa; (void)tmpl;
    char *p = w_path(wpath);
    if (!p) { SET_ERR(ERROR_INVALID_PARAMETER); return INVALID_HANDLE; }
    struct stat st;
    int fd, isdir = stat(p, &st) == 0 && S_ISDIR(st.st_mode);
    if (isdir) {
        if (!(flags & 0x02000000)) { free(p); SET_ERR(ERROR_ACCESS_DENIED); return INVALID_HANDLE; }
        fd = open(p, O_RDONLY | O_DIRECTORY | O_CLOEXEC);
    } else {
        int rw = (access & 0x40000000) ? ((access & 0x80000000) ? O_RDWR : O_WRONLY) : O_RDONLY;
        int of = 0;
        switch (disp) { case 1: of = O_CREAT | O_EXCL; break; case 2: of = O_CREAT | O_TRUNC; break;
                        case 4: of = O_CREAT; break; case 5: of = O_TRUNC; break; }
        fd = open(p, rw | of | O_CLOEXEC, 0666);
    }
    if (fd < 0) {
        int e = errno;
        free(p);
        SET_ERR(e == ENOENT ? ERROR_FILE_NOT_FOUND : e == EEXIST ? 80 : e == ENOTDIR ? ERROR_PATH_NOT_FOUND : ERROR_ACCESS_DENIED);
        return INVALID_HANDLE;
    }
    obj *o = obj_new(H_FILE);
    o->fd = fd; o->path = p;
    HANDLE h = h_add(o);
    if (!h) { obj_destroy(o); return INVALID_HANDLE; }
    SET_ERR(0);
    return h;
}

/* ---------------------------------------------------------------- change notifications */
static uint32_t filter_mask(int filter)
{
    uint32_t m = IN_Q_OVERFLOW;
    if (filter & 3) m |= IN_CREATE | IN_DELETE | IN_MOVED_FROM | IN_MOVED_TO;
    if (filter & 0x40) m |= IN_CREATE;
    if (filter & (4 | 0x100)) m |= IN_ATTRIB;
    if (filter & 8) m |= IN_MODIFY;
    if (filter & 0x10) m |= IN_MODIFY | IN_ATTRIB;
    if (filter & 0x20) m |= IN_ACCESS;
    return m;
}

static void watch_add_tree(watch *w, const char *rel, int depth)
{
    size_t L = strlen(w->root) + strlen(rel) + 2;
    char *full = malloc(L);
    snprintf(full, L, "%s%s%s", w->root, *rel ? "/" : "", rel);
    int wd = inotify_add_watch(w->ifd, full, w->mask | IN_DONT_FOLLOW);
    if (wd >= 0) {
        int i;
        for (i = 0; i < w->nw && w->wds[i] != wd; i++) {}
        if (i == w->nw) {
            if (w->nw == w->cw) { w->cw = w->cw ? w->cw * 2 : 16; w->wds = realloc(w->wds, w->cw * sizeof(int)); w->rels = realloc(w->rels, w->cw * sizeof(char *)); }
            w->nw++;
        } else free(w->rels[i]);
        w->wds[i] = wd; w->rels[i] = strdup(rel);
    }
    if (w->subtree && depth < 64 && w->nw < 100000) {
        DIR *d = opendir(full);
        struct dirent *e;
        while (d && (e = readdir(d))) {
            if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..")) continue;
            int isdir = e->d_type == DT_DIR;
            if (e->d_type == DT_UNKNOWN) { struct stat st; char *c = malloc(strlen(full) + strlen(e->d_name) + 2); sprintf(c, "%s/%s", full, e->d_name); isdir = lstat(c, &st) == 0 && S_ISDIR(st.st_mode); free(c); }
            if (!isdir) continue;
            char *r = malloc(strlen(rel) + strlen(e->d_name) + 2);
            sprintf(r, "%s%s%s", rel, *rel ? "/" : "", e->d_name);
            watch_add_tree(w, r, depth + 1);
            free(r);
        }
        if (d) closedir(d);
    }
    free(full);
}

static watch *watch_new(const char *root, int subtree, int filter)
{
    watch *w = calloc(1, sizeof *w);
    w->ifd = inotify_init1(IN_NONBLOCK | IN_CLOEXEC);
    if (w->ifd < 0 || pipe2(w->pipefd, O_CLOEXEC | O_NONBLOCK) != 0) { if (w->ifd >= 0) close(w->ifd); free(w); return NULL; }
    w->root = strdup(root);
    w->subtree = subtree;
    w->filter = filter;
    w->mask = filter_mask(filter);
    pthread_mutex_init(&w->m, NULL);
    pthread_cond_init(&w->c, NULL);
    watch_add_tree(w, "", 0);
    if (w->nw == 0) { close(w->ifd); close(w->pipefd[0]); close(w->pipefd[1]); free(w->root); free(w); return NULL; }
    return w;
}

static void watch_free(watch *w)
{
    pthread_mutex_lock(&w->m);
    w->stop = 1;
    pthread_cond_broadcast(&w->c);
    pthread_mutex_unlock(&w->m);
    if (write(w->pipefd[1], "x", 1) < 0) {}
    if (w->has_th && !pthread_equal(w->th, pthread_self())) pthread_join(w->th, NULL);
    else if (w->has_th) pthread_detach(w->th);
    close(w->ifd); close(w->pipefd[0]); close(w->pipefd[1]);
    for (int i = 0; i < w->nw; i++) free(w->rels[i]);
    for (int i = 0; i < w->nq; i++) free(w->q[i].name);
    free(w->wds); free(w->rels); free(w->q); free(w->root);
    free(w);
}

static const char *watch_rel(watch *w, int wd)
{
    for (int i = 0; i < w->nw; i++) if (w->wds[i] == wd) return w->rels[i];
    return NULL;
}

static void q_push(watch *w, uint32_t action, const char *rel, const char *name)  /* w->m held */
{
    size_t L = strlen(rel) + strlen(name) + 2;
    char *s = malloc(L);
    snprintf(s, L, "%s%s%s", rel, *rel ? "/" : "", name);
    for (char *c = s; *c; c++) if (*c == '/') *c = '\\';
    if (w->nq == w->cq) { w->cq = w->cq ? w->cq * 2 : 32; w->q = realloc(w->q, w->cq * sizeof(rec)); }
    w->q[w->nq].action = action;
    w->q[w->nq].name = utf8_to_w_alloc(s);
    w->q[w->nq].bytes = (uint32_t)(w_len(w->q[w->nq].name) * 2);
    w->nq++;
    free(s);
}

static int name_wanted(watch *w, uint32_t m) { return (m & IN_ISDIR) ? (w->filter & 2) : (w->filter & 1); }

/* Waits (ms < 0: until a change or stop) for inotify events and turns them into records with
 * Windows' actions: 1 added, 2 removed, 3 modified, 4 old name, 5 new name. Returns 0 on stop. */
static int watch_read(watch *w, int ms)
{
    char buf[16384] __attribute__((aligned(8)));
    struct pollfd pf[2] = { { w->ifd, POLLIN, 0 }, { w->pipefd[0], POLLIN, 0 } };
    if (poll(pf, 2, ms) <= 0) return !w->stop;
    if (pf[1].revents) return 0;
    ssize_t n = read(w->ifd, buf, sizeof buf);
    int from = 0; uint32_t from_mask = 0, from_cookie = 0; char fromrel[4096] = "", fromname[512] = "";
    for (;;) {
        pthread_mutex_lock(&w->m);
        for (ssize_t off = 0; n > 0 && off < n;) {
            struct inotify_event *e = (struct inotify_event *)(buf + off);
            off += sizeof *e + e->len;
            const char *rel = watch_rel(w, e->wd);
            if (e->mask & IN_Q_OVERFLOW) { q_push(w, 0, "", ""); continue; }
            if (e->mask & IN_IGNORED) continue;
            if (!rel || !e->len) continue;
            if (from && !((e->mask & IN_MOVED_TO) && e->cookie == from_cookie)) {
                if (name_wanted(w, from_mask)) q_push(w, 2, fromrel, fromname);
                from = 0;
            }
            if (e->mask & IN_MOVED_FROM) {
                from = 1; from_mask = e->mask; from_cookie = e->cookie; snprintf(fromrel, sizeof fromrel, "%s", rel); snprintf(fromname, sizeof fromname, "%s", e->name);
                continue;
            }
            char sub[4608];
            snprintf(sub, sizeof sub, "%s%s%s", rel, *rel ? "/" : "", e->name);
            if (e->mask & IN_MOVED_TO) {
                if (from) {
                    if (name_wanted(w, e->mask)) { q_push(w, 4, fromrel, fromname); q_push(w, 5, rel, e->name); }
                    if ((e->mask & IN_ISDIR) && w->subtree) {   /* the moved folder keeps its watches: rename them */
                        char old[4608]; snprintf(old, sizeof old, "%s%s%s", fromrel, *fromrel ? "/" : "", fromname);
                        size_t ol = strlen(old);
                        for (int i = 0; i < w->nw; i++) if (!strncmp(w->rels[i], old, ol) && (w->rels[i][ol] == 0 || w->rels[i][ol] == '/')) {
                            char *r = malloc(strlen(sub) + strlen(w->rels[i]) - ol + 1);
                            sprintf(r, "%s%s", sub, w->rels[i] + ol); free(w->rels[i]); w->rels[i] = r;
                        }
                    }
                    from = 0;
                } else {
                    if (name_wanted(w, e->mask)) q_push(w, 1, rel, e->name);
                    if ((e->mask & IN_ISDIR) && w->subtree) watch_add_tree(w, sub, 1);
                }
                continue;
            }
            if (e->mask & IN_CREATE) {
                if (name_wanted(w, e->mask) || (w->filter & 0x40)) q_push(w, 1, rel, e->name);
                if ((e->mask & IN_ISDIR) && w->subtree) watch_add_tree(w, sub, 1);
            } else if (e->mask & IN_DELETE) {
                if (name_wanted(w, e->mask)) q_push(w, 2, rel, e->name);
            } else if (e->mask & (IN_MODIFY | IN_ATTRIB | IN_ACCESS)) {
                if (!(e->mask & IN_ISDIR) || (e->mask & IN_ATTRIB)) q_push(w, 3, rel, e->name);
            }
        }
        pthread_mutex_unlock(&w->m);
        if (!from) break;
        /* an old name at the end: its new name may follow at once */
        struct pollfd p1 = { w->ifd, POLLIN, 0 };
        if (poll(&p1, 1, 20) > 0 && (n = read(w->ifd, buf, sizeof buf)) > 0) continue;
        pthread_mutex_lock(&w->m);
        if (name_wanted(w, from_mask)) q_push(w, 2, fromrel, fromname);
        pthread_mutex_unlock(&w->m);
        break;
    }
    return !w->stop;
}

/* Writes queued records as FILE_NOTIFY_INFORMATION into buf; those that don't fit stay queued.
 * An overflow record (action 0) or a first record too big gives 0 bytes, as Windows does. */
static DWORD q_fill(watch *w, unsigned char *buf, DWORD len)  /* w->m held */
{
    DWORD off = 0, last = (DWORD)-1;
    int used = 0;
    if (w->nq && w->q[0].action == 0) { free(w->q[0].name); memmove(w->q, w->q + 1, --w->nq * sizeof(rec)); return 0; }
    while (used < w->nq && w->q[used].action) {
        rec *r = &w->q[used];
        DWORD sz = (12 + r->bytes + 3) & ~3u;
        if (off + sz > len) break;
        uint32_t hdr[3] = { 0, r->action, r->bytes };
        memcpy(buf + off, hdr, 12);
        memcpy(buf + off + 12, r->name, r->bytes);
        memset(buf + off + 12 + r->bytes, 0, sz - 12 - r->bytes);
        if (last != (DWORD)-1) { uint32_t next = off - last; memcpy(buf + last, &next, 4); }
        last = off; off += sz;
        free(r->name);
        used++;
    }
    if (used == 0 && w->nq) { for (int i = 0; i < w->nq; i++) free(w->q[i].name); w->nq = 0; return 0; }
    memmove(w->q, w->q + used, (w->nq - used) * sizeof(rec));
    w->nq -= used;
    return off;
}

static void *rd_thread(void *arg)
{
    watch *w = arg;
    pthread_mutex_lock(&w->m);
    while (!w->stop) {
        if (!w->req_buf) { pthread_cond_wait(&w->c, &w->m); continue; }
        if (!w->nq) {
            pthread_mutex_unlock(&w->m);
            watch_read(w, -1);
            pthread_mutex_lock(&w->m);
            continue;
        }
        DWORD n = q_fill(w, w->req_buf, w->req_len);
        w->req_ovl[0] = 0; w->req_ovl[1] = n;
        HANDLE ev = w->req_event;
        w->req_buf = NULL;
        pthread_mutex_unlock(&w->m);
        if (ev) SetEvent(ev);
        pthread_mutex_lock(&w->m);
    }
    pthread_mutex_unlock(&w->m);
    return NULL;
}

/* Overlapped use (the way the code calls it): returns at once; the reading thread fills the
 * buffer, sets the OVERLAPPED's Internal/InternalHigh and its event. */
EXPORT BOOL ReadDirectoryChangesW(HANDLE h, void *buf, DWORD len, BOOL subtree, DWORD filter, DWORD *ret, uintptr_t *ovl, void *completion)
{
    (void)completion;
    pthread_mutex_lock(&g_lk);
    obj *o = h_get(h, H_FILE);
    if (o) o->refs++;
    pthread_mutex_unlock(&g_lk);
    if (!o) { SET_ERR(ERROR_INVALID_HANDLE); return FALSE; }
    struct stat st;
    if (fstat(o->fd, &st) != 0 || !S_ISDIR(st.st_mode) || !buf) { pthread_mutex_lock(&g_lk); obj_unref(o); SET_ERR(ERROR_INVALID_PARAMETER); return FALSE; }
    pthread_mutex_lock(&g_lk);
    if (!o->w) o->w = watch_new(o->path, subtree != 0, (int)filter);
    watch *w = o->w;
    pthread_mutex_unlock(&g_lk);
    BOOL r = FALSE;
    if (!w) { SET_ERR(ERROR_ACCESS_DENIED); goto out; }
    if (ovl) {
        HANDLE ev = (HANDLE)ovl[3];
        if (ev) ResetEvent(ev);
        pthread_mutex_lock(&w->m);
        ovl[0] = 0x103; ovl[1] = 0;
        w->req_buf = buf; w->req_len = len; w->req_ovl = ovl; w->req_event = ev;
        if (!w->has_th) w->has_th = pthread_create(&w->th, NULL, rd_thread, w) == 0;
        pthread_cond_broadcast(&w->c);
        pthread_mutex_unlock(&w->m);
        r = TRUE;
    } else {
        pthread_mutex_lock(&w->m);
        while (!w->nq && !w->stop) { pthread_mutex_unlock(&w->m); watch_read(w, -1); pthread_mutex_lock(&w->m); }
        DWORD n = q_fill(w, buf, len);
        pthread_mutex_unlock(&w->m);
        if (ret) *ret = n;
        r = !w->stop;
    }
out:
    pthread_mutex_lock(&g_lk);
    obj_unref(o);
    return r;
}

static void *change_thread(void *arg)
{
    obj *o = arg;
    watch *w = o->w;
    while (watch_read(w, -1)) {
        pthread_mutex_lock(&w->m);
        int any = w->nq > 0;
        for (int i = 0; i < w->nq; i++) free(w->q[i].name);
        w->nq = 0;
        pthread_mutex_unlock(&w->m);
        if (any) { pthread_mutex_lock(&g_lk); o->signaled = 1; pthread_cond_broadcast(&g_cv); pthread_mutex_unlock(&g_lk); }
    }
    return NULL;
}
EXPORT HANDLE FindFirstChangeNotificationW(const WCHAR *wpath, BOOL subtree, DWORD filter)
{
    char *p = w_path(wpath);
    struct stat st;
    if (!p || stat(p, &st) != 0 || !S_ISDIR(st.st_mode)) { free(p); SET_ERR(ERROR_PATH_NOT_FOUND); return INVALID_HANDLE; }
    watch *w = watch_new(p, subtree != 0, (int)filter);
    if (!w) { free(p); SET_ERR(ERROR_ACCESS_DENIED); return INVALID_HANDLE; }
    obj *o = obj_new(H_CHANGE);
    o->path = p; o->w = w; o->manual = 1;
    HANDLE h = h_add(o);
    if (!h) { obj_destroy(o); return INVALID_HANDLE; }
    w->has_th = pthread_create(&w->th, NULL, change_thread, o) == 0;
    return h;
}
EXPORT BOOL FindNextChangeNotification(HANDLE h) { return event_setto(h, 0); }
EXPORT BOOL FindCloseChangeNotification(HANDLE h) { return CloseHandle(h); }

/* ---------------------------------------------------------------- file mappings */
typedef struct view { void *addr; size_t len; struct view *next; } view;
static view *g_views;

static char *map_path(const WCHAR *wname)
{
    char *n = w_to_utf8(wname);
    for (char *c = n; *c; c++) if (*c == '/' || *c == '\\') *c = '_';
    /* Named objects live per session, as on Windows: here a session is the user and the X display. */
    const char *d = getenv("DISPLAY");
    char *p = malloc(strlen(n) + (d ? strlen(d) : 0) + 64);
    sprintf(p, "/dev/shm/w32map.%u.%s.%s", (unsigned)getuid(), d ? d : "", n);
    free(n);
    return p;
}
/* An existing file whose name nobody holds is left over from an ended process: it is removed. */
static int map_open_existing(const char *path)
{
    int fd = open(path, O_RDWR | O_CLOEXEC);
    if (fd < 0) return -1;
    if (flock(fd, LOCK_EX | LOCK_NB) == 0) {
        struct stat a, b;
        if (stat(path, &a) == 0 && fstat(fd, &b) == 0 && a.st_ino == b.st_ino) unlink(path);
        close(fd);
        return -1;
    }
    flock(fd, LOCK_SH);
    return fd;
}
static HANDLE map_handle(int fd, char *path, uint64_t size)
{
    obj *o = obj_new(H_MAPPING);
    o->fd = fd; o->path = path; o->size = size;
    HANDLE h = h_add(o);
    if (!h) obj_destroy(o);
    return h;
}

EXPORT HANDLE CreateFileMappingW(HANDLE file, void *sa, DWORD protect, DWORD hi, DWORD lo, const WCHAR *name)
{
    (void)sa; (void)protect;
    uint64_t size = ((uint64_t)hi << 32) | lo;
    if (file != INVALID_HANDLE) {
        pthread_mutex_lock(&g_lk);
        obj *f = h_get(file, H_FILE);
        int fd = f ? dup(f->fd) : -1;
        pthread_mutex_unlock(&g_lk);
        if (fd < 0) { SET_ERR(ERROR_INVALID_HANDLE); return NULL; }
        struct stat st; fstat(fd, &st);
        if (size > (uint64_t)st.st_size && ftruncate(fd, (off_t)size) != 0) {}
        HANDLE h = map_handle(fd, NULL, size ? size : (uint64_t)st.st_size);
        SET_ERR(0);
        return h;
    }
    if (!size) { SET_ERR(ERROR_INVALID_PARAMETER); return NULL; }
    if (!name) {
        int fd = memfd_create("w32map", MFD_CLOEXEC);
        if (fd < 0 || ftruncate(fd, (off_t)size) != 0) { if (fd >= 0) close(fd); SET_ERR(ERROR_NOT_ENOUGH_MEMORY); return NULL; }
        HANDLE h = map_handle(fd, NULL, size);
        SET_ERR(0);
        return h;
    }
    char *path = map_path(name);
    for (int tries = 0; tries < 100; tries++) {
        int fd = map_open_existing(path);
        if (fd >= 0) { HANDLE h = map_handle(fd, path, size); SET_ERR(ERROR_ALREADY_EXISTS); return h; }
        char tmp[4200];
        snprintf(tmp, sizeof tmp, "%s.%d.%d", path, (int)getpid(), tries);
        fd = open(tmp, O_RDWR | O_CREAT | O_EXCL | O_CLOEXEC, 0600);
        if (fd < 0) break;
        if (ftruncate(fd, (off_t)size) != 0 || flock(fd, LOCK_SH) != 0) { close(fd); unlink(tmp); break; }
        if (link(tmp, path) == 0) { unlink(tmp); HANDLE h = map_handle(fd, path, size); SET_ERR(0); return h; }
        unlink(tmp); close(fd);
    }
    free(path);
    SET_ERR(ERROR_ACCESS_DENIED);
    return NULL;
}
EXPORT HANDLE OpenFileMappingW(DWORD access, BOOL inherit, const WCHAR *name)
{
    (void)access; (void)inherit;
    if (!name) { SET_ERR(ERROR_INVALID_PARAMETER); return NULL; }
    char *path = map_path(name);
    int fd = map_open_existing(path);
    if (fd < 0) { free(path); SET_ERR(ERROR_FILE_NOT_FOUND); return NULL; }
    struct stat st; fstat(fd, &st);
    HANDLE h = map_handle(fd, path, (uint64_t)st.st_size);
    SET_ERR(0);
    return h;
}
EXPORT void *MapViewOfFile(HANDLE m, DWORD access, DWORD hi, DWORD lo, size_t bytes)
{
    pthread_mutex_lock(&g_lk);
    obj *o = h_get(m, H_MAPPING);
    int fd = o ? o->fd : -1;
    uint64_t size = o ? o->size : 0;
    pthread_mutex_unlock(&g_lk);
    if (fd < 0) { SET_ERR(ERROR_INVALID_HANDLE); return NULL; }
    uint64_t off = ((uint64_t)hi << 32) | lo;
    if (!bytes) { struct stat st; fstat(fd, &st); bytes = (size_t)((uint64_t)st.st_size > off ? (uint64_t)st.st_size - off : size); }
    int prot = PROT_READ | ((access & 2) || access == 0xF001F ? PROT_WRITE : 0);
    void *a = mmap(NULL, bytes, prot, MAP_SHARED, fd, (off_t)off);
    if (a == MAP_FAILED) { SET_ERR(ERROR_ACCESS_DENIED); return NULL; }
    view *v = malloc(sizeof *v);
    v->addr = a; v->len = bytes;
    pthread_mutex_lock(&g_lk);
    v->next = g_views; g_views = v;
    pthread_mutex_unlock(&g_lk);
    return a;
}
EXPORT BOOL UnmapViewOfFile(void *addr)
{
    pthread_mutex_lock(&g_lk);
    view **pv = &g_views, *v;
    while ((v = *pv) && v->addr != addr) pv = &v->next;
    if (v) *pv = v->next;
    pthread_mutex_unlock(&g_lk);
    if (!v) { SET_ERR(487); return FALSE; }
    munmap(v->addr, v->len);
    free(v);
    return TRUE;
}
