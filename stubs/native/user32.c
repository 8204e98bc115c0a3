/* Stand-in for user32.dll, which Linux lacks: the calls the programs make, for Mono's WinForms on
 * X11, where a window handle is the X11 window. MessageBox prints its texts and answers OK. */
#include <stdio.h>
#include <X11/Xlib.h>

typedef struct { int left, top, right, bottom; } RECT;

static Display *display(void)
{
    static Display *d;
    if (!d) d = XOpenDisplay(NULL);
    return d;
}

/* The window's outer edges in screen coordinates; 0 when there is no such window. */
int GetWindowRect(int hwnd, RECT *rect)
{
    Display *d = display();
    XWindowAttributes a;
    Window child;
    int x, y;
    if (!d || !hwnd || !XGetWindowAttributes(d, (Window)hwnd, &a)) return 0;
    XTranslateCoordinates(d, (Window)hwnd, a.root, -a.border_width, -a.border_width, &x, &y, &child);
    rect->left = x;
    rect->top = y;
    rect->right = x + a.width + 2 * a.border_width;
    rect->bottom = y + a.height + 2 * a.border_width;
    return 1;
}

/* The window that has the keyboard focus, or 0. */
void *GetActiveWindow(void)
{
    Display *d = display();
    Window focus = 0;
    int revert;
    if (d) XGetInputFocus(d, &focus, &revert);
    return focus > PointerRoot ? (void *)focus : 0;
}

int MessageBox(void *hwnd, const char *text, const char *caption, unsigned type)
{
    printf("MessageBox [%s]\n%s\n", caption ? caption : "", text ? text : "");
    fflush(stdout);
    return 1; /* IDOK */
}
