/* Self-test of the Windows stand-in (stubs/win32): loads the built lib<dll>.so files the way Mono
 * does and checks the parts that do real work without a display: file enumeration, named file
 * mappings between two processes, events, process handles, timer-queue timers, folder change
 * records, SHFileOperationW and StrCmpLogicalW.   Usage: w32selftest <folder of the .so files> */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>

typedef uint16_t WCHAR;
typedef void *HANDLE;
static int pass, fail;
#define CHECK(c, what) do { if (c) pass++; else { fail++; printf("FAILED: %s (line %d)\n", what, __LINE__); } } while (0)

/* '|' separates list entries; the result ends with two NULs */
static WCHAR *W(const char *s)
{
    static WCHAR b[8][2048];
    static int k;
    WCHAR *o = b[k++ % 8];
    int i = 0;
    for (; s[i]; i++) o[i] = s[i] == '|' ? 0 : (unsigned char)s[i];
    o[i] = o[i + 1] = 0;
    return o;
}
static int weq(const WCHAR *w, const char *s) { while (*s && *w == (unsigned char)*s) { w++; s++; } return !*s && !*w; }
static void *lib(const char *dir, const char *name)
{
    char p[4096];
    snprintf(p, sizeof p, "%s/lib%s.so", dir, name);
    void *h = dlopen(p, RTLD_NOW);
    if (!h) { printf("cannot load %s: %s\n", p, dlerror()); exit(2); }
    return h;
}
#define SYM(l, n) n = dlsym(l, #n); if (!n) { printf("missing %s\n", #n); exit(2); }

static HANDLE (*FindFirstFileW)(const WCHAR *, unsigned char *);
static int (*FindNextFileW)(HANDLE, unsigned char *), (*FindClose)(HANDLE);
static int (*GetFileAttributesExW)(const WCHAR *, int, unsigned char *);
static HANDLE (*CreateFileMappingW)(HANDLE, void *, unsigned, unsigned, unsigned, const WCHAR *);
static HANDLE (*OpenFileMappingW)(unsigned, int, const WCHAR *);
static void *(*MapViewOfFile)(HANDLE, unsigned, unsigned, unsigned, size_t);
static int (*UnmapViewOfFile)(void *), (*CloseHandle)(HANDLE), (*SetEvent)(HANDLE);
static HANDLE (*OpenProcess)(unsigned, int, unsigned), (*CreateEventW)(void *, int, int, void *);
static int (*GetExitCodeProcess)(HANDLE, unsigned *);
static unsigned (*WaitForSingleObject)(HANDLE, unsigned);
static int (*CreateTimerQueueTimer)(HANDLE *, HANDLE, void *, void *, unsigned, unsigned, unsigned);
static int (*DeleteTimerQueueTimer)(HANDLE, HANDLE, HANDLE);
static HANDLE (*CreateFileW)(const WCHAR *, unsigned, unsigned, void *, unsigned, unsigned, HANDLE);
static int (*ReadDirectoryChangesW)(HANDLE, void *, unsigned, int, unsigned, unsigned *, uintptr_t *, void *);
static int (*SHFileOperationW)(void *);
static int (*StrCmpLogicalW)(const WCHAR *, const WCHAR *);

static volatile int fired;
static void timer_cb(void *p, int f) { (void)p; (void)f; fired++; }

