/* A replacement for the two functions of Windows' user32.dll that SetNXTitle calls, for X11.
   A handle is an X window; the title is that of its top-level window (the frame whose parent is
   the root): its WM_NAME and the _NET_WM_NAME that the window system shows. */
#include <string.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>

static Window toplevel(Display *d, Window w)
{
    Window root, parent, *children;
    unsigned int n;
    while (XQueryTree(d, w, &root, &parent, &children, &n)) {
        if (children) XFree(children);
        if (parent == root || parent == 0) break;
        w = parent;
    }
    return w;
}

long SetWindowTextA(long hwnd, const char *text)
{
    Display *d = XOpenDisplay(NULL);
    if (!d || !hwnd) { if (d) XCloseDisplay(d); return 0; }
    Window w = toplevel(d, (Window)hwnd);
    XStoreName(d, w, text);
    XChangeProperty(d, w, XInternAtom(d, "_NET_WM_NAME", False), XInternAtom(d, "UTF8_STRING", False),
                    8, PropModeReplace, (const unsigned char *)text, strlen(text));
    XSync(d, False);
    XCloseDisplay(d);
    return 1;
}

long GetWindowTextA(long hwnd, char *buf, long cch)
{
    char *name = NULL;
    long len = 0;
    Display *d = XOpenDisplay(NULL);
    if (!d || !hwnd || cch < 1) { if (d) XCloseDisplay(d); return 0; }
    if (XFetchName(d, toplevel(d, (Window)hwnd), &name) && name) {
        len = strlen(name) < (size_t)cch ? (long)strlen(name) : cch - 1;
        memcpy(buf, name, len);
        buf[len] = 0;
        XFree(name);
    } else {
        buf[0] = 0;
    }
    XCloseDisplay(d);
    return len;
}
