/*
 * Stand-in for the Windows library user32 (window manager queries), for running under Mono on
 * Linux. It knows no windows: there is no window above, beside or below another, window texts
 * are empty and the cursor stands at (0, 0). Functions return neutral values so that
 * TORTERIO.BeldeTo runs without DllNotFoundException. Built by stubs/Win32/Win32StandIn.targets.
 */
#include <stdint.h>
#include <string.h>

typedef intptr_t H;

int GetCursorPos(int32_t *pt) { if (pt) { pt[0] = 0; pt[1] = 0; } return 1; }
int IsWindowVisible(H hwnd) { return 0; }
int GetWindowRect(H hwnd, int32_t *rc) { if (rc) memset(rc, 0, 16); return 1; }
H GetWindow(H hwnd, unsigned cmd) { return 0; }
H GetWindowW(H hwnd, unsigned cmd) { return 0; }
H GetWindowA(H hwnd, unsigned cmd) { return 0; }
H GetTopWindow(H hwnd) { return 0; }
H GetNextWindow(H hwnd, int flag) { return 0; }

static int empty_text(void *buf, int n, int wide)
{
    if (buf && n > 0) memset(buf, 0, wide ? 2 : 1);
    return 0;
}
int GetWindowText(H hwnd, void *buf, int n) { return empty_text(buf, n, 0); }
int GetWindowTextW(H hwnd, void *buf, int n) { return empty_text(buf, n, 1); }
int GetWindowTextA(H hwnd, void *buf, int n) { return empty_text(buf, n, 0); }
int GetWindowTextLength(H hwnd) { return 0; }
int GetWindowTextLengthW(H hwnd) { return 0; }
int GetWindowTextLengthA(H hwnd) { return 0; }
int GetClassName(H hwnd, void *buf, int n) { return empty_text(buf, n, 0); }
int GetClassNameW(H hwnd, void *buf, int n) { return empty_text(buf, n, 1); }
int GetClassNameA(H hwnd, void *buf, int n) { return empty_text(buf, n, 0); }
