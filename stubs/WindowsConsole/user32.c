/* Stand-in for the one user32 call the gateway's Program.cs makes (ShowWindow), so that it runs
 * unchanged off Windows. The console stays as the terminal shows it; like Windows for a window
 * that was not visible before, it answers FALSE. */
#include <stdint.h>

int ShowWindow(intptr_t hWnd, int nCmdShow)
{
    (void)hWnd;
    (void)nCmdShow;
    return 0;
}
