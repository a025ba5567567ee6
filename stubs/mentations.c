/* Stand-in for the Mentations main program, which is not part of this project: a native
 * executable (so that its process name is "Mentations") that opens one X11 window titled
 * "Mentations - Thoughts" and stays until that window is closed. */
#include <X11/Xlib.h>
#include <stdio.h>

int main(void)
{
    Display *d = XOpenDisplay(NULL);
    Window w;
    Atom wm_delete;
    XEvent e;
    if (!d) {
        fprintf(stderr, "Mentations: cannot open display\n");
        return 1;
    }
    w = XCreateSimpleWindow(d, DefaultRootWindow(d), 40, 40, 400, 300, 1,
                            BlackPixel(d, 0), WhitePixel(d, 0));
    XStoreName(d, w, "Mentations - Thoughts");
    wm_delete = XInternAtom(d, "WM_DELETE_WINDOW", False);
    XSetWMProtocols(d, w, &wm_delete, 1);
    XSelectInput(d, w, StructureNotifyMask);
    XMapWindow(d, w);
    for (;;) {
        XNextEvent(d, &e);
        if (e.type == DestroyNotify ||
            (e.type == ClientMessage && (Atom)e.xclient.data.l[0] == wm_delete))
            break;
    }
    XCloseDisplay(d);
    return 0;
}
