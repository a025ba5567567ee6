/* Stand-in for Windows' user32.dll, built as libuser32.so for Mono: only the functions that the
 * screensaver's Declare statements call, in their signatures. The window work is handed on to
 * Xlib, since Mono's window handles are X11 window ids. The desktop lock has no X11 counterpart:
 * SwitchDesktop fails only while the environment variable USER32_DESKTOP_LOCKED is 1. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <stdlib.h>
#include <string.h>

typedef struct { int left, top, right, bottom; } RECT;
typedef int (*WNDENUMPROC)(int hwnd, int lParam);

#define WM_SYSCOMMAND 0x112
#define SC_RESTORE 0xF120

static int ignore_error(Display *d, XErrorEvent *e) { (void)d; (void)e; return 0; }

static Display *display(void)
{
    static Display *d;
    if (!d && (d = XOpenDisplay(NULL)))
        XSetErrorHandler(ignore_error);
    return d;
}

int OpenDesktopA(const char *desktop, int flags, int inherit, int access)
{
    (void)desktop; (void)flags; (void)inherit; (void)access;
    return 1;
}

int SwitchDesktop(int desktop)
{
    const char *locked = getenv("USER32_DESKTOP_LOCKED");
    return desktop != 0 && !(locked && strcmp(locked, "1") == 0);
}

int CloseDesktop(int desktop) { return desktop != 0; }

int EnumWindows(WNDENUMPROC proc, int lParam)
{
    Display *d = display();
    Window root, parent, *children = NULL;
    unsigned int n, i;
    if (!d || !XQueryTree(d, DefaultRootWindow(d), &root, &parent, &children, &n))
        return 0;
    for (i = 0; i < n && proc((int)children[i], lParam); i++)
        ;
    if (children)
        XFree(children);
    return 1;
}

/* The window's name, or NULL; the caller frees it with XFree. */
static char *window_name(int hwnd)
{
    char *name = NULL;
    if (!display() || !hwnd || !XFetchName(display(), (Window)hwnd, &name))
        return NULL;
    return name;
}

int GetWindowTextLengthA(int hwnd)
{
    char *name = window_name(hwnd);
    int len = name ? (int)strlen(name) : 0;
    if (name)
        XFree(name);
    return len;
}

int GetWindowTextA(int hwnd, char *buffer, int count)
{
    char *name = window_name(hwnd);
    int len = 0;
    if (count <= 0)
        return 0;
    if (name) {
        len = (int)strlen(name);
        if (len > count - 1)
            len = count - 1;
        memcpy(buffer, name, len);
        XFree(name);
    }
    buffer[len] = '\0';
    return len;
}

static int bring_to_front(int hwnd, int focus)
{
    Display *d = display();
    if (!d || !hwnd)
        return 0;
    XMapRaised(d, (Window)hwnd);
    if (focus) {
        XSync(d, False);
        XSetInputFocus(d, (Window)hwnd, RevertToParent, CurrentTime);
    }
    XSync(d, False);
    return 1;
}

int SendMessageA(int hwnd, int msg, int wParam, const char *lParam)
{
    (void)lParam;
    if (msg == WM_SYSCOMMAND && wParam == SC_RESTORE)
        bring_to_front(hwnd, 0);
    return 0;
}

int SetForegroundWindow(int hwnd) { return bring_to_front(hwnd, 1); }

int SetParent(int child, int newParent)
{
    Display *d = display();
    Window root, parent = 0, *children = NULL;
    unsigned int n;
    if (!d || !child || !XQueryTree(d, (Window)child, &root, &parent, &children, &n))
        return 0;
    if (children)
        XFree(children);
    XReparentWindow(d, (Window)child, newParent ? (Window)newParent : root, 0, 0);
    XSync(d, False);
    return (int)parent;
}

int GetClientRect(int hwnd, RECT *rect)
{
    XWindowAttributes a;
    if (!display() || !hwnd || !XGetWindowAttributes(display(), (Window)hwnd, &a))
        return 0;
    rect->left = rect->top = 0;
    rect->right = a.width;
    rect->bottom = a.height;
    return 1;
}
