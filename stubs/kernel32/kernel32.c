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

/* Added for Mapi.NET (mapped by Mapi.NET.dll.config): the module loader that Mapi.NET's
   Unmanaged module uses to reach the MAPI library, and the string lengths its string
   marshalling reads. LoadLibrary takes the path as ANSI (UTF-8) or UTF-16. */
#include <dlfcn.h>
#include <stdlib.h>
#include <string.h>

void *LoadLibrary(const char *name)
{
    if (!name) return 0;
    if (name[0] && !name[1]) {
        size_t n = 0;
        while (((const uint16_t *)name)[n]) n++;
        char *s = malloc(n + 1);
        for (size_t i = 0; i < n; i++) s[i] = (char)((const uint16_t *)name)[i];
        s[n] = 0;
        void *h = dlopen(s, RTLD_NOW);
        free(s);
        return h;
    }
    return dlopen(name, RTLD_NOW);
}

void *GetProcAddress(void *module, const char *name)
{
    return module ? dlsym(module, name) : 0;
}

int FreeLibrary(void *module)
{
    return module ? dlclose(module) == 0 : 0;
}

int lstrlenA(const char *s)
{
    return s ? (int)strlen(s) : 0;
}

int lstrlenW(const uint16_t *s)
{
    int n = 0;
    if (s) while (s[n]) n++;
    return n;
}
