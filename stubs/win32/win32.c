/* Stand-in for the Windows DLLs user32 and gdi32, for the calls that 003 (clsMtdScreen,
 * clsMtdWindow) and 004 (frmScrMain) declare, on X11 under Mono (mapped in by <dllmap> in
 * App.dll.config and FendaVelnspScreen.exe.config):
 *   user32: GetDesktopWindow, GetDC, ReleaseDC, GetWindowRect, SwitchToThisWindow, RegisterHotKey
 *   gdi32:  StretchBlt
 * A window handle is an X window id (what Form.Handle is on Mono), the desktop is the root window
 * of DISPLAY, and a DC from GetDC is the window itself. StretchBlt reads the source with XGetImage
 * and draws it into the destination, which on Mono is the libgdiplus GpGraphics that
 * Graphics.GetHdc returns. A registered hotkey is an X key grab on the root window; its key press
 * is posted to the window as WM_HOTKEY through Mono's own post-message client message. Failures
 * set the Windows error code (errno, which Mono reads as the last Win32 error). */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <X11/Xatom.h>
#include <X11/keysym.h>
#include <dlfcn.h>
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define SRCCOPY 0x00CC0020
#define ERROR_INVALID_WINDOW_HANDLE 1400
#define ERROR_HOTKEY_ALREADY_REGISTERED 1409
#define WM_HOTKEY 0x0312

typedef struct { int32_t left, top, right, bottom; } RECT;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *dpy;
static int trapped;
static XErrorHandler prev_handler;

static int trap_handler(Display *d, XErrorEvent *e)
{
    trapped = e->error_code;
    return 0;
}

/* Runs with lock held: X errors of the calls between trap_on and trap_off are caught, not fatal. */
static void trap_on(void) { trapped = 0; prev_handler = XSetErrorHandler(trap_handler); }
static int trap_off(Display *d) { XSync(d, False); XSetErrorHandler(prev_handler); return trapped; }

static Display *display(void)
{
    if (!dpy) dpy = XOpenDisplay(NULL);
    return dpy;
}

static int has_property(Window w, const char *name)
{
    Atom type; int format; unsigned long n, after; unsigned char *data = NULL;
    int found = XGetWindowProperty(dpy, w, XInternAtom(dpy, name, False), 0, 4, False,
                                   AnyPropertyType, &type, &format, &n, &after, &data) == Success
                && type != None;
    if (data) XFree(data);
    return found;
}

/* The top-level a window stands for: itself when the window manager manages it (WM_STATE) or it
 * is a child of the root; else its parent when that one is (on Mono a form's handle is the client
 * window inside the form's top-level window). */
static Window toplevel(Window w)
{
    Window root, parent, *kids = NULL; unsigned int n;
    if (has_property(w, "WM_STATE") || !XQueryTree(dpy, w, &root, &parent, &kids, &n)) return w;
    if (kids) XFree(kids);
    if (parent == root) return w;
    if (has_property(parent, "WM_STATE")) return parent;
    Window grand = parent; kids = NULL;
    if (XQueryTree(dpy, parent, &root, &grand, &kids, &n) && kids) XFree(kids);
    return grand == root ? parent : w;
}

void *GetDesktopWindow(void)
{
    pthread_mutex_lock(&lock);
    void *w = display() ? (void *)DefaultRootWindow(dpy) : NULL;
    pthread_mutex_unlock(&lock);
    return w;
}

void *GetDC(void *hwnd)
{
    return hwnd ? hwnd : GetDesktopWindow();
}

int ReleaseDC(void *hwnd, void *hdc)
{
    return hdc != NULL;
}

typedef int (*GdipCreateBitmapFromScan0_t)(int, int, int, int, unsigned char *, void **);
typedef int (*GdipDrawImageRectI_t)(void *, void *, int, int, int, int);
typedef int (*GdipDisposeImage_t)(void *);
typedef int (*GdipGetDC_t)(void *, void **);
typedef int (*GdipReleaseDC_t)(void *, void *);

static unsigned shift_of(unsigned long mask) { unsigned s = 0; while (mask && !(mask & 1)) { mask >>= 1; s++; } return s; }
static unsigned channel(unsigned long pixel, unsigned long mask)
{
    unsigned long max = mask >> shift_of(mask);
    return max ? (unsigned)(((pixel & mask) >> shift_of(mask)) * 255 / max) : 0;
}

