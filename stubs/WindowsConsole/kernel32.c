/* Stand-in for the one kernel32 call the gateway's Program.cs makes (GetConsoleWindow), so that
 * it runs unchanged off Windows. A terminal has no console window handle: it answers none. */
#include <stdint.h>

intptr_t GetConsoleWindow(void)
{
    return 0;
}
