/* Stand-in for the preview in Windows' screen-saver settings dialog: opens a small X11 window,
 * runs the given command with "/p <that window's id>" added (for instance
 * preview-host mono MentationsScreensaver.exe), and stays until its window is closed, when it
 * ends that command, as it does when it is itself ended. */
#include <X11/Xlib.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <unistd.h>

static pid_t child;

static void stop(int signal_number)
{
    (void)signal_number;
    if (child > 0)
        kill(child, SIGTERM);
    _exit(0);
}

int main(int argc, char **argv)
{
    Display *d = XOpenDisplay(NULL);
    Window w;
    Atom wm_delete;
    XEvent e;
    char id[32];
    char **args;
    int i;
    if (argc < 2 || !d) {
        fprintf(stderr, "usage: preview-host COMMAND [ARGS...] (needs DISPLAY)\n");
        return 1;
    }
    w = XCreateSimpleWindow(d, DefaultRootWindow(d), 100, 100, 152, 112, 1,
                            BlackPixel(d, 0), WhitePixel(d, 0));
    XStoreName(d, w, "Screen Saver Preview");
    wm_delete = XInternAtom(d, "WM_DELETE_WINDOW", False);
    XSetWMProtocols(d, w, &wm_delete, 1);
    XSelectInput(d, w, StructureNotifyMask);
    XMapWindow(d, w);
    XSync(d, False);

    snprintf(id, sizeof id, "%lu", (unsigned long)w);
    args = calloc(argc + 2, sizeof *args);
    for (i = 1; i < argc; i++)
        args[i - 1] = argv[i];
    args[argc - 1] = "/p";
    args[argc] = id;
    signal(SIGTERM, stop);
    signal(SIGINT, stop);
    child = fork();
    if (child == 0) {
        execvp(args[0], args);
        perror(args[0]);
        _exit(127);
    }
    for (;;) {
        XNextEvent(d, &e);
        if ((e.type == DestroyNotify && e.xdestroywindow.window == w) ||
            (e.type == ClientMessage && (Atom)e.xclient.data.l[0] == wm_delete))
            break;
    }
    XCloseDisplay(d);
    stop(0);
    return 0;
}
