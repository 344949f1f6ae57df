/* A stand-in for Windows' shell32.dll under Mono (built as libshell32.so and, for the code that
 * spells it "Shell32.dll", libShell32.so, beside AldaRix.exe).
 * Real work: SHFileOperationW copies, moves, deletes (to the freedesktop trash when undo is
 * allowed) and renames real files; Shell_NotifyIconW puts a small X11 window at the top right of
 * the screen for each tray icon, and a click on it posts the icon's callback message to its
 * window (x11post.h) as the shell does; a balloon is a small X11 window under it. SHParseDisplayName
 * makes an ID list holding the path, which SHGetNameFromIDList gives back. */
#include "common.h"
#include "x11post.h"
#include <fcntl.h>
#include <unistd.h>
#include <poll.h>
#include <time.h>
#include <sys/time.h>
#include <sys/select.h>

/* ================================================================ SHFileOperationW */
#pragma pack(push, 8)
typedef struct {
    void *hwnd;
    uint32_t func;
    const WCHAR *from, *to;
    uint16_t flags;
    BOOL aborted;
    void *mappings;
    const WCHAR *title;
} SHFILEOPSTRUCTW;
#pragma pack(pop)
_Static_assert(sizeof(SHFILEOPSTRUCTW) == 56, "SHFILEOPSTRUCTW 64-bit");

#define FO_MOVE 1
#define FO_COPY 2
#define FO_DELETE 3
#define FO_RENAME 4
#define FOF_MULTIDESTFILES 0x1
#define FOF_RENAMEONCOLLISION 0x8
#define FOF_ALLOWUNDO 0x40
#define FOF_FILESONLY 0x80

typedef struct { char **v; int n, c; } strlist;
static void sl_add(strlist *l, char *s) { if (l->n == l->c) { l->c = l->c ? l->c * 2 : 8; l->v = realloc(l->v, l->c * sizeof(char *)); } l->v[l->n++] = s; }
static void sl_free(strlist *l) { for (int i = 0; i < l->n; i++) free(l->v[i]); free(l->v); }

static int has_wild(const char *s) { const char *b = strrchr(s, '/'); b = b ? b + 1 : s; return strpbrk(b, "*?") != NULL; }

/* A double-NUL list of Windows paths as POSIX paths; a wildcard in the last part is expanded. */
static void parse_list(const WCHAR *w, strlist *out, int expand, int files_only)
{
    if (!w) return;
    while (*w) {
        size_t n = w_len(w);
        char *p = w_path(w);
        w += n + 1;
        if (!p) continue;
        if (expand && has_wild(p)) {
            char *slash = strrchr(p, '/');
            char *dir = slash ? strndup(p, slash == p ? 1 : (size_t)(slash - p)) : strdup(".");
            const char *pat = slash ? slash + 1 : p;
            DIR *d = opendir(dir);
            struct dirent *e;
            while (d && (e = readdir(d))) {
                if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..") || !wild_match(pat, e->d_name)) continue;
                char *f = malloc(strlen(dir) + strlen(e->d_name) + 2);
                sprintf(f, "%s%s%s", dir, dir[strlen(dir) - 1] == '/' ? "" : "/", e->d_name);
                struct stat st;
                if (files_only && stat(f, &st) == 0 && S_ISDIR(st.st_mode)) { free(f); continue; }
                sl_add(out, f);
            }
            if (d) closedir(d);
            free(dir); free(p);
        } else sl_add(out, p);
    }
}

static const char *base_name(const char *p) { const char *s = strrchr(p, '/'); return s && s[1] ? s + 1 : p; }
static char *join(const char *dir, const char *name)
{
    char *r = malloc(strlen(dir) + strlen(name) + 2);
    sprintf(r, "%s%s%s", dir, (*dir && dir[strlen(dir) - 1] == '/') ? "" : "/", name);
    return r;
}
static char *dir_of(const char *p)
{
    const char *s = strrchr(p, '/');
    if (!s) return strdup(".");
    if (s == p) return strdup("/");
    return strndup(p, (size_t)(s - p));
}
static int exists(const char *p) { struct stat st; return lstat(p, &st) == 0; }
static int same_file(const char *a, const char *b)
{
    struct stat x, y;
    return stat(a, &x) == 0 && stat(b, &y) == 0 && x.st_dev == y.st_dev && x.st_ino == y.st_ino;
}

