/* Stand-in for the Windows DLLs that the program calls (user32.dll, gdi32.dll), built as
 * libuser32.so / libUser32.so / libgdi32.so.  The window functions work against the X server.
 * Loaded with LD_PRELOAD, it also turns "\" into "/" in the file names that native code
 * (OpenCV's imread, libgdiplus's Bitmap.Save) opens, as MONO_IOMAP=all does for managed calls. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <fcntl.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/Xutil.h>

/* ---- file names with "\" ---- */
static const char *fix_path(const char *p, char *buf, size_t n)
{
    if (!p || !strchr(p, '\\') || strlen(p) >= n) return p;
    strcpy(buf, p);
    for (char *c = buf; *c; c++) if (*c == '\\') *c = '/';
    return buf;
}
#define WRAP_FOPEN(name) \
    FILE *name(const char *p, const char *m) { \
        static FILE *(*real)(const char *, const char *); char buf[4096]; \
        if (!real) real = dlsym(RTLD_NEXT, #name); \
        return real(fix_path(p, buf, sizeof buf), m); }
WRAP_FOPEN(fopen)
WRAP_FOPEN(fopen64)
#define WRAP_OPEN(name) \
    int name(const char *p, int flags, ...) { \
        static int (*real)(const char *, int, ...); char buf[4096]; int mode = 0; \
        if (!real) real = dlsym(RTLD_NEXT, #name); \
        if (flags & O_CREAT) { va_list ap; va_start(ap, flags); mode = va_arg(ap, int); va_end(ap); } \
        return real(fix_path(p, buf, sizeof buf), flags, mode); }
WRAP_OPEN(open)
WRAP_OPEN(open64)

/* ---- user32 / gdi32 ---- */
int SetProcessDPIAware(void) { return 1; }
int FlashWindowEx(void *info) { (void)info; return 1; }
int GetDeviceCaps(void *hdc, int index) { (void)hdc; return index == 90 ? 96 : 0; } /* LOGPIXELSY */
static int screen_dc; /* the screen's DC, which only GetDeviceCaps reads */
void *GetDC(void *hwnd) { (void)hwnd; return &screen_dc; }
int ReleaseDC(void *hwnd, void *hdc) { (void)hwnd; (void)hdc; return 1; }

/* ---- windows on the X server ---- */
static Display *disp;
static int (*prev_handler)(Display *, XErrorEvent *);
static int on_error(Display *d, XErrorEvent *e)
{
    /* errors on our own connection (a window that went away) are ignored */
    return d == disp ? 0 : (prev_handler ? prev_handler(d, e) : 0);
}
static Display *dpy(void)
{
    if (!disp) {
        disp = XOpenDisplay(NULL);
        if (disp) prev_handler = XSetErrorHandler(on_error);
    }
    return disp;
}
/* the ancestor of w that is a child of the root window */
static Window toplevel(Display *d, Window w)
{
    Window root, parent, *kids;
    unsigned int n;
    while (XQueryTree(d, w, &root, &parent, &kids, &n)) {
        if (kids) XFree(kids);
        if (parent == root || parent == 0) break;
        w = parent;
    }
    return w;
}
int SetForegroundWindow(long hwnd)
{
    Display *d = dpy();
    if (!d || !hwnd) return 0;
    Window w = toplevel(d, hwnd);
    XMapRaised(d, w);
    XSetInputFocus(d, w, RevertToParent, CurrentTime);
    XSync(d, False);
    return 1;
}
int ShowWindowAsync(long hwnd, int cmd)
{
    Display *d = dpy();
    if (!d || !hwnd) return 0;
    Window w = toplevel(d, hwnd);
    if (cmd == 0) XUnmapWindow(d, w); else XMapWindow(d, w);    /* SW_HIDE, else shown */
    XSync(d, False);
    return 1;
}
int IsIconic(long hwnd)
{
    Display *d = dpy();
    XWindowAttributes a;
    if (!d || !hwnd || !XGetWindowAttributes(d, toplevel(d, hwnd), &a)) return 0;
    return a.map_state != IsViewable;
}
static int has_title(Display *d, Window w, const char *title)
{
    Atom utf8 = XInternAtom(d, "UTF8_STRING", False), type;
    int fmt, hit = 0;
    unsigned long n, left;
    unsigned char *s = NULL;
    char *name = NULL;
    if (XGetWindowProperty(d, w, XInternAtom(d, "_NET_WM_NAME", False), 0, 4096, False, utf8,
                           &type, &fmt, &n, &left, &s) == Success && s) {
        hit = strcmp((char *)s, title) == 0;
        XFree(s);
    } else if (XFetchName(d, w, &name) && name) {
        hit = strcmp(name, title) == 0;
        XFree(name);
    }
    return hit;
}
static Window find_title(Display *d, Window w, const char *title, int depth)
{
    Window root, parent, *kids, found = 0;
    unsigned int n;
    if (!XQueryTree(d, w, &root, &parent, &kids, &n)) return 0;
    for (unsigned int i = 0; i < n && !found; i++)
        if (has_title(d, kids[i], title)) found = kids[i];
    for (unsigned int i = 0; i < n && !found && depth > 1; i++)
        found = find_title(d, kids[i], title, depth - 1);
    if (kids) XFree(kids);
    return found;
}
int FindWindowA(const char *cls, const char *title)
{
    Display *d = dpy();
    (void)cls;
    if (!d || !title) return 0;
    return (int)find_title(d, DefaultRootWindow(d), title, 2);
}
typedef struct { int left, top, right, bottom; } RECT;
int GetWindowRect(int hwnd, RECT *r)
{
    Display *d = dpy();
    XWindowAttributes a;
    Window child;
    int x, y;
    if (!d || !hwnd || !XGetWindowAttributes(d, hwnd, &a)) return 0;
    XTranslateCoordinates(d, hwnd, a.root, 0, 0, &x, &y, &child);
    r->left = x; r->top = y; r->right = x + a.width; r->bottom = y + a.height;
    return 1;
}
/* Under libgdiplus the DC that Graphics.GetHdc hands out is the GpGraphics itself: it is
 * released, the window's pixels are drawn into it, and it is taken again for ReleaseHdc. */
int PrintWindow(long hwnd, void *hdc, int flags)
{
    static int (*get_dc)(void *, void **), (*release_dc)(void *, void *),
        (*from_scan0)(int, int, int, int, void *, void **), (*draw)(void *, void *, int, int),
        (*dispose)(void *);
    Display *d = dpy();
    XWindowAttributes a;
    XImage *img;
    Window child;
    int x, y, sx, sy, w, h;
    void *bmp = NULL, *g = hdc;
    (void)flags;
    if (!get_dc) {
        void *lib = dlopen("libgdiplus.so.0", RTLD_LAZY);
        if (!lib) return 0;
        get_dc = dlsym(lib, "GdipGetDC"); release_dc = dlsym(lib, "GdipReleaseDC");
        from_scan0 = dlsym(lib, "GdipCreateBitmapFromScan0"); draw = dlsym(lib, "GdipDrawImageI");
        dispose = dlsym(lib, "GdipDisposeImage");
    }
    if (!d || !hwnd || !XGetWindowAttributes(d, hwnd, &a)) return 0;
    /* XGetImage takes only what lies on the screen */
    XTranslateCoordinates(d, hwnd, a.root, 0, 0, &x, &y, &child);
    sx = x < 0 ? -x : 0;
    sy = y < 0 ? -y : 0;
    w = (x + a.width > a.screen->width ? a.screen->width - x : a.width) - sx;
    h = (y + a.height > a.screen->height ? a.screen->height - y : a.height) - sy;
    if (w <= 0 || h <= 0) return 0;
    img = XGetImage(d, hwnd, sx, sy, w, h, AllPlanes, ZPixmap);
    if (!img) return 0;
    release_dc(g, hdc);
    if (from_scan0(img->width, img->height, img->bytes_per_line, 0x00022009 /* 32bppRGB */,
                   img->data, &bmp) == 0) {
        draw(g, bmp, sx, sy);
        dispose(bmp);
    }
    get_dc(g, &hdc);
    XDestroyImage(img);
    return 1;
}