int StretchBlt(void *hdcDest, int x, int y, int w, int h, void *hdcSrc, int xs, int ys, int ws,
               int hs, int rop)
{
    static void *gdip;
    if (rop != SRCCOPY || !hdcDest || !hdcSrc || w <= 0 || h <= 0 || ws <= 0 || hs <= 0) return 0;
    if (!gdip && !(gdip = dlopen("libgdiplus.so.0", RTLD_LAZY))) return 0;
    GdipCreateBitmapFromScan0_t create = (GdipCreateBitmapFromScan0_t)dlsym(gdip, "GdipCreateBitmapFromScan0");
    GdipDrawImageRectI_t draw = (GdipDrawImageRectI_t)dlsym(gdip, "GdipDrawImageRectI");
    GdipDisposeImage_t dispose = (GdipDisposeImage_t)dlsym(gdip, "GdipDisposeImage");
    GdipGetDC_t get_dc = (GdipGetDC_t)dlsym(gdip, "GdipGetDC");
    GdipReleaseDC_t release_dc = (GdipReleaseDC_t)dlsym(gdip, "GdipReleaseDC");
    uint32_t *pixels = malloc((size_t)ws * hs * 4);
    if (!create || !draw || !dispose || !get_dc || !release_dc || !pixels) { free(pixels); return 0; }
    for (long i = 0; i < (long)ws * hs; i++) pixels[i] = 0xFF000000; /* black outside the source */

    pthread_mutex_lock(&lock);
    XWindowAttributes a;
    int ok = 0;
    if (display()) {
        trap_on();
        ok = XGetWindowAttributes(dpy, (Window)hdcSrc, &a);
        /* Only the part of the source rectangle inside the window can be read. */
        int x0 = xs < 0 ? 0 : xs, y0 = ys < 0 ? 0 : ys;
        int x1 = xs + ws > a.width ? a.width : xs + ws, y1 = ys + hs > a.height ? a.height : ys + hs;
        XImage *img = ok && x1 > x0 && y1 > y0
            ? XGetImage(dpy, (Window)hdcSrc, x0, y0, x1 - x0, y1 - y0, AllPlanes, ZPixmap) : NULL;
        if (img) {
            for (int r = 0; r < y1 - y0; r++)
                for (int c = 0; c < x1 - x0; c++) {
                    unsigned long p = XGetPixel(img, c, r);
                    pixels[(long)(r + y0 - ys) * ws + (c + x0 - xs)] = 0xFF000000
                        | channel(p, img->red_mask) << 16 | channel(p, img->green_mask) << 8
                        | channel(p, img->blue_mask);
                }
            XDestroyImage(img);
        }
        ok = trap_off(dpy) == 0 && ok;
    }
    pthread_mutex_unlock(&lock);

    void *bitmap = NULL;
    if (ok && create(ws, hs, ws * 4, 0x00022009 /* PixelFormat32bppRGB */, (unsigned char *)pixels, &bitmap) == 0) {
        /* The Graphics is busy while its HDC is out: it is given back for the drawing and taken
         * again, so that the caller's ReleaseHdc still finds it held. */
        void *again = NULL;
        ok = release_dc(hdcDest, hdcDest) == 0 && draw(hdcDest, bitmap, x, y, w, h) == 0;
        get_dc(hdcDest, &again);
        dispose(bitmap);
    } else ok = 0;
    free(pixels);
    return ok;
}

int GetWindowRect(void *hwnd, RECT *rect)
{
    int ok = 0;
    pthread_mutex_lock(&lock);
    if (hwnd && display()) {
        trap_on();
        Window w = toplevel((Window)hwnd), child;
        XWindowAttributes a;
        int x, y;
        if (XGetWindowAttributes(dpy, w, &a)
            && XTranslateCoordinates(dpy, w, a.root, -a.border_width, -a.border_width, &x, &y, &child)) {
            long left = 0, right = 0, top = 0, bottom = 0;
            Atom type; int format; unsigned long n, after; unsigned char *data = NULL;
            /* The window manager's frame (title bar, borders) belongs to the window, as on Windows. */
            if (XGetWindowProperty(dpy, w, XInternAtom(dpy, "_NET_FRAME_EXTENTS", False), 0, 4,
                                   False, XA_CARDINAL, &type, &format, &n, &after, &data) == Success
                && data && n == 4) {
                long *e = (long *)data;
                left = e[0]; right = e[1]; top = e[2]; bottom = e[3];
            }
            if (data) XFree(data);
            rect->left = x - left;
            rect->top = y - top;
            rect->right = x + a.width + 2 * a.border_width + right;
            rect->bottom = y + a.height + 2 * a.border_width + bottom;
            ok = 1;
        }
        ok = trap_off(dpy) == 0 && ok;
    }
    pthread_mutex_unlock(&lock);
    if (!ok) errno = ERROR_INVALID_WINDOW_HANDLE;
    return ok;
}

