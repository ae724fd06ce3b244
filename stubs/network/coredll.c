/* Stand-in for Windows CE's coredll.dll: only LoadLibraryW and FreeLibrary, the members that
 * modHPiPAQ calls, and the device power calls that clsNetworkAdapters makes. A library name such as "ipaqutil.dll" is loaded as this platform names it
 * (libipaqutil.so, found on LD_LIBRARY_PATH), and the caller gets a small non-zero handle that
 * fits the Integer it keeps. The name arrives as the runtime marshals it here (UTF-8). */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdio.h>
#include <string.h>

#define ERROR_SUCCESS 0
#define ERROR_NOT_ENOUGH_MEMORY 8

#define MAX_LIBS 64
static void *libs[MAX_LIBS];

int LoadLibraryW(const char *name)
{
    char file[512];
    const char *base = strrchr(name, '\\');
    size_t len;
    void *lib;
    int i;

    base = base ? base + 1 : name;
    len = strlen(base);
    if (len > 4 && strcasecmp(base + len - 4, ".dll") == 0)
        len -= 4;
    snprintf(file, sizeof file, "lib%.*s.so", (int)len, base);
    lib = dlopen(file, RTLD_NOW);
    if (!lib)
        return 0;
    for (i = 0; i < MAX_LIBS; i++) {
        if (!libs[i]) {
            libs[i] = lib;
            return i + 1;
        }
    }
    dlclose(lib);
    return 0;
}

int FreeLibrary(int handle)
{
    if (handle < 1 || handle > MAX_LIBS || !libs[handle - 1])
        return 0;
    dlclose(libs[handle - 1]);
    libs[handle - 1] = NULL;
    return 1;
}

/* Device power: one state per device name (such as "{GUID}\eth0"), PwrFullPowerOn (0) until set. */
#define MAX_DEVICES 64
static struct {
    char name[300];
    int state;
} devices[MAX_DEVICES];

static int *device_state(const char *name)
{
    int i;
    for (i = 0; i < MAX_DEVICES && devices[i].name[0]; i++)
        if (strcmp(devices[i].name, name) == 0)
            return &devices[i].state;
    if (i == MAX_DEVICES)
        return NULL;
    snprintf(devices[i].name, sizeof devices[i].name, "%s", name);
    return &devices[i].state;
}

int DevicePowerNotify(const char *name, int state, int flags)
{
    return ERROR_SUCCESS;
}

int SetDevicePower(const char *name, int flags, int state)
{
    int *current = device_state(name);
    if (!current)
        return ERROR_NOT_ENOUGH_MEMORY;
    *current = state;
    return ERROR_SUCCESS;
}

int GetDevicePower(const char *name, int flags, int *state)
{
    int *current = device_state(name);
    if (!current)
        return ERROR_NOT_ENOUGH_MEMORY;
    *state = *current;
    return ERROR_SUCCESS;
}
