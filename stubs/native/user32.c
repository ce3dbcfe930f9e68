/* Stand-in for the two user32 entries the module declares, done against the X display:
   GetActiveWindow gives the window that has the input focus, SetForegroundWindow raises a
   window and gives it the focus. Errors of the X server on this connection are ignored. */
typedef unsigned long Window;
typedef struct _XDisplay Display;
typedef int (*XErrorHandler)(Display *, void *);
extern Display *XOpenDisplay(const char *);
extern int XCloseDisplay(Display *);
extern int XGetInputFocus(Display *, Window *, int *);
extern int XRaiseWindow(Display *, Window);
extern int XSetInputFocus(Display *, Window, int, unsigned long);
extern int XSync(Display *, int);
extern XErrorHandler XSetErrorHandler(XErrorHandler);

static int failed;
static int ignore(Display *d, void *e) { failed = 1; return 0; }

int GetActiveWindow(void)
{
    Display *d = XOpenDisplay(0);
    Window w = 0;
    int revert;
    if (!d) return 0;
    XGetInputFocus(d, &w, &revert);
    XCloseDisplay(d);
    return (int)w;
}

int SetForegroundWindow(int hWnd)
{
    Display *d = XOpenDisplay(0);
    XErrorHandler previous;
    if (!d) return 0;
    failed = 0;
    previous = XSetErrorHandler(ignore);
    XRaiseWindow(d, (Window)(unsigned int)hWnd);
    XSetInputFocus(d, (Window)(unsigned int)hWnd, 2 /* RevertToParent */, 0 /* CurrentTime */);
    XSync(d, 0);
    XSetErrorHandler(previous);
    XCloseDisplay(d);
    return !failed;
}