int main(int argc, char **argv)
{
    const char *dir = argc > 1 ? argv[1] : ".";
    void *k = lib(dir, "kernel32"), *s = lib(dir, "shell32"), *l = lib(dir, "shlwapi");
    SYM(k, FindFirstFileW) SYM(k, FindNextFileW) SYM(k, FindClose) SYM(k, GetFileAttributesExW)
    SYM(k, CreateFileMappingW) SYM(k, OpenFileMappingW) SYM(k, MapViewOfFile) SYM(k, UnmapViewOfFile)
    SYM(k, CloseHandle) SYM(k, SetEvent) SYM(k, OpenProcess) SYM(k, CreateEventW) SYM(k, GetExitCodeProcess)
    SYM(k, WaitForSingleObject) SYM(k, CreateTimerQueueTimer) SYM(k, DeleteTimerQueueTimer)
    SYM(k, CreateFileW) SYM(k, ReadDirectoryChangesW) SYM(s, SHFileOperationW) SYM(l, StrCmpLogicalW)

    char root[] = "/tmp/w32selftest.XXXXXX", cmd[8192], p[4096];
    if (!mkdtemp(root)) return 2;
    snprintf(cmd, sizeof cmd, "cd %s && mkdir -p src/Sub dst && echo one > src/A.TXT && echo two2 > src/b.txt && echo x > src/c.doc", root);
    if (system(cmd) != 0) return 2;

    /* enumeration: "\\?\" prefix, backslashes, wildcard and case */
    unsigned char fd[592];
    snprintf(p, sizeof p, "\\\\?\\C:%s\\SRC\\*.txt", root);
    HANDLE h = FindFirstFileW(W(p), fd);
    int n = 0, sawA = 0;
    if (h != (HANDLE)-1) { do { n++; if (weq((WCHAR *)(fd + 44), "A.TXT")) sawA = *(uint32_t *)(fd + 32) == 4; } while (FindNextFileW(h, fd)); FindClose(h); }
    CHECK(n == 2 && sawA, "FindFirstFileW *.txt finds A.TXT (4 bytes) and b.txt");
    snprintf(p, sizeof p, "%s/src/*", root);
    h = FindFirstFileW(W(p), fd);
    int dirs = 0;
    if (h != (HANDLE)-1) { do { if (*(uint32_t *)fd & 0x10) dirs++; } while (FindNextFileW(h, fd)); FindClose(h); }
    CHECK(dirs == 3, "FindFirstFileW * gives Sub, . and .. as folders");
    snprintf(p, sizeof p, "%s/none/*", root);
    CHECK(FindFirstFileW(W(p), fd) == (HANDLE)-1 && errno == 3, "missing folder: INVALID_HANDLE_VALUE, ERROR_PATH_NOT_FOUND");
    unsigned char ad[36];
    snprintf(p, sizeof p, "%s\\src\\B.TXT", root);
    CHECK(GetFileAttributesExW(W(p), 0, ad) && *(uint32_t *)(ad + 32) == 5 && !(*(uint32_t *)ad & 0x10), "GetFileAttributesExW size and attributes");

    /* named mapping seen by a second process, gone after the last close */
    char name[64];
    snprintf(name, sizeof name, "w32selftest%d", (int)getpid());
    CHECK(OpenFileMappingW(6, 1, W(name)) == NULL, "OpenFileMappingW before create fails");
    HANDLE m = CreateFileMappingW((HANDLE)-1, NULL, 4, 0, 5, W(name));
    CHECK(m && errno == 0, "CreateFileMappingW creates");
    int *v = MapViewOfFile(m, 0xF001F, 0, 0, 4);
    if (v) { *v = getpid(); UnmapViewOfFile(v); }
    fflush(stdout);
    pid_t c = fork();
    if (c == 0) {
        int r = 0;
        HANDLE m2 = OpenFileMappingW(6, 1, W(name));
        int *v2 = m2 ? MapViewOfFile(m2, 0xF001F, 0, 0, 5) : NULL;
        if (!v2 || *v2 != getppid()) r |= 1;
        HANDLE m3 = CreateFileMappingW((HANDLE)-1, NULL, 4, 0, 5, W(name));
        if (!m3 || errno != 183) r |= 2;
        HANDLE ph = OpenProcess(0x100400, 0, (unsigned)getppid());
        unsigned code = 0;
        if (!ph || !GetExitCodeProcess(ph, &code) || code != 0x103) r |= 4;
        if (WaitForSingleObject(ph, 100) != 258) r |= 8;
        _exit(r);
    }
    int st = 0;
    waitpid(c, &st, 0);
    CHECK(WIFEXITED(st) && WEXITSTATUS(st) == 0, "second process sees the mapping (183), the pid and a live process");
    CloseHandle(m);
    CHECK(OpenFileMappingW(6, 1, W(name)) == NULL, "mapping gone after the last close");
    fflush(stdout);
    c = fork();
    if (c == 0) { CreateFileMappingW((HANDLE)-1, NULL, 4, 0, 5, W(name)); _exit(0); }
    waitpid(c, &st, 0);
    CHECK(OpenFileMappingW(6, 1, W(name)) == NULL, "mapping gone after its process ended");
    HANDLE dead = OpenProcess(0, 0, (unsigned)c);
    CHECK(dead == NULL, "OpenProcess of an ended process fails");

    /* events and timers */
    HANDLE e = CreateEventW(NULL, 0, 0, NULL);
    CHECK(WaitForSingleObject(e, 20) == 258, "event not set: timeout");
    SetEvent(e);
    CHECK(WaitForSingleObject(e, 0) == 0 && WaitForSingleObject(e, 0) == 258, "auto-reset event");
    HANDLE t = NULL;
    CreateTimerQueueTimer(&t, NULL, (void *)timer_cb, NULL, 50, 0, 0);
    usleep(250000);
    CHECK(fired == 1, "timer-queue timer fires once");
    DeleteTimerQueueTimer(NULL, t, (HANDLE)-1);
    CreateTimerQueueTimer(&t, NULL, (void *)timer_cb, NULL, 200, 0, 0);
    DeleteTimerQueueTimer(NULL, t, NULL);
    usleep(300000);
    CHECK(fired == 1, "deleted timer does not fire");

    /* folder changes */
    snprintf(p, sizeof p, "%s\\dst", root);
    HANDLE d = CreateFileW(W(p), 1, 7, NULL, 3, 0x42000000, NULL);
    static unsigned char buf[8192];
    uintptr_t ov[4] = { 0, 0, 0, (uintptr_t)e };
    CHECK(d != (HANDLE)-1 && ReadDirectoryChangesW(d, buf, sizeof buf, 0, 23, NULL, ov, NULL), "ReadDirectoryChangesW starts");
    snprintf(cmd, sizeof cmd, "touch %s/dst/new.txt", root);
    if (system(cmd) != 0) fail++;
    CHECK(WaitForSingleObject(e, 3000) == 0 && *(uint32_t *)(buf + 4) == 1 && *(uint32_t *)(buf + 8) == 14 && weq((WCHAR *)(buf + 12), "new.txt"),
          "a new file gives an added record");
    snprintf(cmd, sizeof cmd, "mv %s/dst/new.txt %s/dst/old.txt", root, root);
    memset(buf, 0, 64);
    ReadDirectoryChangesW(d, buf, sizeof buf, 0, 23, NULL, ov, NULL);
    if (system(cmd) != 0) fail++;
    int ok = WaitForSingleObject(e, 3000) == 0;
    uint32_t next = *(uint32_t *)buf;
    CHECK(ok && *(uint32_t *)(buf + 4) == 4 && next && *(uint32_t *)(buf + next + 4) == 5 && weq((WCHAR *)(buf + next + 12), "old.txt"),
          "a rename gives old and new name records");
    CloseHandle(d);
    CloseHandle(e);

    /* SHFileOperationW: copy with wildcard, rename on collision, move, delete */
    struct { void *hwnd; uint32_t func; const WCHAR *from, *to; uint16_t flags; int ab; void *map; const WCHAR *title; } op;
    memset(&op, 0, sizeof op);
    char from[4096], to[4096];
    snprintf(from, sizeof from, "%s\\src\\*.txt|", root);
    snprintf(to, sizeof to, "%s\\dst|", root);
    op.func = 2; op.from = W(from); op.to = W(to); op.flags = 540;
    CHECK(SHFileOperationW(&op) == 0, "copy *.txt");
    CHECK(SHFileOperationW(&op) == 0, "copy again");
    struct stat sb;
    snprintf(p, sizeof p, "%s/dst/A (2).TXT", root);
    CHECK(stat(p, &sb) == 0, "rename on collision gives \"A (2).TXT\"");
    snprintf(from, sizeof from, "%s/src/c.doc|", root);
    snprintf(to, sizeof to, "%s/dst/moved.doc|", root);
    op.func = 1; op.from = W(from); op.to = W(to); op.flags = 541;
    snprintf(p, sizeof p, "%s/dst/moved.doc", root);
    CHECK(SHFileOperationW(&op) == 0 && stat(p, &sb) == 0, "move to a new name");
    snprintf(from, sizeof from, "%s/src|", root);
    op.func = 3; op.from = W(from); op.to = NULL; op.flags = 540;
    snprintf(p, sizeof p, "%s/src", root);
    CHECK(SHFileOperationW(&op) == 0 && stat(p, &sb) != 0, "delete a folder");

    /* natural order */
    CHECK(StrCmpLogicalW(W("file2"), W("file10")) < 0 && StrCmpLogicalW(W("File1"), W("file1")) == 0 &&
          StrCmpLogicalW(W("b"), W("A")) > 0, "StrCmpLogicalW");

    snprintf(cmd, sizeof cmd, "rm -rf %s", root);
    if (system(cmd) != 0) {}
    printf("stand-in self-test: %d checks passed, %d failed\n", pass, fail);
    return fail ? 1 : 0;
}
