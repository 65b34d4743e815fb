/* Stand-in for the window manager functions of user32.dll that the programs import
 * (SetForegroundWindow, GetAncestor, SetWindowPos, GetWindowRect). There are no real windows:
 * each handle keeps the rectangle that SetWindowPos last gave it, and GetWindowRect returns it.
 * Mono maps user32.dll to this library through the dllmap in GetFax.exe.config and
 * WebWrappers.dll.config. */
#include <string.h>

typedef struct { int left, top, right, bottom; } RECT;

#define MAX_WINDOWS 256
static struct { int hwnd; RECT rc; } windows[MAX_WINDOWS];
static int count;

static RECT *find(int hwnd, int create)
{
    for (int i = 0; i < count; i++)
        if (windows[i].hwnd == hwnd) return &windows[i].rc;
    if (!create || count == MAX_WINDOWS) return 0;
    windows[count].hwnd = hwnd;
    memset(&windows[count].rc, 0, sizeof(RECT));
    return &windows[count++].rc;
}

int SetForegroundWindow(void *hwnd) { return hwnd != 0; }

int GetAncestor(int hwnd, int flags) { return hwnd; }

int SetWindowPos(int hwnd, int after, int x, int y, int cx, int cy, int flags)
{
    RECT *rc = find(hwnd, 1);
    if (!rc) return 0;
    int width = rc->right - rc->left, height = rc->bottom - rc->top;
    if (!(flags & 1)) { width = cx; height = cy; }   /* SWP_NOSIZE */
    if (!(flags & 2)) { rc->left = x; rc->top = y; } /* SWP_NOMOVE */
    rc->right = rc->left + width;
    rc->bottom = rc->top + height;
    return 1;
}

int GetWindowRect(int hwnd, RECT *out)
{
    RECT *rc = find(hwnd, 0);
    if (!rc) { memset(out, 0, sizeof(RECT)); return 0; }
    *out = *rc;
    return 1;
}