/* A free name beside target: "name - Copy.ext" ("name - Copy (2).ext", ...) for a copy into its
 * own folder, else "name (2).ext", "name (3).ext", ... */
static char *free_name(const char *target, int copy_of_self)
{
    char *dir = dir_of(target);
    const char *b = base_name(target);
    const char *dot = strrchr(b, '.');
    struct stat st;
    int isdir = stat(target, &st) == 0 && S_ISDIR(st.st_mode);
    if (!dot || dot == b || isdir) dot = b + strlen(b);
    char *stem = strndup(b, (size_t)(dot - b));
    char *cand = NULL;
    for (int i = copy_of_self ? 1 : 2; i < 100000; i++) {
        char name[4096];
        if (copy_of_self) {
            if (i == 1) snprintf(name, sizeof name, "%s - Copy%s", stem, dot);
            else snprintf(name, sizeof name, "%s - Copy (%d)%s", stem, i, dot);
        } else snprintf(name, sizeof name, "%s (%d)%s", stem, i, dot);
        cand = join(dir, name);
        if (!exists(cand)) break;
        free(cand); cand = NULL;
    }
    free(stem); free(dir);
    return cand;
}

static int copy_file(const char *src, const char *dst)
{
    struct stat st;
    if (lstat(src, &st) != 0) return ERROR_FILE_NOT_FOUND;
    if (S_ISLNK(st.st_mode)) {
        char l[4096]; ssize_t n = readlink(src, l, sizeof l - 1);
        if (n < 0) return ERROR_ACCESS_DENIED;
        l[n] = 0; unlink(dst);
        return symlink(l, dst) == 0 ? 0 : ERROR_ACCESS_DENIED;
    }
    int in = open(src, O_RDONLY | O_CLOEXEC);
    if (in < 0) return ERROR_ACCESS_DENIED;
    int out = open(dst, O_WRONLY | O_CREAT | O_TRUNC | O_CLOEXEC, st.st_mode & 07777);
    if (out < 0) { close(in); return ERROR_ACCESS_DENIED; }
    char buf[65536];
    ssize_t n;
    int err = 0;
    while ((n = read(in, buf, sizeof buf)) > 0) {
        for (ssize_t o = 0; o < n;) { ssize_t k = write(out, buf + o, (size_t)(n - o)); if (k <= 0) { err = 112; break; } o += k; }
        if (err) break;
    }
    if (n < 0) err = 30;
    struct timespec ts[2] = { st.st_atim, st.st_mtim };
    futimens(out, ts);
    close(in); close(out);
    return err;
}

/* Copies src to dst; a folder with all it holds (merged into an existing one). */
static int copy_tree(const char *src, const char *dst, int replace)
{
    struct stat st;
    if (lstat(src, &st) != 0) return ERROR_FILE_NOT_FOUND;
    if (!S_ISDIR(st.st_mode)) {
        if (exists(dst) && !replace) return 0;
        return copy_file(src, dst);
    }
    if (mkdir(dst, st.st_mode & 07777) != 0 && errno != EEXIST) return ERROR_ACCESS_DENIED;
    DIR *d = opendir(src);
    if (!d) return ERROR_ACCESS_DENIED;
    struct dirent *e;
    int err = 0;
    while ((e = readdir(d))) {
        if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..")) continue;
        char *s = join(src, e->d_name), *t = join(dst, e->d_name);
        int r = copy_tree(s, t, replace);
        if (r && !err) err = r;
        free(s); free(t);
    }
    closedir(d);
    return err;
}

static int remove_tree(const char *p)
{
    struct stat st;
    if (lstat(p, &st) != 0) return ERROR_FILE_NOT_FOUND;
    if (S_ISDIR(st.st_mode)) {
        DIR *d = opendir(p);
        struct dirent *e;
        while (d && (e = readdir(d))) {
            if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..")) continue;
            char *c = join(p, e->d_name);
            remove_tree(c);
            free(c);
        }
        if (d) closedir(d);
        return rmdir(p) == 0 ? 0 : ERROR_ACCESS_DENIED;
    }
    return unlink(p) == 0 ? 0 : ERROR_ACCESS_DENIED;
}

