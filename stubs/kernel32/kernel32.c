/* Stand-in for the two kernel32.dll functions on the worker's (008 MapiDataSync) start path,
   for Mono on Linux, mapped by the program's .config (dllmap kernel32.dll -> libkernel32.so).
   SetErrorMode keeps the mode and returns the previous one, as Windows does. GetConsoleWindow
   answers that no console window exists (there is no Windows console here), so CF leaves the
   console font alone and the builder dialog has no owner. */
#include <stdint.h>

static uint32_t error_mode = 0;

uint32_t SetErrorMode(uint32_t mode)
{
    uint32_t previous = error_mode;
    error_mode = mode;
    return previous;
}

void *GetConsoleWindow(void)
{
    return 0;
}
