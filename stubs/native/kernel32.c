/* Stand-in for the kernel32.dll functions that the program calls (NativeMethods3 and
 * Helpers.GetCurrentProcessorNumber, CpuFeatures), built as libkernel32.so for Mono; App.config maps
 * "kernel32.dll" to it. A handle is a file descriptor, as Mono's own file handles are.
 * Files opened by path behave as on Windows: read, write, size, seek, overlapped requests that
 * complete at once, sparse files and zeroed ranges. A device path ("\\.\PhysicalDrive0") fails
 * as a missing device does, and a control code that a file cannot serve fails with
 * ERROR_INVALID_FUNCTION. Win32 error codes go to errno, which Mono reports as the last error. */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <sched.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/eventfd.h>
#include <sys/stat.h>
#include <unistd.h>

typedef intptr_t HANDLE;
#define INVALID_HANDLE_VALUE ((HANDLE)-1)

#define ERROR_INVALID_FUNCTION 1
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_PATH_NOT_FOUND 3
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_HANDLE_EOF 38
#define ERROR_FILE_EXISTS 80
#define ERROR_INVALID_PARAMETER 87
#define ERROR_MORE_DATA 234

#define GENERIC_READ 0x80000000u
#define GENERIC_WRITE 0x40000000u
#define CREATE_NEW 1
#define CREATE_ALWAYS 2
#define OPEN_EXISTING 3
#define OPEN_ALWAYS 4
#define TRUNCATE_EXISTING 5

#define FSCTL_SET_SPARSE 0x900C4u
#define FSCTL_QUERY_ALLOCATED_RANGES 0x940CFu
#define FSCTL_SET_ZERO_DATA 0x980C8u

/* OVERLAPPED: the offset is read from it and the result written back into it. */
typedef struct {
    uintptr_t status;
    uintptr_t transferred;
    int64_t offset;
    HANDLE event;
} OVERLAPPED;

/* FILE_ALLOCATED_RANGE_BUFFER (offset, length); FILE_ZERO_DATA_INFORMATION has the same layout
 * with the end of the range in place of the length. */
typedef struct {
    int64_t offset;
    int64_t length;
} RANGE;

static int fail(int code)
{
    errno = code;
    return 0;
}

static int win32_error(int unix_error)
{
    switch (unix_error) {
    case ENOENT: return ERROR_FILE_NOT_FOUND;
    case ENOTDIR: return ERROR_PATH_NOT_FOUND;
    case EACCES: case EPERM: case EISDIR: case EROFS: return ERROR_ACCESS_DENIED;
    case EEXIST: return ERROR_FILE_EXISTS;
    case EBADF: return ERROR_INVALID_HANDLE;
    default: return ERROR_INVALID_PARAMETER;
    }
}