static int move_path(const char *src, const char *dst)
{
    if (rename(src, dst) == 0) return 0;
    if (errno == EXDEV) {
        int r = copy_tree(src, dst, 1);
        if (!r) r = remove_tree(src);
        return r;
    }
    if (errno == ENOTEMPTY || errno == EEXIST || errno == EISDIR) {   /* a folder onto a folder: merge */
        int r = copy_tree(src, dst, 1);
        if (!r) r = remove_tree(src);
        return r;
    }
    return errno == ENOENT ? ERROR_FILE_NOT_FOUND : ERROR_ACCESS_DENIED;
}

/* The recycle bin: the freedesktop trash of the user (files/ and info/<name>.trashinfo). */
static int to_trash(const char *p)
{
    const char *xdg = getenv("XDG_DATA_HOME"), *home = getenv("HOME");
    char root[4096];
    if (xdg && *xdg) snprintf(root, sizeof root, "%s/Trash", xdg);
    else if (home && *home) snprintf(root, sizeof root, "%s/.local/share/Trash", home);
    else return remove_tree(p);
    char files[4200], info[4200];
    snprintf(files, sizeof files, "%s/files", root);
    snprintf(info, sizeof info, "%s/info", root);
    char *r0 = dir_of(root), *r1 = dir_of(r0); mkdir(r1, 0700); mkdir(r0, 0700); free(r1); free(r0);   /* ~/.local, ~/.local/share */
    mkdir(root, 0700); mkdir(files, 0700); mkdir(info, 0700);
    char *abs = realpath(p, NULL);
    if (!abs) return ERROR_FILE_NOT_FOUND;
    const char *b = base_name(abs);
    char name[1024], ip[5400], fp[5400];
    for (int i = 1; i < 100000; i++) {
        if (i == 1) snprintf(name, sizeof name, "%s", b); else snprintf(name, sizeof name, "%s.%d", b, i);
        snprintf(ip, sizeof ip, "%s/%s.trashinfo", info, name);
        int fd = open(ip, O_WRONLY | O_CREAT | O_EXCL | O_CLOEXEC, 0600);
        if (fd < 0) continue;
        char when[64]; time_t t = time(NULL); struct tm tm; localtime_r(&t, &tm);
        strftime(when, sizeof when, "%Y-%m-%dT%H:%M:%S", &tm);
        dprintf(fd, "[Trash Info]\nPath=");
        for (const unsigned char *c = (const unsigned char *)abs; *c; c++)
            if (isalnum(*c) || strchr("/-_.~", *c)) dprintf(fd, "%c", *c); else dprintf(fd, "%%%02X", *c);
        dprintf(fd, "\nDeletionDate=%s\n", when);
        close(fd);
        snprintf(fp, sizeof fp, "%s/%s", files, name);
        int r = move_path(abs, fp);
        if (r) unlink(ip);
        free(abs);
        return r;
    }
    free(abs);
    return ERROR_ACCESS_DENIED;
}

/* Where a source goes, and what to do when that name is taken. */
static int place(int func, const char *src, const char *target, int flags)
{
    if (!exists(src)) return ERROR_FILE_NOT_FOUND;
    char *t = strdup(target);
    if (exists(t) && !same_file(src, t) ) {
        if (flags & FOF_RENAMEONCOLLISION) { char *n = free_name(t, 0); free(t); t = n; }
        /* otherwise the shell would ask; the answer taken is "replace" (folders merge) */
    } else if (exists(t) && func == FO_COPY) {
        char *n = free_name(t, 1); free(t); t = n;     /* a copy onto itself: "name - Copy" */
    }
    if (!t) return ERROR_ACCESS_DENIED;
    int r;
    if (func == FO_COPY) r = copy_tree(src, t, 1);
    else if (exists(t) && same_file(src, t) && strcmp(src, t)) r = rename(src, t) == 0 ? 0 : ERROR_ACCESS_DENIED;  /* case only */
    else if (exists(t) && !same_file(src, t)) {
        struct stat a, b;
        if (stat(src, &a) == 0 && stat(t, &b) == 0 && !S_ISDIR(a.st_mode) && S_ISDIR(b.st_mode)) r = ERROR_ACCESS_DENIED;
        else { if (!S_ISDIR(a.st_mode)) unlink(t); r = move_path(src, t); }
    } else r = strcmp(src, t) ? move_path(src, t) : 0;
    free(t);
    return r;
}

