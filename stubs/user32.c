/* Stand-in for the Windows user32.dll calls that Form1 makes, built as libuser32.so on Xlib.
   A window handle is an X window id; handle 0 is no window. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <pthread.h>
#include <string.h>
#include <unistd.h>

typedef struct { int Left, Top, Right, Bottom; } RECT;
typedef struct { int x, y, mouseData, flags, time, dwExtraInfo; } MSLLHOOKSTRUCT;
typedef int (*HookProc)(int code, int wParam, MSLLHOOKSTRUCT *lParam);

static Display *dpy;
static volatile int hook;
static HookProc hookProc;

static XErrorHandler previous;
static pthread_once_t opened = PTHREAD_ONCE_INIT;

/* A window that is gone makes a call fail quietly, as on Windows, instead of ending the process;
   the errors of other connections go on to the handler that was there before. */
static int onError(Display *d, XErrorEvent *e)
{
    return d == dpy ? 0 : previous(d, e);
}

static void openDisplay(void)
{
    dpy = XOpenDisplay(NULL);
    previous = XSetErrorHandler(onError);
}

static Display *display(void)
{
    pthread_once(&opened, openDisplay);
    return dpy;
}

int GetSystemMetrics(int index)
{
    /* The caption and frame that Mono draws around a FixedToolWindow form here. */
    return index == 4 ? 19 : index == 7 ? 3 : 0;
}

int FindWindowA(const char *className, const char *title)
{
    Display *d = display();
    Window root, parent, *children, found = 0;
    unsigned int n, i;
    if (!XQueryTree(d, DefaultRootWindow(d), &root, &parent, &children, &n)) return 0;
    for (i = 0; i < n && !found; i++) {
        XClassHint hint = { NULL, NULL };
        char *name = NULL;
        XGetClassHint(d, children[i], &hint);
        XFetchName(d, children[i], &name);
        if ((!className || (hint.res_class && !strcmp(hint.res_class, className)))
            && (!title || (name && !strcmp(name, title))))
            found = children[i];
        if (hint.res_name) XFree(hint.res_name);
        if (hint.res_class) XFree(hint.res_class);
        if (name) XFree(name);
    }
    if (children) XFree(children);
    return (int)found;
}

int GetWindowRect(int hWnd, RECT *rect)
{
    Display *d = display();
    XWindowAttributes a;
    Window child;
    if (!hWnd || !XGetWindowAttributes(d, hWnd, &a)) return 0;
    XTranslateCoordinates(d, hWnd, a.root, 0, 0, &rect->Left, &rect->Top, &child);
    rect->Right = rect->Left + a.width;
    rect->Bottom = rect->Top + a.height;
    return 1;
}

int SetWindowPos(int hWnd, int insertAfter, int x, int y, int cx, int cy, int flags)
{
    Display *d = display();
    if (!hWnd) return 0;
    /* SWP_NOMOVE 2, SWP_NOSIZE 1 */
    if (!(flags & 2)) XMoveWindow(d, hWnd, x, y);
    if (!(flags & 1)) XResizeWindow(d, hWnd, cx, cy);
    XFlush(d);
    return 1;
}

int ShowWindow(int hWnd, int cmdShow)
{
    Display *d = display();
    XWindowAttributes a;
    if (!hWnd || !XGetWindowAttributes(d, hWnd, &a)) return 0;
    /* With no window manager, minimizing (SW_MINIMIZE 6) is what a manager's iconify does: unmap. */
    if (cmdShow == 6) XUnmapWindow(d, hWnd);
    XFlush(d);
    return a.map_state == IsViewable;
}

int EndTask(int hWnd, int shutDown, int force)
{
    Display *d = display();
    XEvent e;
    if (!hWnd) return 0;
    memset(&e, 0, sizeof e);
    e.xclient.type = ClientMessage;
    e.xclient.window = hWnd;
    e.xclient.message_type = XInternAtom(d, "WM_PROTOCOLS", False);
    e.xclient.format = 32;
    e.xclient.data.l[0] = XInternAtom(d, "WM_DELETE_WINDOW", False);
    e.xclient.data.l[1] = CurrentTime;
    XSendEvent(d, hWnd, False, NoEventMask, &e);
    XFlush(d);
    return 1;
}

