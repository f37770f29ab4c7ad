/* Stand-in for the music player and its plug-in: a window of class and title "iTunes" with a zoom
   control, which starts the bar (its command line plus "dll_load") and posts it the plug-in's
   window messages. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <string.h>
#include <stdlib.h>
#include <unistd.h>
#include <sys/select.h>

static Display *d;
static Window player, zoom, bar;
static int mini, width = 800, height = 600;

/* The bar is the other top-level window titled "iTunes"; messages go to its client window. */
static Window findBar(void)
{
    Window root, parent, *top, *inner, found = 0;
    unsigned int n, m, i;
    XQueryTree(d, DefaultRootWindow(d), &root, &parent, &top, &n);
    for (i = 0; i < n && !found; i++) {
        char *name = NULL;
        if (top[i] != player && XFetchName(d, top[i], &name) && !strcmp(name, "iTunes")
            && XQueryTree(d, top[i], &root, &parent, &inner, &m)) {
            if (m) found = inner[0];
            if (inner) XFree(inner);
        }
        if (name) XFree(name);
    }
    if (top) XFree(top);
    return found;
}

static void post(int message)
{
    XEvent e;
    if (!bar) bar = findBar();
    if (!bar) return;
    memset(&e, 0, sizeof e);
    e.xclient.type = ClientMessage;
    e.xclient.window = bar;
    e.xclient.message_type = XInternAtom(d, "_SWF_PostMessageAtom", False);
    e.xclient.format = 32;
    e.xclient.data.l[0] = bar;
    e.xclient.data.l[1] = message;
    XSendEvent(d, bar, False, NoEventMask, &e);
    XSync(d, False);
}

/* Keeps the zoom control on the point where the bar's hole is: (width - 34, 15) full, (17, 35) mini. */
static void placeZoom(void)
{
    int x, y;
    Window child;
    XTranslateCoordinates(d, player, DefaultRootWindow(d), 0, 0, &x, &y, &child);
    XMoveWindow(d, zoom, x + (mini ? 17 : width - 34), y + (mini ? 35 : 15));
    XRaiseWindow(d, zoom);
}

int main(int argc, char **argv)
{
    XSetWindowAttributes over = { 0 };
    XClassHint hint = { "iTunes", "iTunes" };
    Atom deleteWindow;
    int lastX = -1, lastY = -1;
    char **command = calloc(argc + 1, sizeof *command);

    if (!(d = XOpenDisplay(NULL))) return 1;
    deleteWindow = XInternAtom(d, "WM_DELETE_WINDOW", False);
    player = XCreateSimpleWindow(d, DefaultRootWindow(d), 100, 60, width, height, 0, 0, 0xc0c0c0);
    XSetClassHint(d, player, &hint);
    XStoreName(d, player, "iTunes");
    XSetWMProtocols(d, player, &deleteWindow, 1);
    XSelectInput(d, player, StructureNotifyMask | FocusChangeMask);
    over.override_redirect = True;
    over.background_pixel = 0xffff00;
    zoom = XCreateWindow(d, DefaultRootWindow(d), 0, 0, 1, 1, 0, CopyFromParent, InputOutput,
                         CopyFromParent, CWOverrideRedirect | CWBackPixel, &over);
    XSelectInput(d, zoom, ButtonPressMask);
    /* Any other window mapped or restacked wakes the loop below, which raises the zoom control again. */
    XSelectInput(d, DefaultRootWindow(d), SubstructureNotifyMask);
    XMapWindow(d, player);
    XMapWindow(d, zoom);
    placeZoom();
    XFlush(d);

    /* The plug-in starts the bar with "dll_load" at the end of its command line. */
    if (argc > 1 && fork() == 0) {
        memcpy(command, argv + 1, (argc - 1) * sizeof *command);
        command[argc - 1] = "dll_load";
        execvp(command[0], command);
        _exit(127);
    }

    for (;;) {
        fd_set fds;
        struct timeval wait = { 0, 100000 };
        while (XPending(d)) {
            XEvent e;
            XNextEvent(d, &e);
            if (e.type == ConfigureNotify && e.xconfigure.window == player
                && (e.xconfigure.x != lastX || e.xconfigure.y != lastY)) {
                lastX = e.xconfigure.x; lastY = e.xconfigure.y;
                post(2003);
            } else if (e.type == FocusIn && e.xfocus.detail != NotifyInferior && e.xfocus.detail != NotifyPointer) {
                post(2006);
            } else if (e.type == FocusOut && e.xfocus.detail != NotifyInferior && e.xfocus.detail != NotifyPointer) {
                post(2008);
            } else if (e.type == ButtonPress && e.xbutton.window == zoom) {
                mini = !mini;
                width = mini ? 300 : 800;
                height = mini ? 90 : 600;
                XResizeWindow(d, player, width, height);
            } else if (e.type == ClientMessage && e.xclient.window == player
                       && (Atom)e.xclient.data.l[0] == deleteWindow) {
                post(2002);
                return 0;
            }
        }
        placeZoom();
        XFlush(d);
        FD_ZERO(&fds);
        FD_SET(ConnectionNumber(d), &fds);
        select(ConnectionNumber(d) + 1, &fds, NULL, NULL, &wait);
    }
}
