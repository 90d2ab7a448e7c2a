/* Stand-in for the Windows kernel32.dll functions that the program's DllImports call:
 * FileTimeToSystemTime (modTime) and CreateFile, ReadFile, SetFilePointerEx, CloseHandle (modDisk).
 * A raw disk "\\.\PhysicalDriveN" is the N-th disk image file named in the environment variable
 * GETLOSTDATA_DISKS (paths separated by ':'); it is opened read-only and read for real.
 * Built into libkernel32.so, which App.config's dllmap names for kernel32.dll. */
#include <ctype.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

typedef struct { uint32_t low, high; } FILETIME;
typedef struct { uint16_t year, month, dayOfWeek, day, hour, minute, second, milliseconds; } SYSTEMTIME;

#define INVALID_HANDLE ((intptr_t)-1)

static int image_path(int n, char *out, size_t size)
{
    const char *list = getenv("GETLOSTDATA_DISKS");
    if (list == NULL) return 0;
    for (int i = 0; *list; i++) {
        const char *end = strchr(list, ':');
        size_t len = end ? (size_t)(end - list) : strlen(list);
        if (i == n) {
            if (len == 0 || len >= size) return 0;
            memcpy(out, list, len);
            out[len] = 0;
            return 1;
        }
        if (!end) break;
        list = end + 1;
    }
    return 0;
}

intptr_t CreateFile(const char *name, uint32_t access, uint32_t share, void *security,
                    uint32_t disposition, uint32_t flags, void *template_file)
{
    static const char prefix[] = "\\\\.\\PhysicalDrive";
    char path[4096];
    if (name == NULL || strncasecmp(name, prefix, sizeof prefix - 1) != 0) return INVALID_HANDLE;
    const char *digits = name + sizeof prefix - 1;
    if (!isdigit((unsigned char)*digits)) return INVALID_HANDLE;
    if (!image_path(atoi(digits), path, sizeof path)) return INVALID_HANDLE;
    int fd = open(path, O_RDONLY);
    return fd < 0 ? INVALID_HANDLE : fd;
}

/* Like ReadFile on a file: what lies past the end of the image is not there, so the rest of the
 * buffer is zeroed and the call succeeds with the count that was read. */
int ReadFile(intptr_t handle, void *buffer, uint32_t count, uint32_t *read_count, void *overlapped)
{
    uint32_t done = 0;
    while (done < count) {
        ssize_t n = read((int)handle, (char *)buffer + done, count - done);
        if (n < 0) return 0;
        if (n == 0) break;
        done += (uint32_t)n;
    }
    memset((char *)buffer + done, 0, count - done);
    if (read_count) *read_count = done;
    return 1;
}

int SetFilePointerEx(intptr_t handle, int64_t distance, int64_t *new_position, uint32_t method)
{
    off_t position = lseek((int)handle, distance, method == 0 ? SEEK_SET : method == 1 ? SEEK_CUR : SEEK_END);
    if (position < 0) return 0;
    if (new_position) *new_position = position;
    return 1;
}

int CloseHandle(intptr_t handle)
{
    return close((int)handle) == 0;
}

/* 100-nanosecond intervals since 1601-01-01, as a calendar date; no time zone is applied. */
int FileTimeToSystemTime(const FILETIME *file_time, SYSTEMTIME *system_time)
{
    uint64_t ticks = ((uint64_t)file_time->high << 32) | file_time->low;
    if (ticks >= 0x8000000000000000ULL) return 0;
    uint64_t seconds = ticks / 10000000ULL;
    int64_t days = (int64_t)(seconds / 86400);
    uint64_t rest = seconds % 86400;
    system_time->milliseconds = (uint16_t)((ticks / 10000ULL) % 1000);
    system_time->hour = (uint16_t)(rest / 3600);
    system_time->minute = (uint16_t)(rest / 60 % 60);
    system_time->second = (uint16_t)(rest % 60);
    system_time->dayOfWeek = (uint16_t)((days + 1) % 7); /* 1601-01-01 was a Monday */
    /* days since 1601-01-01 to a civil date (proleptic Gregorian), counted from 0000-03-01 */
    int64_t z = days + 584694; /* days from 0000-03-01 to 1601-01-01 */
    int64_t era = z / 146097;
    int64_t doe = z - era * 146097;
    int64_t yoe = (doe - doe / 1460 + doe / 36524 - doe / 146096) / 365;
    int64_t doy = doe - (365 * yoe + yoe / 4 - yoe / 100);
    int64_t mp = (5 * doy + 2) / 153;
    int64_t day = doy - (153 * mp + 2) / 5 + 1;
    int64_t month = mp < 10 ? mp + 3 : mp - 9;
    system_time->year = (uint16_t)(era * 400 + yoe + (month <= 2));
    system_time->month = (uint16_t)month;
    system_time->day = (uint16_t)day;
    return 1;
}
