/* Shared X11 part of the Windows stand-in under Mono (user32, shell32): a window message posted
 * to a Mono window travels as an X11 ClientMessage of type "_SWF_PostMessageAtom" (format 32,
 * data.l[0..3] = window, message, wParam, lParam), which Mono's X11 driver hands to the window's
 * WndProc; Mono's window handles are X11 window ids. Each library keeps its own connection. */
#ifndef W32_X11POST_H
#define W32_X11POST_H
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <pthread.h>

static Display *g_post_dpy;
static Atom g_post_atom;
static pthread_mutex_t g_post_lk = PTHREAD_MUTEX_INITIALIZER;
static int (*g_prev_err)(Display *, XErrorEvent *);
static int g_err_set;

/* Errors on the stand-in's own connections (a window that has gone away) are dropped; others
 * go on to the handler that was there before. */
static int x_err(Display *d, XErrorEvent *e)
{
    if (d == g_post_dpy) return 0;
    return g_prev_err ? g_prev_err(d, e) : 0;
}

static Display *post_dpy(void)
{
    pthread_mutex_lock(&g_post_lk);
    if (!g_post_dpy) {
        XInitThreads();
        g_post_dpy = XOpenDisplay(NULL);
        if (g_post_dpy) {
            g_post_atom = XInternAtom(g_post_dpy, "_SWF_PostMessageAtom", False);
            if (!g_err_set) { g_prev_err = XSetErrorHandler(x_err); g_err_set = 1; }
        }
    }
    pthread_mutex_unlock(&g_post_lk);
    return g_post_dpy;
}

static int post_msg(uintptr_t hwnd, uint32_t msg, uintptr_t wp, uintptr_t lp)
{
    Display *d = post_dpy();
    if (!d || !hwnd || hwnd == 0xFFFF) return 0;
    XEvent ev;
    memset(&ev, 0, sizeof ev);
    ev.xclient.type = ClientMessage;
    ev.xclient.display = d;
    ev.xclient.window = (Window)hwnd;
    ev.xclient.message_type = g_post_atom;
    ev.xclient.format = 32;
    ev.xclient.data.l[0] = (long)hwnd;
    ev.xclient.data.l[1] = (long)msg;
    ev.xclient.data.l[2] = (long)wp;
    ev.xclient.data.l[3] = (long)lp;
    Status s = XSendEvent(d, (Window)hwnd, False, NoEventMask, &ev);
    XFlush(d);
    return s != 0;
}

static void screen_size(int *w, int *h)
{
    Display *d = post_dpy();
    if (d) { *w = DisplayWidth(d, DefaultScreen(d)); *h = DisplayHeight(d, DefaultScreen(d)); }
    else { *w = 1024; *h = 768; }
}
#endif
