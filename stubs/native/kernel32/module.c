/*
 * Stands in for LoadLibrary, GetProcAddress and FreeLibrary of kernel32.dll as DVD_Protection
 * declares them (createDongle/NativeMethods.cs). A Windows name "X.dll" loads libX.so, as Mono does
 * for DllImport. Only handles LoadLibrary gave out are used or freed; any other value (a module's
 * base address, say) is refused rather than handed to the dynamic loader.
 */
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

#define MAX_LOADED 64

static void *loaded[MAX_LOADED];

static int find(void *module)
{
    int i;
    for (i = 0; module && i < MAX_LOADED; i++)
        if (loaded[i] == module) return i;
    return -1;
}

void *LoadLibrary(const char *name)
{
    char so[4096];
    const char *base;
    size_t n;
    void *module;
    int i;
    if (!name) return NULL;
    module = dlopen(name, RTLD_NOW);
    n = strlen(name);
    if (!module && n > 4 && strcasecmp(name + n - 4, ".dll") == 0) {
        base = strrchr(name, '/') ? strrchr(name, '/') + 1 : name;
        snprintf(so, sizeof so, "%.*slib%.*s.so", (int)(base - name), name, (int)(n - 4 - (size_t)(base - name)), base);
        module = dlopen(so, RTLD_NOW);
    }
    if (!module) return NULL;
    for (i = 0; i < MAX_LOADED && loaded[i]; i++) {}
    if (i == MAX_LOADED) { dlclose(module); return NULL; }
    loaded[i] = module;
    return module;
}

void *GetProcAddress(void *module, const char *name)
{
    return find(module) < 0 || !name ? NULL : dlsym(module, name);
}

int32_t FreeLibrary(void *module)
{
    int i = find(module);
    if (i < 0) return 0;
    loaded[i] = NULL;
    return dlclose(module) == 0;
}