HANDLE CreateFileW(const uint16_t *name, uint32_t access, uint32_t share, void *security,
                   uint32_t disposition, uint32_t flags, HANDLE template_file)
{
    char path[4096];
    size_t n = 0;
    int mode, fd;
    struct stat st;
    (void)share; (void)security; (void)flags; (void)template_file;
    if (name[0] == '\\' && name[1] == '\\' && name[2] == '?' && name[3] == '\\')
        name += 4;
    else if (name[0] == '\\' && name[1] == '\\' && name[2] == '.' && name[3] == '\\') {
        errno = ERROR_FILE_NOT_FOUND;
        return INVALID_HANDLE_VALUE;
    }
    /* UTF-16 to UTF-8, with '\' as the path separator. */
    for (; *name && n + 4 < sizeof path; name++) {
        uint32_t c = *name;
        if (c >= 0xD800 && c < 0xDC00 && name[1] >= 0xDC00 && name[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++name - 0xDC00);
        if (c == '\\')
            c = '/';
        if (c < 0x80)
            path[n++] = (char)c;
        else if (c < 0x800) {
            path[n++] = (char)(0xC0 | c >> 6);
            path[n++] = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            path[n++] = (char)(0xE0 | c >> 12);
            path[n++] = (char)(0x80 | (c >> 6 & 0x3F));
            path[n++] = (char)(0x80 | (c & 0x3F));
        } else {
            path[n++] = (char)(0xF0 | c >> 18);
            path[n++] = (char)(0x80 | (c >> 12 & 0x3F));
            path[n++] = (char)(0x80 | (c >> 6 & 0x3F));
            path[n++] = (char)(0x80 | (c & 0x3F));
        }
    }
    path[n] = 0;
    mode = (access & GENERIC_WRITE) ? ((access & GENERIC_READ) ? O_RDWR : O_WRONLY) : O_RDONLY;
    switch (disposition) {
    case CREATE_NEW: mode |= O_CREAT | O_EXCL; break;
    case CREATE_ALWAYS: mode |= O_CREAT | O_TRUNC; break;
    case OPEN_ALWAYS: mode |= O_CREAT; break;
    case TRUNCATE_EXISTING: mode |= O_TRUNC; break;
    case OPEN_EXISTING: break;
    default: errno = ERROR_INVALID_PARAMETER; return INVALID_HANDLE_VALUE;
    }
    fd = open(path, mode | O_CLOEXEC, 0666);
    if (fd >= 0 && fstat(fd, &st) == 0 && S_ISDIR(st.st_mode)) {
        /* Windows opens a folder only with FILE_FLAG_BACKUP_SEMANTICS. */
        close(fd);
        fd = -1;
        errno = EISDIR;
    }
    if (fd < 0) {
        errno = win32_error(errno);
        return INVALID_HANDLE_VALUE;
    }
    errno = 0;
    return fd;
}

int CloseHandle(HANDLE handle)
{
    return close((int)handle) == 0 ? 1 : fail(ERROR_INVALID_HANDLE);
}

/* A request with an OVERLAPPED runs at its offset and completes before the call returns. */
static int transfer(HANDLE handle, void *buffer, uint32_t count, uint32_t *done, OVERLAPPED *overlapped, int writing)
{
    ssize_t n;
    if (overlapped)
        n = writing ? pwrite((int)handle, buffer, count, overlapped->offset)
                    : pread((int)handle, buffer, count, overlapped->offset);
    else
        n = writing ? write((int)handle, buffer, count) : read((int)handle, buffer, count);
    if (done)
        *done = n < 0 ? 0 : (uint32_t)n;
    if (n < 0)
        return fail(win32_error(errno));
    if (overlapped) {
        overlapped->status = 0;
        overlapped->transferred = (uintptr_t)n;
        if (!writing && n == 0 && count > 0)
            return fail(ERROR_HANDLE_EOF);
    }
    return 1;
}

int ReadFile(HANDLE handle, void *buffer, uint32_t count, uint32_t *done, OVERLAPPED *overlapped)
{
    return transfer(handle, buffer, count, done, overlapped, 0);
}

int WriteFile(HANDLE handle, void *buffer, uint32_t count, uint32_t *done, OVERLAPPED *overlapped)
{
    return transfer(handle, buffer, count, done, overlapped, 1);
}

int GetOverlappedResult(HANDLE handle, OVERLAPPED *overlapped, uint32_t *done, int wait)
{
    (void)handle; (void)wait;
    *done = (uint32_t)overlapped->transferred;
    return 1;
}

int CancelIo(HANDLE handle)
{
    (void)handle;
    return 1;
}

HANDLE CreateEventW(void *security, int manual_reset, int initial_state, const uint16_t *name)
{
    (void)security; (void)manual_reset; (void)name;
    int fd = eventfd(initial_state ? 1 : 0, EFD_CLOEXEC);
    return fd < 0 ? INVALID_HANDLE_VALUE : fd;
}

/* Every request completes within its call, so its event has nothing left to wait for. */
uint32_t WaitForSingleObject(HANDLE handle, uint32_t milliseconds)
{
    (void)handle; (void)milliseconds;
    return 0;
}

int GetFileSizeEx(HANDLE handle, int64_t *size)
{
    struct stat st;
    if (fstat((int)handle, &st) != 0)
        return fail(win32_error(errno));
    *size = st.st_size;
    return 1;
}

int SetFilePointerEx(HANDLE handle, int64_t distance, int64_t *position, uint32_t method)
{
    off_t result = lseek((int)handle, distance, method == 0 ? SEEK_SET : method == 1 ? SEEK_CUR : SEEK_END);
    if (result < 0)
        return fail(ERROR_INVALID_PARAMETER);
    if (position)
        *position = result;
    return 1;
}

int SetEndOfFile(HANDLE handle)
{
    off_t position = lseek((int)handle, 0, SEEK_CUR);
    if (position < 0 || ftruncate((int)handle, position) != 0)
        return fail(win32_error(errno));
    return 1;
}

/* FILETIME values count 100 ns from 1601; 0 or no pointer leaves a time as it is. Linux keeps
 * no creation time. */
int SetFileTime(HANDLE handle, const int64_t *creation, const int64_t *last_access, const int64_t *last_write)
{
    struct timespec times[2];
    const int64_t *given[2] = {last_access, last_write};
    (void)creation;
    for (int i = 0; i < 2; i++) {
        if (given[i] && *given[i] != 0) {
            int64_t since1970 = *given[i] - 116444736000000000LL;
            times[i].tv_sec = since1970 / 10000000;
            times[i].tv_nsec = (since1970 % 10000000) * 100;
        } else {
            times[i].tv_sec = 0;
            times[i].tv_nsec = UTIME_OMIT;
        }
    }
    return futimens((int)handle, times) == 0 ? 1 : fail(win32_error(errno));
}

/* Writes zeros over [start, end) where punching a hole is not supported. */
static int write_zeros(int fd, int64_t start, int64_t end)
{
    static const char zeros[65536];
    while (start < end) {
        ssize_t n = pwrite(fd, zeros, end - start < (int64_t)sizeof zeros ? (size_t)(end - start) : sizeof zeros, start);
        if (n <= 0)
            return 0;
        start += n;
    }
    return 1;
}

int DeviceIoControl(HANDLE handle, uint32_t code, void *in, uint32_t in_size, void *out, uint32_t out_size,
                    uint32_t *returned, OVERLAPPED *overlapped)
{
    int fd = (int)handle;
    struct stat st;
    (void)overlapped;
    if (returned)
        *returned = 0;
    if (fstat(fd, &st) != 0)
        return fail(ERROR_INVALID_HANDLE);
    if (code == FSCTL_SET_SPARSE)
        return 1;
    if (code == FSCTL_SET_ZERO_DATA || code == FSCTL_QUERY_ALLOCATED_RANGES) {
        RANGE range;
        if (in_size < sizeof range)
            return fail(ERROR_INVALID_PARAMETER);
        memcpy(&range, in, sizeof range);
        if (code == FSCTL_SET_ZERO_DATA) {
            /* Only the part inside the file is zeroed; the file keeps its size. */
            int64_t end = range.length < st.st_size ? range.length : st.st_size;
            if (range.offset < end &&
                fallocate(fd, FALLOC_FL_PUNCH_HOLE | FALLOC_FL_KEEP_SIZE, range.offset, end - range.offset) != 0 &&
                !write_zeros(fd, range.offset, end))
                return fail(win32_error(errno));
            return 1;
        }
        /* The allocated (data) parts of the range, as offset and length pairs. */
        int64_t position = range.offset, end = range.offset + range.length;
        uint32_t count = 0;
        if (end > st.st_size)
            end = st.st_size;
        while (position < end) {
            int64_t data = lseek(fd, position, SEEK_DATA), hole;
            if (data < 0 || data >= end)
                break;
            hole = lseek(fd, data, SEEK_HOLE);
            if (hole < 0 || hole > end)
                hole = end;
            if ((count + 1) * sizeof(RANGE) > out_size) {
                if (returned)
                    *returned = count * (uint32_t)sizeof(RANGE);
                return fail(ERROR_MORE_DATA);
            }
            ((RANGE *)out)[count++] = (RANGE){data, hole - data};
            position = hole;
        }
        if (returned)
            *returned = count * (uint32_t)sizeof(RANGE);
        return 1;
    }
    return fail(ERROR_INVALID_FUNCTION);
}

uint32_t GetCurrentProcessorNumber(void)
{
    int cpu = sched_getcpu();
    return cpu < 0 ? 0 : (uint32_t)cpu;
}

/* 40 is PF_AVX2_INSTRUCTIONS_AVAILABLE; other features are not reported. */
int32_t IsProcessorFeaturePresent(uint32_t feature)
{
    return feature == 40 && __builtin_cpu_supports("avx2");
}
