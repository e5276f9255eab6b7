/* Stand-in for kernel32's LoadLibraryEx, GetProcAddress and FreeLibrary, as DllInvoke calls them:
 * they hand on to dlopen, dlsym and dlclose. src/FenviVex.dll.config maps kernel32.dll here. */
#include <dlfcn.h>

void *LoadLibraryEx(const char *path, void *file, unsigned int flags)
{
    (void)file; (void)flags;
    return dlopen(path, RTLD_NOW);
}

void *GetProcAddress(void *lib, const char *name) { return lib ? dlsym(lib, name) : 0; }

int FreeLibrary(void *lib) { return dlclose(lib) == 0; }
