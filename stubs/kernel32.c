/* Stand-in for the Windows DLL kernel32.dll, built as libkernel32.so so that Win32Utils'
   Is64bit and StartApplicationOsk run under Mono on Linux. Only the functions it calls. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/utsname.h>

/* The handle of the already loaded lib<name>.so, else 0. */
void *GetModuleHandleA(const char *name)
{
    char lib[256];

    snprintf(lib, sizeof lib, "lib%s.so", name);
    return dlopen(lib, RTLD_LAZY | RTLD_NOLOAD);
}

intptr_t GetProcAddress(void *module, const char *name)
{
    if (module == NULL)
        return 0;
    return (intptr_t)dlsym(module, name);
}

void *GetCurrentProcess(void)
{
    return (void *)-1;
}

/* WOW64 means a 32-bit process on a 64-bit kernel. */
int IsWow64Process(void *process, int32_t *result)
{
    struct utsname u;

    (void)process;
    *result = sizeof(void *) == 4 && uname(&u) == 0 && strstr(u.machine, "64") != NULL;
    return 1;
}

/* Linux has no file system redirection to turn on or off. */
unsigned char Wow64EnableWow64FsRedirection(unsigned char enable)
{
    (void)enable;
    return 1;
}
