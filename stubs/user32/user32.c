/*
 * A stand-in for Windows' user32.dll, so PauseFocus runs under Mono on X11.
 * Not part of the product: on Windows the real user32.dll is used.
 *
 * It exports the user32 functions that NativeMethods and HotkeyWindow declare. Windows are
 * the X display's top-level windows (children of the root); "topmost" is _NET_WM_STATE_ABOVE
 * in the window's _NET_WM_STATE property. Hotkeys are key grabs on the root window, watched by
 * a thread with its own display connection, which posts WM_HOTKEY to the registering window
 * the way Mono's own PostMessage does.
 */
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/keysym.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef int BOOL;
typedef uint16_t WCHAR;
typedef intptr_t HWND;

#define WM_HOTKEY 0x0312
#define SW_HIDE 0
#define GWL_EXSTYLE (-20)
#define WS_EX_TOPMOST 0x8
#define SWP_NOSIZE 0x1
#define SWP_NOMOVE 0x2
#define SWP_NOZORDER 0x4
#define SWP_SHOWWINDOW 0x40
#define SWP_HIDEWINDOW 0x80
#define MOD_ALT 1
#define MOD_CONTROL 2
#define MOD_SHIFT 4
#define MOD_WIN 8

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *dpy;  /* window calls, always under lock */
static int x_error;   /* set by trap_handler while an error trap is on */
static Display *trap_dpy;
static XErrorHandler old_handler;
static pthread_mutex_t trap_lock = PTHREAD_MUTEX_INITIALIZER;

/* Errors on another connection, such as Mono's own, go on to the handler that was there. */
static int trap_handler(Display *d, XErrorEvent *e)
{
    if (d != trap_dpy)
        return old_handler ? old_handler(d, e) : 0;
    x_error = 1;
    return 0;
}

/* Only this library's own requests are trapped, one connection at a time; the previous
   handler is back right after. */
static void trap_on(Display *d)
{
    pthread_mutex_lock(&trap_lock);
    trap_dpy = d;
    x_error = 0;
    old_handler = XSetErrorHandler(trap_handler);
}

static int trap_off(void)
{
    XSync(trap_dpy, False);
    XSetErrorHandler(old_handler);
    int r = x_error;
    trap_dpy = NULL;
    pthread_mutex_unlock(&trap_lock);
    return r;
}

static Display *display(void)
{
    if (!dpy)
        dpy = XOpenDisplay(NULL);
    return dpy;
}

static Atom atom(const char *name) { return XInternAtom(dpy, name, False); }

/* The window's map state, or -1 when there is no such window. */
static int map_state(Window w)
{
    XWindowAttributes a;
    if (!w || !display())
        return -1;
    trap_on(dpy);
    Status ok = XGetWindowAttributes(dpy, w, &a);
    return (trap_off() || !ok) ? -1 : a.map_state;
}

static int exists(Window w) { return map_state(w) != -1; }

BOOL IsWindow(HWND h)
{
    pthread_mutex_lock(&lock);
    BOOL r = exists((Window)h);
    pthread_mutex_unlock(&lock);
    return r;
}

/* ---- title: _NET_WM_NAME (UTF-8), else WM_NAME, as UTF-16 ---- */

static char *title_utf8(Window w, int *is_utf8)
{
    Atom type;
    int format;
    unsigned long n, after;
    unsigned char *data = NULL;
    trap_on(dpy);
    XGetWindowProperty(dpy, w, atom("_NET_WM_NAME"), 0, 65536, False, atom("UTF8_STRING"),
                       &type, &format, &n, &after, &data);
    if (!trap_off() && data && type == atom("UTF8_STRING")) {
        *is_utf8 = 1;
        return (char *)data;
    }
    if (data)
        XFree(data);
    char *name = NULL;
    trap_on(dpy);
    XFetchName(dpy, w, &name);
    trap_off();
    *is_utf8 = 0;
    return name;
}