int GetForegroundWindow(void)
{
    Window focus;
    int revert;
    XGetInputFocus(display(), &focus, &revert);
    return focus == None || focus == PointerRoot ? 0 : (int)focus;
}

int SetForegroundWindow(int hWnd)
{
    Display *d = display();
    if (!hWnd) return 0;
    XSetInputFocus(d, hWnd, RevertToParent, CurrentTime);
    XFlush(d);
    return 1;
}

int BringWindowToTop(int hWnd)
{
    Display *d = display();
    Window w = hWnd, root, parent, *children;
    unsigned int n;
    if (!hWnd) return 0;
    /* Raises the top-level window that holds hWnd. */
    while (XQueryTree(d, w, &root, &parent, &children, &n)) {
        if (children) XFree(children);
        if (parent == root) break;
        w = parent;
    }
    XRaiseWindow(d, w);
    XFlush(d);
    return 1;
}

void mouse_event(int flags, int dx, int dy, int buttons, int extraInfo)
{
    Display *d = display();
    Window root = DefaultRootWindow(d), w = root, child;
    unsigned int mask;
    XEvent e;
    memset(&e, 0, sizeof e);
    /* Mono keeps the pointer grabbed while a MouseUp handler runs, so a press made through XTEST
       would go back to the bar: the button is sent to the window under the pointer, as Windows
       delivers it to another program's window. */
    while (XQueryPointer(d, w, &root, &child, &e.xbutton.x_root, &e.xbutton.y_root,
                         &e.xbutton.x, &e.xbutton.y, &mask) && child)
        w = child;
    e.xbutton.window = w;
    e.xbutton.root = root;
    e.xbutton.button = 1;
    e.xbutton.same_screen = True;
    /* MOUSEEVENTF_LEFTDOWN 2, MOUSEEVENTF_LEFTUP 4 */
    if (flags & 2) {
        e.type = ButtonPress;
        XSendEvent(d, w, True, ButtonPressMask, &e);
    }
    if (flags & 4) {
        e.type = ButtonRelease;
        e.xbutton.state = Button1Mask;
        XSendEvent(d, w, True, ButtonReleaseMask, &e);
    }
    XFlush(d);
}

static void *pollPointer(void *arg)
{
    int me = (int)(long)arg, lastX = -1, lastY = -1, wasDown = 0;
    Display *d = XOpenDisplay(NULL);
    while (d && hook == me) {
        Window root, child;
        int x, y, wx, wy;
        unsigned int mask;
        MSLLHOOKSTRUCT s;
        XQueryPointer(d, DefaultRootWindow(d), &root, &child, &x, &y, &wx, &wy, &mask);
        memset(&s, 0, sizeof s);
        s.x = x; s.y = y;
        /* WM_MOUSEMOVE 0x200 on each move, WM_LBUTTONUP 0x202 when button 1 is released */
        if (x != lastX || y != lastY) hookProc(0, 0x200, &s);
        if (wasDown && !(mask & Button1Mask) && hook == me) hookProc(0, 0x202, &s);
        lastX = x; lastY = y; wasDown = mask & Button1Mask;
        usleep(10000);
    }
    if (d) XCloseDisplay(d);
    return NULL;
}

int SetWindowsHookExA(int idHook, HookProc proc, int hmod, int threadId)
{
    static int last;
    pthread_t thread;
    /* Only the low-level mouse hook (WH_MOUSE_LL 14) is stood in for. */
    if (idHook != 14) return 0;
    hookProc = proc;
    hook = ++last;
    pthread_create(&thread, NULL, pollPointer, (void *)(long)hook);
    pthread_detach(thread);
    return hook;
}

int UnhookWindowsHookEx(int hHook)
{
    if (hHook && hHook == hook) hook = 0;
    return 1;
}

int CallNextHookEx(int hHook, int code, int wParam, MSLLHOOKSTRUCT *lParam)
{
    return 0;
}
