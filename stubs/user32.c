/* Stand-in for Windows' user32.dll under Mono on Linux: the user32 functions that
 * src/Win32.vb declares, and no more. Window questions are answered from the X server
 * (desktop = root window, foreground = input focus, rectangle = X geometry). Hooks are kept
 * and forgotten, but no input is delivered: Windows' input system is not rebuilt.
 * Build: gcc -shared -fPIC -o stubs/libuser32.so stubs/user32.c -lX11 */
#include <stdio.h>
#include <stdint.h>
#include <X11/Xlib.h>

typedef struct { int32_t left, top, right, bottom; } RECT;
typedef int (*HOOKPROC)(int, intptr_t, intptr_t);

#define MAXHOOKS 16
static HOOKPROC hooks[MAXHOOKS];
static Display *display;

/* A window that has gone away must not end the program, as X's default handler would. */
static int ignore_error(Display *d, XErrorEvent *e) { return 0; }

static Display *open_display(void) {
    if (!display && (display = XOpenDisplay(NULL)))
        XSetErrorHandler(ignore_error);
    return display;
}

int SetWindowsHookExA(int idHook, HOOKPROC lpfn, void *hMod, uint32_t dwThreadId) {
    for (int i = 0; i < MAXHOOKS; i++)
        if (!hooks[i]) {
            hooks[i] = lpfn;
            fprintf(stderr, "user32 stub: hook %d set (type %d)\n", i + 1, idHook);
            return i + 1;
        }
    return 0;
}

int UnhookWindowsHookEx(int hHook) {
    if (hHook < 1 || hHook > MAXHOOKS || !hooks[hHook - 1]) return 0;
    hooks[hHook - 1] = NULL;
    fprintf(stderr, "user32 stub: hook %d removed\n", hHook);
    return 1;
}

int CallNextHookEx(int hHook, int nCode, intptr_t wParam, intptr_t lParam) { return 0; }

intptr_t GetDesktopWindow(void) {
    return open_display() ? (intptr_t)DefaultRootWindow(display) : 0;
}

intptr_t GetShellWindow(void) { return 0; }

intptr_t GetForegroundWindow(void) {
    Window focus = None;
    int revert;
    if (!open_display()) return 0;
    XGetInputFocus(display, &focus, &revert);
    return focus == PointerRoot ? 0 : (intptr_t)focus;
}

int GetWindowRect(intptr_t hWnd, RECT *rect) {
    Window root, child;
    int x, y;
    unsigned int width, height, border, depth;
    if (!open_display() || !XGetGeometry(display, (Window)hWnd, &root, &x, &y, &width, &height, &border, &depth)
        || !XTranslateCoordinates(display, (Window)hWnd, root, 0, 0, &x, &y, &child))
        return 0;
    rect->left = x;
    rect->top = y;
    rect->right = x + (int)width;
    rect->bottom = y + (int)height;
    return 1;
}