/* Decodes into out (when given) and returns the count of UTF-16 units. */
static int to_utf16(const unsigned char *s, int utf8, WCHAR *out, int max)
{
    int n = 0;
    while (*s) {
        uint32_t c = *s++;
        if (utf8 && c >= 0xC0) {
            int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : 1;
            c &= 0x3F >> more;
            for (; more && (*s & 0xC0) == 0x80; more--)
                c = (c << 6) | (*s++ & 0x3F);
        }
        if (c >= 0x10000) {
            if (out && n + 1 < max) {
                out[n] = (WCHAR)(0xD800 + ((c - 0x10000) >> 10));
                out[n + 1] = (WCHAR)(0xDC00 + ((c - 0x10000) & 0x3FF));
            }
            n += 2;
        } else {
            if (out && n < max)
                out[n] = (WCHAR)c;
            n++;
        }
    }
    return n;
}

static int window_text(HWND h, WCHAR *buf, int max)
{
    int n = 0, utf8;
    pthread_mutex_lock(&lock);
    if (exists((Window)h)) {
        char *t = title_utf8((Window)h, &utf8);
        if (t) {
            n = to_utf16((unsigned char *)t, utf8, buf, max - 1);
            XFree(t);
        }
    }
    pthread_mutex_unlock(&lock);
    if (!buf)
        return n;
    if (max <= 0)
        return 0;
    if (n > max - 1)
        n = max - 1;
    buf[n] = 0;
    return n;
}

int GetWindowTextLengthW(HWND h) { return window_text(h, NULL, 0); }

int GetWindowTextW(HWND h, WCHAR *buf, int max) { return window_text(h, buf, max); }

/* ---- focus, stacking and visibility ---- */

static Window toplevel(Window w)
{
    Window root, parent, *kids;
    unsigned int n;
    for (;;) {
        if (!XQueryTree(dpy, w, &root, &parent, &kids, &n))
            return 0;
        if (kids)
            XFree(kids);
        if (w == root)
            return 0;
        if (parent == root)
            return w;
        w = parent;
    }
}

HWND GetForegroundWindow(void)
{
    Window focus = 0;
    int revert;
    pthread_mutex_lock(&lock);
    if (display()) {
        XGetInputFocus(dpy, &focus, &revert);
        if (focus == None || focus == PointerRoot)
            focus = 0;
        else {
            trap_on(dpy);
            focus = toplevel(focus);
            if (trap_off())
                focus = 0;
        }
    }
    pthread_mutex_unlock(&lock);
    return (HWND)focus;
}

BOOL SetForegroundWindow(HWND h)
{
    BOOL r = 0;
    pthread_mutex_lock(&lock);
    if (map_state((Window)h) == IsViewable) {
        trap_on(dpy);
        XRaiseWindow(dpy, (Window)h);
        XSetInputFocus(dpy, (Window)h, RevertToParent, CurrentTime);
        r = !trap_off();
    }
    pthread_mutex_unlock(&lock);
    return r;
}

BOOL BringWindowToTop(HWND h)
{
    BOOL r = 0;
    pthread_mutex_lock(&lock);
    if (exists((Window)h)) {
        trap_on(dpy);
        XRaiseWindow(dpy, (Window)h);
        r = !trap_off();
    }
    pthread_mutex_unlock(&lock);
    return r;
}

BOOL IsIconic(HWND h)
{
    pthread_mutex_lock(&lock);
    BOOL r = map_state((Window)h) == IsUnmapped;
    pthread_mutex_unlock(&lock);
    return r;
}

/* Returns whether the window was visible before. */
BOOL ShowWindow(HWND h, int cmd)
{
    pthread_mutex_lock(&lock);
    int state = map_state((Window)h);
    BOOL was = state != -1 && state != IsUnmapped;
    if (state != -1) {
        trap_on(dpy);
        if (cmd == SW_HIDE)
            XUnmapWindow(dpy, (Window)h);
        else
            XMapRaised(dpy, (Window)h);
        trap_off();
    }
    pthread_mutex_unlock(&lock);
    return was;
}

