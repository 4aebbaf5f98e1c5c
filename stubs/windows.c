/* Stand-in for the five Windows functions that RalreVia imports, for a machine without Windows.
 * Built by src/RalreVia.vbproj as stubs/bin/libkernel32.so and copied to libshlwapi.so,
 * libuser32.so and libWscapi.so. Mono maps kernel32.dll to the process itself, so
 * libkernel32.so is loaded with LD_PRELOAD; the others load from LD_LIBRARY_PATH. */
#include <stdint.h>
#include <string.h>
#include <sys/statvfs.h>
#include <sys/utsname.h>

/* The serial of the file system that holds the root (or its nearest existing folder). */
int GetVolumeInformation(const char *root, char *name, uint32_t name_size, uint32_t *serial,
                         uint32_t *max_length, uint32_t *flags, char *fs_name, uint32_t fs_size)
{
    char path[4096];
    struct statvfs st;
    char *p;

    strncpy(path, root, sizeof path - 1);
    path[sizeof path - 1] = 0;
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    while (statvfs(path, &st) != 0) {
        p = strrchr(path, '/');
        if (p == NULL || p == path) return 0;
        *p = 0;
    }
    *serial = (uint32_t)(st.f_fsid ^ (st.f_fsid >> 32));
    *max_length = (uint32_t)st.f_namemax;
    *flags = 0;
    if (name_size) name[0] = 0;
    if (fs_size) fs_name[0] = 0;
    return 1;
}

/* SYSTEM_INFO: only the architecture is filled (9 = x64, 12 = ARM64, 0 = x86). */
void GetNativeSystemInfo(void *info)
{
    struct utsname u;
    uint16_t arch = 0;

    if (uname(&u) == 0) {
        if (strcmp(u.machine, "x86_64") == 0) arch = 9;
        else if (strcmp(u.machine, "aarch64") == 0) arch = 12;
    }
    memcpy(info, &arch, sizeof arch);
}

/* A string that is not indirect ("@...") comes back as it is; an indirect one can't be loaded. */
uint32_t SHLoadIndirectString(const uint16_t *source, uint16_t *out, uint32_t out_size, void *reserved)
{
    uint32_t i;

    if (source[0] == '@') return 0x80004005u;
    for (i = 0; source[i] && i + 1 < out_size; i++) out[i] = source[i];
    out[i] = 0;
    return 0;
}

/* No starter, media center or tablet edition. */
int32_t GetSystemMetrics(int32_t index)
{
    return 0;
}

/* 0 = good, 1 = not monitored, 2 = poor. Only the firewall can be seen here: good when the
 * kernel has firewall tables loaded. */
int32_t WscGetSecurityProviderHealth(int32_t providers, int32_t *health)
{
    if (providers & ~0x7F) return 0x80070057; /* E_INVALIDARG */
    *health = 1;
    if (providers == 1) {
        struct statvfs st;
        *health = statvfs("/proc/net/ip_tables_names", &st) == 0 ? 0 : 2;
    }
    return 0;
}