static void mkdirs(const char *p)
{
    char *c = strdup(p);
    for (char *s = c + 1; *s; s++) if (*s == '/') { *s = 0; mkdir(c, 0777); *s = '/'; }
    mkdir(c, 0777);
    free(c);
}

EXPORT int SHFileOperationW(SHFILEOPSTRUCTW *op)
{
    if (!op || !op->from) return ERROR_INVALID_PARAMETER;
    op->aborted = FALSE;
    strlist from = { 0 }, to = { 0 };
    int err = 0, flags = op->flags;
    parse_list(op->from, &from, op->func != FO_RENAME, (flags & FOF_FILESONLY) != 0);
    if (op->func != FO_DELETE) parse_list(op->to, &to, 0, 0);
    if (from.n == 0) { err = op->func == FO_DELETE ? 0 : 0x7C; goto done; }
    switch (op->func) {
    case FO_DELETE:
        for (int i = 0; i < from.n; i++) {
            int r = (flags & FOF_ALLOWUNDO) ? to_trash(from.v[i]) : remove_tree(from.v[i]);
            if (r && !err) err = r;
        }
        break;
    case FO_RENAME:
        for (int i = 0; i < from.n; i++) {
            if (i >= to.n) { err = 0x7C; break; }
            char *t = to.v[i];
            /* a bare new name stays in the source's folder */
            char *full = NULL;
            if (!strchr(t, '/')) { char *d = dir_of(from.v[i]); full = join(d, t); free(d); t = full; }
            /* Windows refuses a rename onto a name that is taken (a change of case only is no such name) */
            int r = exists(t) && !same_file(from.v[i], t) ? ERROR_ALREADY_EXISTS : place(FO_MOVE, from.v[i], t, flags);
            if (r && !err) err = r;
            free(full);
        }
        break;
    case FO_COPY:
    case FO_MOVE: {
        if (to.n == 0) { err = 0x7C; break; }
        int multi = (flags & FOF_MULTIDESTFILES) && to.n > 1;
        if ((flags & FOF_MULTIDESTFILES) && to.n == from.n && from.n == 1) multi = 1;
        struct stat st;
        int todir = !multi && stat(to.v[0], &st) == 0 && S_ISDIR(st.st_mode);
        if (!multi && !todir && from.n > 1) { mkdirs(to.v[0]); todir = 1; }
        if (!multi && !todir) { char *d = dir_of(to.v[0]); mkdirs(d); free(d); }
        for (int i = 0; i < from.n; i++) {
            char *t;
            if (multi) {
                if (i >= to.n) { err = 0x7C; break; }
                char *d = dir_of(to.v[i]); mkdirs(d); free(d);
                t = strdup(to.v[i]);
            } else if (todir) t = join(to.v[0], base_name(from.v[i]));
            else t = strdup(to.v[0]);
            if (op->func == FO_MOVE && same_file(from.v[i], t) && !strcmp(from.v[i], t)) { free(t); continue; }
            int r = place(op->func, from.v[i], t, flags);
            if (r && !err) err = r;
            free(t);
        }
        break;
    }
    default:
        err = ERROR_INVALID_PARAMETER;
    }
done:
    sl_free(&from); sl_free(&to);
    return err;
}