static int has_above(Window w)
{
    Atom type, above = atom("_NET_WM_STATE_ABOVE");
    int format, found = 0;
    unsigned long n = 0, after;
    unsigned char *data = NULL;
    trap_on(dpy);
    XGetWindowProperty(dpy, w, atom("_NET_WM_STATE"), 0, 1024, False, XA_ATOM,
                       &type, &format, &n, &after, &data);
    trap_off();
    for (unsigned long i = 0; data && format == 32 && i < n; i++)
        found |= ((Atom *)data)[i] == above;
    if (data)
        XFree(data);
    return found;
}

/* Adds or removes _NET_WM_STATE_ABOVE in the property, and asks a window manager, where one
   runs, to do the same (EWMH: a _NET_WM_STATE message to the root). */
static void set_above(Window w, int on)
{
    Atom state = atom("_NET_WM_STATE"), above = atom("_NET_WM_STATE_ABOVE");
    Atom type, *list = NULL;
    int format;
    unsigned long n = 0, after;
    unsigned char *data = NULL;
    XGetWindowProperty(dpy, w, state, 0, 1024, False, XA_ATOM, &type, &format, &n, &after, &data);
    list = calloc(n + 1, sizeof(Atom));
    unsigned long k = 0;
    for (unsigned long i = 0; data && format == 32 && i < n; i++)
        if (((Atom *)data)[i] != above)
            list[k++] = ((Atom *)data)[i];
    if (on)
        list[k++] = above;
    XChangeProperty(dpy, w, state, XA_ATOM, 32, PropModeReplace, (unsigned char *)list, (int)k);
    free(list);
    if (data)
        XFree(data);

    XEvent ev;
    memset(&ev, 0, sizeof ev);
    ev.xclient.type = ClientMessage;
    ev.xclient.window = w;
    ev.xclient.message_type = state;
    ev.xclient.format = 32;
    ev.xclient.data.l[0] = on ? 1 : 0;
    ev.xclient.data.l[1] = (long)above;
    ev.xclient.data.l[3] = 1;
    XSendEvent(dpy, DefaultRootWindow(dpy), False,
               SubstructureRedirectMask | SubstructureNotifyMask, &ev);
}

BOOL SetWindowPos(HWND h, HWND after, int x, int y, int cx, int cy, unsigned int flags)
{
    Window w = (Window)h;
    BOOL r = 0;
    pthread_mutex_lock(&lock);
    if (exists(w)) {
        trap_on(dpy);
        if (!(flags & SWP_NOMOVE))
            XMoveWindow(dpy, w, x, y);
        if (!(flags & SWP_NOSIZE) && cx > 0 && cy > 0)
            XResizeWindow(dpy, w, (unsigned)cx, (unsigned)cy);
        if (flags & SWP_SHOWWINDOW)
            XMapWindow(dpy, w);
        if (flags & SWP_HIDEWINDOW)
            XUnmapWindow(dpy, w);
        if (!(flags & SWP_NOZORDER)) {
            if (after == -1 || after == -2)
                set_above(w, after == -1);
            if (after == 1)
                XLowerWindow(dpy, w);
            else if (after != -2)
                XRaiseWindow(dpy, w);
        }
        r = !trap_off();
    }
    pthread_mutex_unlock(&lock);
    return r;
}

int GetWindowLongW(HWND h, int index)
{
    int r = 0;
    pthread_mutex_lock(&lock);
    if (index == GWL_EXSTYLE && exists((Window)h) && has_above((Window)h))
        r = WS_EX_TOPMOST;
    pthread_mutex_unlock(&lock);
    return r;
}

/* ---- hotkeys ---- */

typedef struct { HWND hwnd; int id; unsigned int vk, mods; KeyCode code; unsigned int mask; } Hotkey;

static Hotkey hotkeys[64];
static int hotkey_count;
static Display *hk_dpy;       /* only the hotkey thread uses it */
static int wake[2];           /* a byte here asks the thread to run `request` */
static pthread_mutex_t hk_lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t hk_done = PTHREAD_COND_INITIALIZER;
static struct { int pending, grab, ok; KeyCode code; unsigned int mask; } request;