int SwitchToThisWindow(void *hwnd, int altTab)
{
    int ok = 0;
    pthread_mutex_lock(&lock);
    if (hwnd && display()) {
        trap_on();
        Window w = toplevel((Window)hwnd);
        XEvent ev;
        memset(&ev, 0, sizeof ev);
        /* Asks the window manager to raise and focus it (2: as a pager, which it obeys). */
        ev.xclient.type = ClientMessage;
        ev.xclient.window = w;
        ev.xclient.message_type = XInternAtom(dpy, "_NET_ACTIVE_WINDOW", False);
        ev.xclient.format = 32;
        ev.xclient.data.l[0] = 2;
        ev.xclient.data.l[1] = CurrentTime;
        XSendEvent(dpy, DefaultRootWindow(dpy), False,
                   SubstructureRedirectMask | SubstructureNotifyMask, &ev);
        XRaiseWindow(dpy, w);
        XSetInputFocus(dpy, (Window)hwnd, RevertToParent, CurrentTime);
        ok = trap_off(dpy) == 0;
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

typedef struct {
    Window hwnd;
    int id, mods, vk, result;
    pthread_mutex_t m;
    pthread_cond_t done;
} Hotkey;

static KeySym keysym_of(int vk)
{
    if (vk == 0x2C) return XK_Print;                                 /* VK_SNAPSHOT */
    if ((vk >= 0x30 && vk <= 0x39) || (vk >= 0x41 && vk <= 0x5A)) return vk | 0x20 * (vk >= 0x41);
    if (vk >= 0x70 && vk <= 0x87) return XK_F1 + (vk - 0x70);        /* VK_F1 .. VK_F24 */
    return NoSymbol;
}

/* Each hotkey has its own X connection and thread: it grabs the key on the root window and posts
 * WM_HOTKEY to the window at each press. */
static void *hotkey_thread(void *arg)
{
    Hotkey *k = arg;
    Display *d = XOpenDisplay(NULL);
    unsigned int mods = (k->mods & 1 ? Mod1Mask : 0) | (k->mods & 2 ? ControlMask : 0)
                      | (k->mods & 4 ? ShiftMask : 0) | (k->mods & 8 ? Mod4Mask : 0);
    KeySym sym = keysym_of(k->vk);
    KeyCode code = d && sym != NoSymbol ? XKeysymToKeycode(d, sym) : 0;
    int error = 1;
    if (code) {
        static const unsigned int locks[] = { 0, LockMask, Mod2Mask, LockMask | Mod2Mask };
        pthread_mutex_lock(&lock);
        trap_on();
        for (int i = 0; i < 4; i++)
            XGrabKey(d, code, mods | locks[i], DefaultRootWindow(d), False, GrabModeAsync, GrabModeAsync);
        error = trap_off(d);
        pthread_mutex_unlock(&lock);
    }
    pthread_mutex_lock(&k->m);
    k->result = error ? -1 : 1;
    pthread_cond_signal(&k->done);
    pthread_mutex_unlock(&k->m);
    if (error) { if (d) XCloseDisplay(d); return NULL; }

    Atom post = XInternAtom(d, "_SWF_PostMessageAtom", False);
    for (;;) {
        XEvent ev;
        XNextEvent(d, &ev);
        if (ev.type != KeyPress || ev.xkey.keycode != code) continue;
        XEvent msg;
        memset(&msg, 0, sizeof msg);
        msg.xclient.type = ClientMessage;
        msg.xclient.window = k->hwnd;
        msg.xclient.message_type = post;
        msg.xclient.format = 32;
        msg.xclient.data.l[0] = (long)k->hwnd;
        msg.xclient.data.l[1] = WM_HOTKEY;
        msg.xclient.data.l[2] = k->id;
        msg.xclient.data.l[3] = (long)k->vk << 16 | k->mods;
        pthread_mutex_lock(&lock);
        trap_on();
        XSendEvent(d, k->hwnd, False, NoEventMask, &msg);
        trap_off(d);
        pthread_mutex_unlock(&lock);
    }
    return NULL;
}

intptr_t RegisterHotKey(void *hwnd, int id, int fsModifiers, int vk)
{
    Hotkey *k = calloc(1, sizeof *k);
    pthread_t t;
    if (!k) return 0;
    k->hwnd = (Window)hwnd; k->id = id; k->mods = fsModifiers; k->vk = vk;
    pthread_mutex_init(&k->m, NULL);
    pthread_cond_init(&k->done, NULL);
    if (pthread_create(&t, NULL, hotkey_thread, k) != 0) { free(k); return 0; }
    pthread_detach(t);
    pthread_mutex_lock(&k->m);
    while (!k->result) pthread_cond_wait(&k->done, &k->m);
    pthread_mutex_unlock(&k->m);
    if (k->result > 0) return 1;
    free(k);
    errno = ERROR_HOTKEY_ALREADY_REGISTERED;
    return 0;
}