/* ================================================================ ID lists */
/* An ID list here: one item holding the POSIX path (UTF-16, NUL-ended), then the 0 terminator. */
EXPORT int SHParseDisplayName(const WCHAR *name, void *bc, void **pidl, DWORD in, DWORD *out)
{
    (void)bc; (void)in;
    if (pidl) *pidl = NULL;
    if (out) *out = 0;
    if (!name || !pidl) return (int)0x80070057;
    if (w_len(name) >= 6 && name[0] == 's' && name[5] == ':') name += 6;   /* "shell:" */
    char *p = w_path(name);
    if (!p || !exists(p)) { free(p); return (int)0x80070002; }
    WCHAR *w = utf8_to_w_alloc(p);
    size_t n = w_len(w);
    uint16_t cb = (uint16_t)(2 + (n + 1) * 2);
    unsigned char *l = calloc(1, cb + 2u);
    memcpy(l, &cb, 2);
    memcpy(l + 2, w, (n + 1) * 2);
    free(w); free(p);
    *pidl = l;
    return 0;
}
EXPORT void ILFree(void *pidl) { free(pidl); }
/* The name is allocated as CoTaskMem is under Mono (malloc), for Marshal.FreeCoTaskMem. */
EXPORT int SHGetNameFromIDList(void *pidl, DWORD kind, WCHAR **name)
{
    if (name) *name = NULL;
    if (!pidl || !name) return (int)0x80070057;
    const WCHAR *p = (const WCHAR *)((char *)pidl + 2);
    size_t n = w_len(p);
    const WCHAR *s = p;
    if (kind == 0 || kind == 0x80001001u) {   /* NORMALDISPLAY, PARENTRELATIVEPARSING: the last part */
        for (size_t i = 0; i < n; i++) if (p[i] == '/' && i + 1 < n) s = p + i + 1;
    }
    size_t m = w_len(s);
    WCHAR *r = malloc((m + 1) * 2);
    memcpy(r, s, (m + 1) * 2);
    *name = r;
    return 0;
}

/* ================================================================ tray icons */
#pragma pack(push, 8)
typedef struct {
    DWORD cb; void *hwnd; uint32_t uid, flags, cbmsg; void *icon;
    WCHAR tip[128]; DWORD state, statemask; WCHAR info[256]; uint32_t version;
    WCHAR infotitle[64]; DWORD infoflags; unsigned char guid[16]; void *balloonicon;
} NOTIFYICONDATAW;
typedef struct { DWORD cb; void *hwnd; uint32_t uid; unsigned char guid[16]; } NOTIFYICONIDENTIFIER;
#pragma pack(pop)
_Static_assert(sizeof(NOTIFYICONDATAW) == 976, "NOTIFYICONDATAW 64-bit");
_Static_assert(__builtin_offsetof(NOTIFYICONDATAW, version) == 816, "uVersion");
_Static_assert(sizeof(NOTIFYICONIDENTIFIER) == 40, "NOTIFYICONIDENTIFIER");

#define NIF_MESSAGE 1
#define NIF_TIP 4
#define NIF_INFO 0x10
#define NIF_GUID 0x20
#define ICON 24
#define BW 320
#define BH 64
#define BALLOON_MS 10000

typedef struct ticon {
    uintptr_t hwnd; uint32_t uid, cbmsg, version; int use_guid; unsigned char guid[16];
    WCHAR tip[128], info[256], infotitle[64];
    int slot;
    Window win, bwin;            /* 0 until the tray thread made them */
    int want_balloon, dead;
    uint64_t balloon_until, last_down;
    struct ticon *next;
} ticon;

static ticon *g_icons;
static pthread_mutex_t g_ilk = PTHREAD_MUTEX_INITIALIZER;
static int g_wake[2] = { -1, -1 };
static pthread_t g_tray_th;
static int g_tray_started;
static int g_tray_w, g_tray_h;   /* the screen, seen from the tray thread */