static KeySym keysym_of(unsigned int vk)
{
    static const struct { unsigned int vk; KeySym sym; } named[] = {
        {0x03, XK_Break}, {0x08, XK_BackSpace}, {0x09, XK_Tab}, {0x0C, XK_Clear},
        {0x0D, XK_Return}, {0x13, XK_Pause}, {0x14, XK_Caps_Lock}, {0x1B, XK_Escape},
        {0x20, XK_space}, {0x21, XK_Prior}, {0x22, XK_Next}, {0x23, XK_End}, {0x24, XK_Home},
        {0x25, XK_Left}, {0x26, XK_Up}, {0x27, XK_Right}, {0x28, XK_Down}, {0x29, XK_Select},
        {0x2A, XK_Print}, {0x2B, XK_Execute}, {0x2C, XK_Print}, {0x2D, XK_Insert},
        {0x2E, XK_Delete}, {0x2F, XK_Help}, {0x5B, XK_Super_L}, {0x5C, XK_Super_R},
        {0x5D, XK_Menu}, {0x6A, XK_KP_Multiply}, {0x6B, XK_KP_Add}, {0x6C, XK_KP_Separator},
        {0x6D, XK_KP_Subtract}, {0x6E, XK_KP_Decimal}, {0x6F, XK_KP_Divide},
        {0x90, XK_Num_Lock}, {0x91, XK_Scroll_Lock}, {0xBA, XK_semicolon}, {0xBB, XK_equal},
        {0xBC, XK_comma}, {0xBD, XK_minus}, {0xBE, XK_period}, {0xBF, XK_slash},
        {0xC0, XK_grave}, {0xDB, XK_bracketleft}, {0xDC, XK_backslash},
        {0xDD, XK_bracketright}, {0xDE, XK_apostrophe},
    };
    if (vk >= 'A' && vk <= 'Z')
        return XK_a + (vk - 'A');
    if (vk >= '0' && vk <= '9')
        return XK_0 + (vk - '0');
    if (vk >= 0x60 && vk <= 0x69)
        return XK_KP_0 + (vk - 0x60);
    if (vk >= 0x70 && vk <= 0x87)
        return XK_F1 + (vk - 0x70);
    for (size_t i = 0; i < sizeof named / sizeof named[0]; i++)
        if (named[i].vk == vk)
            return named[i].sym;
    return NoSymbol;
}

static unsigned int mask_of(unsigned int mods)
{
    return (mods & MOD_ALT ? Mod1Mask : 0) | (mods & MOD_CONTROL ? ControlMask : 0) |
           (mods & MOD_SHIFT ? ShiftMask : 0) | (mods & MOD_WIN ? Mod4Mask : 0);
}

/* Caps Lock and Num Lock (Mod2) must not stop a hotkey, so each grab is made four times. */
static const unsigned int lock_masks[] = {0, LockMask, Mod2Mask, LockMask | Mod2Mask};

static void run_request(void)
{
    Window root = DefaultRootWindow(hk_dpy);
    trap_on(hk_dpy);
    for (int i = 0; i < 4; i++) {
        if (request.grab)
            XGrabKey(hk_dpy, request.code, request.mask | lock_masks[i], root, False,
                     GrabModeAsync, GrabModeAsync);
        else
            XUngrabKey(hk_dpy, request.code, request.mask | lock_masks[i], root);
    }
    request.ok = !trap_off();
    if (request.grab && !request.ok) { /* refused: drop whatever part was granted */
        trap_on(hk_dpy);
        for (int i = 0; i < 4; i++)
            XUngrabKey(hk_dpy, request.code, request.mask | lock_masks[i], root);
        trap_off();
    }
}

