/* Stand-in for kernel32's GlobalMemoryStatus, which Linux lacks. It fills the two 32-bit and six
 * pointer-sized fields of SysInfoLibrary's MEMORYSTATUS from proc/meminfo, proc/self/status and
 * proc/self/limits under the folder named by the environment variable STUB_ROOT (unset: /). A
 * missing file or line reads as 0. Built by src/clsSystemInf.vbproj into libkernel32.so. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct {
    int32_t dwLength, dwMemoryLoad;
    size_t dwTotalPhys, dwAvailPhys, dwTotalPageFile, dwAvailPageFile, dwTotalVirtual, dwAvailVirtual;
} MEMORYSTATUS;

/* The number that follows key on the first line of the file that starts with it, times unit;
 * "unlimited" reads as no bound. */
static uint64_t read_figure(const char *file, const char *key, uint64_t unit)
{
    const char *root = getenv("STUB_ROOT");
    char path[4096], line[512];
    uint64_t figure = 0;
    FILE *f;

    snprintf(path, sizeof path, "%s/%s", root && *root ? root : "", file);
    if (!(f = fopen(path, "r")))
        return 0;
    while (fgets(line, sizeof line, f))
        if (strncmp(line, key, strlen(key)) == 0) {
            const char *value = line + strlen(key) + strspn(line + strlen(key), " \t");
            figure = strncmp(value, "unlimited", 9) == 0 ? UINT64_MAX : strtoull(value, NULL, 10) * unit;
            break;
        }
    fclose(f);
    return figure;
}

/* A byte figure too large for a pointer-sized field is written as all ones, as Windows does. */
static size_t capped(uint64_t bytes)
{
    return bytes > SIZE_MAX ? SIZE_MAX : (size_t)bytes;
}

void GlobalMemoryStatus(MEMORYSTATUS *status)
{
    uint64_t total = read_figure("proc/meminfo", "MemTotal:", 1024);
    uint64_t avail = read_figure("proc/meminfo", "MemAvailable:", 1024);
    uint64_t virt = read_figure("proc/self/limits", "Max address space", 1);
    uint64_t used = read_figure("proc/self/status", "VmSize:", 1024);

    status->dwLength = sizeof *status;
    status->dwMemoryLoad = total ? (int32_t)(100 * (total - avail) / total) : 0;
    status->dwTotalPhys = capped(total);
    status->dwAvailPhys = capped(avail);
    status->dwTotalPageFile = capped(total + read_figure("proc/meminfo", "SwapTotal:", 1024));
    status->dwAvailPageFile = capped(avail + read_figure("proc/meminfo", "SwapFree:", 1024));
    status->dwTotalVirtual = capped(virt);
    status->dwAvailVirtual = capped(virt > used ? virt - used : 0);
}