static uint64_t ms_now(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return (uint64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000; }

static void icon_post(ticon *ic, uint32_t event, int x, int y)
{
    if (!ic->cbmsg) return;
    if (ic->version >= 4) post_msg(ic->hwnd, ic->cbmsg, (uintptr_t)((x & 0xFFFF) | ((y & 0xFFFF) << 16)), (uintptr_t)(event | (ic->uid << 16)));
    else post_msg(ic->hwnd, ic->cbmsg, ic->uid, event);
}

static void draw_text16(Display *d, Window w, GC gc, XFontStruct *f, int x, int y, const WCHAR *s, int max_px)
{
    if (!f) return;
    XChar2b b[256];
    int n = 0;
    for (; s[n] && n < 255; n++) { b[n].byte1 = (unsigned char)(s[n] >> 8); b[n].byte2 = (unsigned char)s[n]; }
    while (n > 0 && XTextWidth16(f, b, n) > max_px) n--;
    XDrawString16(d, w, gc, x, y, b, n);
}

static void *tray_thread(void *arg)
{
    (void)arg;
    Display *d = XOpenDisplay(NULL);
    if (!d) return NULL;
    int scr = DefaultScreen(d);
    Window root = RootWindow(d, scr);
    g_tray_w = DisplayWidth(d, scr); g_tray_h = DisplayHeight(d, scr);
    XFontStruct *font = XLoadQueryFont(d, "-misc-fixed-medium-r-normal--13-*-*-*-*-*-iso10646-1");
    if (!font) font = XLoadQueryFont(d, "fixed");
    GC gc = XCreateGC(d, root, 0, NULL);
    if (font) XSetFont(d, gc, font->fid);
    Colormap cm = DefaultColormap(d, scr);
    XColor fill, edge, paper, ink, tmp;
    XAllocNamedColor(d, cm, "#e07020", &fill, &tmp);
    XAllocNamedColor(d, cm, "#603010", &edge, &tmp);
    XAllocNamedColor(d, cm, "#ffffe1", &paper, &tmp);
    XAllocNamedColor(d, cm, "#000000", &ink, &tmp);
    Atom wm_name = XInternAtom(d, "_NET_WM_NAME", False), utf8 = XInternAtom(d, "UTF8_STRING", False);
    int xfd = ConnectionNumber(d);
    for (;;) {
        /* bring the windows in line with the icon list */
        pthread_mutex_lock(&g_ilk);
        uint64_t now = ms_now(), next_due = 0;
        for (ticon **pi = &g_icons, *ic; (ic = *pi);) {
            if (ic->dead) {
                if (ic->win) XDestroyWindow(d, ic->win);
                if (ic->bwin) XDestroyWindow(d, ic->bwin);
                *pi = ic->next; free(ic); continue;
            }
            if (!ic->win) {
                XSetWindowAttributes a;
                a.override_redirect = True;
                a.background_pixel = fill.pixel;
                a.border_pixel = edge.pixel;
                a.event_mask = ButtonPressMask | ButtonReleaseMask | ExposureMask | VisibilityChangeMask;
                int x = g_tray_w - (ic->slot + 1) * (ICON + 4) - 2;
                ic->win = XCreateWindow(d, root, x, 2, ICON, ICON, 1, CopyFromParent, InputOutput, CopyFromParent,
                                        CWOverrideRedirect | CWBackPixel | CWBorderPixel | CWEventMask, &a);
                XClassHint ch = { "tray-icon", "TrayIconStandIn" };
                XSetClassHint(d, ic->win, &ch);
                XMapRaised(d, ic->win);
            }
            char *t = w_to_utf8(ic->tip);
            XStoreName(d, ic->win, t);
            XChangeProperty(d, ic->win, wm_name, utf8, 8, PropModeReplace, (unsigned char *)t, (int)strlen(t));
            free(t);
            if (ic->want_balloon) {
                ic->want_balloon = 0;
                if (!ic->bwin) {
                    XSetWindowAttributes a;
                    a.override_redirect = True;
                    a.background_pixel = paper.pixel;
                    a.border_pixel = ink.pixel;
                    a.event_mask = ButtonPressMask | ExposureMask;
                    ic->bwin = XCreateWindow(d, root, g_tray_w - BW - 8, ICON + 10, BW, BH, 1, CopyFromParent, InputOutput, CopyFromParent,
                                             CWOverrideRedirect | CWBackPixel | CWBorderPixel | CWEventMask, &a);
                    XClassHint ch = { "tray-balloon", "TrayBalloonStandIn" };
                    XSetClassHint(d, ic->bwin, &ch);
                }
                char *bt = w_to_utf8(ic->infotitle);
                XStoreName(d, ic->bwin, bt);
                XChangeProperty(d, ic->bwin, wm_name, utf8, 8, PropModeReplace, (unsigned char *)bt, (int)strlen(bt));
                free(bt);
                XMapRaised(d, ic->bwin);
                XClearArea(d, ic->bwin, 0, 0, 0, 0, True);
                ic->balloon_until = now + BALLOON_MS;
                icon_post(ic, 0x402, 0, 0);          /* NIN_BALLOONSHOW */
            }
            if (ic->bwin && ic->balloon_until) {
                if (now >= ic->balloon_until) {
                    XUnmapWindow(d, ic->bwin);
                    ic->balloon_until = 0;
                    icon_post(ic, 0x404, 0, 0);      /* NIN_BALLOONTIMEOUT */
                } else if (!next_due || ic->balloon_until < next_due) next_due = ic->balloon_until;
            }
            pi = &ic->next;
        }
        pthread_mutex_unlock(&g_ilk);
        XFlush(d);
        /* events */
        while (XPending(d)) {
            XEvent ev;
            XNextEvent(d, &ev);
            pthread_mutex_lock(&g_ilk);
            for (ticon *ic = g_icons; ic; ic = ic->next) {
                if (ic->dead) continue;
                if (ev.xany.window == ic->win) {
                    if (ev.type == VisibilityNotify && ev.xvisibility.state != VisibilityUnobscured) {
                        XRaiseWindow(d, ic->win);            /* a shell's tray stays above other windows */
                    } else if (ev.type == Expose) {
                        XSetForeground(d, gc, edge.pixel);
                        XDrawRectangle(d, ic->win, gc, 4, 4, ICON - 9, ICON - 9);
                    } else if (ev.type == ButtonPress || ev.type == ButtonRelease) {
                        int b = ev.xbutton.button, x = ev.xbutton.x_root, y = ev.xbutton.y_root;
                        uint32_t m = 0;
                        if (b == 1) m = ev.type == ButtonPress ? 0x201 : 0x202;
                        else if (b == 3) m = ev.type == ButtonPress ? 0x204 : 0x205;
                        else if (b == 2) m = ev.type == ButtonPress ? 0x207 : 0x208;
                        if (ev.type == ButtonPress && b == 1) {
                            uint64_t t = ms_now();
                            if (t - ic->last_down < 500) { m = 0x203; ic->last_down = 0; } else ic->last_down = t;
                        }
                        if (m) icon_post(ic, m, x, y);
                        if (ic->version >= 4 && ev.type == ButtonRelease) {
                            if (b == 1) icon_post(ic, 0x400, x, y);       /* NIN_SELECT */
                            if (b == 3) icon_post(ic, 0x7B, x, y);        /* WM_CONTEXTMENU */
                        }
                    }
                } else if (ic->bwin && ev.xany.window == ic->bwin) {
                    if (ev.type == Expose) {
                        XSetForeground(d, gc, ink.pixel);
                        draw_text16(d, ic->bwin, gc, font, 8, 18, ic->infotitle, BW - 16);
                        draw_text16(d, ic->bwin, gc, font, 8, 38, ic->info, BW - 16);
                        if (w_len(ic->info) > 0 && font) {
                            WCHAR *rest = ic->info; int n = 0;
                            XChar2b b[256];
                            for (; rest[n] && n < 255; n++) { b[n].byte1 = (unsigned char)(rest[n] >> 8); b[n].byte2 = (unsigned char)rest[n]; }
                            int k = n; while (k > 0 && XTextWidth16(font, b, k) > BW - 16) k--;
                            if (k < n) draw_text16(d, ic->bwin, gc, font, 8, 54, rest + k, BW - 16);
                        }
                    } else if (ev.type == ButtonPress && ic->balloon_until) {
                        XUnmapWindow(d, ic->bwin);
                        ic->balloon_until = 0;
                        icon_post(ic, 0x405, 0, 0);          /* NIN_BALLOONUSERCLICK */
                    }
                }
            }
            pthread_mutex_unlock(&g_ilk);
        }
        XFlush(d);
        struct pollfd pf[2] = { { xfd, POLLIN, 0 }, { g_wake[0], POLLIN, 0 } };
        int timeout = -1;
        if (next_due) { uint64_t t = ms_now(); timeout = next_due > t ? (int)(next_due - t) : 0; }
        poll(pf, 2, timeout);
        if (pf[1].revents) { char b[64]; while (read(g_wake[0], b, sizeof b) > 0) {} }
    }
    return NULL;
}

static void tray_wake(void)
{
    if (!g_tray_started) {
        if (pipe2(g_wake, O_CLOEXEC | O_NONBLOCK) != 0) return;
        pthread_attr_t a;
        pthread_attr_init(&a);
        pthread_attr_setdetachstate(&a, PTHREAD_CREATE_DETACHED);
        g_tray_started = pthread_create(&g_tray_th, &a, tray_thread, NULL) == 0;
        pthread_attr_destroy(&a);
    }
    if (write(g_wake[1], "x", 1) < 0) {}
}

static ticon *icon_find(const NOTIFYICONDATAW *n)  /* g_ilk held */
{
    for (ticon *ic = g_icons; ic; ic = ic->next) {
        if (ic->dead) continue;
        if ((n->flags & NIF_GUID) ? (ic->use_guid && !memcmp(ic->guid, n->guid, 16)) : (ic->hwnd == (uintptr_t)n->hwnd && ic->uid == n->uid)) return ic;
    }
    return NULL;
}

static void icon_set(ticon *ic, const NOTIFYICONDATAW *n)
{
    if (n->flags & NIF_MESSAGE) ic->cbmsg = n->cbmsg;
    if (n->flags & NIF_TIP) memcpy(ic->tip, n->tip, sizeof ic->tip);
    if (n->flags & NIF_INFO) {
        memcpy(ic->info, n->info, sizeof ic->info);
        memcpy(ic->infotitle, n->infotitle, sizeof ic->infotitle);
        ic->info[255] = ic->infotitle[63] = 0;
        if (ic->info[0]) ic->want_balloon = 1; else ic->balloon_until = ic->balloon_until ? 1 : 0;
    }
    ic->tip[127] = 0;
}

EXPORT BOOL Shell_NotifyIconW(DWORD msg, NOTIFYICONDATAW *n)
{
    if (!n) return FALSE;
    BOOL ok = FALSE;
    pthread_mutex_lock(&g_ilk);
    ticon *ic = icon_find(n);
    switch (msg) {
    case 0:   /* NIM_ADD */
        if (ic) break;
        ic = calloc(1, sizeof *ic);
        ic->hwnd = (uintptr_t)n->hwnd; ic->uid = n->uid;
        if (n->flags & NIF_GUID) { ic->use_guid = 1; memcpy(ic->guid, n->guid, 16); }
        int used[64] = { 0 };
        for (ticon *o = g_icons; o; o = o->next) if (!o->dead && o->slot < 64) used[o->slot] = 1;
        while (ic->slot < 63 && used[ic->slot]) ic->slot++;
        icon_set(ic, n);
        ticon **pe = &g_icons; while (*pe) pe = &(*pe)->next; *pe = ic;
        ok = TRUE;
        break;
    case 1:   /* NIM_MODIFY */
        if (ic) { icon_set(ic, n); ok = TRUE; }
        break;
    case 2:   /* NIM_DELETE */
        if (ic) { ic->dead = 1; ok = TRUE; }
        break;
    case 3:   /* NIM_SETFOCUS */
        ok = ic != NULL;
        break;
    case 4:   /* NIM_SETVERSION */
        if (ic) { ic->version = n->version; ok = TRUE; }
        break;
    }
    pthread_mutex_unlock(&g_ilk);
    if (ok) tray_wake();
    return ok;
}

EXPORT int Shell_NotifyIconGetRect(const NOTIFYICONIDENTIFIER *id, int32_t *rect)
{
    if (!id || !rect) return (int)0x80070057;
    static const unsigned char zero[16];
    pthread_mutex_lock(&g_ilk);
    ticon *found = NULL;
    for (ticon *ic = g_icons; ic; ic = ic->next) {
        if (ic->dead) continue;
        if (memcmp(id->guid, zero, 16) ? (ic->use_guid && !memcmp(ic->guid, id->guid, 16)) : (ic->hwnd == (uintptr_t)id->hwnd && ic->uid == id->uid)) { found = ic; break; }
    }
    int slot = found ? found->slot : 0;
    pthread_mutex_unlock(&g_ilk);
    if (!found) return (int)0x80004005;
    int w = g_tray_w, h;
    if (!w) screen_size(&w, &h);
    rect[0] = w - (slot + 1) * (ICON + 4) - 2; rect[1] = 2;
    rect[2] = rect[0] + ICON + 2; rect[3] = rect[1] + ICON + 2;
    return 0;
}