/* Mono's X11 driver turns this ClientMessage into a posted message for the window. */
static void post_hotkey(const Hotkey *k)
{
    XEvent ev;
    memset(&ev, 0, sizeof ev);
    ev.xclient.type = ClientMessage;
    ev.xclient.window = (Window)k->hwnd;
    ev.xclient.message_type = XInternAtom(hk_dpy, "_SWF_PostMessageAtom", False);
    ev.xclient.format = 32;
    ev.xclient.data.l[0] = (long)k->hwnd;
    ev.xclient.data.l[1] = WM_HOTKEY;
    ev.xclient.data.l[2] = k->id;
    ev.xclient.data.l[3] = (long)((k->vk << 16) | k->mods);
    trap_on(hk_dpy);
    XSendEvent(hk_dpy, (Window)k->hwnd, False, NoEventMask, &ev);
    trap_off();
}

static void *hotkey_thread(void *arg)
{
    (void)arg;
    for (;;) {
        while (XPending(hk_dpy)) {
            XEvent ev;
            XNextEvent(hk_dpy, &ev);
            if (ev.type != KeyPress)
                continue;
            unsigned int mask = ev.xkey.state & (ShiftMask | ControlMask | Mod1Mask | Mod4Mask);
            pthread_mutex_lock(&hk_lock);
            for (int i = 0; i < hotkey_count; i++)
                if (hotkeys[i].code == ev.xkey.keycode && hotkeys[i].mask == mask)
                    post_hotkey(&hotkeys[i]);
            pthread_mutex_unlock(&hk_lock);
        }
        struct pollfd p[2] = {{ConnectionNumber(hk_dpy), POLLIN, 0}, {wake[0], POLLIN, 0}};
        poll(p, 2, -1);
        if (p[1].revents & POLLIN) {
            char c;
            if (read(wake[0], &c, 1) == 1) {
                pthread_mutex_lock(&hk_lock);
                run_request();
                request.pending = 0;
                pthread_cond_broadcast(&hk_done);
                pthread_mutex_unlock(&hk_lock);
            }
        }
    }
    return NULL;
}

/* Called with hk_lock held: hands one grab or ungrab to the hotkey thread and waits for it. */
static int ask_thread(int grab, KeyCode code, unsigned int mask)
{
    if (!hk_dpy) {
        pthread_t t;
        if (!(hk_dpy = XOpenDisplay(NULL)) || pipe(wake) != 0)
            return 0;
        pthread_create(&t, NULL, hotkey_thread, NULL);
        pthread_detach(t);
    }
    request.grab = grab;
    request.code = code;
    request.mask = mask;
    request.pending = 1;
    if (write(wake[1], "x", 1) != 1)
        return 0;
    while (request.pending)
        pthread_cond_wait(&hk_done, &hk_lock);
    return request.ok;
}

BOOL RegisterHotKey(HWND h, int id, unsigned int mods, unsigned int vk)
{
    KeySym sym = keysym_of(vk);
    BOOL ok = 0;
    pthread_mutex_lock(&lock);
    KeyCode code = (sym != NoSymbol && display()) ? XKeysymToKeycode(dpy, sym) : 0;
    pthread_mutex_unlock(&lock);
    if (!code)
        return 0;
    unsigned int mask = mask_of(mods);
    pthread_mutex_lock(&hk_lock);
    int taken = hotkey_count >= (int)(sizeof hotkeys / sizeof hotkeys[0]);
    for (int i = 0; i < hotkey_count; i++)
        taken |= hotkeys[i].code == code && hotkeys[i].mask == mask;
    if (!taken && ask_thread(1, code, mask)) {
        hotkeys[hotkey_count++] = (Hotkey){h, id, vk, mods & 0xF, code, mask};
        ok = 1;
    }
    pthread_mutex_unlock(&hk_lock);
    return ok;
}

BOOL UnregisterHotKey(HWND h, int id)
{
    BOOL ok = 0;
    pthread_mutex_lock(&hk_lock);
    for (int i = 0; i < hotkey_count; i++) {
        if (hotkeys[i].hwnd == h && hotkeys[i].id == id) {
            ask_thread(0, hotkeys[i].code, hotkeys[i].mask);
            hotkeys[i] = hotkeys[--hotkey_count];
            ok = 1;
            break;
        }
    }
    pthread_mutex_unlock(&hk_lock);
    return ok;
}
