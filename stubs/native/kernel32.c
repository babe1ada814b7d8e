/* Stand-in for the kernel32.dll calls of NativeBuffer and Resampler: RtlMoveMemory, LoadLibrary,
   GetProcAddress and FreeLibrary. Mono binds a DllImport only to a native library; the program's
   .exe.config maps kernel32.dll to this one. */
#include <dlfcn.h>
#include <stdio.h>
#include <string.h>

void RtlMoveMemory(void *dest, const void *src, int length)
{
    memmove(dest, src, length);
}

/* The folder that holds the program: that of the first .exe on Mono's command line. */
static int program_folder(char *folder, size_t size)
{
    char args[4096];
    FILE *f = fopen("/proc/self/cmdline", "rb");
    size_t n;
    char *arg;
    if (!f) return 0;
    n = fread(args, 1, sizeof args - 1, f);
    fclose(f);
    args[n] = 0;
    for (arg = args; arg < args + n; arg += strlen(arg) + 1) {
        size_t len = strlen(arg);
        char *slash;
        if (len < 4 || strcasecmp(arg + len - 4, ".exe") != 0) continue;
        slash = strrchr(arg, '/');
        if (!slash) return snprintf(folder, size, ".") < (int)size;
        return snprintf(folder, size, "%.*s", (int)(slash - arg), arg) < (int)size;
    }
    return 0;
}

/* Looks in the folder that holds the program first, then in the current folder, as Windows does,
   then where dlopen looks. */
void *LoadLibrary(const char *name)
{
    char folder[4096], path[8192];
    void *module = NULL;
    if (strchr(name, '/') == NULL && program_folder(folder, sizeof folder)) {
        snprintf(path, sizeof path, "%s/%s", folder, name);
        module = dlopen(path, RTLD_NOW | RTLD_LOCAL);
    }
    if (!module && strchr(name, '/') == NULL) {
        snprintf(path, sizeof path, "./%s", name);
        module = dlopen(path, RTLD_NOW | RTLD_LOCAL);
    }
    return module ? module : dlopen(name, RTLD_NOW | RTLD_LOCAL);
}

void *GetProcAddress(void *module, const char *name)
{
    return dlsym(module, name);
}

int FreeLibrary(void *module)
{
    return dlclose(module) == 0;
}
